Imports Npgsql

' ================================================================
'  AvisosSistemaPos
'  Unico punto de verdad para asuntos pendientes del sistema que
'  conviene mostrarle a la persona en la estacion de trabajo:
'  actualizacion que no se aplico, videos pendientes de subir,
'  errores del cliente, usuarios del checador sin homologar,
'  catalogos SAT vacios, secuencias fuera de bloque, error del
'  catalogo SAT y errores de otras empresas. Si desaparece el
'  asunto, desaparece el aviso.
' ================================================================
Public Module AvisosSistemaPos

    ' Aviso del catalogo SAT que no pudo actualizarse. No se guarda en
    ' la base: vive mientras el sistema este en pie.
    Public ErrorCatalogoSat As String = ""

    ' Errores pendientes en OTRAS empresas. Al igual que
    ' ErrorCatalogoSat, no se persiste en BD.
    Public ReadOnly ErroresOtrasEmpresas As New System.Collections.Concurrent.ConcurrentDictionary(Of String, String)

    ' Secuencias del catalogo que se encontraron FUERA DE BLOQUE.
    Public SecuenciasFueraDeBloque As String = ""

    ' Lista ordenada para la superficie operativa visible.
    Public Function Obtener() As List(Of String)
        ' The list order is the display order: update, videos, database checks, out-of-block
        ' sequences, SAT error, then other companies.
        Dim avisos As New List(Of String)

        ' 0) Actualizacion del sistema que no se pudo aplicar.
        Dim actualizacion = ActualizacionVerificadaPos.AvisoDeActualizacionQueNoLevanto()
        If actualizacion <> "" Then avisos.Add(actualizacion)

        ' 1) Videos pendientes de subir.
        avisos.AddRange(VideoPos.AvisosDeVideo())

        ' One failure in this block skips the remaining database checks and adds a single
        ' error notice. Notices before and after the block are still added.
        Try
            Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
                cn.Open()

                ' Errores pendientes del cliente. Si todos se corrigieron,
                ' el aviso desaparece solo.
                Dim avisoErroresCliente As String = ErroresClientePos.Aviso(cn)
                If avisoErroresCliente <> "" Then avisos.Add(avisoErroresCliente)

                ' Checadores: usuarios que ya vinieron pero todavia no se
                ' han homologado a un empleado de nomina.
                Using cmd As New NpgsqlCommand( _
                    "SELECT CASE WHEN to_regclass('chk_empleados_reloj') IS NULL THEN '' " & _
                    "ELSE (SELECT COALESCE(string_agg('#' || numero_checada || ' ' || COALESCE(NULLIF(nombre,''),'?'), ', ' ORDER BY numero_checada),'') " & _
                    "FROM chk_empleados_reloj WHERE empleado_id IS NULL AND activo) END", cn)
                    ' to_regclass returns NULL for a missing table, so a company without the
                    ' clock table yields an empty string instead of an error.
                    Dim pendientesChecador As String = Convert.ToString(cmd.ExecuteScalar())
                    If pendientesChecador <> "" Then
                        avisos.Add("Usuarios del checador sin empleado de nomina (no entran a la prenomina): " & _
                                   pendientesChecador & ". Checadores > Homologar empleados.")
                    End If
                End Using

                ' Catalogos SAT (claves de producto/servicio y de unidad) vacios:
                ' sin ellos no se puede comprobar ni facturar un articulo. Se
                ' revisan con to_regclass para no chocar en una empresa aun no
                ' migrada. Si esta lleno, el aviso desaparece solo.
                For Each cat As ValueTuple(Of String, String) In _
                    {("cat_sat_clave_prod_serv", "claves de producto/servicio"), _
                     ("cat_sat_clave_unidad", "claves de unidad")}
                    Using cmd As New NpgsqlCommand( _
                        "SELECT CASE WHEN to_regclass(@t) IS NULL THEN false ELSE true END", cn)
                        cmd.Parameters.AddWithValue("@t", cat.Item1)
                        ' When the table does not exist, this catalog is skipped without any
                        ' notice.
                        If Not Convert.ToBoolean(cmd.ExecuteScalar()) Then Continue For
                    End Using
                    ' The table name is concatenated into the SQL, and it comes only from the
                    ' fixed pair list above.
                    Using cmd As New NpgsqlCommand( _
                        "SELECT EXISTS (SELECT 1 FROM " & cat.Item1 & ")", cn)
                        ' EXISTS stops at the first row, so a large catalog is never counted
                        ' in full.
                        If Not Convert.ToBoolean(cmd.ExecuteScalar()) Then
                            avisos.Add("El catalogo del SAT de " & cat.Item2 & " esta VACIO: " & _
                                       "no se puede comprobar ni facturar ningun articulo.")
                        End If
                    End Using
                Next
            End Using
        Catch ex As Exception
            avisos.Add("No se pudieron revisar los avisos del sistema: " & ex.Message)
        End Try

        ' 2) Secuencias del catalogo que se encontraron fuera de bloque.
        If SecuenciasFueraDeBloque <> "" Then avisos.Add(SecuenciasFueraDeBloque)

        ' 3) Error vigente del catalogo SAT.
        If ErrorCatalogoSat <> "" Then avisos.Add(ErrorCatalogoSat)

        ' 4) Errores pendientes en otras empresas.
        avisos.AddRange(ErroresOtrasEmpresas.Values)

        ' The notices from ErroresOtrasEmpresas come from a concurrent dictionary, so their
        ' order among themselves is not fixed.
        Return avisos
    End Function

End Module
