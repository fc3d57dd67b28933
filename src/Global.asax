<%-- Stand-in for the program's sign-in: every new session is signed in as the user and hospital that Web.config names. --%>
<%@ Application Language="VB" %>
<script runat="server">
    Sub Session_Start(ByVal sender As Object, ByVal e As EventArgs)
        Session("UserCode") = System.Configuration.ConfigurationManager.AppSettings("SignInUserCode")
        Session("HoCode") = System.Configuration.ConfigurationManager.AppSettings("SignInHoCode")
    End Sub
</script>
