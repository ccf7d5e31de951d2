Imports Microsoft.VisualBasic

Imports System.Configuration
Imports System.IO
Imports System.Text

''' <summary>
''' Collects the parts of an error report in its properties, and logTxt appends them as one block to
''' a daily text file.
''' </summary>
Public Class LogError

#Region "variables Privadas"
    Private strErrorProceso As String = String.Empty
    Private strErrorModulo As String = String.Empty
    Private strErrorMetodo As String = String.Empty
    Private strErrorCodigo As String = String.Empty
    Private strErrorDesc As String = String.Empty
#End Region

#Region "variables Publicas"
    Public Property ErrorProceso() As String
        Get
            ErrorProceso = strErrorProceso
        End Get
        Set(ByVal value As String)
            strErrorProceso = value
        End Set
    End Property

    Public Property ErrorModulo() As String
        Get
            ErrorModulo = strErrorModulo
        End Get
        Set(ByVal value As String)
            strErrorModulo = value
        End Set
    End Property

    Public Property ErrorMetodo() As String
        Get
            ErrorMetodo = strErrorMetodo
        End Get
        Set(ByVal value As String)
            strErrorMetodo = value
        End Set
    End Property

    Public Property ErrorCodigo() As String
        Get
            ErrorCodigo = strErrorCodigo
        End Get
        Set(ByVal value As String)
            strErrorCodigo = value
        End Set
    End Property

    Public Property ErrorDesc() As String
        Get
            ErrorDesc = strErrorDesc
        End Get
        Set(ByVal value As String)
            strErrorDesc = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' tipo "1" writes to LogError_ plus the yyyyMMdd date with .txt, and "2" writes to correo_
    ''' with the same suffix, both under the PathLogs setting. The setting is joined to the name
    ''' directly, so it needs a trailing separator. Any other tipo leaves the path empty, so
    ''' creating the StreamWriter throws and the method returns False.
    ''' </summary>
    Public Function logTxt(Optional ByVal tipo As String = "1") As Boolean
        Dim strPathLog As String = String.Empty
        Dim fecha As String = String.Empty
        Dim hora As String = String.Empty

        strPathLog = String.Empty
        fecha = String.Empty
        hora = String.Empty
        Try
            fecha = DateTime.Now.ToString("yyyyMMdd")
            hora = DateTime.Now.ToString("HHmmss")
            If tipo = "1" Then
                strPathLog = ConfigurationManager.AppSettings("PathLogs") & "LogError_" & fecha & ".txt"
            End If
            If tipo = "2" Then
                strPathLog = ConfigurationManager.AppSettings("PathLogs") & "correo_" & fecha & ".txt"
            End If
            'creamos el objeto streamwriter, en la ruta que hemos definido
            Using s As New StreamWriter(strPathLog, True, System.Text.Encoding.[Default])
                ' The writer opens in append mode, so each call adds a block to that day's file.
                ' Encoding.Default is the system code page, and Using closes the file even when a
                ' write fails.
                s.WriteLine(vbLf & "--------------------------------------------------------------------")
                s.WriteLine(" Proceso:" & vbTab & strErrorProceso)
                s.WriteLine(" Modulo:" & vbTab & strErrorModulo)
                s.WriteLine(" Metodo:" & vbTab & strErrorMetodo)
                s.WriteLine(" Codigo Error:" & vbTab & strErrorCodigo)
                ' This timestamp comes from a separate DateTime.Now call, so it can differ
                ' slightly from the one that named the file.
                s.WriteLine(" Fecha: " & vbTab & DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss"))
                s.WriteLine(" Descripcion:" & vbTab & strErrorDesc)

            End Using
            Return True
        Catch ex As Exception
            ' The stored description is replaced by the exception message, so the original error
            ' text is lost and ErrorDesc now tells why logging failed.
            strErrorDesc = ex.Message
            Return False
        End Try

    End Function

End Class
