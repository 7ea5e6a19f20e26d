<%@ Page Language="C#" %>
<html>
<head><title>Editors</title></head>
<body>
	<form id="form1" runat="server">
		<ktml:KtmlLite ID="standalone" runat="server" />
		<asp:TextBox ID="content" runat="server" TextMode="MultiLine" />
		<ktml:KtmlLite ID="bound" runat="server" ControlToBindTo="content" />
	</form>
</body>
</html>
