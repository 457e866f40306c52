''' <summary>
''' Definición detallada de los perfiles agrícolas con vistas explícitas.
''' Cada entrada: (Nombre, Descripción, Área, Vistas)
''' </summary>
Public Module PerfilesAgricola

    ''' <summary>
    ''' Campo, Empaque, Comercial and Cuadrillas share no view, so the full AGRICOLA profile built
    ''' from all four has no repeats without calling Distinct.
    ''' </summary>
    Private ReadOnly Campo As String() = {
        "agrCultivo", "agrCatalogos", "agrGastos", "agrEstadisticas",
        "repAGRRANCHOS", "repAGRCICLOS", "repAGRGASTOSCICLO", "repAGRPRODUCCIONMES"}

    Private ReadOnly Empaque As String() = {
        "agrAjustes", "agrLotes",
        "repAGRLOTES", "repAGRINVENTARIO", "repAGRMERMAS", "repAGRTRAZABILIDAD"}

    Private ReadOnly Comercial As String() = {
        "agrRemisiones", "agrLiquidaciones",
        "repAGRREMISIONES", "repAGRREMISIONESDETALLE", "repAGRLIQUIDACIONES",
        "repAGRVENTAS", "repAGRPRODUCTORES"}

    Private ReadOnly Cuadrillas As String() = {
        "agrManoObra", "repAGRASISTENCIA", "repAGRDESTAJOS"}


    ''' <summary>
    ''' Builds a new list on each call with five profiles in a fixed order; only AGR_NOMINA depends
    ''' on the nomina argument, and a null nomina makes Concat throw ArgumentNullException.
    ''' </summary>
    Public Function Definiciones(ByVal nomina As String()) _
        As List(Of (Nombre As String, Descripcion As String, Area As String, Vistas As String()))

        Dim lista As New List(Of (Nombre As String, Descripcion As String, Area As String, Vistas As String()))

        ' Gets 8 + 6 + 7 + 3 views plus agrConfiguracion, 25 in all.
        lista.Add(("AGRICOLA",
                   "Gerente agricola (todo el modulo: campo, empaque, comercial y cuadrillas)",
                   "AGRICOLA",
        Campo.Concat(Empaque).Concat(Comercial).Concat(Cuadrillas).Concat(New String() {"agrConfiguracion"}).ToArray()))

        lista.Add(("AGR_CAMPO",
                   "Ingeniero de campo (ranchos, cultivos, gastos, cuadrillas y destajos)",
                   "AGRICOLA",
                   Campo.Concat(Cuadrillas).Concat(New String() {"chkConsulta"}).ToArray()))

        lista.Add(("AGR_EMPAQUE",
                   "Empaque y cosecha (lotes, mermas, remisiones y trazabilidad)",
                   "AGRICOLA",
                   Empaque.Concat(New String() {"agrRemisiones", "agrEstadisticas",
                                                "repAGRREMISIONES", "repAGRREMISIONESDETALLE",
                                                "repAGRPRODUCCIONMES",
                                                "invConsultaMovimientos"}).ToArray()))

        lista.Add(("AGR_COMERCIAL",
                   "Comercializacion y liquidaciones (remisiones, liquidaciones y productores)",
                   "AGRICOLA",
                   Comercial.Concat(New String() {"agrEstadisticas",
                                                  "repAGRLOTES", "repAGRTRAZABILIDAD",
                                                  "repAGRGASTOSCICLO",
                                                  "cxcEstadoCuenta", "cxpEstadoCuenta"}).ToArray()))

        ' The only profile placed in area CHECADOR.
        lista.Add(("AGR_NOMINA",
                   "Nomina de campo (asistencia, destajos, prenomina y pago de cuadrillas)",
                   "CHECADOR",
                   nomina.Concat(Cuadrillas).Distinct().ToArray()))

        Return lista
    End Function

End Module
