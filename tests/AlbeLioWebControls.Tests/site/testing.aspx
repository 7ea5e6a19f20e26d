<%@ Page Language="C#" %>
<html>
<body>
	<form id="form1" runat="server">
		<ktml:KtmlLite ID="service" runat="server" ServiceTestingMode="true" AutomateTestingMode="true" />
	</form>
</body>
</html>
