' Chooses the print format, CARTA or TICKET, for a sale. The client's setting wins, then the
' caja's, then CARTA with origin FABRICA. Normalizar filters the raw column text, and Decidir
' applies that order. Resolver and SugeridoParaDocumento read both settings over one connection
' through LeerCliente and LeerCaja. SugeridoParaDocumento first works out which caja applies to
' the document.
Imports System
Imports Npgsql

Public Module FormatoFacturaPos

    Public Const Carta As String = "CARTA"
    Public Const Ticket As String = "TICKET"

    Public Class FormatoImpresionDTO
        Public Property Formato As String
        Public Property Origen As String
        Public Property CajaId As Integer?
    End Class

    ''' <summary>
    ''' Trims and uppercases the value, so " ticket " gives TICKET. Null or any other text gives
    ''' Nothing, which lets Decidir fall through to the next source.
    ''' </summary>
    Public Function Normalizar(ByVal valor As String) As String
        Select Case (If(valor, "")).Trim().ToUpperInvariant()
            Case Carta : Return Carta
            Case Ticket : Return Ticket
            Case Else : Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' For example, a blank client value with caja "ticket" gives TICKET from CAJA, and two
    ''' unrecognised values give CARTA from FABRICA.
    ''' </summary>
    Public Function Decidir(ByVal delCliente As String,
                            ByVal deLaCaja As String) As FormatoImpresionDTO
        Dim c As String = Normalizar(delCliente)
        If c IsNot Nothing Then Return New FormatoImpresionDTO With {.Formato = c, .Origen = "CLIENTE"}
        Dim j As String = Normalizar(deLaCaja)
        If j IsNot Nothing Then Return New FormatoImpresionDTO With {.Formato = j, .Origen = "CAJA"}
        Return New FormatoImpresionDTO With {.Formato = Carta, .Origen = "FABRICA"}
    End Function

    ''' <summary>
    ''' A null id or one at or below zero skips its lookup. The caja id passed in is echoed back on
    ''' the result.
    ''' </summary>
    Public Function Resolver(ByVal clienteId As Integer?,
                             ByVal cajaId As Integer?) As FormatoImpresionDTO
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Dim r = Decidir(LeerCliente(cn, clienteId), LeerCaja(cn, cajaId))
            r.CajaId = cajaId
            Return r
        End Using
    End Function

    ''' <summary>
    ''' If the document does not exist, the client and caja stay empty and the branch stays 0, so
    ''' the open-session fallback is skipped.
    ''' </summary>
    Public Function SugeridoParaDocumento(ByVal documentoId As Long,
                                          ByVal cajaId As Integer?,
                                          Optional ByVal usuarioId As Integer = 0) As FormatoImpresionDTO
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Dim clienteId As Integer? = Nothing
            Dim cajaDoc As Integer? = Nothing
            Dim sucursalId As Integer = 0
            Using cmd As New NpgsqlCommand(
                "SELECT d.cliente_id, s.caja_id, d.sucursal_id " &
                "FROM ven_documentos d " &
                "LEFT JOIN ven_caja_sesiones s ON s.id = d.caja_sesion_id " &
                "WHERE d.id=@id", cn)
                cmd.Parameters.AddWithValue("@id", documentoId)
                Using r = cmd.ExecuteReader()
                    ' The LEFT JOIN still returns the document when it has no caja session, with
                    ' caja_id read as NULL.
                    If r.Read() Then
                        If Not r.IsDBNull(0) Then clienteId = r.GetInt32(0)
                        If Not r.IsDBNull(1) Then cajaDoc = r.GetInt32(1)
                        sucursalId = r.GetInt32(2)
                    End If
                End Using
            End Using

            ' Caja efectiva: la pasada > la de la sesion del doc > ultima caja
            ' abierta del usuario en su sucursal (si el documento no tiene caja).
            Dim cajaEfectiva As Integer? =
                    If(cajaId.HasValue AndAlso cajaId.Value > 0, cajaId, cajaDoc)
            ' A caja argument of 0 or less counts as absent. The fallback takes the newest open
            ' session by highest id, and only when a user and a branch are known.
            If Not cajaEfectiva.HasValue AndAlso usuarioId > 0 AndAlso sucursalId > 0 Then
                Using qCaja As New NpgsqlCommand(
                    "SELECT caja_id FROM ven_caja_sesiones " &
                    "WHERE sucursal_id=@s AND usuario_apertura_id=@u " &
                    "AND estatus='ABIERTA' AND caja_id IS NOT NULL " &
                    "ORDER BY id DESC LIMIT 1", cn)
                    qCaja.Parameters.AddWithValue("@s", sucursalId)
                    qCaja.Parameters.AddWithValue("@u", usuarioId)
                    Dim cj = qCaja.ExecuteScalar()
                    If cj IsNot Nothing AndAlso Not IsDBNull(cj) Then
                        cajaEfectiva = Convert.ToInt32(cj)
                    End If
                End Using
            End If

            Dim res = Decidir(LeerCliente(cn, clienteId), LeerCaja(cn, cajaEfectiva))
            ' CajaId reports the caja actually used, which may differ from the argument.
            res.CajaId = cajaEfectiva
            Return res
        End Using
    End Function

    ''' <summary>
    ''' Returns the raw column text. A missing client row or a NULL column gives Nothing, and
    ''' Normalizar does the validation.
    ''' </summary>
    Private Function LeerCliente(ByVal cn As NpgsqlConnection,
                                 ByVal clienteId As Integer?) As String
        If Not clienteId.HasValue OrElse clienteId.Value <= 0 Then Return Nothing
        Using cmd As New NpgsqlCommand("SELECT formato_factura FROM cat_clientes WHERE id=@id", cn)
            cmd.Parameters.AddWithValue("@id", clienteId.Value)
            Dim v = cmd.ExecuteScalar()
            Return If(v Is Nothing OrElse IsDBNull(v), Nothing, v.ToString())
        End Using
    End Function

    ''' <summary>
    ''' Same contract as LeerCliente, read from cat_cajas.
    ''' </summary>
    Private Function LeerCaja(ByVal cn As NpgsqlConnection,
                              ByVal cajaId As Integer?) As String
        If Not cajaId.HasValue OrElse cajaId.Value <= 0 Then Return Nothing
        Using cmd As New NpgsqlCommand("SELECT formato_factura FROM cat_cajas WHERE id=@id", cn)
            cmd.Parameters.AddWithValue("@id", cajaId.Value)
            Dim v = cmd.ExecuteScalar()
            Return If(v Is Nothing OrElse IsDBNull(v), Nothing, v.ToString())
        End Using
    End Function

End Module
