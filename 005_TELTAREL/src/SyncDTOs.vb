''' <summary>
''' Fila publica del Panel de Sincronizacion: una <c>red_sitio</c> con su
''' descriptor <c>catalogo_sitio_sync</c> y cuantos surcos de sucursal
''' declara.
''' </summary>
Public Class SitioSyncDTO
    Public Property Id As Integer
    ''' <summary>
    ''' The string defaults are "" so a fresh object serializes these fields as empty strings
    ''' rather than null.
    ''' </summary>
    Public Property Codigo As String = ""
    Public Property Nombre As String = ""
    Public Property EsCentral As Boolean
    Public Property EsLocal As Boolean
    Public Property BloqueId As Integer
    Public Property UrlCentral As String = ""
    ''' <summary>
    ''' This is nullable, unlike IdentidadSitioDTO.EmpresaId, so Nothing can mean "no single
    ''' company" next to TodasLasEmpresas.
    ''' </summary>
    Public Property EmpresaId As Integer?
    Public Property TodasLasEmpresas As Boolean
    Public Property TodasLasSucursalesDeLaEmpresa As Boolean
    Public Property Lineas As String = ""
    Public Property Ambitos As String = ""
    ''' <summary>
    ''' When the value is not set, the default is 120 seconds, that is, two minutes between
    ''' syncs.
    ''' </summary>
    Public Property IntervaloSegundos As Integer = 120
    Public Property UltimaConexion As DateTime?
    Public Property UltimaBajada As DateTime?
    Public Property UltimaSubida As DateTime?
    Public Property UltimoError As String = ""
    ''' <summary>
    ''' New descriptors start as active unless set otherwise.
    ''' </summary>
    Public Property Activo As Boolean = True
    Public Property VerificadoEn As DateTime?
    Public Property Verificacion As String = ""
    ''' <summary>
    ''' Nothing keeps "never verified" apart from a failed verification (False).
    ''' </summary>
    Public Property VerificacionOk As Boolean?
    ''' <summary>Surcos DECLARADOS de sucursal del sitio.</summary>
    Public Property Sucursales As Integer
End Class

''' <summary>
''' Un evento persistido en la cola <c>sync_pendiente</c> (push inmediato),
''' listado para la lista "Pendientes" del Panel de sincronizacion.
''' </summary>
Public Class PushPendienteDTO
    ''' <summary>
    ''' This is Long, unlike the Integer site ids, because queue ids can outgrow Integer range.
    ''' </summary>
    Public Property Id As Long
    Public Property DestinoSitioId As Integer
    Public Property Tipo As String = ""
    Public Property UidDoc As String = ""
    Public Property Payload As String = ""
    Public Property Estado As String = ""
    Public Property Intentos As Integer
    Public Property CreadoEn As DateTime
End Class

' ---------------------------------------------------------------------------
' DTOs del protocolo de sincronizacion de bases de datos entre sitios.
' Formato uniforme para todas las tablas: cada tabla viaja como encabezado
' + filas. Serializables a JSON.
' ---------------------------------------------------------------------------

''' <summary>
''' Los datos de una tabla a sincronizar, en texto neutro. <c>Columnas</c> y
''' <c>Tipos</c> van en paralelo; en cada fila, <c>Nothing</c> representa NULL.
''' </summary>
Public Class TablaSyncDTO
    Public Property Tabla                    As String = ""
    ''' <summary>
    ''' Columnas and Tipos must stay the same length and in the same order. Reordering one
    ''' without the other makes rows be read with the wrong type.
    ''' </summary>
    Public Property Columnas                 As New List(Of String)
    Public Property Tipos                    As New List(Of String)
    ''' <summary>
    ''' Each row array is read by index against Columnas, so every row must have the same length
    ''' as Columnas. All values travel as text, and Tipos tells how to read each one back. A
    ''' Nothing element is written as JSON null and means SQL NULL, not an empty string.
    ''' </summary>
    Public Property Filas                    As New List(Of String())

    ''' <summary>
    ''' Maximo id incluido en este lote (0 si no traia filas con id).
    ''' </summary>
    Public Property UltimoId                 As Long
    ''' <summary>
    ''' Mayor <c>version_sync</c> del lote.
    ''' </summary>
    Public Property UltimaVersion            As Long
    Public Property Truncada                 As Boolean
End Class

''' <summary>Paquete que viaja entre sitios: varias tablas en un solo JSON.</summary>
Public Class PaqueteSyncDTO
    Public Property SitioCodigo              As String = ""
    ''' <summary>
    ''' The default is the local time when the object is built. On deserialization the JSON
    ''' value overwrites it. If the JSON has no value, the receiver's construction time is kept
    ''' instead of the sender's.
    ''' </summary>
    Public Property Generado                 As DateTime = DateTime.Now
    Public Property Tablas                   As New List(Of TablaSyncDTO)
    ''' <summary>
    ''' SnapshotXmin below is skipped by System.Text.Json, so it is never sent. The receiving
    ''' side always sees 0 there.
    ''' </summary>
    Public Property TotalFilas               As Integer
    ''' <summary>
    ''' Snapshot <c>xmin</c> del lote. Se declara Ignorada en el JSON.
    ''' </summary>
    <System.Text.Json.Serialization.JsonIgnore>
    Public Property SnapshotXmin             As Long
End Class

''' <summary>Resultado de aplicar un paquete.</summary>
Public Class ResultadoSyncDTO
    Public Property Aplicados                As Integer
    Public Property Omitidos                 As Integer
    ''' <summary>
    ''' These start as empty collections, so the applying code can add to them without a null
    ''' check.
    ''' </summary>
    Public Property Errores                  As New List(Of String)
    Public Property Mensaje                  As String = ""
    ''' <summary>
    ''' Marcas de <c>version_sync</c> por clave.
    ''' </summary>
    Public Property Marcas                   As New Dictionary(Of String, Long)
    ''' <summary>
    ''' Documentos cuya cabecera quedo aplicada de este lote.
    ''' </summary>
    Public Property DocumentosAplicados      As New List(Of Long)
    ''' <summary>
    ''' Filas efectivamente aplicadas por tabla (por la clave de la fila).
    ''' </summary>
    Public Property FilasAplicadas           As New Dictionary(Of String, List(Of Long))
End Class

''' <summary>
''' Estado de sincronizacion del sitio para el Panel de sincronizacion.
''' Campos planos y serializables a JSON.
''' </summary>
Public Class EstadoSyncDTO
    Public Property Activa                   As Boolean
    Public Property Motivo                   As String = ""
    Public Property SitioCodigo              As String = ""
    Public Property SitioNombre              As String = ""
    Public Property BloqueId                 As Integer
    Public Property EsCentral                As Boolean
    Public Property UrlCentral               As String = ""
    Public Property UltimaConexion           As DateTime?
    Public Property UltimaSubida             As DateTime?
    Public Property UltimaBajada             As DateTime?
    Public Property UltimoError              As String = ""
    ''' <summary>
    ''' <c>catalogo_sitio_sync.verificado_en</c>. <c>Nothing</c> si aun nunca
    ''' fue verificado.
    ''' </summary>
    Public Property VerificadoEn             As DateTime?
    Public Property Verificacion             As String = ""
    ''' <summary>
    ''' Nothing keeps "never verified" apart from False, matching VerificadoEn being Nothing.
    ''' </summary>
    Public Property VerificacionOk           As Boolean?
    Public Property PendientesDeSubir        As Integer
    Public Property Detalle                  As New List(Of PendienteSyncDTO)
End Class

''' <summary>
''' Pendientes de sincronizar de una tabla.
''' </summary>
Public Class PendienteSyncDTO
    Public Property Tabla                    As String = ""
    Public Property Pendientes               As Integer
    ''' <summary>
    ''' Última version ENVIADA al central. 0 = nunca enviada.
    ''' </summary>
    Public Property UltimoIdEnviado          As Long
    ''' <summary>
    ''' Última version generada LOCALMENTE.
    ''' </summary>
    Public Property UltimoIdLocal            As Long
End Class

''' <summary>
''' Identidad de sitio para el Panel de sincronizacion.
''' <c>Declarada</c> significa empresa + al menos una sucursal del sitio
''' guardadas. <c>Ambigua</c> significa que el sitio engloba varias empresas
''' o varias sucursales y el operador debe elegir.
''' </summary>
Public Class IdentidadSitioDTO
    ''' <summary>
    ''' Declarada and Ambigua are separate flags. An identity can be undeclared and also
    ''' ambiguous, in which case the operator must pick from Empresas and Sucursales.
    ''' </summary>
    Public Property Declarada                     As Boolean
    Public Property Ambigua                       As Boolean
    Public Property SitioCodigo                   As String = ""
    Public Property SitioNombre                   As String = ""
    Public Property EsCentral                     As Boolean
    ''' <summary>
    ''' This is a plain Integer, so a missing company can't be told apart by value alone. Check
    ''' Declarada before trusting it.
    ''' </summary>
    Public Property EmpresaId                     As Integer
    Public Property Empresa                       As String = ""
    ''' <summary>Sucursales declaradas para el sitio (vacia si no ha declarado).</summary>
    Public Property SucursalIds                   As New List(Of Integer)
    Public Property Sucursal                      As String = ""
    ''' <summary>Empresas elegibles.</summary>
    Public Property Empresas                      As New List(Of OpcionIdentidadDTO)
    ''' <summary>Sucursales elegibles.</summary>
    Public Property Sucursales                    As New List(Of OpcionIdentidadDTO)
End Class

''' <summary>Una empresa o sucursal que se puede elegir para el sitio.</summary>
Public Class OpcionIdentidadDTO
    Public Property Id As Integer
    Public Property Nombre As String = ""
    ''' <summary>La empresa de la sucursal (0 en una empresa).</summary>
    Public Property EmpresaId As Integer
End Class
