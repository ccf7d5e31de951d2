''' <summary>
''' Error page that hands the session's "version" entry, trimmed and lowercased, to its markup.
''' </summary>
Public Class _Error
    Inherits System.Web.UI.Page

    Protected Version As String = String.Empty

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' A missing entry yields an empty string, because Convert.ToString returns empty for
        ' Nothing.
        Version = Convert.ToString(Session().Item("version")).Trim().ToLower()
    End Sub

End Class
