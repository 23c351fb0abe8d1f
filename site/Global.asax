<%@ Application Language="VB" %>

<script runat="server">
    Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)
        ' HelpersNinjaTools reads this instance in every web request.
        Application("Application_NinjaToolsHelper") = New NinjaTools.NinjaComTools
    End Sub
</script>
