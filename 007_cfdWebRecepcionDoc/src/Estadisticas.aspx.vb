''' <summary>
''' Admits only signed-in administrators, reading session entries through a new Start instance. With
''' no usuario entry the browser is redirected to Start.aspx, and an empty usuario transfers to
''' AccessDenied.aspx as Sin Usuario. Otherwise usuario, nombre and version are trimmed into
''' protected fields the markup can read. A stored usrAdmin equal to false then transfers to
''' AccessDenied.aspx naming that user. Each entry read must exist, since ToString is called on it.
''' </summary>
Public Class Estadisticas
    Inherits System.Web.UI.Page

    Protected usuario As String = String.Empty
    Protected nombre As String = String.Empty
    Protected Version As String = String.Empty

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim usrAdmin As String = String.Empty
        Dim inicio As New Start()
        If inicio.Session().Item("usuario") IsNot Nothing Then
            If inicio.Session().Item("usuario").Equals(String.Empty) Then
                Server.Transfer("AccessDenied.aspx?usuario=Sin Usuario&pagina=Usuarios.aspx", True)
            Else
                usuario = inicio.Session.Item("usuario").ToString().Trim()
                nombre = inicio.Session.Item("nombre").ToString().Trim()
                usrAdmin = inicio.Session.Item("usrAdmin").ToString().Trim().ToLower()
                Version = inicio.Session().Item("version").ToString().Trim().ToLower()
                'En caso de que el usuario no sea administrador, no podra ocupar este formulario
                If inicio.Session().Item("usrAdmin").Equals("false") Then
                    Server.Transfer("AccessDenied.aspx?usuario=" + usuario + "&pagina=Usuarios.aspx", True)
                End If
            End If
        Else
            Response.Redirect("Start.aspx", True)
        End If


    End Sub

End Class
