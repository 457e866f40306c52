Public Module CantidadConLetraPos
	Private ReadOnly Unidades() As String = {"", "UN", "DOS", "TRES", "CUATRO", "CINCO", "SEIS", "SIETE", "OCHO", "NUEVE", "DIEZ", "ONCE", "DOCE", "TRECE", "CATORCE", "QUINCE", "DIECISEIS", "DIECISIETE", "DIECIOCHO", "DIECINUEVE", "VEINTE", "VEINTIUN", "VEINTIDOS", "VEINTITRES", "VEINTICUATRO", "VEINTICINCO", "VEINTISEIS", "VEINTISIETE", "VEINTIOCHO", "VEINTINUEVE"}
	''' <summary>
	''' Entries 0 to 2 are empty because values below 30 never reach this table.
	''' </summary>
	Private ReadOnly Decenas() As String = {"", "", "", "TREINTA", "CUARENTA", "CINCUENTA", "SESENTA", "SETENTA", "OCHENTA", "NOVENTA"}
	Private ReadOnly Centenas() As String = {"", "CIENTO", "DOSCIENTOS", "TRESCIENTOS", "CUATROCIENTOS", "QUINIENTOS", "SEISCIENTOS", "SETECIENTOS", "OCHOCIENTOS", "NOVECIENTOS"}

	Public Function Pesos(monto As Decimal, Optional moneda As String = "PESOS", Optional sufijo As String = "M.N.") As String
		' The sign is kept aside and "MENOS" is prefixed last, so it comes before the whole
		' text, suffix included.
		Dim Negativo As Boolean = monto < 0
		monto = Math.Abs(monto)

		' Rounding to cents comes before truncation, so 1.999 becomes 2.00 and prints "DOS
		' PESOS 00/100" rather than one peso with 100 cents.
		monto = Math.Round(monto, 2, MidpointRounding.AwayFromZero)
		' Amounts whose integer part exceeds the Long range make Convert.ToInt64 throw
		' OverflowException.
		Dim ParteEntera As Long = Convert.ToInt64(Math.Truncate(monto))
		Dim Centavos As Integer = Convert.ToInt32(Math.Round((monto - ParteEntera) * 100D, MidpointRounding.AwayFromZero))
		If Centavos >= 100 Then
			ParteEntera += 1
			Centavos -= 100
		End If

		Dim Letras As String = Enteros(ParteEntera)
		' When the integer part is 1 the currency is made singular, so 1.50 gives "UN PESO
		' 50/100 M.N.".
		Dim NombreMoneda As String = If(ParteEntera = 1, SingularDe(moneda), moneda)
		' "DE PESOS" solo cuando el numero ABSORBE la palabra "millon(es)"
		If Letras.EndsWith(" MILLON", StringComparison.Ordinal) OrElse Letras.EndsWith(" MILLONES", StringComparison.Ordinal) OrElse Letras = "UN MILLON" Then NombreMoneda = $"DE {NombreMoneda}"

		' Cents always show two digits, so 5 cents prints "05/100".
		Dim Resultado As String = $"{Letras} {NombreMoneda} {Centavos.ToString("00")}/100"
		' A null or blank suffix is left out; otherwise it is trimmed and appended.
		If Not String.IsNullOrWhiteSpace(sufijo) Then Resultado &= $" {sufijo.Trim()}"
		If Negativo Then Resultado = $"MENOS {Resultado}"
		Return Resultado
	End Function

	Private Function SingularDe(moneda As String) As String
		Dim M As String = If(moneda, "").Trim()
		' "ES" is tried before "S", so "DOLARES" becomes "DOLAR" and "PESOS" becomes "PESO". A
		' null currency gives "".
		If M.EndsWith("ES", StringComparison.Ordinal) Then Return M.Substring(0, M.Length - 2)
		If M.EndsWith("S", StringComparison.Ordinal) Then Return M.Substring(0, M.Length - 1)
		Return M
	End Function

	Public Function Enteros(n As Long) As String
		If n = 0 Then Return "CERO"
		If n < 0 Then Return $"MENOS {Enteros(-n)}"

		Dim Partes As New Collections.Generic.List(Of String)
		Dim Millones As Long = n \ 1000000
		If Millones > 0 Then
			' Millions are spelled by recursion, so 2,000,000,000 gives "DOS MIL MILLONES" and
			' 1,001,000 gives "UN MILLON MIL".
			Partes.Add(If(Millones = 1, "UN MILLON", $"{Enteros(Millones)} MILLONES"))
			n = n Mod 1000000
		End If
		Dim Miles As Long = n \ 1000
		If Miles > 0 Then
			' Exactly one thousand is "MIL", not "UN MIL". Miles is below 1000 here, so CInt
			' cannot overflow.
			Partes.Add($"{If(Miles = 1, "MIL", $"{HastaNovecientosNoventaYNueve(CInt(Miles))} MIL")}")
			n = n Mod 1000
		End If
		If n > 0 Then Partes.Add(HastaNovecientosNoventaYNueve(CInt(n)))
		Return String.Join(" ", Partes)
	End Function

	Private Function HastaNovecientosNoventaYNueve(n As Integer) As String
		' An empty string is returned for zero, and callers skip adding a part for it.
		If n = 0 Then Return ""
		' Only exactly 100 is "CIEN". 101 to 199 use "CIENTO" from the table.
		If n = 100 Then Return "CIEN"

		Dim Partes As New Collections.Generic.List(Of String)
		Dim Centena As Integer = n \ 100
		If Centena > 0 Then Partes.Add(Centenas(Centena))
		Dim Resto As Integer = n Mod 100
		If Resto > 0 Then
			' Every value below 30 is a single word from Unidades, so 21 gives "VEINTIUN".
			' Unidades(1) is "UN", so 31 gives "TREINTA Y UN".
			If Resto < 30 Then
				Partes.Add(Unidades(Resto))
			Else
				Dim Decena As Integer = Resto \ 10
				Dim Unidad As Integer = Resto Mod 10
				If Unidad = 0 Then
					Partes.Add(Decenas(Decena))
				Else
					Partes.Add($"{Decenas(Decena)} Y {Unidades(Unidad)}")
				End If
			End If
		End If
		Return String.Join(" ", Partes)
	End Function

End Module

Public Class PartidaEmbarqueLeida

	''' <summary>Clave/folio de la remision fuente de la partida.</summary>
	Property Remision As String = ""

	''' <summary>Clave del producto en el ERP.</summary>
	Property Articulo As String = ""

	''' <summary>Nombre (descripcion) del producto.</summary>
	Property Descripcion As String = ""

	Property Cantidad As Decimal

	''' <summary>Descripcion de la unidad de medida.</summary>
	Property Unidad As String = ""

	Property Kilos As Decimal

	''' <summary>Clave SAT del producto.</summary>
	Property ClaveSat As String = ""

	''' <summary>Valor de la mercancia.</summary>
	Property ValorMercancia As Decimal

	''' <summary>True si Kilos viene de un equivalente (ficha del producto) y es solo
	''' informativo/estimado; False si el producto trae peso registrado (Kilos normales).</summary>
	Property KilosEstimados As Boolean
End Class
Public Class DestinoEmbarqueLeido
	''' <summary>Folio de la remision que el pedido de cliente referencia. Distingue
	''' destinos que con ticket son de la misma tienda pero remisiones distintas y por
	''' tanto puntos de entrega distintos.</summary>
	Property Remision As String = ""

	''' <summary>True si el cliente de esta remision es Logistica.</summary>
	Property EsDeLogistica As Boolean

	''' <summary>Clave del cliente de la remision.</summary>
	Property ClienteClave As String = ""

	''' <summary>Nombre del cliente (dueno de la tienda donde entrega).</summary>
	Property Nombre As String = ""

	''' <summary>RFC del cliente.</summary>
	Property Rfc As String = ""

	''' <summary>Codigo postal del domicilio de entrega.</summary>
	Property CodigoPostal As String = ""

	''' <summary>Calle del domicilio de entrega.</summary>
	Property Calle As String = ""

	''' <summary>Precio de flete del embarque entregado en este punto.</summary>
	Property Flete As Decimal
End Class
Public Class EmbarqueCartaPorteLeido
	''' <summary>Clave/numero de la carta porte.</summary>
	Property Folio As String = ""

	''' <summary>Fecha del embarque.</summary>
	Property Fecha As Date

	''' <summary>Clave del vehiculo.</summary>
	Property VehiculoClave As String = ""

	''' <summary>Descripcion del vehiculo/unidad.</summary>
	Property Unidad As String = ""

	''' <summary>Placa del tractor.</summary>
	Property PlacaTractor As String = ""

	''' <summary>Placa del remolque.</summary>
	Property PlacaRemolque As String = ""

	''' <summary>Clave del chofer.</summary>
	Property ChoferClave As String = ""

	''' <summary>Nombre del chofer.</summary>
	Property Chofer As String = ""

	''' <summary>RFC del chofer.</summary>
	Property ChoferRfc As String = ""

	Property Origen As String = ""
	Property Destino As String = ""

	''' <summary>Peso total declarado en la carta porte (en kilos).</summary>
	Property Kilos As Decimal

	''' <summary>True cuando el vehiculo/tractor es externo; en ese caso la placa del
	''' tractor puede venir vacia y no se considera error.</summary>
	Property UnidadExterna As Boolean

	''' <summary>Paradas de entrega del embarque.</summary>
	Property Destinos As New List(Of DestinoEmbarqueLeido)

	''' <summary>Partidas (productos y cantidades) del embarque.</summary>
	Property Partidas As New List(Of PartidaEmbarqueLeida)
End Class

#Region "[IMPORTANDO ORIGENES DE CARTAS PORTE para procesar embarques creados manualmente (independiente de las remisiones)]"

Public NotInheritable Class CartaPorteOrigen

	Private Shared _actual As ICartaPorteOrigen

	Public Shared Property Actual As ICartaPorteOrigen
		Get
			' The default source is created lazily on first read. Assigning Nothing restores
			' the default on the next read. There is no locking.
			If _actual Is Nothing Then _actual = New CartaPorteOrigenTeltarel
			Return _actual
		End Get
		Set(value As ICartaPorteOrigen)
			_actual = value
		End Set
	End Property

End Class

#End Region
