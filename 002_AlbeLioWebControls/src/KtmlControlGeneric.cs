using AlbeLio.Common.Lib;

namespace AlbeLio.WebControls {
	//constants for the type of toolbars that are automatically shown
	public enum ShowToolbars {
		Load,
		Focus,
		Manual		
	}

	//constants for the default toolbar presets
	public enum ToolbarPresets {		
		All,
		Minimal,
		TextEditing,
		Custom
	}

	//constants for the buttons available on the toolbar
	public enum KtmlButton {
		Cut,
		Copy,
		Paste,
		Undo,
		Redo,
		FindReplace,
		ToggleVisible,
		ToggleEditMode,
		ToggleFullScreen,
		Help,
		Bold,
		Italic,
		Underline,
		Superscript,
		Subscript,
		AlignLeft,
		AlignCenter,
		AlignRight,
		AlignJustify,
		NumberedList,
		BulletedList,
		Outdent,
		Indent,
		ForegroundColor,
		BackgroundColor,
		HeadingList,
		StyleList,
		FontTypeList,
		FontSizeList,
		CleanMenu,
		InsertLink,
		InsertAnchor,
		InsertTable,
		InsertImage,
		InsertFile,
		HorizontalRule,
		InsertCharacter,
		InsertForm,
		InsertTextField,
		InsertHiddenField,
		InsertTextarea,
		InsertCheckbox,
		InsertRadioButton,
		InsertListMenu,
		InsertFileField,
		InsertButton,
		InsertLabel,
		InsertFieldset
	}
}
