''' <summary>
''' Code-behind for the error page; its load handler is empty and does no work.
''' </summary>
Public Class _Error
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub

End Class
