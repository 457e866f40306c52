''' <summary>
''' La rejilla de documentos abiertos de un cobro o pago: muestra cada documento con su saldo y una
''' columna editable con lo que se le aplica. El importe capturado se reparte del mas viejo al mas
''' nuevo; "Todo" aplica el saldo completo de cada uno y "Limpiar" lo borra. Cambio avisa cada vez
''' que cambia lo aplicado, para que el formulario repinte sus botones.
''' </summary>
Friend Class RejillaAplicacion

    Public Event Cambio()

    Private ReadOnly grid As DataGridView
    Private ReadOnly txtImporte As TextBox
    Private ReadOnly lblTotal As Label
    Private ReadOnly encabezado As String
    Private ReadOnly soloLectura As Boolean
    Private documentosCargados As New List(Of DocumentoAbiertoDTO)
    ' Mientras se llena la rejilla o se reparte el importe no se reparte otra vez.
    Private repartiendo As Boolean

    Public Sub New(grid As DataGridView, txtImporte As TextBox, lblTotal As Label, encabezado As String, soloLectura As Boolean)
        Me.grid = grid
        Me.txtImporte = txtImporte
        Me.lblTotal = lblTotal
        Me.encabezado = encabezado
        Me.soloLectura = soloLectura
        grid.AllowUserToAddRows = False
        grid.AllowUserToDeleteRows = False
        grid.RowHeadersVisible = False
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.Columns.Add("folio", "Folio")
        grid.Columns.Add("fecha", "Fecha")
        grid.Columns.Add("vence", "Vence")
        grid.Columns.Add("concepto", "Concepto")
        grid.Columns.Add("total", "Total")
        grid.Columns.Add("saldo", "Saldo")
        grid.Columns.Add("aplicar", encabezado)
        grid.Columns("concepto").Width = 320
        For Each nombre In {"folio", "fecha", "vence", "concepto", "total", "saldo"}
            grid.Columns(nombre).ReadOnly = True
        Next
        For Each nombre In {"total", "saldo", "aplicar"}
            grid.Columns(nombre).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            grid.Columns(nombre).DefaultCellStyle.Format = "N2"
        Next
        grid.Columns("aplicar").ReadOnly = soloLectura
        grid.Columns("aplicar").DefaultCellStyle.BackColor = Color.LightYellow
        AddHandler grid.CellEndEdit, Sub(s, e) Avisar()
        AddHandler txtImporte.TextChanged, Sub() If Not repartiendo Then Repartir(ImporteCapturado())
    End Sub

    ''' <summary>Llena la rejilla; los ids de marcar quedan aplicados por su saldo completo.</summary>
    Public Sub Cargar(lista As List(Of DocumentoAbiertoDTO), marcar As List(Of Long))
        repartiendo = True
        documentosCargados = If(lista, New List(Of DocumentoAbiertoDTO)).OrderBy(Function(d) d.Fecha).ToList()
        grid.Rows.Clear()
        For Each d In documentosCargados
            Dim aplicar = If(marcar IsNot Nothing AndAlso marcar.Contains(d.DocumentoId), d.Saldo, 0D)
            grid.Rows.Add(d.Folio, d.Fecha.ToString("dd/MM/yyyy"), If(d.Vence.HasValue, d.Vence.Value.ToString("dd/MM/yyyy"), ""),
                          If(d.Concepto <> "", d.Concepto, d.Tipo), d.Total, d.Saldo, aplicar)
        Next
        txtImporte.Text = ""
        repartiendo = False
        Avisar()
    End Sub

    Public ReadOnly Property Documentos As Integer
        Get
            Return documentosCargados.Count
        End Get
    End Property

    Public ReadOnly Property SaldoTotal As Decimal
        Get
            Return documentosCargados.Sum(Function(d) d.Saldo)
        End Get
    End Property

    Public ReadOnly Property SaldoVencido As Decimal
        Get
            Return documentosCargados.Where(Function(d) d.Vence.HasValue AndAlso d.Vence.Value.Date < Date.Today).Sum(Function(d) d.Saldo)
        End Get
    End Property

    Public ReadOnly Property TotalAplicado As Decimal
        Get
            Dim total = 0D
            For i = 0 To documentosCargados.Count - 1
                total += Aplicado(i)
            Next
            Return total
        End Get
    End Property

    ''' <summary>El importe escrito en el cuadro de captura (0 si no es un numero).</summary>
    Public Function ImporteCapturado() As Decimal
        Dim valor As Decimal
        Dim texto = txtImporte.Text.Replace("$", "").Replace(",", "").Trim()
        Return If(Decimal.TryParse(texto, NumberStyles.Number, CultureInfo.InvariantCulture, valor) AndAlso valor > 0, valor, 0D)
    End Function

    ''' <summary>Aplica a cada documento su saldo completo.</summary>
    Public Sub Todo()
        repartiendo = True
        For i = 0 To documentosCargados.Count - 1
            grid.Rows(i).Cells("aplicar").Value = documentosCargados(i).Saldo
        Next
        txtImporte.Text = SaldoTotal.ToString("0.00", CultureInfo.InvariantCulture)
        repartiendo = False
        Avisar()
    End Sub

    Public Sub Limpiar()
        repartiendo = True
        For i = 0 To documentosCargados.Count - 1
            grid.Rows(i).Cells("aplicar").Value = 0D
        Next
        txtImporte.Text = ""
        repartiendo = False
        Avisar()
    End Sub

    ''' <summary>Los documentos que quedarian con un saldo entre cero y un peso: folio y lo que les quedaria.</summary>
    Public Function Residuos() As List(Of Tuple(Of String, Decimal))
        Dim lista As New List(Of Tuple(Of String, Decimal))
        For i = 0 To documentosCargados.Count - 1
            Dim aplicado = Me.Aplicado(i)
            Dim resta = documentosCargados(i).Saldo - aplicado
            If aplicado > 0 AndAlso resta > 0 AndAlso resta < 1D Then lista.Add(Tuple.Create(documentosCargados(i).Folio, resta))
        Next
        Return lista
    End Function

    Public Sub CompletarResiduos()
        For i = 0 To documentosCargados.Count - 1
            Dim aplicado = Me.Aplicado(i)
            Dim resta = documentosCargados(i).Saldo - aplicado
            If aplicado > 0 AndAlso resta > 0 AndAlso resta < 1D Then grid.Rows(i).Cells("aplicar").Value = documentosCargados(i).Saldo
        Next
        Avisar()
    End Sub

    ''' <summary>Lo aplicado a cada documento, sin los que quedan en cero.</summary>
    Public Function Aplicaciones() As List(Of AplicacionDTO)
        Dim lista As New List(Of AplicacionDTO)
        For i = 0 To documentosCargados.Count - 1
            Dim aplicado = Me.Aplicado(i)
            If aplicado > 0 Then lista.Add(New AplicacionDTO With {.DocumentoId = documentosCargados(i).DocumentoId, .Importe = aplicado})
        Next
        Return lista
    End Function

    ' Lo aplicado a un renglon, nunca mas que su saldo ni menos de cero.
    Private Function Aplicado(i As Integer) As Decimal
        Dim valor As Decimal
        Dim celda = grid.Rows(i).Cells("aplicar").Value
        If celda Is Nothing OrElse Not Decimal.TryParse(Convert.ToString(celda, CultureInfo.CurrentCulture), valor) Then Return 0D
        Return Math.Max(0D, Math.Min(valor, documentosCargados(i).Saldo))
    End Function

    ' Reparte el importe del mas viejo al mas nuevo.
    Private Sub Repartir(importe As Decimal)
        repartiendo = True
        Dim resta = importe
        For i = 0 To documentosCargados.Count - 1
            Dim toca = Math.Min(resta, documentosCargados(i).Saldo)
            grid.Rows(i).Cells("aplicar").Value = toca
            resta -= toca
        Next
        repartiendo = False
        Avisar()
    End Sub

    Private Sub Avisar()
        lblTotal.Text = encabezado & ": " & FormatoPos.MonedaConSigno(TotalAplicado) & " en " & Aplicaciones().Count & " documento(s)"
        RaiseEvent Cambio()
    End Sub

End Class
