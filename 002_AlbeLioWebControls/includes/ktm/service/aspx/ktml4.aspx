<%@ Page Language="C#" %><% Response.Write(new AlbeLio.WebControls.KtmlServiceProvider(Context).Execute()); %>
