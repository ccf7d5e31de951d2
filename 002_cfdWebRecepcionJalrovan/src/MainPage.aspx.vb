Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class MainPage
    Inherits System.Web.UI.Page

    Protected version As String = String.Empty
    Protected copyright As String = String.Empty
    Protected usrRfc As String = String.Empty
    Protected usuario As String = String.Empty
    Protected nombre As String = String.Empty
    Protected usrBuscar As String = String.Empty
    Protected usrCargar As String = String.Empty
    Protected usrVpdf As String = String.Empty
    Protected usrVxml As String = String.Empty
    Protected usrDpdf As String = String.Empty
    Protected usrDxml As String = String.Empty
    Protected usrAceptar As String = String.Empty
    Protected usrAdmin As String = String.Empty
    Protected usrAddenda As String = String.Empty
    Protected usrAceptarComercial As String = String.Empty
    Protected usrPagar As String = String.Empty
    Protected usrCargaPago As String = String.Empty
    Protected usrCargaNC As String = String.Empty

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ''Obteniendo Version
        Dim vs As New Version
        version = vs.version
        copyright = vs.Copyright

        ''Creando Objeto
        Dim obj_Inicio As New Start

        ''Comprobando Session Usuario 
        If obj_Inicio.Session("usuario") IsNot Nothing Then

            ' Equals is Object.Equals, so only a stored String that is empty takes this branch.
            If obj_Inicio.Session("usuario").Equals(String.Empty) Then
                Server.Transfer("AccessDenied.aspx?usuario=Sin Usuario&pagina=MainPage.aspx", True)
            Else

                ''Asignando variables con informacion de Sesion
                usrRfc = obj_Inicio.Session("usrRfc2").ToString.Trim
                usuario = obj_Inicio.Session("usuario").ToString.Trim
                nombre = obj_Inicio.Session("nombre").ToString.Trim
                usrBuscar = obj_Inicio.Session("usrBuscar").ToString.Trim.ToLower
                ' The view-PDF and view-XML flags mirror the search permission, and the download
                ' flags below mirror usrDescargar, so one session key drives two fields.
                usrVpdf = obj_Inicio.Session("usrBuscar").ToString.Trim.ToLower
                usrVxml = obj_Inicio.Session("usrBuscar").ToString.Trim.ToLower
                usrCargar = obj_Inicio.Session("usrCargar").ToString.Trim.ToLower
                usrDpdf = obj_Inicio.Session("usrDescargar").ToString.Trim.ToLower
                usrDxml = obj_Inicio.Session("usrDescargar").ToString.Trim.ToLower
                usrAdmin = obj_Inicio.Session("usrAdmin").ToString.Trim.ToLower
                ' Addenda and accept options are fixed off regardless of session contents.
                usrAddenda = "false"
                usrAceptar = "false"
                usrCargaNC = obj_Inicio.Session("usrCargaNC").ToString.Trim.ToLower

                ' These two are assigned from Object without ToString, so an absent key leaves
                ' Nothing instead of throwing, and the value keeps its stored case and spacing.
                usrAceptarComercial = (obj_Inicio.Session("usrAceptarComercial"))
                usrPagar = (obj_Inicio.Session("usrPagar"))

                usrCargaPago = obj_Inicio.Session("usrCargaPago").ToString.Trim.ToLower

            End If
        Else
            ''Sesion Caducada
            Response.Redirect("Start.aspx", True)
        End If
    End Sub

End Class
