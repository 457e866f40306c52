''' <summary>
''' Los proyectos abiertos a los que se puede cargar un gasto (del presupuesto o de su ampliacion) y
''' la etiqueta de la ruta elegida, para las pantallas de gasto (caja, tiles de gasto, gasto de oficina).
''' </summary>
Public Module SelectorProyecto

    ''' <summary>Los proyectos que aun aceptan gastos; sin proyectos (o sin el modulo) la lista va vacia.</summary>
    Public Function Abiertos() As List(Of ProyectoDTO)
        Try
            Return If(ClienteApi.ObtenerProyectos(True), New List(Of ProyectoDTO))
        Catch ex As Exception
            Return New List(Of ProyectoDTO)
        End Try
    End Function

    ''' <summary>"Proyecto X > del presupuesto (disponible $n)" o "Proyecto X > AMPLIACION".</summary>
    Public Function EtiquetaProyecto(p As ProyectoDTO, ampliacion As Boolean) As String
        If p Is Nothing Then Return ""
        Return "Proyecto " & p.Nombre & " > " &
            If(ampliacion, "AMPLIACION", "del presupuesto" & If(p.MontosOcultos, "", " (disponible " & FormatoPos.MonedaConSigno(p.Disponible) & ")"))
    End Function

End Module
