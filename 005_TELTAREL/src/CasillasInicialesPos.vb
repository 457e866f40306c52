Imports System.IO
Imports System.Data
Imports System.Text.Json
Imports Npgsql

''' <summary>DTO del catalogo (una casilla del archivo).</summary>
Public Class CasillaInicialDTO
    ''' <summary>
    ''' Empty-string defaults remain when the JSON omits a field; an explicit null in the file
    ''' still sets Nothing.
    ''' </summary>
    Public Property Clave As String = ""
    Public Property Superficie As String = ""
    Public Property Modulo As String = ""
    Public Property Formulario As String = ""
    Public Property Texto As String = ""
    Public Property Fabrica As Boolean
    Public Property Valor As Boolean
    ''' <summary>
    ''' Cambiada, CambiadaPor and CambiadaEn are filled only by Listar, from the stored row,
    ''' never from the catalog file.
    ''' </summary>
    Public Property Cambiada As Boolean
    Public Property CambiadaPor As String = ""
    Public Property CambiadaEn As DateTime?
End Class

''' <summary>Lo que el portal envia para guardar una casilla.
''' Valor Nothing significa regresar la casilla a su valor de fabrica.</summary>
Public Class GuardarCasillaInicialDTO
    Public Property Clave As String = ""
    Public Property Valor As Boolean?
End Class

''' <summary>
''' Casillas de opcion que los formularios marcan o dejan apagadas al
''' abrir. El valor de cada una se resuelve en este orden:
'''   1. Elegido por el usuario en el portal (sis_casillas_iniciales).
'''   2. Fabrica, definida en el catalogo JSON (catalogo.json de la carpeta de scripts "casillas").
''' Los formularios llaman ValorInicial(clave) cuando lo consultan. Si no
''' hay nada guardado, regresan al valor de fabrica del catalogo.
''' </summary>
Public Module CasillasInicialesPos

    Public Const PermisoCasillas As String = "sisCasillasIniciales"
    Public Const SuperficieEscritorio As String = "Escritorio"
    Public Const SuperficieWeb As String = "Web"

    ''' <summary>
    ''' Must match a Clave in catalogo.json; otherwise ValorInicial returns False unless a row
    ''' with this key is stored.
    ''' </summary>
    Public Const ClaveApartarPedido As String = "DocumentoVentaForm.chkApartar"

    Private Class ArchivoCatalogo
        Public Property Casillas As List(Of CasillaInicialDTO)
    End Class

    ''' <summary>
    ''' Guarded by candado. Once set it is never cleared, so changes to catalogo.json take
    ''' effect only after the process restarts.
    ''' </summary>
    Private catalogoCache As List(Of CasillaInicialDTO)
    Private ReadOnly candado As New Object

    ''' <summary>
    ''' Catalogo de casillas disponibles, tal como viene en el script.
    ''' Se lee una vez y queda en memoria. Si el archivo falta devuelve
    ''' lista vacia y cada formulario sigue con su valor apagado.
    ''' </summary>
    Public Function Catalogo() As List(Of CasillaInicialDTO)
        SyncLock candado
            If catalogoCache IsNot Nothing Then Return catalogoCache
            Dim ruta As String = System.IO.Path.Combine(
                SistemaBootstrap.ResolverCarpetaScript("casillas"), "catalogo.json")

            Dim casillas As New List(Of CasillaInicialDTO)
            If File.Exists(ruta) Then
                ' Malformed JSON throws here before the cache is assigned, so the next call
                ' tries the file again.
                Dim archivo As ArchivoCatalogo = JsonSerializer.Deserialize(Of ArchivoCatalogo)(
                    File.ReadAllText(ruta),
                    New JsonSerializerOptions With {.PropertyNameCaseInsensitive = True})
                If archivo IsNot Nothing AndAlso archivo.Casillas IsNot Nothing Then
                    casillas = archivo.Casillas
                End If
            End If

            ' A missing file is cached too, as an empty list, and is not looked for again.
            catalogoCache = casillas
            Return casillas
        End SyncLock
    End Function

    ''' <summary>Solo lo que el usuario decidio en el portal, clave -> valor.
    ''' Si la tabla aun no existe en la empresa, devuelve diccionario vacio.</summary>
    Public Function ValoresDecididos() As Dictionary(Of String, Boolean)
        Dim decididos As New Dictionary(Of String, Boolean)(StringComparer.Ordinal)
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' Returning inside Using still closes the connection. A company without the table
            ' behaves as if nothing was decided.
            If Not ExisteTabla(cn) Then Return decididos
            Using cmd As New NpgsqlCommand("SELECT clave, valor FROM sis_casillas_iniciales", cn)
                Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                    While dr.Read()
                        ' Keys are compared ordinally, so they are case-sensitive.
                        decididos(dr.GetString(0)) = dr.GetBoolean(1)
                    End While
                End Using
            End Using
        End Using
        Return decididos
    End Function

    ''' <summary>Valor inicial vigente de una casilla. Si el usuario la
    ''' decidio en el portal, manda ese valor; si no, el de fabrica del
    ''' catalogo. Si la casilla no esta en el catalogo, regresa apagada.</summary>
    Public Function ValorInicial(clave As String) As Boolean
        ' Every call opens a connection and reads the whole table; checking several boxes
        ' costs one query each.
        Dim decididos As Dictionary(Of String, Boolean) = ValoresDecididos()
        Dim decidido As Boolean
        If decididos.TryGetValue(clave, decidido) Then
            Return decidido
        End If
        Dim casilla As CasillaInicialDTO = Catalogo().FirstOrDefault(Function(x) x.Clave = clave)
        ' A key missing from the catalog with nothing stored gives False.
        Return casilla IsNot Nothing AndAlso casilla.Fabrica
    End Function

    ''' <summary>Todas las casillas del catalogo mezcladas con lo que el
    ''' usuario decidio, listas para la pantalla del portal.</summary>
    Public Function Listar() As List(Of CasillaInicialDTO)
        'Lo decidido por el usuario: clave -> valor, usuario, fecha
        Dim decididos As New Dictionary(Of String, (valor As Boolean, usuario As String, fecha As DateTime))(StringComparer.Ordinal)
        ' The LEFT JOIN keeps rows whose user no longer exists; their name comes back as an
        ' empty string.
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            If ExisteTabla(cn) Then
                Using cmd As New NpgsqlCommand("SELECT c.clave, c.valor, COALESCE(u.nombre,''), c.actualizado_en
  FROM sis_casillas_iniciales c LEFT JOIN sis_usuarios u ON u.id = c.usuario_id", cn)
                    Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                        While dr.Read()
                            decididos(dr.GetString(0)) = (dr.GetBoolean(1), dr.GetString(2), dr.GetDateTime(3))
                        End While
                    End Using
                End Using
            End If
        End Using

        Dim salida As New List(Of CasillaInicialDTO)
        For Each base As CasillaInicialDTO In Catalogo()
            ' A new object so the cached catalog entries are never modified; Valor starts at
            ' the factory value.
            Dim dto As New CasillaInicialDTO With {
                .Clave = base.Clave, .Superficie = base.Superficie, .Modulo = base.Modulo,
                .Formulario = base.Formulario, .Texto = base.Texto, .Fabrica = base.Fabrica,
                .Valor = base.Fabrica}
            Dim hecho As (valor As Boolean, usuario As String, fecha As DateTime)
            ' Stored rows whose key is not in the catalog are never listed.
            If decididos.TryGetValue(base.Clave, hecho) Then
                dto.Valor = hecho.valor
                dto.Cambiada = True
                dto.CambiadaPor = hecho.usuario
                dto.CambiadaEn = hecho.fecha
            End If
            salida.Add(dto)
        Next
        ' Sort order is module, form, surface, then text.
        Return salida.OrderBy(Function(x) x.Modulo).ThenBy(Function(x) x.Formulario) _
                     .ThenBy(Function(x) x.Superficie).ThenBy(Function(x) x.Texto).ToList()
    End Function

    ''' <summary>Guarda lo que el usuario decidio. La clave debe existir en
    ''' el catalogo; un valor Nothing borra el registro y la casilla
    ''' regresa a su valor de fabrica.</summary>
    Public Sub Guardar(dto As GuardarCasillaInicialDTO, usuarioId As Integer)
        If dto Is Nothing OrElse String.IsNullOrWhiteSpace(dto.Clave) Then
            Throw New InvalidOperationException("Falta la casilla.")
        End If
        ' Only keys from the catalog can be stored or reset.
        Dim casilla As CasillaInicialDTO = Catalogo().FirstOrDefault(Function(x) x.Clave = dto.Clave)
        If casilla Is Nothing Then
            Throw New InvalidOperationException("La casilla '" & dto.Clave & "' no existe en el catalogo.")
        End If
        ' Read before writing so the log compares the effective value before and after, not
        ' the stored row.
        Dim valorAnterior As Boolean = ValorInicial(casilla.Clave)
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            If Not dto.Valor.HasValue Then
                'Regresar a fabrica: ya no hay registro que guardar
                Using cmd As New NpgsqlCommand("DELETE FROM sis_casillas_iniciales WHERE clave=@c", cn)
                    cmd.Parameters.AddWithValue("@c", casilla.Clave)
                    cmd.ExecuteNonQuery()
                End Using
            Else
                ' ON CONFLICT (clave) needs a unique constraint on clave.
                Using cmd As New NpgsqlCommand("INSERT INTO sis_casillas_iniciales (clave, valor, usuario_id, actualizado_en)
VALUES (@c, @v, @u, CURRENT_TIMESTAMP)
ON CONFLICT (clave) DO UPDATE SET valor=EXCLUDED.valor, usuario_id=EXCLUDED.usuario_id, actualizado_en=EXCLUDED.actualizado_en", cn)
                    cmd.Parameters.AddWithValue("@c", casilla.Clave)
                    cmd.Parameters.AddWithValue("@v", dto.Valor.Value)
                    cmd.Parameters.AddWithValue("@u", usuarioId)
                    cmd.ExecuteNonQuery()
                End Using
            End If
        End Using
        'Lo que se registra en la bitacora: el valor efectivo ya guardado
        'contra el valor anterior, o sea lo realmente vigente
        Dim valorActual As Boolean = If(dto.Valor, casilla.Fabrica)
        ' Example: stored True, factory True, reset gives True -> True, so the row is deleted
        ' but nothing is logged. Stored True, factory False, reset logs "marcada -> sin marcar
        ' (de fabrica)".
        If valorAnterior <> valorActual Then
            Bitacora.RegistrarBitacora("CASILLA_INICIAL", "sis_casillas_iniciales", 0,
                casilla.Modulo & " > " & casilla.Formulario & " > " & casilla.Texto & " (" & casilla.Clave & "): " &
                SiNo(valorAnterior) & " -> " & SiNo(valorActual) & If(dto.Valor.HasValue, "", " (de fabrica)"))
        End If
    End Sub

    Private Function SiNo(v As Boolean) As String
        Return If(v, "marcada", "sin marcar")
    End Function

    Private Function ExisteTabla(cn As NpgsqlConnection) As Boolean
        ' to_regclass yields NULL when no such relation is visible on the search path, so this
        ' gives False instead of raising an error.
        Using cmd As New NpgsqlCommand("SELECT to_regclass('sis_casillas_iniciales') IS NOT NULL", cn)
            Return Convert.ToBoolean(cmd.ExecuteScalar())
        End Using
    End Function

End Module
