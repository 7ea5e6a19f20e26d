<%@ Page Language="C#" %><%
	System.Collections.Hashtable editor = (System.Collections.Hashtable)((System.Collections.Hashtable)Session["ktml4"])[Request.QueryString["id"]];
	System.Collections.ArrayList status = (System.Collections.ArrayList)editor["status"];
	Response.Write(status == null ? 0 : status.Count);
%>
