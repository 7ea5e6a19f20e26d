namespace AlbeLio.WebControls
{
	using System.ComponentModel;

	/// <summary>
	/// One toolbar row of a named toolbar. Buttons is never null: a null given to the constructor
	/// or the setter becomes an empty list.
	/// </summary>
	public class Toolbar 
	{
		private string _name = "";
		private int _row = 1;
		private string[] _buttons = new string[0];

		/// <summary>
		/// The collection editor creates new toolbars through this constructor.
		/// </summary>
		public Toolbar ()
		{
		}

		public Toolbar (string name, int row, string[] buttons)
		{
			_name = name;
			_row = row;
			if (buttons == null)
			{
				buttons = new string[0];
			}
			_buttons = buttons;
		}

		public Toolbar (string name, int row, KtmlButton[] buttons)
		{
			_name = name;
			_row = row;
			if (buttons == null)
			{
				buttons = new KtmlButton[0];
			}
			// Each button is stored as its ToString() text.
			_buttons = new string[buttons.Length];
			for (int i=0;i<buttons.Length;i++)
			{
				_buttons[i] = buttons[i].ToString();
			}
		}

		[NotifyParentProperty(true)]
		public string Name
		{
			get
			{
				return _name;
			}
			set
			{
				_name = value;
			}
		}

		[NotifyParentProperty(true)]
		public int Row
		{
			get
			{
				return _row;
			}
			set
			{
				_row = value;
			}
		}

		[NotifyParentProperty(true), TypeConverter(typeof(Editor.StringArrayConverter))]
		public string[] Buttons
		{
			get
			{
				return _buttons;
			}
			set
			{
				_buttons = value == null ? new string[0] : value;
			}
		}
	}
}
