''' <summary>
''' Un sitio tal como lo muestra el Centro de replicación: su contacto, lo pendiente y su última verificación.
''' </summary>
Public Class SitioTableroDTO
    Public Property Codigo As String = ""
    Public Property Nombre As String = ""
    Public Property Activo As Boolean = True
    Public Property BloqueId As Integer
    ''' <summary>
    ''' Names are comma-separated and sorted. Only the central query fills this, along with
    ''' Direccion and the push and quarantine counts; a satellite's own row leaves them empty or
    ''' zero.
    ''' </summary>
    Public Property Sucursales As String = ""
    Public Property IntervaloSegundos As Integer
    Public Property UltimaConexion As DateTime?
    Public Property UltimaSubida As DateTime?
    Public Property UltimaBajada As DateTime?
    Public Property UltimoError As String = ""
    Public Property Direccion As String = ""
    ''' <summary>
    ''' EstadoDe fills this, and Contar matches these exact strings, so renaming a state in one
    ''' place only silently drops it from the counts.
    ''' </summary>
    Public Property Estado As String = ""          ' EN LINEA / ATRASADO / SIN CONTACTO / INACTIVO
    Public Property PushPendientes As Integer      ' push en cola hacia este sitio y sin entregar
    Public Property PushError As Integer           ' push hacia este sitio que quedaron en error
    Public Property Cuarentena As Integer          ' registros recibidos y no aplicados, sin resolver
    Public Property VerificadoEn As DateTime?      ' última vez que corrió la validación
    Public Property Verificacion As String = ""    ' qué verificó
    Public Property VerificacionOk As Boolean?     ' resultado: True pasa / False falla / Nothing sin datos
End Class

''' <summary>
''' Vista que el Centro de replicación renderiza.
''' </summary>
Public Class TableroReplicaDTO
    Public Property Papel As String = ""           ' CENTRAL / SATELITE / APAGADO
    Public Property Motivo As String = ""          ' por qué no hay sync activo, para guiar
    Public Property LocalCodigo As String = ""
    Public Property LocalNombre As String = ""
    Public Property IntervaloSegundos As Integer
    Public Property Sitios As List(Of SitioTableroDTO) = New List(Of SitioTableroDTO)
    ''' <summary>
    ''' These four totals come from Contar over Sitios.
    ''' </summary>
    Public Property EnLinea As Integer
    Public Property Atrasados As Integer
    Public Property SinContacto As Integer
    Public Property Inactivos As Integer
    ''' <summary>
    ''' Set only for the SATELITE role; it stays Nothing for CENTRAL and APAGADO.
    ''' </summary>
    Public Property Estado As EstadoSyncDTO
End Class

''' <summary>
''' Una corrida de sincronización de una operación concreta con un sitio concreto, leída de bitácora.
''' </summary>
Public Class BitacoraSyncDTO
    Public Property Id As Long
    Public Property Fecha As DateTime
    Public Property SitioCodigo As String = ""
    Public Property Operacion As String = ""
    Public Property Estado As String = ""
    Public Property Registros As Integer
    Public Property Detalle As String = ""
End Class
