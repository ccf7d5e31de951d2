''' <summary>
''' Guards the statistics page the same way: version first, then session checks that redirect to
''' Start.aspx when there is no user key and transfer to AccessDenied.aspx for an empty user or a
''' non-admin.
''' </summary>
Public Class Estadisticas
    Inherits System.Web.UI.Page

    Protected version As String = String.Empty
    Protected usuario As String = String.Empty
    Protected nombre As String = String.Empty
    Protected usrRfc As String = String.Empty

    '*** Sub que carga los datos del Usuario al acceder a la pagina
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        Dim objVersion As New Version()
        version = objVersion.Version

        Dim usrAdmin As String = String.Empty
        Dim objInicio As New Start
        If Session("usuario") IsNot Nothing Then
            If (Session("usuario").Equals(String.Empty)) Then
                Server.Transfer("AccessDenied.aspx?usuario=Sin Usuario&pagina=Estadisticas.aspx", True)
            Else
                usuario = Session("usuario").ToString.Trim()
                nombre = Session("nombre").ToString.Trim()
                usrRfc = Session("usrRfc2").ToString.Trim()
                ' Lower-casing makes the check ignore case; only false, in any case, is refused,
                ' and other values such as an empty string pass.
                usrAdmin = Session("usrAdmin").ToString.Trim().ToLower()

                '***Verifica que tiene permisoss 
                If (usrAdmin.Equals("false")) Then
                    ' Passing True to Server.Transfer keeps the form and query collections, so
                    ' AccessDenied.aspx can read usuario and pagina.
                    Server.Transfer("AccessDenied.aspx?usuario=" + usuario + "&pagina=Estadisticas.aspx", True)
                End If

            End If
        Else
            Response.Redirect("Start.aspx", True)
        End If

    End Sub

End Class
