''' <summary>Respuesta de una operacion de las paginas: si salio, su mensaje, el id tocado y los datos.</summary>
Public Class OperacionRespuestaDTO
    Public Property Exito As Boolean
    Public Property Mensaje As String = ""
    Public Property Id As Integer
    Public Property Data As Object
End Class

''' <summary>Certificados fiscales de una sucursal (CSD y FIEL) con sus contrasenas y vigencias.</summary>
Public Class CertificadosFiscalesDTO
    Public Property CsdCer As Byte()
    Public Property CsdKey As Byte()
    Public Property CsdPassword As String
    Public Property CsdVigenciaDesde As Date?
    Public Property CsdVigenciaHasta As Date?
    Public Property FielCer As Byte()
    Public Property FielKey As Byte()
    Public Property FielVigenciaDesde As Date?
    Public Property FielVigenciaHasta As Date?
    Public Property PasswordMailCer As String
End Class

''' <summary>Un documento por generar: tipo, sucursal, almacen, contraparte, notas y renglones.</summary>
Public Class DocumentoDTO
    Public Property TipoDocumentoId As Integer
    Public Property sucursalId As Integer
    Public Property almacenId As Integer
    Public Property ContraparteId As Integer
    Public Property Notas As String = ""
    Public Property Lineas As New List(Of DetalleDocumentoDTO)
End Class

Public Class DetalleDocumentoDTO
    Public Property articuloId As Integer
    Public Property cantidad As Decimal
    Public Property precio As Decimal
    Public Property unidadId As Integer
    Public Property claveSat As String = ""
    Public Property descripcion As String = ""
End Class
