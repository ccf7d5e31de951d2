Partial Public Class Start
    Inherits System.Web.UI.Page
    Protected Version As String = String.Empty
    Protected copyright As String = String.Empty
    Protected sitekey As String = String.Empty

    ''' <summary>
    ''' Each load resets every listed session key to an empty string, because Session.Add overwrites
    ''' a key that already exists. Opening this page therefore drops any signed-in user, and
    ''' Usuarios then treats the empty "usuario" as no user.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim objVer As New Version

        ' Values come from the Version object and are kept in protected fields for the page to
        ' use.
        Version = CStr(objVer.Version)
        copyright = CStr(objVer.Copyright)
        Session.Add("usrId", String.Empty)
        Session.Add("idLic", String.Empty)
        Session.Add("usuario", String.Empty)
        Session.Add("nombre", String.Empty)
        Session.Add("correo", String.Empty)
        Session.Add("cc", String.Empty)
        Session.Add("cco", String.Empty)
        Session.Add("estatus", String.Empty)
        Session.Add("usrBuscar", String.Empty)
        Session.Add("usrCargar", String.Empty)
        Session.Add("usrVpdf", String.Empty)
        Session.Add("usrVxml", String.Empty)
        Session.Add("usrDpdf", String.Empty)
        Session.Add("usrDxml", String.Empty)
        Session.Add("usrAdmin", String.Empty)
        Session.Add("usrRfc", String.Empty)
        Session.Add("usrRfc2", String.Empty)
        Session.Add("usrAddenda", String.Empty)
        Session.Add("usrDescargar", String.Empty)
        Session.Add("usrVer", String.Empty)
        Session.Add("usrAceptar", String.Empty)
        Session.Add("strCaptcha", String.Empty)
        Session.Add("strCantUsr", String.Empty)

        ' AppSettings returns Nothing for a missing key, so a config without "sitekeyCaptcha"
        ' makes ToString throw and the page fails to load.
        sitekey = System.Configuration.ConfigurationManager.AppSettings("sitekeyCaptcha").ToString().Trim()

        Session.add("usrAceptarComercial", String.empty)
        Session.add("usrPagar", String.empty)
    End Sub

End Class
