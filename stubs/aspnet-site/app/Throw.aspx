<%@ Page Language="C#" %>
<%-- Stand-in page of a host web site: throws with the message given as ?msg=. --%>
<script runat="server">
void Page_Load(object sender, EventArgs e)
{
	throw new InvalidOperationException(Request.QueryString["msg"] ?? "Throw.aspx failed");
}
</script>
