''' <summary>
''' Tipo de archivo Excel de vouchers que procesa ExcelProcessor.
''' </summary>
Public Enum TipoArchivo
    InformacionVouchers = 1
    EstatusVouchers
End Enum
