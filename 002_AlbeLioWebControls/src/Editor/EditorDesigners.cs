/*
 * Design-time helpers for a rich-text editor control, each working on its own with no shared
 * state. One converter fills a property drop-down with the IDs of text-holding sibling controls
 * that share the editor's parent. A second turns a comma-separated string into a string array and
 * back. A collection editor edits toolbar lists one new item at a time.
 */
using System;
using System.ComponentModel;
using System.Collections;
using System.Web.UI;
using System.ComponentModel.Design;
using System.Reflection;

namespace AlbeLio.WebControls.Editor
{
	internal class ControlToBindToEditor : TypeConverter {

		public ControlToBindToEditor() {}

		public override bool GetStandardValuesSupported(ITypeDescriptorContext context) {
			return true;
		}

		public override TypeConverter.StandardValuesCollection GetStandardValues(ITypeDescriptorContext context) {
			// Requires context.Instance to be a KtmlLite that already has a parent, as both the
			// cast and the Parent lookup depend on it.
			KtmlLite thisControl = (KtmlLite)context.Instance;
			ArrayList values = new ArrayList();

			Control theParent = thisControl.Parent;

			for (int i = 0; i < theParent.Controls.Count; i++)
			{
				object theControl = theParent.Controls[i];
				string ctrlId = "";
					
				Type ctrlType = theControl.GetType();
				string ctrlTypeString = ctrlType.ToString();
				// Matching is by exact full type name, so subclasses of these types are not
				// offered.
				switch(ctrlTypeString) {
					case "System.Web.UI.WebControls.TextBox":
					case "System.Web.UI.WebControls.HiddenField":
					case "System.Web.UI.HtmlControls.HtmlInputText":
					case "System.Web.UI.HtmlControls.HtmlInputHidden":
					case "System.Web.UI.HtmlControls.HtmlTextArea":
						// The ID is read through reflection by property name, which works the same
						// for each listed type.
						ctrlId = (String)ctrlType.InvokeMember("ID", BindingFlags.GetProperty, null, theControl, null);
					break;
				}

				// Controls of other types, and listed types whose ID is empty or not set, are left
				// out of the list.
				if (!String.IsNullOrEmpty(ctrlId)) {
					values.Add(ctrlId.ToString());
				}
			}

			// Entries keep the order of the parent's Controls collection, and nothing is sorted or
			// de-duplicated.
			StandardValuesCollection standardValues = new StandardValuesCollection(values);
			return standardValues;  
		}

		public override bool CanConvertFrom(ITypeDescriptorContext context, Type sourceType)
		{
			if (sourceType == typeof(string))
				return true;
			else
				return base.CanConvertFrom(context, sourceType);
		}
   
		public override object ConvertFrom(ITypeDescriptorContext context, System.Globalization.CultureInfo culture, object value) 
		{
			if (value.GetType() == typeof(string))
			{
				if (IsValid(context, value))
				{
					return value;
				}
				else
					throw new ArgumentException("ControlToBindTo is not valid.");
			}
			else
				return base.ConvertFrom(context, culture, value);
		}
		
		/// <summary>
		/// Every value is accepted, so ConvertFrom hands back any string unchanged.
		/// </summary>
		public override bool IsValid(ITypeDescriptorContext context, object value)
        {
			return true;
		}
	}

	internal class StringArrayConverter : System.ComponentModel.CollectionConverter
	{
		public override bool CanConvertFrom(System.ComponentModel.ITypeDescriptorContext context, Type sourceType)
		{
			if (sourceType == typeof(string))
				return true;
			else
				return base.CanConvertFrom(context, sourceType);
		}

		public override bool CanConvertTo(System.ComponentModel.ITypeDescriptorContext context, Type destinationType)
		{
			return true;
		}

		public override object ConvertFrom(System.ComponentModel.ITypeDescriptorContext context, System.Globalization.CultureInfo culture, object source) 
		{
			if (source is string)
			{
				// Empty entries are kept and spaces are not trimmed, so "a, b" gives {"a"," b"}
				// and "" gives {""}.
				string[] values = ((string)source).Split(',');
				return values;
			}
			else
				return base.ConvertFrom(context, culture, source);
		}

		public override object ConvertTo(ITypeDescriptorContext context, System.Globalization.CultureInfo culture, object destination, Type destinationType)
		{
			if (destinationType == typeof(string))
			{
				// An empty array yields "", which ConvertFrom turns back into {""}, not an empty
				// array.
				string[] values = (string[])destination;
				string array = "";
				for(int i=0; i<values.Length; i++)
				{
					// The separator goes only between items, so {"a","b","c"} gives "a,b,c" and
					// {"","x"} gives ",x".
					array += (i == 0 ? "" : ",") + values[i];
				}
				return array;
			}
			else
				return base.ConvertTo(context, culture, destination, destinationType);
		}
	}
	
	internal class ToolbarsEditor : CollectionEditor
	{
		public ToolbarsEditor(Type type) : base(type) { }

		/// <summary>
		/// Returning false limits the editor's Add button to one new item per click.
		/// </summary>
		protected override bool CanSelectMultipleInstances()
		{
			return false;
		}

		protected override Type CreateCollectionItemType()
		{
			// Items created in the editor are Toolbar instances.
			return typeof(Toolbar);
		}
	}
}
