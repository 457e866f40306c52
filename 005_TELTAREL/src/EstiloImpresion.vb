Imports System.Text.RegularExpressions
Imports Npgsql

''' <summary>Las formas que dibuja el sistema con GDI en vez de los RDLC usan un solo estilo de
''' letra, el que marca la configuracion. Asi se cambia tamano y letra aqui y las ven todos los
''' reportes disenados en Visual Basic, con la impresion directa y la vista previa, sin tocar cada
''' pantalla.</summary>
Public Class EstiloImpresionDTO
    ''' <summary>
    ''' These defaults match the column defaults created in Asegurar.
    ''' </summary>
    Public Property Fuente As String = "Arial"
    Public Property TamanoTitulo As Decimal = 10D
    Public Property TamanoEncabezado As Decimal = 8.5D
    Public Property TamanoCelda As Decimal = 8.5D
End Class

Public Module EstiloImpresionPos

    ''' <summary>Se asegura de que existan las cuatro columnas de letra.</summary>
    Public Sub Asegurar(cn As NpgsqlConnection)
        ' IF NOT EXISTS makes this safe to repeat. It runs before every read and write, so a
        ' database without these columns gets them first. numeric(4,1) keeps one decimal.
        Using cmd As New NpgsqlCommand("ALTER TABLE sis_empresa_configuracion ADD COLUMN IF NOT EXISTS reporte_fuente varchar(60) NOT NULL DEFAULT 'Arial';" &
                "ALTER TABLE sis_empresa_configuracion ADD COLUMN IF NOT EXISTS reporte_tamano_titulo numeric(4,1) NOT NULL DEFAULT 10.0;" &
                "ALTER TABLE sis_empresa_configuracion ADD COLUMN IF NOT EXISTS reporte_tamano_encabezado numeric(4,1) NOT NULL DEFAULT 8.5;" &
                "ALTER TABLE sis_empresa_configuracion ADD COLUMN IF NOT EXISTS reporte_tamano_celda numeric(4,1) NOT NULL DEFAULT 8.5", cn)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Lee el estilo; si no hay nada guardado entrega los de siempre.</summary>
    Public Function Obtener() As EstiloImpresionDTO
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Asegurar(cn)
            ' Only the first configuration row by id is read.
            Using cmd As New NpgsqlCommand("SELECT reporte_fuente, reporte_tamano_titulo, reporte_tamano_encabezado, reporte_tamano_celda FROM sis_empresa_configuracion ORDER BY id LIMIT 1", cn)
                Using dr = cmd.ExecuteReader
                    If Not dr.Read Then Return New EstiloImpresionDTO()
                    Return New EstiloImpresionDTO With {
                        .Fuente = dr.GetString(0),
                        .TamanoTitulo = dr.GetDecimal(1),
                        .TamanoEncabezado = dr.GetDecimal(2),
                        .TamanoCelda = dr.GetDecimal(3)}
                End Using
            End Using
        End Using
    End Function

    ''' <summary>Guarda el estilo para los reportes impresos.</summary>
    Public Sub Guardar(dto As EstiloImpresionDTO, usuarioId As Integer)

        If dto Is Nothing Then Throw New ArgumentException("Falta el estilo.")
        Dim familia = (If(dto.Fuente, "")).Trim()
        ' The 60-character limit matches the varchar(60) column.
        If familia = "" OrElse familia.Length > 60 OrElse Not Regex.IsMatch(familia, "^[A-Za-z0-9 ]+$") Then
            Throw New ArgumentException("Escribe el nombre de una letra instalada (solo letras, numeros y espacios), por ejemplo Arial.")
        End If
        ' Sizes are clamped to 6–20 points, e.g. 4 becomes 6, 24 becomes 20, and 8.5 is unchanged.
        Dim tope = Function(v As Decimal) Math.Max(6D, Math.Min(20D, v))

        ' The previous style is read before the update so the log can record old -> new.
        Dim previo = Obtener()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Asegurar(cn)
            ' With no WHERE clause this updates every row. On an empty table nothing is stored and
            ' Obtener keeps returning the defaults.
            Using cmd As New NpgsqlCommand("UPDATE sis_empresa_configuracion SET reporte_fuente=@f, reporte_tamano_titulo=@t, reporte_tamano_encabezado=@e, reporte_tamano_celda=@c", cn)
                cmd.Parameters.AddWithValue("@f", familia)
                cmd.Parameters.AddWithValue("@t", tope(dto.TamanoTitulo))
                cmd.Parameters.AddWithValue("@e", tope(dto.TamanoEncabezado))
                cmd.Parameters.AddWithValue("@c", tope(dto.TamanoCelda))
                cmd.ExecuteNonQuery()
            End Using
        End Using

        ' The log records the clamped values, not the ones requested.
        Bitacora.RegistrarBitacora("ESTILO_IMPRESION", "sis_empresa_configuracion", 1, "Reportes impresos: " & previo.Fuente & " " & previo.TamanoTitulo & "/" & previo.TamanoEncabezado & "/" & previo.TamanoCelda & " -> " & familia & " " & tope(dto.TamanoTitulo) & "/" & tope(dto.TamanoEncabezado) & "/" & tope(dto.TamanoCelda))
    End Sub

End Module
