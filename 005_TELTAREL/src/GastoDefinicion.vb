''' <summary>
''' como se captura y se reglamenta un gasto - una unica fuente de verdad. Web (Servicios),
''' Desktop y Movil ven exactamente lo mismo: los campos que pide la captura, la familia
''' sugerida por omision, a quien se le carga por omision, y el texto de los botones.
''' </summary>
Public NotInheritable Class GastoDefinicion

    Public Const EtiquetaFamilia As String = "Familia"
    Public Const EtiquetaProyecto As String = "Proyecto"
    Public Const EtiquetaConcepto As String = "Concepto"
    Public Const EtiquetaImporte As String = "Importe"
    Public Const EtiquetaObservaciones As String = "Observaciones"
    Public Const EtiquetaRecibe As String = "Recibe"
    Public Const EtiquetaRepositorio As String = "Sale de"
    Public Const TextoAmpliacion As String = "AMPLIACIÓN (pide autorización)"
    Public Const TextoRegistrar As String = "Registrar gasto"
    Public Const MensajeFaltaDestino As String = "Elige la familia del gasto, o el proyecto al que se carga."
    Public Const MensajeFaltaConcepto As String = "Elige el concepto del gasto. Si la familia no tiene ninguno, da de alta uno con el +."
    Public Const MensajeImporte As String = "Captura un importe valido, mayor a cero."
    Public Const DiasFamiliaPorOmision As Integer = 90
    ''' <summary> las observaciones de un gasto son libres, no se sugieren. </summary>
    Public Const SugiereObservaciones As Boolean = False

    ''' <summary> los campos que pide la pantalla de captura, en orden de captura. </summary>
    Public Shared ReadOnly Campos As String() = {"destino", "concepto", "importe", "observaciones", "recibe"}

    ''' <summary>
    ''' Only shared members; no instances.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' la familia que se sugiere por omision para cargar un gasto: la que se
    ''' ha ocupado mas, es decir, la de mas usos. Ninguna (cero) si no hay historial.
    ''' </summary>
    Public Shared Function FamiliaPorOmision(familias As DataTable) As Integer
        ' A missing table or a missing "usos" column means no suggestion, not an error.
        If familias Is Nothing OrElse Not familias.Columns.Contains("usos") Then Return 0
        ' Every row needs a numeric "usos" and an "id", since Convert.ToInt32 throws on DBNull.
        ' OrderByDescending is stable, so among equal usage counts the earliest row in the table
        ' wins.
        Dim masUsada As DataRow = familias.Rows.Cast(Of DataRow)() _
            .OrderByDescending(Function(f) Convert.ToInt32(f("usos"))).FirstOrDefault()
        ' Zero uses on the top row means no family has any history, so nothing is suggested rather
        ' than an arbitrary family. An empty table also ends here, because FirstOrDefault gives
        ' Nothing.
        If masUsada Is Nothing OrElse Convert.ToInt32(masUsada("usos")) = 0 Then Return 0
        Return Convert.ToInt32(masUsada("id"))
    End Function

    ''' <summary>
    ''' decide si el importe del gasto requiere autorizacion: el concepto la exige siempre,
    ''' o el importe excede el tope del concepto.
    ''' </summary>
    Public Shared Function RequiereAutorizacion(requiereSiempre As Boolean,
                                                montoMaximo As Decimal?, importe As Decimal) As Boolean
        ' The comparison is strict: with a cap of 500, an amount of 500 passes and 500.01 needs
        ' authorization. With no cap, only requiereSiempre decides.
        Return requiereSiempre OrElse (montoMaximo.HasValue AndAlso importe > montoMaximo.Value)
    End Function

    ''' <summary>
    ''' razon legible de por que el gasto requiere autorizacion, para que la pantalla
    ''' se la explique al usuario.
    ''' </summary>
    Public Shared Function RazonAutorizacion(requiereSiempre As Boolean,
                                             montoMaximo As Decimal?, importe As Decimal,
                                             nombreConcepto As String) As String
        ' This check comes first, as in RequiereAutorizacion, so this reason wins even when the
        ' amount also exceeds the cap.
        If requiereSiempre Then Return "el concepto '" & nombreConcepto & "' siempre requiere autorizacion"
        ' Only meaningful when authorization was actually required. With no cap the text shows
        ' 0.00, and N2 formats with the current culture.
        Return "el importe (" & importe.ToString("N2") & ") excede el tope de " &
               montoMaximo.GetValueOrDefault().ToString("N2") & " para '" & nombreConcepto & "'"
    End Function

    ''' <summary>
    ''' la definicion completa - textos, campos y sugerencia - para enviarla a la pantalla.
    ''' <paramref name="familiaPorOmisionId"/> es la familia por omision ya calculada.
    ''' </summary>
    Public Shared Function ComoDTO(familiaPorOmisionId As Integer) As GastoDefinicionDTO
        Return New GastoDefinicionDTO With {
            .Campos = Campos,
            .Familia = EtiquetaFamilia,
            .Proyecto = EtiquetaProyecto,
            .Concepto = EtiquetaConcepto,
            .Importe = EtiquetaImporte,
            .Observaciones = EtiquetaObservaciones,
            .Recibe = EtiquetaRecibe,
            .Repositorio = EtiquetaRepositorio,
            .Ampliacion = TextoAmpliacion,
            .Registrar = TextoRegistrar,
            .FaltaDestino = MensajeFaltaDestino,
            .FaltaConcepto = MensajeFaltaConcepto,
            .ImporteInvalido = MensajeImporte,
            .SugiereObservaciones = SugiereObservaciones,
            .FamiliaPorOmisionId = familiaPorOmisionId}
    End Function

    Public Class GastoDefinicionDTO
        Public Property Campos As String()
        Public Property Familia As String
        Public Property Proyecto As String
        Public Property Concepto As String
        Public Property Importe As String
        Public Property Observaciones As String
        Public Property Recibe As String
        Public Property Repositorio As String
        Public Property Ampliacion As String
        Public Property Registrar As String
        Public Property FaltaDestino As String
        Public Property FaltaConcepto As String
        Public Property ImporteInvalido As String
        Public Property SugiereObservaciones As Boolean
        Public Property FamiliaPorOmisionId As Integer
    End Class

End Class
