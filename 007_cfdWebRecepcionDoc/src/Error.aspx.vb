Public Class _Error
    Inherits System.Web.UI.Page

    Protected Version As String = String.Empty

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' A "version" session entry is required, or ToString throws on Nothing.
        Version = Session().Item("version").ToString().Trim().ToLower()
    End Sub

End Class
