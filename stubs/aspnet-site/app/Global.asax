<%@ Application Language="C#" %>
<%-- Stand-in host web site of PridaDex: every unhandled request error goes to the library, which
     writes the HTML error page to the response and the log web.el in the application root. --%>
<script runat="server">
void Application_Error(object sender, EventArgs e)
{
	// null: the library takes the server's last error itself.
	PridaDex.ExceptionHandler.HandleException(null);
}
</script>
