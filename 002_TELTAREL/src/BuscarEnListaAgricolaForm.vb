' Lets the user search a DataTable's rows and pick one, returning that row's "id" through
' SelectedId. The constructor binds g to the table's default view, and each change to txt rebuilds
' the view's RowFilter via Filtrar. A double-click or Enter calls Elegir, which stores the current
' row's id, sets DialogResult to OK and closes, so callers should read SelectedId only after an OK
' result.
Option Strict On
Imports System.Data

Public Class BuscarEnListaAgricolaForm
    Inherits Form
    Implements IFormBusqueda

    Private ReadOnly vista As DataView

    ''' <summary>
    ''' Stays 0 until Elegir runs.
    ''' </summary>
    Private seleccion As Integer
    Public ReadOnly Property SelectedId As Integer Implements IFormBusqueda.SelectedId
        Get
            Return seleccion
        End Get
    End Property

    Public Sub New(titulo As String, dt As DataTable)
        Text = "Buscar " & titulo.ToLowerInvariant
        Width = 700 : Height = 520 : StartPosition = FormStartPosition.CenterScreen
        ' DefaultView is one view shared by the table, so the RowFilter set here stays on dt after
        ' the form closes.
        vista = dt.DefaultView

        Controls.Add(g)
        Controls.Add(txt)

        g.DataSource = vista

        ' Ocultar columna ID cuando ya está creada
        AddHandler g.DataBindingComplete, Sub()
                                              If g.Columns.Contains("id") Then g.Columns("id").Visible = False
                                          End Sub

        ' Filtro dinámico
        AddHandler txt.TextChanged, Sub() Filtrar()
        ModBusquedaDinamica.Vincular(txt, g, AddressOf Filtrar)


        ' Seleccionar con doble‑clic / Enter
        AddHandler g.CellDoubleClick, Sub(s, e) If e.RowIndex >= 0 Then Elegir()
        AddHandler g.KeyDown, Sub(s, e)
                                  If e.KeyCode = Keys.Enter Then
                                      e.SuppressKeyPress = True
                                      Elegir()
                                  End If
                              End Sub
        AddHandler txt.KeyDown, Sub(s, e)
                                    If e.KeyCode = Keys.Enter Then
                                        e.SuppressKeyPress = True
                                        Elegir()
                                    End If
                                End Sub
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Filtrar()
        ' Doubling quotes keeps the text inside the string literal, and bracketing [, % and *
        ' makes LIKE match them literally, so "10%" becomes "10[%]".
        Dim texto = txt.Text.Trim.Replace("'", "''").Replace("[", "[[]").Replace("%", "[%]").Replace("*", "[*]")
        If texto = "" Then
            vista.RowFilter = ""
            Return
        End If
        ' With columns id and nombre and the text "ab", the filter is "[nombre] LIKE '%ab%'", and
        ' each further column adds an OR term.
        Dim campos = vista.Table.Columns.Cast(Of DataColumn) _
        .Where(Function(c) c.ColumnName <> "id") _
        .Select(Function(c) $"[{c.ColumnName}] LIKE '%{texto}%'")
        vista.RowFilter = String.Join(" OR ", campos)
    End Sub

    Private Sub Elegir()
        If g.CurrentRow Is Nothing Then Return
        seleccion = CInt(g.CurrentRow.Cells("id").Value)
        DialogResult = DialogResult.OK
        Close()
    End Sub
End Class
