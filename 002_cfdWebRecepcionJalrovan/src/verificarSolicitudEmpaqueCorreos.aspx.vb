''' <summary>
''' Code-behind for the mail request check page; its load handler is empty.
''' </summary>
Public Class correo
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load


    End Sub

End Class
