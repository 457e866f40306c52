''' <summary>
''' Puente entre empresas (seguimiento de documentos entre empresas). Un documento emitido
''' en la empresa origen genera, al aplicarse, el SIGUIENTE documento en la empresa destino,
''' directo o en la bandeja por recibir del destino para que alli se confirme.
''' Los clientes y proveedores pertenecen a cada empresa.
''' Los campos corresponden a la tabla sis_enlaces_empresa.
''' </summary>
Public Class EnlaceEmpresaDTO

    Public Property Id As Integer

    Public Property Nombre As String

    ''' <summary>Empresa que EMITE el documento origen.</summary>
    Public Property EmpresaOrigenId As Integer

    ''' <summary>Tipo de documento de venta origen que dispara el enlace (el que se aplica).</summary>
    Public Property TipoDocumentoOrigenId As Integer

    ''' <summary>Cliente de la empresa origen al que se aplica el documento. Nothing = CUALQUIERA.
    ''' El cliente pertenece a la empresa origen.</summary>
    Public Property ContraparteOrigenId As Integer?

    ''' <summary>Empresa del grupo que RECIBE el documento destino.</summary>
    Public Property EmpresaDestinoId As Integer

    ''' <summary>Tipo de documento destino que se generara.</summary>
    Public Property TipoDocumentoDestinoId As Integer

    ''' <summary>Proveedor (o cliente, segun el tipo destino) de la empresa destino al que va el
    ''' documento generado.</summary>
    Public Property ContraparteDestinoId As Integer

    ''' <summary>Como se genera: BORRADOR (default), APLICADO (se genera al aplicarse el origen)
    ''' o AVISO.</summary>
    Public Property Modo As String = "BORRADOR"

    ''' <summary>Almacen sugerido por la regla. Nothing = el primer almacen activo de una sucursal
    ''' activa de la empresa destino.</summary>
    Public Property AlmacenDestinoId As Integer?

    Public Property Observaciones As String

    ''' <summary>Esquema (instalacion) donde vive la empresa DESTINO del puente. Vacio = la
    ''' instalacion actual.</summary>
    Public Property EsquemaDestino As String = ""

    ''' <summary>True cuando el documento destino queda en la bandeja por recibir de la empresa
    ''' destino para que alli se confirme.</summary>
    Public Property DestinoPorConfirmar As Boolean

    Public Property Activo As Boolean = True

    ' Campos de lectura (los llena la consulta, no se guardan)
    Public Property EmpresaOrigenNombre As String
    Public Property TipoOrigenNombre As String
    Public Property ContraparteOrigenNombre As String   ' "(cualquiera)" si no hay cliente
    Public Property EmpresaDestinoNombre As String
    Public Property TipoDestinoNombre As String
    Public Property ContraparteDestinoNombre As String
End Class

''' <summary>Un pendiente registrado cuando un documento se aplico y una regla activa lo enlaza.</summary>
Public Class EnlacePendienteDTO
    Public Property Id As Long
    Public Property EnlaceId As Integer
    Public Property EnlaceNombre As String
    Public Property DocumentoOrigenId As Long
    Public Property DocumentoOrigenFolio As String
    Public Property DocumentoOrigenTipo As String   ' nombre del tipo de documento origen
    Public Property EmpresaOrigenNombre As String
    Public Property EmpresaDestinoNombre As String
    Public Property TipoDestinoNombre As String
    Public Property DocumentoDestinoId As Long?
    Public Property DocumentoDestinoFolio As String

    ''' <summary>PENDIENTE | GENERADO | DESCARTADO | ERROR</summary>
    Public Property Estado As String
    Public Property Mensaje As String
    Public Property RenglonesSinResolver As Integer
    Public Property Fecha As Date
    Public Property ProcesadoEn As Date?
    Public Property EsquemaDestino As String = ""
End Class

''' <summary>Resultado de intentar generar el documento destino de un pendiente.</summary>
Public Class GenerarEnlaceResultadoDTO
    Public Property Exito As Boolean
    Public Property Mensaje As String
    Public Property DocumentoDestinoId As Long?
End Class

''' <summary>Catalogo simple para llenar combos de empresas y contrapartes.</summary>
Public Class OpcionEnlaceDTO
    Public Property Id As Integer
    Public Property Texto As String
    Public Property Genero As String
    ''' <summary>Esquema de la instalacion a la que pertenece la opcion. Vacio = instalacion
    ''' actual. El front lo manda tal cual en los WebMethods de catalogos (contrapartes,
    ''' almacenes) para que se consulten en ese esquema.</summary>
    Public Property Esquema As String = ""
End Class
