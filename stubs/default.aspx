<%@ Page Language="VB" %>
<%@ Import Namespace="Passwordstate" %>
<%-- Stand-in for the larger program's first-factor sign-in and home page: start.sh serves it at / and /default.aspx of the page's site. --%>
<script runat="server">
  Protected Sub Page_Load(sender As Object, e As EventArgs)
    If IsPostBack Then
      Session("UserID") = UserID.Text
      QuerySystemSettings()
      Response.Redirect("/createyubikeysecretkey.aspx" & Request.Url.Query)
    End If
    SignInPanel.Visible = Session("Authenticated") IsNot Nothing AndAlso Session("Authenticated").Equals(True)
    SignedInLabel.Text = HttpUtility.HtmlEncode(Session("DisplayName"))
  End Sub
</script>
<html>
<head><title>Sign In</title></head>
<body>
<form id="form1" runat="server">
  <asp:Panel runat="server" ID="SignInPanel">Signed in as <asp:Label runat="server" ID="SignedInLabel" /></asp:Panel>
  UserID: <asp:TextBox runat="server" ID="UserID" /> <asp:Button runat="server" ID="SignInButton" Text="Sign In" />
</form>
</body>
</html>
