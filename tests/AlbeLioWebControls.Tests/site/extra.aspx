<%@ Page Language="C#" %>
<html>
<body>
	<form id="form1" runat="server">
		<ktml:KtmlLite ID="custom" runat="server" ToolbarPresets="Custom" ConfigFile="~/custom.config.xml" />
		<ktml:KtmlLite ID="nobrowser" runat="server" AllowedModuleFilebrowser="false" />
		<ktml:KtmlLite ID="minimal" runat="server" ToolbarPresets="Minimal" />
		<ktml:KtmlLite ID="textediting" runat="server" ToolbarPresets="TextEditing" />
		<ktml:KtmlLite ID="magick" runat="server" ConfigFile="~/magick.config.xml" MediaFolder="~/uploads/magick" />
	</form>
</body>
</html>
