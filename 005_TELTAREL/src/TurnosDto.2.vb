' Los DTO del sistema de turnos del punto de venta: las filas y
' puestos de una sucursal, los botones fisicos, el turno en si y lo
' que alimenta las pantallas.

''' <summary>Una fila de turnos, en terminos de un restaurante o rosticeria:
''' "mostrador", "rapido", "drive-thru". El prefijo
''' (A, R, D) es como se le nombra a la fila y arma la ficha del cliente.</summary>
Public Class TurnoServicioDTO
    Public Property Id As Integer
    Public Property SucursalId As Integer
    Public Property Prefijo As String
    Public Property Nombre As String
    Public Property Tipo As String          ' NORMAL, RAPIDO o DRIVE
    ''' <summary>
    ''' A higher value is served first; the starting data gives Rapido 1 and the other two queues 0.
    ''' Equal values are served oldest first.
    ''' </summary>
    Public Property Prioridad As Integer
    Public Property Activo As Boolean = True
End Class

''' <summary>Un puesto de atencion: el lugar donde se trabaja y que
''' decide de que filas llama sus turnos. Tiene un usuario
''' asignado o no.</summary>
Public Class TurnoPuestoDTO
    Public Property Id As Integer
    Public Property SucursalId As Integer
    Public Property Nombre As String
    Public Property UsuarioId As Integer?   ' Nothing si nadie lo maneja
    ''' <summary>
    ''' Prefixes separated by commas, stored uppercase. Spaces are ignored when matching, and a
    ''' blank value is saved as NULL.
    ''' </summary>
    Public Property Servicios As String = ""  ' CSV de prefijos que toma; vacio = todas las filas
    Public Property Activo As Boolean = True
End Class

''' <summary>El boton fisico que pulsa la persona: saca un turno o
''' llama al siguiente. Maneja una sola fila y, si es de llamar, un solo
''' puesto.</summary>
Public Class TurnoBotonDTO
    Public Property Id As Integer
    Public Property SucursalId As Integer
    Public Property Codigo As String        ' como lo identifica el dispositivo
    Public Property Nombre As String
    Public Property Accion As String        ' SACAR o LLAMAR
    ''' <summary>
    ''' Required when Accion is SACAR.
    ''' </summary>
    Public Property ServicioId As Integer?  ' la fila de la que saca turno
    ''' <summary>
    ''' Required when Accion is LLAMAR.
    ''' </summary>
    Public Property PuestoId As Integer?    ' el puesto que llama
    Public Property Activo As Boolean = True
    Public Property UltimoUso As DateTime?
End Class

''' <summary>El turno: la ficha que saco el cliente y su camino con los
''' que lo van atendiendo. Se saca y espera, lo llama un puesto, se
''' atiende, se avisa listo y se entrega.</summary>
Public Class TurnoDTO
    Public Property Id As Long
    Public Property SucursalId As Integer
    Public Property ServicioId As Integer
    Public Property Tipo As String          ' normal, rapido o drive (de la fila, para colorear)
    ''' <summary>
    ''' Not among the columns in SqlTurno, so LeerTurno does not fill it.
    ''' </summary>
    Public Property Numero As Integer       ' el numero dentro de la fila, por dia
    Public Property Codigo As String        ' prefijo + numero: "R-003" (lo que se imprime en el ticket)
    ''' <summary>
    ''' One of ESPERA, LLAMADO, ATENDIENDO, LISTO, TERMINADO, AUSENTE or CANCELADO.
    ''' </summary>
    Public Property Estado As String
    Public Property PuestoId As Integer?    ' el puesto que lo llamo / lo atendio
    Public Property Puesto As String        ' el nombre del puesto (se llena al leerlo)
    Public Property Origen As String        ' CAJA, KIOSCO, BOTON, API...
    Public Property Nota As String          ' el nombre del cliente, para buscarlo y llamarlo
    Public Property Creado As DateTime
    Public Property Llamado As DateTime?    ' el ultimo llamado
    Public Property Inicio As DateTime?     ' cuando alguien lo atendio
    Public Property Fin As DateTime?        ' cuando se entrego, se descarto o se marco ausente
    ''' <summary>
    ''' Obtener fills this only while the ticket is waiting. On the screen list it is the position
    ''' in that list instead.
    ''' </summary>
    Public Property Delante As Integer?     ' cuantos van adelante
End Class

''' <summary>Todo lo que alimenta una pantalla de turnos, en una sola
''' respuesta para que el monitor no la martille: los turnos llamados, los
''' que estan en surtido, lo que le sigue y las metricas sencillas del dia.</summary>
Public Class TurnosPantallaDTO
    Public Property SucursalId As Integer
    ''' <summary>
    ''' When false, the lists and counts stay empty.
    ''' </summary>
    Public Property Activo As Boolean = True
    Public Property ImprimeTicket As Boolean = True
    Public Property EnAtencion As New List(Of TurnoDTO)  ' llamados o listos, esperando que el cliente se acerque
    Public Property EnSurtido As New List(Of TurnoDTO)  ' los que se estan atendiendo
    Public Property Siguientes As New List(Of TurnoDTO) ' los proximos en la cola
    Public Property EnEspera As Integer                 ' turnos en espera hoy
    Public Property Atendidos As Integer                ' cuantos ya completaron su turno hoy
End Class
