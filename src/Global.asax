<%@ Application Language="VB" %>
<script runat="server">
    ' Stand-in for the hospital's sign-in, which is not part of this project: every new session
    ' is signed in as the store, user and hospital that Web.config's appSettings name.
    Sub Session_Start(ByVal sender As Object, ByVal e As EventArgs)
        For Each sKey As String In New String() {"OutletCode", "UserCode", "HoCode"}
            Session(sKey) = System.Configuration.ConfigurationManager.AppSettings(sKey)
        Next
    End Sub
</script>
