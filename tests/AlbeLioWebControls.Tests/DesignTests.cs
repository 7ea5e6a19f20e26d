/*
 * Renders KtmlLite and uses its property converters and collection editor the way a designer
 * would, with no HttpContext. Render draws a control into an HtmlTextWriter over a StringWriter.
 * DesignContext gives only the editor instance and returns null for the container, the property
 * descriptor and every service, so the converters must work from the instance alone.
 */
using System;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Drawing.Design;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Web.UI;
using System.Web.UI.WebControls;
using Xunit;

namespace AlbeLio.WebControls.Tests
{
	/// <summary>
	/// KtmlLite and its converters as a designer calls them, with no HttpContext.
	/// </summary>
	public class DesignTests
	{
		private class DesignContext : ITypeDescriptorContext
		{
			public DesignContext(object instance)
			{
				Instance = instance;
			}
			public object Instance { get; private set; }
			public IContainer Container { get { return null; } }
			public PropertyDescriptor PropertyDescriptor { get { return null; } }
			public void OnComponentChanged() {}
			public bool OnComponentChanging() { return true; }
			public object GetService(Type serviceType) { return null; }
		}

		/// <summary>
		/// Returns the markup as a string so the tests can search it; no Page or request is
		/// attached to the control.
		/// </summary>
		private static string Render(Control control)
		{
			StringWriter output = new StringWriter();
			control.RenderControl(new HtmlTextWriter(output));
			return output.ToString();
		}

		[Fact]
		public void DesignTimeDrawsThePreviewOrAPlainTextarea()
		{
			KtmlLite editor = new KtmlLite();
			editor.Width = 300;
			editor.Height = 200;

			// The same instance is rendered twice. Turning RenderRichEditor off swaps the preview
			// table for a plain textarea sized from Width and Height.
			string rich = Render(editor);
			editor.RenderRichEditor = false;
			string plain = Render(editor);

			Assert.Contains("style=\"width: 300px; height: 200px;\"", rich);
			Assert.Contains("<TR style=\"height: 15px; background-color: White;\">", rich);
			Assert.Contains("<LEGEND>Property Inspector</LEGEND>", rich);
			Assert.Contains("<strong>&lt;KTML LITE&gt; ver. ", rich);
			// The plain form's style lists background, then height, then width, while the rich
			// form writes width first.
			Assert.StartsWith("<textarea style=\"background-color:White;height:200px;width:300px;\"><KTML LITE> ver. ", plain);
		}

		[Fact]
		public void DesignerHelpersListConvertAndEdit()
		{
			Panel parent = new Panel();
			parent.Controls.Add(new TextBox());
			parent.Controls.Add(new TextBox {ID = "title"});
			parent.Controls.Add(new Label {ID = "label"});
			parent.Controls.Add(new HiddenField {ID = "hidden"});
			KtmlLite editor = new KtmlLite {ID = "editor"};
			parent.Controls.Add(editor);
			// The siblings cover the cases the bind converter must tell apart: an unnamed TextBox,
			// a named TextBox, a Label, a HiddenField and the editor itself.
			PropertyDescriptorCollection properties = TypeDescriptor.GetProperties(editor);

			TypeConverter bind = properties["ControlToBindTo"].Converter;
			TypeConverter array = properties["AllowedDocumentTypes"].Converter;
			CollectionEditor toolbars = (CollectionEditor) properties["Toolbars"].GetEditor(typeof(UITypeEditor));
			BindingFlags hidden = BindingFlags.Instance | BindingFlags.NonPublic;
			// CreateCollectionItemType and CreateInstance are protected on CollectionEditor, so
			// they are reached by reflection with NonPublic binding to get the item the editor
			// would add.
			Type itemType = (Type) toolbars.GetType().GetMethod("CreateCollectionItemType", hidden).Invoke(toolbars, null);
			object item = toolbars.GetType().GetMethod("CreateInstance", hidden).Invoke(toolbars, new object[] {itemType});

			// Only the named TextBox and the HiddenField are offered, in the parent's order. The
			// unnamed TextBox, the Label and the editor itself are left out.
			Assert.Equal(new string[] {"title", "hidden"}, bind.GetStandardValues(new DesignContext(editor)).Cast<string>());
			// The array converter splits on commas and joins back without spaces, so this input
			// survives the round trip unchanged.
			Assert.Equal(new string[] {"*.txt", "*.md"}, array.ConvertFrom("*.txt,*.md"));
			Assert.Equal("*.txt,*.md", array.ConvertTo(new string[] {"*.txt", "*.md"}, typeof(string)));
			Assert.Equal(new string[] {"Bold", "Italic"}, TypeDescriptor.GetProperties(typeof(Toolbar))["Buttons"].Converter.ConvertFrom("Bold,Italic"));
			Assert.IsType<Toolbar>(item);
		}
	}
}
