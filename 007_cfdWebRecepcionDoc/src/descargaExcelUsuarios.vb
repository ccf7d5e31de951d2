Imports System.Collections.Generic

''' <summary>
''' One dictionary shared by every request in the application domain.
''' </summary>
Module descargaExcelUsuarios
    'SE CREA EL DICCIONARIO PARA ALMACENAR EL NOMBRE DEL EXCEL DE UN USUARIO QUE EL JOB HARA DALE UN CHECK TODOS LOS DIAS.
    Public idExcelUsusarios As New Dictionary(Of String, String)
End Module
