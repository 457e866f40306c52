' Reads, saves, marks inactive and sets up company records in tes_empresas for the POS.
' GuardarEmpresa runs its statements one after another on a single open connection: the main
' INSERT or UPDATE, the optional fiscal-name and hidden-section updates, then (for a new company
' only) the catalog clone from company 1 and the tax seeding, then the five tax-slot upserts, and
' last the price-list seeding and renaming. The UI arrays are first padded to fixed lengths, so
' the slot and list loops can index them directly. CatalogosMultiEmpresa and CodigosListaPrecio
' are shared module state that the save and clone paths read.
Imports Npgsql

''' <summary>
''' Carries one company's form values into GuardarEmpresa. An Id of 0 means insert, and any other
''' value updates that row.
''' </summary>
Public Class EmpresaGuardarDTO
    Public Property Id As Integer
    Public Property Codigo As String
    Public Property Nombre As String
    Public Property Rfc As String
    Public Property RepresentanteLegal As String
    Public Property Direccion As String
    Public Property CodigoPostal As String
    Public Property Ciudad As String
    Public Property Estado As String
    Public Property Telefono As String
    Public Property Telefono2 As String
    Public Property Celular As String
    Public Property PaginaWeb As String
    Public Property Correo As String
    Public Property Activo As Boolean
    Public Property PermiteVenderSinExistencia As Boolean
    ''' <summary>
    ''' Defaults to True, which matches the COALESCE(...,TRUE) that ObtenerEmpresaDetalle applies
    ''' when it reads the column.
    ''' </summary>
    Public Property ExigirInsumoParaProducir As Boolean = True
    ''' <summary>
    ''' With no value, the column is written as NULL.
    ''' </summary>
    Public Property LimiteDiferenciaCaja As Decimal?
    Public Property RegimenFiscal As String
    ''' <summary>
    ''' Nothing leaves nombre_fiscal untouched on save. Text that is empty after trimming is stored
    ''' as NULL.
    ''' </summary>
    Public Property NombreFiscal As String
    ''' <summary>
    ''' Nothing leaves corte_secciones_ocultas untouched. Any other value is stored only after
    ''' CorteTicketConfigPos.Normalizar has processed it.
    ''' </summary>
    Public Property CorteSeccionesOcultas As String
    ''' <summary>
    ''' Index 0 maps to tax slot 1. A null or short array is padded to five entries and entries past
    ''' the fifth are ignored; the same holds for ActivosImpuesto.
    ''' </summary>
    Public Property NombresImpuesto As String()
    Public Property ActivosImpuesto As Boolean()
    ''' <summary>
    ''' Positions follow CodigosListaPrecio, so NombresLista(2) renames MAYOREO. Blank entries leave
    ''' the current name in place.
    ''' </summary>
    Public Property NombresLista As String()
End Class

Public Module EmpresasPos

    '==== Catalogos que un puesto POS maneja POR EMPRESA -------------------------
    '  Una empresa NUEVA los clona desde el maestro (empresa_id=1).
    Public ReadOnly CatalogosMultiEmpresa As HashSet(Of String) =
        New HashSet(Of String)(
        {"cat_impuestos", "cat_formas_pago", "cat_marcas", "cat_zonas",
         "cat_grupos_clientes", "cat_grupos_proveedores", "cat_listas_precios",
         "sis_monedas", "cat_unidades_medida", "cat_lineas_articulo",
         "cat_grupos_articulo", "cat_vendedores", "cat_surtidores"},
        StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' The order must stay aligned with the NombresLista indices. The codes must equal the ones
    ''' SembrarListasPrecioEmpresa seeds, or the rename UPDATE matches no row.
    ''' </summary>
    Private ReadOnly CodigosListaPrecio() As String = {"PUBLICO", "MEDIO", "MAYOREO", "ESPDIST", "RUTA"}

    '==== Listado / detalle ------------------------------------------------------

    Public Function ObtenerEmpresasParaGrid() As DataTable
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' activo is turned into the text 'Si'/'No' for display, so this grid column holds
            ' strings rather than booleans.
            Using dad As New NpgsqlDataAdapter("SELECT id, codigo, nombre, rfc, ciudad, estado, telefono, CASE WHEN activo=true THEN 'Si' ELSE 'No' END activo FROM tes_empresas ORDER BY nombre", cn)
                dad.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    Public Function ObtenerEmpresaDetalle(empresaId As Integer) As DataTable
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' COALESCE makes a NULL exigir_insumo_para_producir read as TRUE and a NULL
            ' nombre_fiscal or corte_secciones_ocultas read as ''. An unknown id gives an empty
            ' table.
            Using dad As New NpgsqlDataAdapter("SELECT codigo, nombre, rfc, representante_legal, direccion, codigo_postal, ciudad, estado, telefono, telefono2, celular, pagina_web, correo, activo, logo, permite_vender_sin_existencia, COALESCE(exigir_insumo_para_producir,TRUE) exigir_insumo_para_producir, limite_diferencia_caja, regimen_fiscal, csd_cargado_fecha, COALESCE(nombre_fiscal,'') nombre_fiscal, COALESCE(corte_secciones_ocultas,'') corte_secciones_ocultas FROM tes_empresas WHERE id=@id", cn)
                dad.SelectCommand.Parameters.AddWithValue("@id", empresaId)
                dad.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    Public Function ObtenerListasPrecioEmpresa(empresaId As Integer) As DataTable
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' There is no ORDER BY, so row order is whatever the database returns.
            Using dad As New NpgsqlDataAdapter("SELECT codigo, nombre FROM cat_listas_precios WHERE empresa_id=@e", cn)
                dad.SelectCommand.Parameters.AddWithValue("@e", empresaId)
                dad.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    '==== Guardar alta/edicion + impuestos + listas ------------------------------

    Public Function GuardarEmpresa(dto As EmpresaGuardarDTO) As Integer
        ' Id 0 picks the INSERT path and also turns on catalog cloning further down.
        Dim esNueva = (dto.Id = 0)
        ' Always yields exactly five strings, with "" for any that are missing, so the slot loop
        ' below can index 0..4.
        Dim nombres = NormalizarTexto(dto.NombresImpuesto, 5)
        Dim activos = NormalizarBool(dto.ActivosImpuesto, 5)
        Dim nombresLista = NormalizarTexto(dto.NombresLista, CodigosListaPrecio.Length)

        ' Only the UPDATE casts codigo and rfc to citext.
        Dim sql = If(esNueva,
            "INSERT INTO tes_empresas(codigo,nombre,rfc,representante_legal,direccion,codigo_postal,ciudad,estado,telefono,telefono2,celular,pagina_web,correo,activo,permite_vender_sin_existencia,exigir_insumo_para_producir,limite_diferencia_caja,regimen_fiscal) VALUES(@codigo,@nombre,@rfc,@rep,@dir,@cp,@ciudad,@estado,@tel,@tel2,@cel,@web,@correo,@activo,@pvse,@eip,@limdif,@regfis)",
            "UPDATE tes_empresas SET codigo=@codigo::citext,nombre=@nombre,rfc=@rfc::citext,representante_legal=@rep,direccion=@dir,codigo_postal=@cp,ciudad=@ciudad,estado=@estado,telefono=@tel,telefono2=@tel2,celular=@cel,pagina_web=@web,correo=@correo,activo=@activo,permite_vender_sin_existencia=@pvse,exigir_insumo_para_producir=@eip,limite_diferencia_caja=@limdif,regimen_fiscal=@regfis WHERE id=@id")

        ' For an edit this stays dto.Id. For a new company it is replaced once the INSERT has run,
        ' and every later statement uses it.
        Dim empresaNuevaId = dto.Id
        Using cn = Conexion.ObtenerConexion()
            cn.Open()

            Using com = New NpgsqlCommand(sql, cn)
                If Not esNueva Then com.Parameters.AddWithValue("@id", dto.Id)
                com.Parameters.AddWithValue("@codigo", dto.Codigo)
                com.Parameters.AddWithValue("@nombre", dto.Nombre)
                ' If(CObj(x), DBNull.Value) turns a Nothing string into DBNull so it is stored as
                ' SQL NULL. codigo and nombre get no such conversion.
                com.Parameters.AddWithValue("@rfc", If(CObj(dto.Rfc), DBNull.Value))
                com.Parameters.AddWithValue("@rep", If(CObj(dto.RepresentanteLegal), DBNull.Value))
                com.Parameters.AddWithValue("@dir", If(CObj(dto.Direccion), DBNull.Value))
                com.Parameters.AddWithValue("@cp", If(CObj(dto.CodigoPostal), DBNull.Value))
                com.Parameters.AddWithValue("@ciudad", If(CObj(dto.Ciudad), DBNull.Value))
                com.Parameters.AddWithValue("@estado", If(CObj(dto.Estado), DBNull.Value))
                com.Parameters.AddWithValue("@tel", If(CObj(dto.Telefono), DBNull.Value))
                com.Parameters.AddWithValue("@tel2", If(CObj(dto.Telefono2), DBNull.Value))
                com.Parameters.AddWithValue("@cel", If(CObj(dto.Celular), DBNull.Value))
                com.Parameters.AddWithValue("@web", If(CObj(dto.PaginaWeb), DBNull.Value))
                com.Parameters.AddWithValue("@correo", If(CObj(dto.Correo), DBNull.Value))
                com.Parameters.AddWithValue("@activo", dto.Activo)
                com.Parameters.AddWithValue("@pvse", dto.PermiteVenderSinExistencia)
                com.Parameters.AddWithValue("@eip", dto.ExigirInsumoParaProducir)
                com.Parameters.AddWithValue("@limdif", If(dto.LimiteDiferenciaCaja.HasValue, CObj(dto.LimiteDiferenciaCaja.Value), DBNull.Value))
                com.Parameters.AddWithValue("@regfis", If(CObj(dto.RegimenFiscal), DBNull.Value))
                com.ExecuteNonQuery()
                ' The new id has to be read right after the INSERT, because the fiscal-name, tax
                ' and list statements key on it.
                If esNueva Then empresaNuevaId = CInt(CompatibilidadPg.LastInsertedId(com))
            End Using

            '--- Razon social fiscal + zonas ocultas del corte z, fuera del
            '   INSERT/UPDATE principal. NULL = se omite la columna.
            If dto.NombreFiscal IsNot Nothing Then
                ' NULLIF(TRIM(...),'') stores a blank or whitespace-only name such as "  " as NULL
                ' instead of an empty string.
                Using comN = New NpgsqlCommand("UPDATE tes_empresas SET nombre_fiscal=NULLIF(TRIM(@nf),'') WHERE id=@id", cn)
                    comN.Parameters.AddWithValue("@nf", dto.NombreFiscal)
                    comN.Parameters.AddWithValue("@id", empresaNuevaId)
                    comN.ExecuteNonQuery()
                End Using
            End If
            If dto.CorteSeccionesOcultas IsNot Nothing Then
                Using comC = New NpgsqlCommand("UPDATE tes_empresas SET corte_secciones_ocultas=@cso WHERE id=@id", cn)
                    comC.Parameters.AddWithValue("@cso", CorteTicketConfigPos.Normalizar(dto.CorteSeccionesOcultas))
                    comC.Parameters.AddWithValue("@id", empresaNuevaId)
                    comC.ExecuteNonQuery()
                End Using
            End If

            '--- Catalogos con aislamiento por empresa: la empresa NUEVA clona las
            '   tablas de CatalogosMultiEmpresa desde el maestro (empresa_id=1) y
            '   siembra los impuestos default.
            If esNueva Then ClonarCatalogosParaEmpresaNueva(cn, empresaNuevaId)

            '--- Impuestos parametrizables (slots 1..5)
            For slot = 1 To 5
                ' Upsert keyed on (empresa_id, slot): the row is inserted the first time and has
                ' its name and active flag replaced on later saves.
                Using impC = New NpgsqlCommand("INSERT INTO tes_empresas_impuestos (empresa_id, slot, nombre, activo) VALUES (@e, @s, @n, @a) ON CONFLICT (empresa_id,slot) DO UPDATE SET nombre=@n, activo=@a", cn)
                    impC.Parameters.AddWithValue("@e", empresaNuevaId)
                    impC.Parameters.AddWithValue("@s", slot)
                    ' slot - 1 converts the 1-based slot to the 0-based UI array index.
                    impC.Parameters.AddWithValue("@n", nombres(slot - 1).Trim())
                    impC.Parameters.AddWithValue("@a", activos(slot - 1))
                    impC.ExecuteNonQuery()
                End Using
            Next

            '--- Nombres de listas de precio: SIEMPRE se siembran las listas default
            '   (alta y re-guardado) y despues se aplican los nombres escritos.
            SembrarListasPrecioEmpresa(cn, empresaNuevaId)

            For i = 0 To CodigosListaPrecio.Length - 1
                ' Blank entries are skipped. For example, {"", "Medio mayoreo"} renames only MEDIO
                ' and keeps the current name of every other list.
                If String.IsNullOrWhiteSpace(nombresLista(i)) Then Continue For
                ' The citext cast makes the code comparison case-insensitive.
                Using liC = New NpgsqlCommand("UPDATE cat_listas_precios SET nombre=@n WHERE empresa_id=@e AND codigo=@c::citext", cn)
                    liC.Parameters.AddWithValue("@n", nombresLista(i).Trim())
                    liC.Parameters.AddWithValue("@e", empresaNuevaId)
                    liC.Parameters.AddWithValue("@c", CodigosListaPrecio(i))
                    liC.ExecuteNonQuery()
                End Using
            Next
        End Using
        Return empresaNuevaId
    End Function

    ''' <summary>
    ''' Replaces the logo bytes of one company. An id that matches no row updates nothing and raises
    ''' no error.
    ''' </summary>
    Public Sub GuardarLogo(empresaId As Integer, contenido As Byte())
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using com = New NpgsqlCommand("UPDATE tes_empresas SET logo=@logo WHERE id=@id", cn)
                com.Parameters.AddWithValue("@logo", contenido)
                com.Parameters.AddWithValue("@id", empresaId)
                com.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Marks the company inactive with activo=false and leaves the row and its related data in
    ''' place.
    ''' </summary>
    Public Sub DesactivarEmpresa(empresaId As Integer)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using com = New NpgsqlCommand("UPDATE tes_empresas SET activo=false WHERE id=@id", cn)
                com.Parameters.AddWithValue("@id", empresaId)
                com.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    '==== Clon de catalogos por empresa ------------------------------------------

    Public Sub ClonarCatalogosParaEmpresaNueva(cn As NpgsqlConnection, empresaId As Integer)
        ' Company 1 is the clone source, so cloning into it is skipped. Otherwise each catalog
        ' table is copied and the default taxes are seeded afterwards.
        If empresaId = 1 Then Return
        For Each tabla In CatalogosMultiEmpresa
            ClonarTablaCatalogo(cn, tabla, empresaId)
        Next
        SembrarImpuestosEmpresaNueva(cn, empresaId)
    End Sub

    Private Sub ClonarTablaCatalogo(cn As NpgsqlConnection, tabla As String, empresaId As Integer)
        ' Tables that do not exist or that lack an empresa_id column are skipped without error.
        If Not Bitacora.ExisteTabla(cn, Conexion.BaseDatos, tabla) Then Return
        If Not Bitacora.ExisteColumna(cn, Conexion.BaseDatos, tabla, "empresa_id") Then Return

        Dim cols As New List(Of String)
        ' Gathers the copyable columns in table order. id, empresa_id and the timestamp columns
        ' are left out so the database fills them for the new rows.
        Using cmd = New NpgsqlCommand("SELECT column_name FROM information_schema.columns WHERE table_schema=current_schema() AND table_name=@tabla AND column_name NOT IN ('id','empresa_id','created_at','updated_at') ORDER BY ordinal_position", cn)
            cmd.Parameters.AddWithValue("@tabla", tabla)
            Using dr = cmd.ExecuteReader()
                While dr.Read()
                    cols.Add(dr.GetString(0))
                End While
            End Using
        End Using
        ' If the table has no other columns, there is nothing to copy.
        If cols.Count = 0 Then Return

        ' The same comma-joined list is used in both the INSERT target and the SELECT, so the
        ' columns line up position by position.
        Dim lista = String.Join(",", cols)
        '  Idempotente: solo clona si la nueva empresa aun no tiene filas en esa tabla.
        Dim sql = "INSERT INTO " & tabla & " (empresa_id," & lista & ") " &
                  "SELECT @empresaId," & lista & " FROM " & tabla & " o WHERE o.empresa_id=1 " &
                  "AND NOT EXISTS (SELECT 1 FROM " & tabla & " x WHERE x.empresa_id=@empresaId)"
        Using cmd = New NpgsqlCommand(sql, cn)
            cmd.Parameters.AddWithValue("@empresaId", empresaId)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    '  Slots 1 y 2 activos (IVA, IEPS); 3 a 5 vacios e inactivos.
    Private Sub SembrarImpuestosEmpresaNueva(cn As NpgsqlConnection, empresaId As Integer)
        ' Defaults: slots 1 and 2 are named IVA and IEPS and active; slots 3 to 5 are blank and
        ' inactive.
        If Not Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "tes_empresas_impuestos") Then Return
        Dim pares =
            {New With {.Slot = 1, .Nombre = "IVA", .Activo = True},
             New With {.Slot = 2, .Nombre = "IEPS", .Activo = True},
             New With {.Slot = 3, .Nombre = "", .Activo = False},
             New With {.Slot = 4, .Nombre = "", .Activo = False},
             New With {.Slot = 5, .Nombre = "", .Activo = False}}
        For Each p In pares
            ' ON CONFLICT DO NOTHING keeps any slot row that already exists instead of overwriting
            ' it.
            Using cmd = New NpgsqlCommand("INSERT INTO tes_empresas_impuestos (empresa_id, slot, nombre, activo) VALUES (@e, @s, @n, @a) ON CONFLICT DO NOTHING", cn)
                cmd.Parameters.AddWithValue("@e", empresaId)
                cmd.Parameters.AddWithValue("@s", p.Slot)
                cmd.Parameters.AddWithValue("@n", p.Nombre)
                cmd.Parameters.AddWithValue("@a", p.Activo)
                cmd.ExecuteNonQuery()
            End Using
        Next
    End Sub

    '  Siembra las 5 listas de precio default (PUBLICO es la predeterminada).
    '  Idempotente: ON CONFLICT DO NOTHING si ya existen.
    Public Sub SembrarListasPrecioEmpresa(cn As NpgsqlConnection, empresaId As Integer)
        ' Does nothing when cat_listas_precios is missing. Each seeded list is inserted as active,
        ' and only PUBLICO has es_default true.
        If Not Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "cat_listas_precios") Then Return
        Dim listas =
            {New With {.Codigo = "PUBLICO", .Nombre = "Publico", .Orden = 1, .EsDefault = True},
             New With {.Codigo = "MEDIO", .Nombre = "MedMay", .Orden = 2, .EsDefault = False},
             New With {.Codigo = "MAYOREO", .Nombre = "Mayoreo", .Orden = 3, .EsDefault = False},
             New With {.Codigo = "ESPDIST", .Nombre = "Distribuidor", .Orden = 4, .EsDefault = False},
             New With {.Codigo = "RUTA", .Nombre = "Ruta", .Orden = 5, .EsDefault = False}}
        For Each lp In listas
            Using cmd = New NpgsqlCommand("INSERT INTO cat_listas_precios (empresa_id,codigo,nombre,orden,es_default,activo) VALUES (@e, @c, @n, @o, @d, true) ON CONFLICT DO NOTHING", cn)
                cmd.Parameters.AddWithValue("@e", empresaId)
                cmd.Parameters.AddWithValue("@c", lp.Codigo)
                cmd.Parameters.AddWithValue("@n", lp.Nombre)
                cmd.Parameters.AddWithValue("@o", lp.Orden)
                cmd.Parameters.AddWithValue("@d", lp.EsDefault)
                cmd.ExecuteNonQuery()
            End Using
        Next
    End Sub

    '==== Normalizacion arrays de UI basados en 0 --------------------------------

    Private Function NormalizarTexto(origen As String(), tamano As Integer) As String()
        ' Dim arr(tamano - 1) creates tamano elements, since the bound is the last index.
        Dim arr(tamano - 1) As String
        For i = 0 To tamano - 1
            ' A null array, a missing position or a null entry all become "". For example, {"IVA"}
            ' with tamano 5 gives {"IVA","","","",""}.
            arr(i) = If(origen IsNot Nothing AndAlso i < origen.Length AndAlso origen(i) IsNot Nothing, origen(i), "")
        Next
        Return arr
    End Function

    Private Function NormalizarBool(origen As Boolean(), tamano As Integer) As Boolean()
        Dim arr(tamano - 1) As Boolean
        For i = 0 To tamano - 1
            ' Missing or out-of-range positions become False, so a tax slot is active only when
            ' the UI sent True for it.
            arr(i) = origen IsNot Nothing AndAlso i < origen.Length AndAlso origen(i)
        Next
        Return arr
    End Function

End Module
