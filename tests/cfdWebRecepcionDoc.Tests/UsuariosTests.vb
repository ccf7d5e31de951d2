Imports System.IO
Imports Xunit

' Usuarios, receptores, archivos del SAT y soporte: las acciones de remote.aspx por HTTP.
<Collection("Sitio007")>
Public Class UsuariosTests
    ''' <summary>
    ''' insUsuario, updUsuario, updPermisos, updPassword and updPassMenu all answer this same text
    ''' on success.
    ''' </summary>
    Const Actualizado As String = "{ success:true, msg:'Usuario actualizado correctamente'}"

    <Fact>
    Public Sub Login_con_contrasena_buena_y_mala_y_logout()
        Dim s As New Sitio, u = "u" & Sitio.Unico()
        ' Error.aspx renders for an anonymous session. After login it is fetched again to check
        ' the version label.
        Assert.Contains("<h1>Error</h1>", Sitio.Texto(s.Pagina("Error.aspx")))
        ' Alta also sends admin=true and the password "clave". An empty receptor RFC is accepted.
        Assert.Equal(Actualizado, s.Alta(u, "EPR010203AB4", ""))

        Assert.Equal("{ success:false, msg:'Usuario y/o contraseña incorrectos'}", s.Entrar(u, "otra"))
        ' A wrong password and an unknown user must get the identical message.
        Assert.Equal("{ success:false, msg:'Usuario y/o contraseña incorrectos'}", s.Entrar("nadie" & u))
        Assert.Equal("{ success:true, msg:'Correcto'}", s.Entrar(u))
        ' The name shown is "Nombre " plus the user, as Alta stores it.
        Assert.Contains($"Usuario {u} (Nombre {u})", Sitio.Texto(s.Pagina("MainPage.aspx")))
        Assert.Contains("Version v4.20.01.09", Sitio.Texto(s.Pagina("Error.aspx")))

        Assert.Equal("{ success:true, msg:'Correcto'}", s.Remote("logout"))
        ' Logout keeps the cookie but drops the user, so MainPage shows the anonymous denial
        ' rather than redirecting.
        Assert.Contains("Usuario Sin Usuario no tiene acceso a MainPage.aspx.", Sitio.Texto(s.Pagina("MainPage.aspx")))
    End Sub

    <Fact>
    Public Sub Usuarios_alta_con_listas_negras_consulta_cambio_y_baja()
        Dim s As New Sitio, n = Sitio.Unico(), u = "u" & n
        ' Both blacklist lines go into the stubs registry before the sign-ups. "Definitivo" must
        ' block a sign-up, while "Presunto" is only recorded.
        Sitio.ListaNegra("DEF" & n & "A1", "Definitivo")
        Sitio.ListaNegra("PRE" & n & "A1", "Presunto")

        Dim r = s.Alta("x" & n, "DEF" & n & "A1", "")
        Assert.StartsWith("{ success:false, msg:'El usuario no se puede dar de alta", r)
        ' The rejection names the offending RFC and its blacklist status.
        Assert.Contains($"El siguiente RFC DEF{n}A1 se encuentra con estatus de Definitivo", r)
        Assert.Equal(Actualizado, s.Alta(u, "PRE" & n & "A1", "REC" & n & "B2"))
        ' The repeated name is refused even with empty RFC lists, so this refusal does not depend
        ' on the blacklist.
        Assert.Contains($"El usuario {u} ya existe", s.Alta(u, "", ""))

        Dim lista = s.Remote("loadUsuarios")
        ' The closing braces end the row object, so EstatusLN must be the last field of the row,
        ' carrying the status of the emisor RFC.
        Assert.Contains($"""usrUsuario"":""{u}"",""usrNombre"":""Nombre {u}"",""usrCorreo"":""{u}@localhost"",""usrCc"":"""",""usrCco"":"""",""usrRfc"":""PRE{n}A1"",""usrRfc2"":""REC{n}B2"",""EstatusLN"":""Presunto""}}", lista)
        ' The refused "x" user must not have been stored.
        Assert.DoesNotContain($"""x{n}""", lista)

        ' updUsuario and delUsuario need the numeric id, which IdUsuario reads from the usrId that
        ' precedes the user's name in loadUsuarios.
        Dim id = s.IdUsuario(u)
        ' rfcE may carry a comma-separated list, and it is stored as sent.
        Assert.Equal(Actualizado, s.Remote("updUsuario", "id", id, "usuario", u, "nombre", "Otro", "correo", "o@localhost", "cc", "c@localhost", "cco", "", "rfcE", "E1,E2", "rfcR", "R1"))
        ' The doubled braces are literal braces in the interpolated string, and the values come
        ' back single-quoted.
        Assert.Equal($"{{ success:true, msg:'Correcto', usrUsuario:'{u}', usrNombre:'Otro', usrCorreo:'o@localhost', usrCc:'c@localhost', usrCco:'', usrRfc:'E1,E2', usrRfc2:'R1' }}",
                     s.Remote("getUsuario", "usuario", u))

        Assert.Equal("{ success:true, msg:'Usuario eliminado correctamente'}", s.Remote("delUsuario", "id", id))
        Assert.Equal("{ success:false, msg:'No se encontraron datos'}", s.Remote("getUsuario", "usuario", u))
    End Sub

    <Fact>
    Public Sub Permisos_y_filtros_de_rfc_del_usuario()
        Dim s As New Sitio, n = Sitio.Unico(), u = "u" & n
        s.Alta(u, $"E1{n},E2{n}", $"R1{n}")
        Dim id = s.IdUsuario(u)

        Assert.Equal("{ success:true, msg:'Correcto', usrBuscar:true, usrCargar:true, usrVpdf:true, usrVxml:true, usrDpdf:true, usrDxml:true, usrAdmin:true, usrBuscarT:false }",
                     s.Remote("getPermisos", "usuario", u))
        ' updPermisos takes usrrb for the usrBuscarT flag. The other flags are flipped in an
        ' alternating pattern so that each one is shown to be stored on its own.
        Assert.Equal(Actualizado, s.Remote("updPermisos", "id", id, "buscar", "false", "cargar", "true", "vPdf", "false", "vXml", "true", "dPdf", "false", "dXml", "true", "admin", "false", "usrrb", "true"))
        Assert.Equal("{ success:true, msg:'Correcto', usrBuscar:false, usrCargar:true, usrVpdf:false, usrVxml:true, usrDpdf:false, usrDxml:true, usrAdmin:false, usrBuscarT:true }",
                     s.Remote("getPermisos", "usuario", u))
        ' An unknown user gets the same "no data" answer as getUsuario.
        Assert.Equal("{ success:false, msg:'No se encontraron datos'}", s.Remote("getPermisos", "usuario", "nadie" & u))

        ' Without an id the RFC lists come back empty with a count of "0".
        Assert.Equal("{""totalCount"":""0"",""data"":[]}", s.Remote("loadRfcE1"))
        ' With the id, the stored comma list is split into one row per RFC. The count stays "1"
        ' while data holds two entries.
        Assert.Equal($"{{""totalCount"":""1"",""data"":[{{""usrRfc"":""E1{n}""}},{{""usrRfc"":""E2{n}""}}]}}", s.Remote("loadRfcE2", "id", id))
        Assert.Equal("{""totalCount"":""0"",""data"":[]}", s.Remote("loadRfcR1"))
        Assert.Equal($"{{""totalCount"":""1"",""data"":[{{""usrRfc"":""R1{n}""}}]}}", s.Remote("loadRfcR2", "id", id))
    End Sub

    <Fact>
    Public Sub Cambio_de_contrasena_por_el_administrador_y_desde_el_menu_con_correo()
        Dim s As New Sitio, u = "u" & Sitio.Unico()
        s.Alta(u, "EPR010203AB4", "")
        ' The login matters here: updPassMenu later acts on the session user, and the new-password
        ' login checks follow it.
        s.Entrar(u)
        Dim id = s.IdUsuario(u)

        ' The notice goes to the correo passed in this request, which is why a separate address is
        ' used.
        Assert.Equal(Actualizado, s.Remote("updPassword", "id", id, "usuario", u, "nombre", "Nombre " & u, "correo", "admin." & u & "@localhost", "cc", "", "cco", "", "pass", "nueva1"))
        Dim correo = Sitio.Correo("admin." & u & "@localhost")
        Assert.Contains("Subject: CFD Manager Recepcion Cambio Password", correo)
        Assert.Contains("<b>Nuevo Password</b></td><td>nueva1</td>", correo)
        ' After the change the old password "clave" no longer works.
        Assert.StartsWith("{ success:false", s.Entrar(u))
        Assert.Equal("{ success:true, msg:'Correcto'}", s.Entrar(u, "nueva1"))

        ' No id or user is sent, so the action applies to the user logged in with nueva1. Its mail
        ' is expected at the user's original address, not at the one passed to updPassword.
        Assert.Equal(Actualizado, s.Remote("updPassMenu", "pass", "nueva2"))
        Assert.Contains("<b>Password</b></td><td>nueva2</td>", Sitio.Correo(u & "@localhost"))
        Assert.Equal("{ success:true, msg:'Correcto'}", s.Entrar(u, "nueva2"))
    End Sub

    <Fact>
    Public Sub Receptores_alta_cambio_y_baja()
        Dim s As New Sitio, rfc = "R" & Sitio.Unico() & "XY1"
        Assert.Equal("{ success:true, msg:'Receptor registrado correctamente'}", s.Receptor(rfc))
        ' loadReceptores blanks both mail passwords, and the mailA flag comes back as the text
        ' "False".
        Assert.Contains($"{{""recRfc"":""{rfc}"",""recNombre"":""Receptor {rfc}"",""recLicencia"":""LIC-{rfc}"",""recSmtpDir"":""127.0.0.1"",""recSmtpPort"":""2525"",""recMailFrom"":""recepcion@localhost"",""recMailPass"":"""",""recMailSsl"":""False"",""recMailUserName"":"""",""recMailUserPass"":"""",""recMailDominio"":""""}}",
                        s.Remote("loadReceptores"))

        ' The update replaces every field, and mailA=true shows up as "True".
        Assert.Equal("{ success:true, msg:'Receptor actualizado correctamente'}", s.Remote("updReceptor", "rfc", rfc, "razonS", "Otra", "licencia", "LIC-2", "smtpD", "smtp.local", "smtpP", "587",
                     "mail", "otra@localhost", "mailP", "p2", "mailA", "true", "mailUser", "usr", "mailPass", "up", "mailDominio", "dom"))
        Assert.Contains($"{{""recRfc"":""{rfc}"",""recNombre"":""Otra"",""recLicencia"":""LIC-2"",""recSmtpDir"":""smtp.local"",""recSmtpPort"":""587"",""recMailFrom"":""otra@localhost"",""recMailPass"":"""",""recMailSsl"":""True"",""recMailUserName"":""usr"",""recMailUserPass"":"""",""recMailDominio"":""dom""}}",
                        s.Remote("loadReceptores"))
        ' Las contrasenas de correo se guardan, pero no se envian al navegador.
        Assert.Equal(New Object() {"p2", "up"}, Sitio.Sql("CfdRecepcionDoc", "SELECT recMailPass, recMailUserPass FROM recepcion_receptor WHERE recRfc = @p0", rfc).Rows(0).ItemArray)

        ' Deletion answers with the same "actualizado" text as an update, so the list is checked
        ' to confirm the removal.
        Assert.Equal("{ success:true, msg:'Receptor actualizado correctamente'}", s.Remote("delReceptor", "rfc", rfc))
        Assert.DoesNotContain(rfc, s.Remote("loadReceptores"))
    End Sub

    <Fact>
    Public Sub Archivos_del_SAT_de_certificados_y_folios()
        Dim s As New Sitio, n = Sitio.Unico(), rfc = "CSD" & n & "A1"
        Dim csd = Path.GetTempFileName(), folios = Path.GetTempFileName()
        ' The header line is followed by two certificates for one RFC, one with status A and one
        ' with status R.
        File.WriteAllText(csd, $"no_serie|fec_inicial_cert|fec_final_cert|RFC|edo_certificado{vbCrLf}30001{n}01|2017-01-01 00:00:00|2027-01-01 00:00:00|{rfc}|A{vbCrLf}30001{n}02|2017-01-01 00:00:00|2027-01-01 00:00:00|{rfc}|R{vbCrLf}")
        File.WriteAllText(folios, $"RFC|NoAprobacion|AnoAprobacion|Serie|FolioInicial|FolioFinal{vbCrLf}{rfc}|12345|2010|A|1|500{vbCrLf}{rfc}|12346|2011||1|50{vbCrLf}")

        Assert.Equal("{ success:true, msg:'Registro guardado correctamente'}", s.Remote("uploadFtpC", "file", csd))
        Dim cer = Sitio.Sql("CfdRecepcionDoc", "EXEC sp_dllValidacion @opcion = 'getCertificados', @rfc = @p0, @noSerie = @p1", rfc, $"30001{n}01")
        Assert.Equal(New DateTime(2027, 1, 1), cer.Rows(0)("fec_final_cert"))
        ' Only the certificate with status A can be found afterwards. The R row returns no rows.
        Assert.Equal(0, Sitio.Sql("CfdRecepcionDoc", "EXEC sp_dllValidacion @opcion = 'getCertificados', @rfc = @p0, @noSerie = @p1", rfc, $"30001{n}02").Rows.Count)

        Assert.Equal("{ success:true, msg:'Registro guardado correctamente'}", s.Remote("uploadFtpF", "file", folios))
        ' The empty filter keeps every row, and sorting by approval number puts 12345, the
        ' series-A row, first.
        Dim fol = Sitio.Sql("CfdRecepcionDoc", "EXEC sp_dllValidacion @opcion = 'getFolios', @rfc = @p0", rfc).Select("", "[103noAprobacion]")
        Assert.Equal(2, fol.Length)
        Assert.Equal({"A", "2010", "1", "500"}, {fol(0)("103serie").ToString, fol(0)("103anoAprobacion").ToString, fol(0)("103folioInicial").ToString, fol(0)("103folioFinal").ToString})
        ' An empty Serie field is stored as NULL, not as an empty string.
        Assert.Equal(DBNull.Value, fol(1)("103serie"))

        ' "file" carries a path rather than uploaded bytes. With ".no" appended the path names no
        ' file, and the action answers success:false.
        Assert.StartsWith("{ success:false", s.Remote("uploadFtpF", "file", folios & ".no"))
        File.Delete(csd)
        File.Delete(folios)
    End Sub

    <Fact>
    Public Sub Ticket_de_soporte()
        Dim s As New Sitio, asunto = "Ayuda " & Sitio.Unico()
        ' On success the stubbed service leaves one JSON file per ticket in Sitio.Registros. The
        ' test finds its own ticket by the subject.
        Assert.Equal("{ success:true, msg:'Correcto'}", s.Remote("generaTicketZoho", "txtSubjectZoho", asunto, "txtDescripciponTicketZoho", "No abre", "cmbPrioridad", "High",
                                                             "txtCorreoZoho", "a@localhost", "txtTelefonoZoho", "555"))
        Assert.Contains(Directory.GetFiles(Sitio.Registros, "zoho-ticket-*.json"), Function(f) File.ReadAllText(f).Contains(asunto))
        ' An empty subject and an empty phone produce the error prefix instead of a ticket.
        Assert.StartsWith("{ success:false, msg:'Error al envíar el ticket.", s.Remote("generaTicketZoho", "txtSubjectZoho", "", "txtDescripciponTicketZoho", "x", "cmbPrioridad", "Low",
                                                                                      "txtCorreoZoho", "a@localhost", "txtTelefonoZoho", ""))
    End Sub
End Class
