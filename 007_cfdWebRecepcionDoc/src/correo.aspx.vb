''' <summary>
''' Code-behind for a page whose Load handler does no work.
''' </summary>
Public Class correo
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub

End Class
