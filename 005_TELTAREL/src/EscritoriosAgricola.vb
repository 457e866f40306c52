''' <summary>
''' Builds the agricultural desk and places it at the head of a caller-supplied desk list. Ajustar
''' creates the desk, fills its sections through Sec, and then inserts it.
''' </summary>
Public Module EscritoriosAgricola
    Public Const CodigoEscritorioAgricola As String = "AGRICOLA"

    ''' <summary>
    ''' The ParamArray lets each section list its permission codes inline, and that array becomes
    ''' the section's Permisos.
    ''' </summary>
    Private Function Sec(ByVal titulo As String, ByVal ParamArray permisos() As String) As EscritoriosDeTrabajo.SeccionEscritorio
        Return New EscritoriosDeTrabajo.SeccionEscritorio With {.Titulo = titulo, .Permisos = permisos}
    End Function

    ''' <summary>
    ''' Agrícola tiene su propio cajón que entra con sus 4 secciones.
    ''' </summary>
    Public Sub Ajustar(ByVal lista As List(Of EscritoriosDeTrabajo.Escritorio))
        ' Secciones is used below without being created here, so Escritorio must create it itself.
        Dim es As EscritoriosDeTrabajo.Escritorio = New EscritoriosDeTrabajo.Escritorio With {
            .Codigo = CodigoEscritorioAgricola, .Nombre = "Agrícola",
            .Descripcion = "Del rancho a la liquidación: cultivos, cosechas, remisiones, liquidaciones y personal de campo.",
            .Modulos = New String() {}, .Principal = ""}

        es.Secciones.Add(Sec("Campo",
                             "agrEstadisticas", "agrGastos", "agrCatalogos",
                             "repAGRRANCHOS", "repAGRCICLOS", "repAGRGASTOSCICLO", "repAGRPRODUCCIONMES"))
        es.Secciones.Add(Sec("Cosecha y empaque",
                             "repAGRLOTES", "repAGRINVENTARIO", "repAGRMERMAS", "repAGRTRAZABILIDAD"))
        es.Secciones.Add(Sec("Comercial",
                             "repAGRREMISIONES", "repAGRREMISIONESDETALLE", "repAGRLIQUIDACIONES", "repAGRVENTAS", "repAGRPRODUCTORES"))
        es.Secciones.Add(Sec("Personal de campo",
                             "repAGRASISTENCIA", "repAGRDESTAJOS", "acc:Empleados", "acc:Sincronizar", "acc:PreNomina"))

        ' Insert at index 0 puts this desk first and shifts existing entries down by one. There is
        ' no check for an existing desk with this code, so each call adds another one.
        lista.Insert(0, es)
    End Sub
End Module
