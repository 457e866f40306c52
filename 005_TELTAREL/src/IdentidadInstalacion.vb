''' <summary>
''' Indica bajo qué rol opera esta instalación del producto.
'''
''' Dos roles posibles:
'''   - PRODUCCION : instalación de un cliente; la leyenda muestra el cliente, la serie
'''                  y la vigencia de su licencia.
'''   - DESARROLLO : prototipo / sandbox / demos. Se reconoce por una licencia de
'''                  <b>pase free</b> de desarrollo (todos los módulos vendibles, sin duración
'''                  y sin el flag de techo abierto); no lleva fecha de vencimiento.
''' </summary>
Public NotInheritable Class IdentidadInstalacion

    ''' <summary>
    ''' Módulos vendibles del sistema: la lista que el pase free de desarrollo debe traer
    ''' completa. Se sincroniza a mano contra las FEATURES_* de TELTAREL.Licencias.
    ''' </summary>
    Public Shared ReadOnly ModulosVendibles As String() = {
        "CHECADORES", "CXC", "CXP", "ENLACES", "FACT_ELECTRONICA", "INV_BASICO",
        "INV_FISICO", "LOGISTICA", "MAQUILA", "MOVIL", "MULTIALMACEN", "MULTISITIO",
        "NOMINA", "NOMINA_FISCAL", "PRODUCCION", "RECURSOS_HUMANOS", "TESORERIA",
        "TRASPASOS", "VENTAS", "VENTAS_DOC", "WHATSAPP"}

    ''' <summary>
    ''' Only shared members; a private constructor keeps the class from being instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>Valores posibles de <see cref="DatosIdentidad.Rol"/>.</summary>
    Public Const Produccion As String = "PRODUCCION"
    Public Const Desarrollo As String = "DESARROLLO"

    ''' <summary>Carpeta de la máquina donde viven los archivos de licencia (*.lic).</summary>
    Public Shared ReadOnly Property CarpetaLicencias As String
        Get
            Return CarpetaMaquina.Carpeta("licencias")
        End Get
    End Property

    ''' <summary>Datos de solo lectura de la identidad de la instalación, tomados de sus licencias.</summary>
    Public Class DatosIdentidad

        ''' <summary>Rol de la instalación (<see cref="Produccion"/>/<see cref="Desarrollo"/>).</summary>
        Public Property Rol As String = Produccion
        ''' <summary>Cliente de la licencia (informativo).</summary>
        Public Property Cliente As String = ""
        ''' <summary>Serie de la licencia (informativo).</summary>
        Public Property Serie As String = ""
        ''' <summary>Fecha de vencimiento de la licencia: sólo si la hay y trae duración; Nothing = sin fecha.</summary>
        Public Property Vence As Date?

        ''' <summary>True si la instalación es de DESARROLLO.</summary>
        Public ReadOnly Property EsDesarrollo As Boolean
            Get
                ' Case-insensitive, so "desarrollo" set by hand still counts as DESARROLLO.
                Return String.Equals(Rol, Desarrollo, StringComparison.OrdinalIgnoreCase)
            End Get
        End Property

        ''' <summary>Texto de vigencia para la leyenda. Vacío si no hay serie de licencia.</summary>
        Public ReadOnly Property Vigencia As String
            Get
                If Serie = "" Then Return ""
                If Not Vence.HasValue Then Return "sin vencimiento"
                ' Compares whole dates, so a license expiring today still reads "vence el", not
                ' VENCIDA.
                Return If(Vence.Value.Date < Date.Today,
                          "VENCIDA el " & Vence.Value.ToString("dd/MM/yyyy"),
                          "vence el " & Vence.Value.ToString("dd/MM/yyyy"))
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Lee la identidad de la instalación a partir de las licencias de la carpeta de
    ''' licencias: rol, cliente, serie y vigencia. Solo lectura; nunca lanza.
    ''' </summary>
    Public Shared Function Leer() As DatosIdentidad
        ' Starts as PRODUCCION with no client or series; any early return or failure yields this.
        Dim d As New DatosIdentidad

        Try
            ' Without the folder there is nothing to read; the default identity is returned.
            If Not IO.Directory.Exists(CarpetaLicencias) Then Return d

            ' Tolerante: si una licencia no lee, se salta, no tumba todo.
            Dim licencias As New List(Of LicenciaFirmada)
            For Each f In IO.Directory.GetFiles(CarpetaLicencias, "*.lic")
                Dim lic As LicenciaFirmada = Nothing
                Dim _err As String = ""
                ' The reason a license failed to read is dropped; that file is simply skipped.
                If LicenciaSeguridad.TryLeerLicencia(f, lic, _err) Then licencias.Add(lic)
            Next

            ' Pase free de desarrollo (módulos vendibles completos, sin duración,
            ' sin flag de techo abierto): la instalación es de DESARROLLO, sin vencimiento.
            Dim elPurista = licencias.FirstOrDefault(Function(l) EsDeDesarrollo(l))
            ' The first development pass found wins over every other license in the folder.
            If elPurista IsNot Nothing Then
                d.Rol = Desarrollo
                d.Cliente = elPurista.Empresa
                d.Serie = elPurista.Serie
                ' A development pass never expires, so any date is cleared.
                d.Vence = Nothing
                Return d
            End If

            ' Se prefieren las licencias que NO son de edición ADICIONAL_ y, entre ellas,
            ' la de fecha de inicio más reciente; de ahí salen el cliente, la serie y la fecha.
            Dim elVigente = licencias _
                .OrderByDescending(Function(l) Not If(l.Edicion, "").StartsWith("ADICIONAL_", StringComparison.OrdinalIgnoreCase)) _
                .ThenByDescending(Function(l) l.FechaInicio) _
                .FirstOrDefault()
            If elVigente IsNot Nothing Then
                d.Cliente = elVigente.Empresa
                d.Serie = elVigente.Serie
                ' Zero or negative duration leaves Vence empty ("sin vencimiento"); with 365 days
                ' the expiry is the start date plus 365 days.
                If elVigente.DuracionDias > 0 Then d.Vence = elVigente.FechaInicio.AddDays(elVigente.DuracionDias)
            End If
        Catch
        End Try

        ' The empty Catch means Leer never throws; fields set before a failure are kept.
        Return d
    End Function

    ''' <summary>
    ''' True si la licencia es un pase free de desarrollo: activa, con todos los módulos
    ''' vendibles, sin duración y, lo esencial, SIN el flag de techo abierto. Una que trae
    ''' el flag o con duración es un cliente pagado de la edición completa, no un puesto de desarrollo.
    ''' </summary>
    Public Shared Function EsDeDesarrollo(l As LicenciaFirmada) As Boolean
        ' The open-ceiling flag alone disqualifies, whatever the modules.
        If l Is Nothing OrElse l.TechoAbierto Then Return False
        ' Any duration other than zero means a paid license, not a development pass.
        If Not String.Equals(l.Estado, "ACTIVA", StringComparison.OrdinalIgnoreCase) OrElse l.DuracionDias <> 0 Then Return False
        Dim idx As HashSet(Of String) = l.Modulos
        ' Extra modules beyond the list do not disqualify; a single missing one does.
        Return ModulosVendibles.All(Function(c) idx.Contains(c))
    End Function


End Class
