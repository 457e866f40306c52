Imports Npgsql

''' <summary>
''' Declara el origen (p. ej. RESETEO) en la sesion de BD antes de un movimiento masivo de
''' existencias o catalogo, para que la auditoria lo distinga de la captura humana, y al
''' desecharse restaura las banderas de sesion que hubiera.
''' </summary>
Friend NotInheritable Class MarcaOrigenExistencias
    Implements IDisposable

    Private ReadOnly cn As NpgsqlConnection
    Private ReadOnly tx As NpgsqlTransaction
    Private ReadOnly origenPrevio As String
    Private ReadOnly usuarioPrevio As String

    ''' <summary>
    ''' Use in a Using block: the constructor marks the session and Dispose puts back what was
    ''' there. The previous values are read before anything is written.
    ''' </summary>
    Friend Sub New(cn As NpgsqlConnection, tx As NpgsqlTransaction, origen As String, usuarioId As Integer?)
        Me.cn = cn
        Me.tx = tx
        ' Guarda las banderas de sesion previas (vacio si no estaban) para restaurarlas al salir.
        origenPrevio = LeerParametro("teltarel.origen")
        usuarioPrevio = LeerParametro("teltarel.usuario")
        ' Declara que lo que sigue es un movimiento masivo (no captura humana).
        Escribir(AuditoriaExistenciasPos.Sanitizar(origen), If(usuarioId.HasValue, usuarioId.Value.ToString(), ""))
    End Sub

    Private Function LeerParametro(nombre As String) As String
        Dim v As String = ""
        CompatibilidadPg.IntentarSinRomperTransaccion(tx, "leerparam", Sub()
                                                                           ' The true argument makes current_setting return
                                                                           ' NULL for an unset setting instead of raising an
                                                                           ' error; NULL is kept as "".
                                                                           Using cmd As New NpgsqlCommand("SELECT current_setting(@n, true)", cn)
                                                                               cmd.Transaction = tx
                                                                               cmd.Parameters.AddWithValue("@n", nombre)
                                                                               Dim o = cmd.ExecuteScalar()
                                                                               If o IsNot Nothing AndAlso Not IsDBNull(o) Then v = o.ToString()
                                                                           End Using
                                                                       End Sub)
        Return v
    End Function

    Private Sub Escribir(origen As String, usuario As String)
        CompatibilidadPg.IntentarSinRomperTransaccion(tx, "marcaorigen", Sub()
                                                                             ' With false, the settings last for the whole
                                                                             ' session, past Commit, which is why Dispose must
                                                                             ' restore them.
                                                                             Using cmd As New NpgsqlCommand("SELECT set_config('teltarel.origen', @o, false), set_config('teltarel.usuario', @u, false)", cn)
                                                                                 cmd.Transaction = tx
                                                                                 cmd.Parameters.AddWithValue("@o", If(origen, ""))
                                                                                 cmd.Parameters.AddWithValue("@u", If(usuario, ""))
                                                                                 cmd.ExecuteNonQuery()
                                                                             End Using
                                                                         End Sub)
    End Sub

    ''' <summary>
    ''' A flag that was unset before is restored as "", not removed.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Reinstala las banderas previas (vacias si no habia).
        Escribir(If(origenPrevio, ""), If(usuarioPrevio, ""))
    End Sub
End Class
