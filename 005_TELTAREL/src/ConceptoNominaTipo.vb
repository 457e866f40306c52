''' <summary>
''' El tipo de un concepto de nomina (Bono, Viaje, Deduccion...) es un dato de
''' texto libre en la base. Estas constantes y utilidades dan un vocabulario
''' comun para compararlo ignorando mayusculas/minusculas y espacios.
''' </summary>
Public Module ConceptoNominaTipo

    '''<summary>Cantidad de dinero que paga la empresa como incentivo (bono de
    '''asistencia, puntualidad, etc.).</summary>
    Public Const TipoBono As String = "BONO"

    '''<summary>Monto que paga la empresa para el transporte del motorizado en
    '''sus labores.</summary>
    Public Const TipoViaje As String = "VIAJE"

    '''<summary>Descuentos (prestamos, etc.): dinero que no paga la empresa.</summary>
    Public Const TipoDeduccion As String = "DEDUCCION"

    ''' <summary>Indica si el tipo de un concepto de nomina es VIAJE (de
    ''' transporte), ignorando mayusculas/minusculas y espacios.</summary>
    Public Function EsViaje(tipo As String) As Boolean
        ' Null or blank returns False. " viaje " matches.
        Return Not String.IsNullOrWhiteSpace(tipo) AndAlso tipo.Trim().Equals(TipoViaje, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>Indica si el tipo de un concepto de nomina es un BONO (dinero que
    ''' paga la empresa como incentivo), ignorando mayusculas/minusculas y espacios.</summary>
    Public Function EsBono(tipo As String) As Boolean
        Return Not String.IsNullOrWhiteSpace(tipo) AndAlso tipo.Trim().Equals(TipoBono, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>Indica si el tipo de un concepto de nomina es una PERCEPCION, es
    ''' decir lo que SI paga la empresa al motorizado: BONO o VIAJE.</summary>
    Public Function EsPercepcion(tipo As String) As Boolean
        ' DEDUCCION and any unrecognized type are not perceptions.
        Return EsBono(tipo) OrElse EsViaje(tipo)
    End Function

    '''<summary>Etiqueta legible del tipo de un concepto ("Bono", "Viaje",
    '''"Deduccion", o el tipo tal cual si es otro distinto; vacio si tipo esta
    '''vacio).</summary>
    Public Function EtiquetaTipo(tipo As String) As String
        If EsViaje(tipo) Then Return "Viaje"
        If EsBono(tipo) Then Return "Bono"
        ' This check comes after EsViaje and EsBono because those already handle null. It must
        ' come before the Trim calls below, which would fail on Nothing.
        If String.IsNullOrWhiteSpace(tipo) Then Return ""
        If tipo.Trim().Equals(TipoDeduccion, StringComparison.OrdinalIgnoreCase) Then Return "Deduccion"
        ' Unrecognized types are returned trimmed, with their original casing.
        Return tipo.Trim()
    End Function

End Module
