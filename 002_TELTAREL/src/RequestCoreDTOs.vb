''' <summary>DTO de request para POST /api/nomina/conceptos/asignar.</summary>
Friend Class AsignarConceptoRequestDTO
    Public Property EmpleadoId As Integer
    Public Property ConceptoId As Integer
    ''' <summary>
    ''' Nullable, so an unset override (Nothing) stays distinct from an override of zero.
    ''' </summary>
    Public Property ValorOverride As Decimal?
    Public Property FechaInicio As DateTime?
    Public Property FechaFin As DateTime?
    ''' <summary>
    ''' Defaults to True, so a new request marks the assignment active unless the caller sets False.
    ''' </summary>
    Public Property Activo As Boolean = True
End Class

''' <summary>DTO de request para POST /api/nomina/sbc.</summary>
Friend Class SbcRequestDTO
    Public Property EmpleadoId As Integer
    Public Property Sbc As Decimal
    ''' <summary>
    ''' Not nullable, so if it is never assigned it holds DateTime.MinValue instead of being absent.
    ''' </summary>
    Public Property VigenteDesde As DateTime
End Class

''' <summary>DTO de request para POST /api/nomina/emisor/sucursal.</summary>
Friend Class EmisorSucursalRequestDTO
    Public Property SucursalId As Integer
    Public Property ConfigId As Integer?
End Class

''' <summary>DTO de request para POST /api/asistencias/lectura/relojes.</summary>
Friend Class RelojLecturaRequestDTO
    ''' <summary>
    ''' Every new instance starts with an empty list, so callers can add readings without creating
    ''' it first.
    ''' </summary>
    Public Property Lecturas As New List(Of LecturaRelojDTO)
End Class

''' <summary>DTO de request para POST /api/asistencias/padron/relojes.</summary>
Friend Class PadronRelojRequestDTO
    Public Property RelojId As Integer
    ''' <summary>
    ''' Starts empty on a new instance, so employees can be added directly.
    ''' </summary>
    Public Property Empleados As New List(Of EmpleadoRelojDTO)
End Class

''' <summary>DTO de request para POST /api/asistencias/padron/relojes/homologar (vínculo manual).</summary>
Friend Class HomologarRequestDTO
    Public Property EmpleadoRelojId As Integer
    Public Property EmpleadoId As Integer
End Class

''' <summary>DTO de request para POST /api/asistencias/checadas/manual.</summary>
Friend Class ChecadaManualRequestDTO
    Public Property EmpleadoId As Integer
    Public Property FechaHora As DateTime
    Public Property TipoMarca As Integer
    Public Property Motivo As String
End Class

''' <summary>DTO de request para POST /api/asistencias/encargados-apertura.</summary>
Friend Class EncargadoAperturaRequestDTO
    Public Property SucursalId As Integer
    Public Property EmpleadoId As Integer
    ''' <summary>
    ''' Defaults to True, so a new request is active unless the caller sets False.
    ''' </summary>
    Public Property Activo As Boolean = True
End Class

''' <summary>DTO de request para POST /api/asistencias/dispositivos/vincular_adms.</summary>
Friend Class VincularAdmsRequestDTO
    Public Property DispositivoId As Integer
    ''' <summary>
    ''' Nullable, so Nothing stays distinct from every clock id, including 0.
    ''' </summary>
    Public Property RelojId As Integer?
End Class

''' <summary>DTO de response para endpoints que devuelven { Total: N }.</summary>
Friend Class ConteoResponseDTO
    Public Property Total As Integer
End Class

''' <summary>DTO de response de la homologación por número/nombre.</summary>
Friend Class HomologacionAutomaticaResponseDTO
    Public Property Analizados As Integer
    Public Property Vinculados As Integer
    Public Property Creados As Integer
    Public Property ChecadasDevueltas As Integer
    ''' <summary>
    ''' A new instance starts with an empty list rather than Nothing.
    ''' </summary>
    Public Property SinResolver As New List(Of EnrolamientoSinResolverDTO)
End Class

''' <summary>DTO de un enrolamiento sin resolver en homologación por número/nombre.</summary>
Friend Class EnrolamientoSinResolverDTO
    Public Property Numero As Integer
    Public Property Nombre As String
    Public Property Motivo As String
End Class

''' <summary>DTO de response para endpoints que devuelven { Fecha: ... }.</summary>
Friend Class FechaResponseDTO
    Public Property Fecha As DateTime
End Class

''' <summary>
''' DTO de response simple para endpoints que devuelven un solo id
''' (por ejemplo POST /api/contabilidad/consecutivo con el número de
''' póliza tomado).
''' </summary>
Friend Class IdLargoResponseDTO
    ''' <summary>
    ''' Long rather than Integer, so ids above Integer.MaxValue (2,147,483,647) still fit.
    ''' </summary>
    Public Property Id As Long
End Class

''' <summary>
''' DTO de request para POST /api/tesoreria/traspasos.
''' </summary>
Friend Class RegistrarTraspasoRequestDTO
    Public Property OrigenId As Integer
    Public Property DestinoId As Integer
    ''' <summary>
    ''' Decimal keeps money amounts exact in base ten; for example, 0.10 + 0.20 is exactly 0.30,
    ''' which Double cannot represent.
    ''' </summary>
    Public Property Importe As Decimal
    Public Property Concepto As String
    Public Property UsuarioId As Integer
    ''' <summary>
    ''' Nothing means no reference document id is set.
    ''' </summary>
    Public Property DocumentoReferenciaId As Long?
    Public Property Ficha As String
End Class

''' <summary>
''' DTO de request para POST /api/tesoreria/depositos-retiros.
''' </summary>
Friend Class RegistrarDepositoRetiroRequestDTO
    Public Property RepositorioId As Integer
    Public Property TipoMovimiento As String
    Public Property Importe As Decimal
    ''' <summary>
    ''' Nothing means no counterpart account id is set.
    ''' </summary>
    Public Property CuentaContableContraparteId As Integer?
    Public Property Concepto As String
    Public Property UsuarioId As Integer
    Public Property Ficha As String
End Class

''' <summary>
''' DTO de request para POST /api/tesoreria/movimientos/cancelar.
''' </summary>
Friend Class CancelarMovimientoTesoreriaRequestDTO
    Public Property MovimientoId As Long
    Public Property Motivo As String
    Public Property UsuarioId As Integer
    Public Property Ficha As String
End Class

''' <summary>
''' DTO de request para POST /api/gastos/registrar.
''' </summary>
Friend Class RegistrarGastoRequestDTO
    Public Property ConceptoGastoId As Integer
    Public Property RepositorioFinancieroId As Integer
    Public Property SucursalId As Integer
    Public Property UsuarioId As Integer
    Public Property Importe As Decimal
    Public Property Beneficiario As String
    Public Property Concepto As String
    Public Property ProyectoId As Integer?
    Public Property FichaProyecto As String
    Public Property Ampliacion As Boolean
End Class

''' <summary>
''' DTO de request para POST /api/gastos/cancelar.
''' </summary>
Friend Class CancelarGastoRequestDTO
    Public Property DocumentoId As Long
    Public Property UsuarioId As Integer
    Public Property Motivo As String
End Class

''' <summary>
''' DTO de request para POST /api/documentos/aplicar.
''' </summary>
Friend Class AplicacionDTO
    Public Property DocumentoId As Long
    Public Property Importe As Decimal
End Class

''' <summary>
''' DTO de request para POST /api/cuentas-por-cobrar/cargos.
''' </summary>
Friend Class RegistrarCargoRequestDTO
    Public Property EntidadId As Integer
    Public Property SucursalId As Integer
    Public Property UsuarioId As Integer
    Public Property Importe As Decimal
    Public Property Concepto As String
    ''' <summary>
    ''' Both dates are nullable, so an unset date stays Nothing instead of becoming
    ''' DateTime.MinValue.
    ''' </summary>
    Public Property Fecha As DateTime?
    Public Property FechaVencimiento As DateTime?
End Class
