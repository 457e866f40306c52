' Shows the server's dashboard as a tree. Cargar asks ClienteApi for the JSON of the last N days,
' where N comes from the days box (1 to 365, 7 by default), and hands it to the recursive Agregar,
' which turns objects, arrays and plain values into nodes. The first load runs when the window is
' shown, and each press of Actualizar rebuilds the whole tree. The status label shows either the
' time of the load or the error message.
Imports System.Text.Json.Nodes

''' <summary>
''' Sistema > Panel: el tablero del dia que arma el servidor (venta, cobranza, inventario, replica,
''' cortes, gastos e ingresos, pendientes, efectivo, vencidos), como arbol de secciones y valores.
''' </summary>
Public Class TableroSistemaForm
    Inherits Form

    Private ReadOnly arbol As New TreeView With {.Dock = DockStyle.Fill}
    Private ReadOnly nudDias As New NumericUpDown With {.Minimum = 1, .Maximum = 365, .Value = 7, .Width = 70}
    Private ReadOnly lblEstado As New Label With {.AutoSize = True}

    Public Sub New()
        Text = "Panel del sistema"
        Width = 900
        Height = 640
        StartPosition = FormStartPosition.CenterParent
        Dim barra As New FlowLayoutPanel With {.Dock = DockStyle.Top, .Height = 40, .Padding = New Padding(8, 6, 8, 0)}
        Dim btnActualizar As New Button With {.Text = "Actualizar", .Width = 110}
        AddHandler btnActualizar.Click, Sub() Cargar()
        barra.Controls.AddRange(New Control() {New Label With {.Text = "Dias:", .AutoSize = True, .Padding = New Padding(0, 6, 0, 0)}, nudDias, btnActualizar, lblEstado})
        ' The tree is added before the bar. Docking is laid out starting from the last added
        ' control, so the bar takes the top strip and the tree fills the rest.
        Controls.Add(arbol)
        Controls.Add(barra)
        TemaVisual.AplicarTema(Me)
        ' Loading waits until the window is visible.
        AddHandler Shown, Sub() Cargar()
    End Sub

    Private Sub Cargar()
        ' BeginUpdate suspends redraws while the tree is rebuilt. EndUpdate in Finally restores
        ' them even when the load fails.
        arbol.BeginUpdate()
        arbol.Nodes.Clear()
        Try
            Dim tablero = ClienteApi.ObtenerTablero(CInt(nudDias.Value))
            If tablero IsNot Nothing Then Agregar(arbol.Nodes, "Tablero", tablero)
            ' Expands the root and its direct sections; deeper levels stay collapsed.
            If arbol.Nodes.Count > 0 Then
                arbol.Nodes(0).Expand()
                For Each n As TreeNode In arbol.Nodes(0).Nodes
                    n.Expand()
                Next
            End If
            lblEstado.Text = "Al " & Date.Now.ToString("g")
        Catch ex As Exception
            lblEstado.Text = ex.Message
        Finally
            arbol.EndUpdate()
        End Try
    End Sub

    ''' <summary>Un objeto es una rama por propiedad, una lista una rama por elemento, un valor una hoja "nombre: valor".</summary>
    Private Shared Sub Agregar(nodos As TreeNodeCollection, nombre As String, valor As JsonNode)
        Dim objeto = TryCast(valor, JsonObject)
        Dim lista = TryCast(valor, JsonArray)
        If objeto IsNot Nothing Then
            Dim rama = nodos.Add(nombre)
            For Each p In objeto
                Agregar(rama.Nodes, p.Key, p.Value)
            Next
        ElseIf lista IsNot Nothing Then
            ' Example: {"venta":{"total":5},"cortes":[{"n":1}]} gives Tablero > venta > "total: 5"
            ' and Tablero > "cortes (1)" > "1" > "n: 1". Elements are numbered from 1.
            Dim rama = nodos.Add(nombre & " (" & lista.Count & ")")
            For i = 0 To lista.Count - 1
                Agregar(rama.Nodes, (i + 1).ToString(), lista(i))
            Next
        Else
            ' A JSON null gives the name followed by ": " and nothing after it.
            nodos.Add(nombre & ": " & If(valor Is Nothing, "", valor.ToString()))
        End If
    End Sub

End Class
