''' <summary>
''' Admits only signed-in administrators, using the page's own session. A missing usuario entry
''' redirects to Start.aspx, and an empty one transfers to AccessDenied.aspx as Sin Usuario.
''' Otherwise usuario, nombre and version are trimmed into protected fields. A stored usrAdmin of
''' exactly false transfers to AccessDenied.aspx naming that user. Each entry read must exist,
''' because ToString is called on it.
''' </summary>
Public Class FtpSat
    Inherits System.Web.UI.Page

    Protected usuario As String = String.Empty
    Protected nombre As String = String.Empty
    Protected Version As String = String.Empty

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim usrAdmin As String = String.Empty
        If Session().Item("usuario") IsNot Nothing Then
            If Session().Item("usuario").Equals(String.Empty) Then
                Server.Transfer("AccessDenied.aspx?usuario=Sin Usuario&pagina=Usuarios.aspx", True)
            Else
                usuario = Session.Item("usuario").ToString().Trim()
                nombre = Session.Item("nombre").ToString().Trim()
                usrAdmin = Session.Item("usrAdmin").ToString().Trim().ToLower()
                Version = Session().Item("version").ToString().Trim().ToLower()

                'En caso de que el usuario no sea administrador, no podra ocupar este formulario
                If Session().Item("usrAdmin").Equals("false") Then
                    Server.Transfer("AccessDenied.aspx?usuario=" + usuario + "&pagina=Usuarios.aspx", True)
                End If
            End If
        Else
            Response.Redirect("Start.aspx", True)
        End If

    End Sub

End Class
