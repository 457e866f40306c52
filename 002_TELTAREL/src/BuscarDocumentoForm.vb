' Modal dialog that searches sale or purchase documents and returns the chosen one. The
' constructor fixes the family and an optional document type code, builds the controls, then runs
' Buscar once with the initial filter text. Buscar asks ClienteApi for the matching documents,
' binds the table to the grid, hides the technical columns, titles and formats the visible ones,
' colours rows by status and selects the first row. Seleccionar copies the current row's id and
' folio into the fields behind SelectedDocumentoId and SelectedFolio, then closes with
' DialogResult.OK. Callers should read those properties only after that result.
Option Strict On
Option Explicit On

Imports System.Data
Imports System.Windows.Forms
Imports System.Drawing

Public Class BuscarDocumentoForm
    Inherits Form
    Implements IFormBusquedaDocumento

    Public Const FamiliaCompra As String = "COMPRA"
    Public Const FamiliaVenta As String = "VENTA"

    Private ReadOnly familia As String
    Private ReadOnly tipoCodigoFijo As String
    Private ReadOnly txtFiltro As New TextBox()
    Private ReadOnly grpFiltro As New GroupBox()
    Private ReadOnly grid As New DataGridView()
    Private ReadOnly lblAyuda As New Label() With {.AutoSize = False, .ForeColor = Color.DimGray}

    Private _seleccionado As Long
    Private _folioSeleccionado As Long

    Public ReadOnly Property SelectedDocumentoId As Long Implements IFormBusquedaDocumento.SelectedDocumentoId
        Get
            Return _seleccionado
        End Get
    End Property

    Public ReadOnly Property SelectedFolio As Long
        Get
            Return _folioSeleccionado
        End Get
    End Property

    Public Sub New(familia As String, Optional filtroInicial As String = Nothing, Optional tipoCodigo As String = Nothing)
        ' Any value other than "VENTA", compared case-insensitively, falls back to COMPRA,
        ' including Nothing. So familia only ever holds one of the two constants: "venta" becomes
        ' VENTA and "servicio" becomes COMPRA.
        Me.familia = If(String.Equals(familia, FamiliaVenta, StringComparison.OrdinalIgnoreCase), FamiliaVenta, FamiliaCompra)
        ' A blank or whitespace code becomes Nothing, and that value goes unchanged to both API
        ' queries on every search.
        Me.tipoCodigoFijo = If(String.IsNullOrWhiteSpace(tipoCodigo), Nothing, tipoCodigo)

        Text = If(Me.familia = FamiliaVenta, "Buscar documento de venta", "Buscar documento de compra")
        Width = 1320
        Height = 720
        MinimumSize = New Size(980, 520)
        StartPosition = FormStartPosition.CenterScreen
        ' Construir runs before the first Buscar, so the grid is placed and configured (read-only,
        ' single full-row selection) before it receives data.
        Construir()
        ' A Nothing initial filter becomes empty text, so the first search sends an empty string
        ' rather than Nothing.
        txtFiltro.Text = If(filtroInicial, "")
        txtFiltro.SelectAll()
        Buscar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        grpFiltro.Text = "Buscar"
        ' The width is ClientSize minus 32, which leaves a 16 px margin on each side. The left and
        ' right anchors make the box stretch with the form.
        grpFiltro.SetBounds(16, 12, ClientSize.Width - 32, 92)
        grpFiltro.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(grpFiltro)

        AgregarCampo(grpFiltro, "Texto", 16, 32, txtFiltro, 520, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        ' Enter is an input key of the filter box, so the accept button does not take it first.
        AddHandler txtFiltro.PreviewKeyDown, Sub(s, e) If e.KeyCode = Keys.Enter Then e.IsInputKey = True
        ' SuppressKeyPress keeps the Enter key from going further, and the search reruns with the
        ' current text.
        AddHandler txtFiltro.KeyDown, Sub(s, e)
                                          If e.KeyCode = Keys.Enter Then
                                              e.SuppressKeyPress = True
                                              Buscar()
                                          End If
                                      End Sub

        modBusquedaDinamica.Vincular(txtFiltro, grid, AddressOf Buscar)

        ' The label is 200 px narrower than the group box, leaving room for the button placed at
        ' grpFiltro.Width - 157.
        lblAyuda.SetBounds(16, 62, grpFiltro.Width - 200, 20)
        lblAyuda.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        lblAyuda.Text = If(familia = FamiliaVenta,
            "Folio, cliente, tipo de documento o UUID del CFDI.",
            "Folio, proveedor o tipo de documento.")
        grpFiltro.Controls.Add(lblAyuda)

        Dim btnSeleccionar As New Button() With {.Text = "Seleccionar", .Width = 140, .Height = 30}
        btnSeleccionar.Location = New Point(grpFiltro.Width - 157, 26)
        btnSeleccionar.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        AddHandler btnSeleccionar.Click, AddressOf Seleccionar
        grpFiltro.Controls.Add(btnSeleccionar)

        ' The grid starts 12 px below the group box (12 + 92 = 104, then 116). A height of
        ' ClientSize.Height - 132 leaves the same 16 px margin at the bottom.
        grid.SetBounds(16, 116, ClientSize.Width - 32, ClientSize.Height - 132)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.MultiSelect = False
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        AddHandler grid.CellDoubleClick, AddressOf Seleccionar
        ' Enter in the grid picks the current row, just as a double-click or the button does.
        AddHandler grid.KeyDown, Sub(s, e)
                                     If e.KeyCode = Keys.Enter Then
                                         Seleccionar(s, e)
                                     End If
                                 End Sub
        Controls.Add(grid)

        ' Enter in the other controls triggers Seleccionar. The PreviewKeyDown handler above keeps
        ' the filter box out of this so Enter there searches instead.
        AcceptButton = btnSeleccionar
    End Sub

    Private Sub Buscar()
        ' The date window is fixed from 1 Jan 2000 to one year after today, so only the text and
        ' the fixed type code narrow the results.
        Dim desde As New DateTime(2000, 1, 1)
        Dim hasta As DateTime = Date.Today.AddYears(1)
        Dim texto As String = txtFiltro.Text.Trim()

        Dim data As DataTable
        Try
            If familia = FamiliaVenta Then
                data = ClienteApi.ObtenerVentasParaConsulta(Nothing, Nothing, desde, hasta, Nothing, tipoCodigoFijo, texto, Nothing, Nothing, Nothing, Nothing)
            Else
                data = ClienteApi.ObtenerComprasParaConsulta(Nothing, Nothing, desde, hasta, Nothing, tipoCodigoFijo, texto)
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try

        grid.DataSource = data

        ' These columns are only hidden, not removed. Seleccionar still reads the id and folio
        ' cells.
        Dim columnasTecnicas() As String = {"id", "tipo_codigo", "serie", "folio", "fecha_vencimiento", "observaciones"}
        For Each nombre In columnasTecnicas
            If grid.Columns.Contains(nombre) Then
                grid.Columns(nombre).Visible = False
            End If
        Next

        ' ConfigurarColumna skips any name the returned table lacks, so a missing column simply
        ' keeps its defaults.
        ConfigurarColumna("tipo", "Tipo", 165)
        ConfigurarColumna("folio_texto", "Folio", 170)
        ConfigurarColumna("fecha", "Fecha", 120)
        ConfigurarColumna(If(familia = FamiliaVenta, "cliente", "proveedor"), If(familia = FamiliaVenta, "Cliente", "Proveedor"), 215)
        ConfigurarColumna("total", "Total", 95)
        ConfigurarColumna("saldo", "Saldo", 90)
        ConfigurarColumna("estatus", "Estatus", 105)
        ConfigurarColumna("uuid", "UUID CFDI", 240)

        Dim numericas() As String = {"total", "saldo"}
        For Each nombre In numericas
            If grid.Columns.Contains(nombre) Then
                grid.Columns(nombre).DefaultCellStyle.Format = FormatoPos.FormatoGrid()
                grid.Columns(nombre).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            End If
        Next

        If grid.Columns.Contains("fecha") Then
            grid.Columns("fecha").DefaultCellStyle.Format = FormatoPos.FormatoFecha
        End If

        ' Status is compared as exact uppercase text. A null cell becomes "", and any other status
        ' keeps the default colour.
        For Each row As DataGridViewRow In grid.Rows
            Dim estatus = Convert.ToString(If(row.Cells("estatus").Value, ""))
            If estatus = "CANCELADO" Then
                row.DefaultCellStyle.ForeColor = Color.Firebrick
            ElseIf estatus = "SALDADO" Then
                row.DefaultCellStyle.ForeColor = Color.DarkOrange
            End If
        Next

        ' Preselecting the first row lets the user accept the top match straight away.
        If grid.Rows.Count > 0 Then
            grid.Rows(0).Selected = True
        End If
    End Sub

    Private Sub ConfigurarColumna(nombre As String, encabezado As String, ancho As Integer)
        If grid.Columns.Contains(nombre) Then
            grid.Columns(nombre).HeaderText = encabezado
            grid.Columns(nombre).Width = ancho
        End If
    End Sub

    Private Sub Seleccionar(sender As Object, e As EventArgs)
        Dim row = grid.CurrentRow
        ' With no current row, for example after an empty result, the dialog stays open and the
        ' previous selection values are kept.
        If row Is Nothing OrElse row.IsNewRow Then Return
        ' Both values come from the hidden id and folio cells and are converted with
        ' Convert.ToInt64.
        _seleccionado = Convert.ToInt64(row.Cells("id").Value)
        _folioSeleccionado = Convert.ToInt64(row.Cells("folio").Value)
        DialogResult = DialogResult.OK
        Close()
    End Sub

End Class
