Imports System.Windows.Forms
''' <summary>
''' Picker de vale de devolucion para el modal de cobro.
''' Al elegir "Vale de devolucion" en el cobro: lista los pendientes con saldo (ValesDisponiblesForm
''' con estilo de vale), o pide el folio si hay muchos; valida y retorna el vale a aplicar.
''' </summary>
Public Module modValeDevolucion

    ''' <summary>Resultado de elegir un vale: lo que el modal aplica al cobrar.</summary>
    Public Class ValeElegido
        ''' <summary>
        ''' Record id of the voucher; this is what the payment applies against.
        ''' </summary>
        Public Property Id As Long
        ''' <summary>
        ''' Display form built from series and number, not the raw number.
        ''' </summary>
        Public Property Folio As String
        ''' <summary>
        ''' Balance as of the query; it can change before the sale is saved.
        ''' </summary>
        Public Property Disponible As Decimal
    End Class

    ''' <summary>
    ''' Picker bifurcado. Si pocos vales con saldo: la lista visual (ValesDisponiblesForm tipo vale).
    ''' Si demasiados: pide el folio y lo valida. Retorna Nothing si no eligio o no es valido.
    ''' </summary>
    Public Function Pedir(duena As IWin32Window, titulo As String) As ValeElegido
        Dim tabla As DataTable
        Try
            tabla = ClienteApi.BuscarValesDevolucion("")
        Catch ex As Exception
            ' Without a server response there is no voucher list to trust, so the voucher payment
            ' is refused.
            Avisar(duena, titulo, "No se pudo consultar el vale: " & ex.Message & Environment.NewLine & "Sin servidor no se puede pagar con vale; cobra con otra forma.")
            Return Nothing
        End Try
        If tabla.Rows.Count = 0 Then
            Avisar(duena, titulo, "No hay ningun vale de devolucion con saldo.")
            Return Nothing
        End If
        Dim porFolio As Boolean = False
        Dim fila = ValesDisponiblesForm.Elegir(duena, tabla, titulo, porFolio)
        ' Checked before the row: choosing to type the number discards any row that came back.
        If porFolio Then Return PedirPorFolio(duena, titulo)
        If fila Is Nothing Then Return Nothing
        Return New ValeElegido With {
            .Id = Convert.ToInt64(fila("id")),
            .Folio = FolioDocumento.Formatear(Convert.ToString(fila("serie")), Convert.ToInt64(fila("folio"))),
            .Disponible = Convert.ToDecimal(fila("disponible"))
        }
    End Function

    Private Function PedirPorFolio(duena As IWin32Window, titulo As String) As ValeElegido
        Dim folio = TecladoFlotante.Capturar(duena, "Folio del vale (el del ticket de la devolucion)", "", False)
        If String.IsNullOrWhiteSpace(folio) Then Return Nothing
        Dim tabla As DataTable
        Try
            tabla = ClienteApi.BuscarValesDevolucion(folio)
        Catch ex As Exception
            Avisar(duena, titulo, "No se pudo consultar el vale: " & ex.Message & Environment.NewLine & "Sin servidor no se puede pagar con vale; cobra con otra forma.")
            Return Nothing
        End Try
        ' Cancelled vouchers are excluded, and so are balances at or under 0.005, which count as
        ' zero (0.004 left is excluded).
        Dim candidatos = tabla.Rows.Cast(Of DataRow)().Where(Function(r) Convert.ToString(r("estatus")) <> "CANCELADO" AndAlso Convert.ToDecimal(r("disponible")) > 0.005D).ToList()
        If candidatos.Count = 0 Then
            ' This tells "no such number" apart from "found, but spent or cancelled".
            Avisar(duena, titulo, If(tabla.Rows.Count = 0, "No hay ningun vale con el folio " & folio & ".", "El vale " & folio & " ya no tiene saldo o esta cancelado."))
            Return Nothing
        End If
        ' A number typed without its series can match vouchers of several series or branches, so
        ' the cashier must type the series rather than have one guessed.
        If candidatos.Count > 1 Then
            Avisar(duena, titulo, "Hay " & candidatos.Count & " vales con el folio " & folio & " (" & String.Join(", ", candidatos.Select(Function(r) Convert.ToString(r("serie")) & Convert.ToString(r("folio")) & " " & Convert.ToString(r("sucursal")))) & "): escribelo con su serie.")
            Return Nothing
        End If
        Dim fila = candidatos(0)
        ' A null expiry means the voucher never expires; only the date is compared, so it still
        ' works on its expiry day.
        If Not IsDBNull(fila("vence")) AndAlso Convert.ToDateTime(fila("vence")).Date < Date.Today Then
            Avisar(duena, titulo, "El vale " & folio & " vencio el " & Convert.ToDateTime(fila("vence")).ToString(FormatoPos.FormatoFecha) & ".")
            Return Nothing
        End If
        Return New ValeElegido With {
            .Id = Convert.ToInt64(fila("id")),
            .Folio = FolioDocumento.Formatear(Convert.ToString(fila("serie")), Convert.ToInt64(fila("folio"))),
            .Disponible = Convert.ToDecimal(fila("disponible"))
        }
    End Function

    Private Sub Avisar(duena As IWin32Window, titulo As String, mensaje As String)
        Dim f = TryCast(duena, Form)
        ' The touch dialog needs a Form owner and register mode; otherwise a standard warning box
        ' is shown.
        If f IsNot Nothing AndAlso TecladoFlotante.EnCaja() Then
            PreguntaTouchForm.Avisar(f, mensaje, titulo)
        Else
            MessageBox.Show(duena, mensaje, titulo, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Sub

End Module
