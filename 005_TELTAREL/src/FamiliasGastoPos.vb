' Keeps the Treasury expense-family catalog in PostgreSQL. At startup Asegurar creates the tables
' and columns, seeds the base families and concepts from FamiliasBase, adds the late-payroll
' concept, strips a system prefix from expense document notes, and sends every concept still
' without a family through the ordered regex dictionary in Clasificar. Each one-off step runs in
' its own transaction and records a marker in sis_migraciones through MarcaPuesta and PonerMarca,
' so later starts skip it; the orphan sweep runs on every start. Families are located by
' clave_base, which ties stored rows to the keys declared here, and the POR_CLASIFICAR family is
' the fallback for anything unrecognised.
Imports Npgsql
Imports NpgsqlTypes

''' <summary>
''' Capa de migracion y gestion del catalogo de familias de gasto de Tesoreria. Las familias
''' son la base clasificadora de los conceptos de gasto.
''' </summary>
Public Module FamiliasGastoPos

    ''' <summary>Marca del sembrado base de familias y conceptos en sis_migraciones.</summary>
    Public Const MarcaSiembra As String = "FG20260927"

    ''' <summary>Marca de la migracion de conceptos existentes a familias (ClasificarHuerfanos).</summary>
    Public Const MarcaMigracion As String = "FM20260927"

    ''' <summary>
    ''' Family keys stored in cat_familias_gasto.clave_base; lookups in SembrarNominaExtemporanea
    ''' and ClasificarHuerfanos match on these exact values.
    ''' </summary>
    Public Const ClaveNomina As String = "NOMINA"
    Public Const ClaveSocio As String = "RETIRO_SOCIO"
    ''' <summary>
    ''' Fallback family for concepts the dictionary cannot place; ClasificarHuerfanos does nothing
    ''' at all unless a family with this key exists.
    ''' </summary>
    Public Const ClavePorClasificar As String = "POR_CLASIFICAR"
    ''' <summary>
    ''' Not a family key and never seeded: it is only a verdict returned by Clasificar, which
    ''' ClasificarHuerfanos turns into "put in POR_CLASIFICAR and deactivate".
    ''' </summary>
    Public Const NoEsGasto As String = "NO_ES_GASTO"

    ''' <summary>
    ''' Catalogo inicial de familias de gasto para el POS. Cada familia trae los conceptos
    ''' que agrupa; los prestamos de la familia Nomina se ligan al concepto de prestamo de
    ''' la nomina. Los retiros del socio NO cuentan en la utilidad.
    ''' </summary>
    Public Class ConceptoBase
        Public Property Nombre As String
        ''' <summary>
        ''' When true and an active payroll loan concept exists, seeding fills nom_concepto_id with
        ''' it, and ClasificarHuerfanos later routes any concept with nom_concepto_id to NOMINA.
        ''' </summary>
        Public Property EsPrestamo As Boolean
    End Class

    ''' <summary>
    ''' Template of one base family; Clave becomes clave_base, and the flags are written to the
    ''' matching columns only when the family is first inserted.
    ''' </summary>
    Public Class FamiliaBase
        Public Property Clave As String
        Public Property Nombre As String
        ''' <summary>
        ''' Defaults to True, so only families that set it to False (here just RETIRO_SOCIO) are
        ''' left out of profit.
        ''' </summary>
        Public Property CuentaEnUtilidad As Boolean = True
        Public Property RequiereEmpleado As Boolean
        ''' <summary>
        ''' Empty by default, so a family such as POR_CLASIFICAR seeds no concepts.
        ''' </summary>
        Public Property Conceptos As ConceptoBase() = {}
    End Class

    ''' <summary>
    ''' Shorthand that builds non-loan concept templates from plain names; loan concepts must be
    ''' written out with EsPrestamo set, as in the NOMINA entry.
    ''' </summary>
    Private Function C(ParamArray nombres() As String) As ConceptoBase()
        Return nombres.Select(Function(n) New ConceptoBase With {.Nombre = n}).ToArray()
    End Function

    ''' <summary>
    ''' Seeding walks this array in order, creating or adopting each family and then its concepts.
    ''' The POR_CLASIFICAR entry must stay, because ClasificarHuerfanos aborts without it.
    ''' </summary>
    Public ReadOnly FamiliasBase() As FamiliaBase = {
        New FamiliaBase With {.Clave = "LIMPIEZA", .Nombre = "Limpieza e higiene",
            .Conceptos = C("Articulos de limpieza", "Papel higienico")},
        New FamiliaBase With {.Clave = "PAPELERIA", .Nombre = "Papeleria y oficina",
            .Conceptos = C("Papeleria", "Copias", "Rollos de ticket")},
        New FamiliaBase With {.Clave = "EMPAQUE", .Nombre = "Empaque",
            .Conceptos = C("Bolsas", "Arpillas", "Ligas y cintas")},
        New FamiliaBase With {.Clave = "CONSUMO", .Nombre = "Consumo del personal",
            .Conceptos = C("Agua de garrafon", "Cafe", "Comidas")},
        New FamiliaBase With {.Clave = "SERVICIOS", .Nombre = "Servicios",
            .Conceptos = C("Luz", "Agua potable", "Telefono", "Internet")},
        New FamiliaBase With {.Clave = "RENTAS", .Nombre = "Rentas",
            .Conceptos = C("Renta de local o bodega")},
        New FamiliaBase With {.Clave = "MANTENIMIENTO", .Nombre = "Mantenimiento",
            .Conceptos = C("Reparaciones", "Control de plagas", "Refacciones de equipo")},
        New FamiliaBase With {.Clave = "VEHICULOS", .Nombre = "Vehiculos y fletes",
            .Conceptos = C("Combustible", "Servicio de vehiculos", "Estacionamiento", "Fletes", "Maniobras")},
        New FamiliaBase With {.Clave = "SEGUROS", .Nombre = "Seguros",
            .Conceptos = C("Seguro de vehiculos", "Seguro de bodega")},
        New FamiliaBase With {.Clave = "IMPUESTOS", .Nombre = "Impuestos y derechos",
            .Conceptos = C("Predial", "Pagos fiscales")},
        New FamiliaBase With {.Clave = ClaveNomina, .Nombre = "Nomina", .RequiereEmpleado = True,
            .Conceptos = {
                New ConceptoBase With {.Nombre = "Pago de nomina"},
                New ConceptoBase With {.Nombre = "Pago dominical"},
                New ConceptoBase With {.Nombre = "Prestamo a empleado", .EsPrestamo = True},
                New ConceptoBase With {.Nombre = "Vale o adelanto", .EsPrestamo = True},
                New ConceptoBase With {.Nombre = "Aguinaldo"},
                New ConceptoBase With {.Nombre = "Liquidacion"}}},
        New FamiliaBase With {.Clave = "DONATIVOS", .Nombre = "Donativos y varios",
            .Conceptos = C("Donativos", "Periodico")},
        New FamiliaBase With {.Clave = ClaveSocio, .Nombre = "Retiros del socio", .CuentaEnUtilidad = False,
            .Conceptos = C("Retiro del socio")},
        New FamiliaBase With {.Clave = ClavePorClasificar, .Nombre = "Por clasificar"}}

    ''' <summary>
    ''' Patrones del diccionario de clasificacion automatica, en orden de prioridad. El
    ''' primero que haga match gana, por eso las reglas de negocio (retiros, nomina) van
    ''' antes que las generales; lo que ninguno reconoce va a POR_CLASIFICAR. Cada patron se
    ''' prueba contra el nombre solo y contra nombre + codigo, porque el codigo trae pistas
    ''' como PAGO-CONS-EMP o PAGO-CAFÉ que el nombre no trae.
    ''' </summary>
    Public ReadOnly ReglasClasificacion() As (Patron As String, Familia As String) = {
        ("^RETIRO (DE CAJA|DE EFECTIVO|EN EFECTIVO|TERMINAL|TRA?N?SFERENCIA|VENTAS|CON |DE TARJETA|DE CHEQUE)", NoEsGasto),
        ("TRA?N?SFERENCIA", NoEsGasto),
        ("PAGO A PROVEEDOR|^PROVEEDOR\b|PAGO DE CLIENTE|EMPAREJAR SALDO|AJUSTE CUENTA|NOTAS? +PAGADAS|NOTAS? PEND|PAGO NOTAS|BOD\.? ?,? ?SERVIN", NoEsGasto),
        ("ACOMODO DE INVENTARIO|^MERMAS?\b|MONEDAS PARA MORRALLA|AHORRO SEMANAL", NoEsGasto),
        ("^PAGOS? (DE )?(HUEVO|ARROZ|AZUCAR|FRIJOL|MAIZ|SAL |SAL$|PEDIGREE|CUEROS|HARINA|MERCANCIA)", NoEsGasto),
        ("RETIRO DEL SOCIO|\bSOCIO\b|\bCASA\b|\bRAMIRO\b|A PAPA$", ClaveSocio),
        ("NOMINA|SUELDO|AGUINALDO|LIQUIDACION|PRESTAMO|DOMINICAL|ADELANTO|^VALE\b|^PAGOS? A |^PAGOS? DEL (DOMINGO|SABADO)", ClaveNomina),
        ("GARRAFON|\bCAFE\b|COMIDA|ALMUERZO|REFRESCO|TORTILLAS|DESECHABLE|\bVASOS?\b|CUCHARA|\bPLATOS?\b", "CONSUMO"),
        ("\bLUZ\b|AGUA POTABLE|CONSUMO DE AGUA|^AGUA\b|TELEFONO|CELULAR|NEXTEL|INTERNET|TELEVISION|\bCABLE\b|BASURA", "SERVICIOS"),
        ("SEGURO", "SEGUROS"),
        ("PREDIAL|FISCAL|IMPUESTO|TENENCIA|DERECHOS", "IMPUESTOS"),
        ("CLORO|FABULOSO|PINOL|\bPINO\b|JABON|TRAPEADOR|PLUMERO|FIBRA|LIMPIEZA|PAPEL HIGIENICO|ESCOBA|DETERGENTE|SANITARIO", "LIMPIEZA"),
        ("PAPELERIA|COPIAS|MARCADOR|ETIQUETA|TIKET|TICKET|\bBOND\b|\bPLUMAS?\b|LIBRETA", "PAPELERIA"),
        ("BOLSA|BOLSITA|ARPILLA|CELOFAN|CINTA|YUREX|\bLIGAS?\b|CHAROLA|EMPAQUE", "EMPAQUE"),
        ("\bRENTA", "RENTAS"),
        ("FLETE|MANIOBRA|COMBUSTIBLE|GASOLINA|DIESEL|ESTACIONAMIENTO|ESTASIONAMIENTO|\bTAXI|CAMIONETA|VEHICULO|CASETA|PESADA", "VEHICULOS"),
        ("REPARACION|MANTENIMIENTO|PLAGA|CUCARACHA|X-TERMIN|FUMIGA|REFACCION|BATERIA|PARA MAQUINA|BASCULA|CONSTRUCCION", "MANTENIMIENTO"),
        ("LIMOSNA|DONATIVO|PERIODICO|FLORES|VIRGEN|VIRJEN", "DONATIVOS")}

    ''' <summary>Normaliza un texto: mayusculas, sin acentos y espacios compactos.</summary>
    Public Function Normalizar(texto As String) As String
        ' Null, empty or blank text yields "", which no classification pattern matches, so such a
        ' name ends in POR_CLASIFICAR.
        If String.IsNullOrWhiteSpace(texto) Then Return ""
        ' Form D splits accented letters into a base letter plus combining marks, e.g. "É" becomes
        ' "E" followed by a combining acute accent, so the loop below can drop the accent.
        Dim s = texto.Trim().ToUpperInvariant().Normalize(Text.NormalizationForm.FormD)
        Dim sb As New Text.StringBuilder()
        For Each ch In s
            ' Only non-spacing marks are dropped; letters, digits, punctuation and spaces pass
            ' through, so "Café" becomes "CAFE" and "Ñ" becomes "N".
            If Globalization.CharUnicodeInfo.GetUnicodeCategory(ch) <> Globalization.UnicodeCategory.NonSpacingMark Then
                sb.Append(ch)
            End If
        Next
        ' Collapses any run of whitespace, including tabs and newlines, to one space, because the
        ' patterns are written with single spaces such as "RETIRO DE CAJA".
        Return System.Text.RegularExpressions.Regex.Replace(sb.ToString(), "\s+", " ")
    End Function

    ''' <summary>Familia sugerida para un concepto. Nunca devuelve vacio: lo que no reconoce va a POR_CLASIFICAR.</summary>
    Public Function Clasificar(nombre As String, Optional codigo As String = "") As String
        ' Both texts are normalised the same way as the patterns expect: upper case, no accents.
        ' An empty or Nothing codigo makes cola equal to soloNombre, because the trailing space is
        ' trimmed.
        Dim soloNombre = Normalizar(nombre)
        Dim cola = Normalizar(nombre & " " & codigo)
        ' First match wins, so rule order is the priority. "Prestamo a socio" hits the \bSOCIO\b
        ' rule before PRESTAMO and goes to RETIRO_SOCIO. "Retiro de caja" stops at the first rule
        ' as NO_ES_GASTO. With nombre "Varios" and codigo "PAGO-CAFE", cola is "VARIOS PAGO-CAFE",
        ' and \bCAFE\b matches because the hyphen is a word boundary, giving CONSUMO.
        For Each r In ReglasClasificacion
            ' Anchored patterns such as "^RETIRO" or "SAL$" behave differently on the two texts: a
            ' "$" can match at the end of the name alone or at the end of the appended code.
            If Text.RegularExpressions.Regex.IsMatch(soloNombre, r.Patron) _
                OrElse Text.RegularExpressions.Regex.IsMatch(cola, r.Patron) Then
                Return r.Familia
            End If
        Next
        ' Reached only when no rule matched, so the result is never empty.
        Return ClavePorClasificar
    End Function

    ''' <summary>Punto de entrada desde el arranque: estructura, sembrado idempotente y barrido.</summary>
    Public Sub Asegurar(cn As NpgsqlConnection)
        ' Order matters: the structure must exist before seeding; the late-payroll concept needs
        ' the NOMINA family that SembrarBase creates or adopts; and the sweep runs last, so it
        ' sees only concepts that seeding did not already place.
        AsegurarEstructura(cn)
        SembrarBase(cn)
        SembrarNominaExtemporanea(cn)
        LimpiarObservacionesDeGastos(cn)
        ' The sweep runs on every start and opens its own transaction. An exception in any step
        ' here propagates to the caller, and the steps after it do not run.
        Dim r = ClasificarHuerfanos(cn)
        If r.Clasificados > 0 Then
            Console.WriteLine("Familias de gasto: " & r.Resumen)
        End If
    End Sub

    ''' <summary>
    ''' Requisito de negocio: cada gasto debe pertenecer a una familia. Crea la tabla de
    ''' familias y agrega a las tablas existentes las columnas que faltan; la llave foranea
    ''' de familia_id se instala una sola vez, diferible.
    ''' </summary>
    Public Sub AsegurarEstructura(cn As NpgsqlConnection)
        ' Every statement uses IF NOT EXISTS, so the list can run on each start.
        ' cat_conceptos_gasto and ven_caja_movimientos are expected to exist already; only
        ' cat_familias_gasto is created here.
        Dim sqls As String() = {
"CREATE TABLE IF NOT EXISTS cat_familias_gasto (
  id int GENERATED BY DEFAULT AS IDENTITY NOT NULL,
  empresa_id int NOT NULL DEFAULT '1',
  uid uuid NOT NULL DEFAULT gen_random_uuid(),
  codigo citext NOT NULL,
  nombre varchar(120) NOT NULL,
  cuenta_en_utilidad boolean NOT NULL DEFAULT TRUE,
  requiere_empleado boolean NOT NULL DEFAULT FALSE,
  clave_base varchar(30) DEFAULT NULL,
  activo boolean NOT NULL DEFAULT TRUE,
  created_at timestamp NOT NULL DEFAULT CURRENT_TIMESTAMP,
  updated_at timestamp DEFAULT NULL,
  PRIMARY KEY (id),
  CONSTRAINT uq_familias_gasto_empresa_codigo UNIQUE (empresa_id, codigo)
)",
"CREATE UNIQUE INDEX IF NOT EXISTS uq_familias_gasto_uid ON cat_familias_gasto (uid)",
"ALTER TABLE cat_conceptos_gasto ADD COLUMN IF NOT EXISTS empresa_id int NOT NULL DEFAULT '1'",
"ALTER TABLE cat_conceptos_gasto ADD COLUMN IF NOT EXISTS familia_id int DEFAULT NULL",
"CREATE INDEX IF NOT EXISTS ix_conceptos_gasto_familia ON cat_conceptos_gasto (familia_id)",
"ALTER TABLE ven_caja_movimientos ADD COLUMN IF NOT EXISTS empleado_id int DEFAULT NULL",
"ALTER TABLE cat_familias_gasto ADD COLUMN IF NOT EXISTS empleado_obligatorio boolean NOT NULL DEFAULT FALSE",
"ALTER TABLE cat_conceptos_gasto ADD COLUMN IF NOT EXISTS sin_empleado boolean NOT NULL DEFAULT FALSE"}
        ' Each statement runs as its own autocommitted command, outside any transaction.
        For Each sql As String In sqls
            Using cmd As New NpgsqlCommand(sql, cn)
                cmd.ExecuteNonQuery()
            End Using
        Next

        ' PostgreSQL has no IF NOT EXISTS for ADD CONSTRAINT, so pg_constraint is checked by name
        ' on this table before adding the foreign key.
        Using cmd As New NpgsqlCommand(
"SELECT COUNT(*) FROM pg_constraint WHERE conname='fk_conceptos_gasto_familia' AND conrelid=to_regclass('cat_conceptos_gasto')", cn)
            If Convert.ToInt64(cmd.ExecuteScalar()) = 0 Then
                Using add As New NpgsqlCommand(
"ALTER TABLE cat_conceptos_gasto ADD CONSTRAINT fk_conceptos_gasto_familia FOREIGN KEY (familia_id) REFERENCES cat_familias_gasto (id) ON DELETE SET NULL ON UPDATE CASCADE DEFERRABLE INITIALLY IMMEDIATE", cn)
                    add.ExecuteNonQuery()
                End Using
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Without a sis_migraciones table this always answers False, so every marker-guarded step runs
    ''' again on each start. Only rows flagged exitosa count.
    ''' </summary>
    Private Function MarcaPuesta(cn As NpgsqlConnection, tx As NpgsqlTransaction, marca As String) As Boolean
        If Not Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "sis_migraciones") Then Return False
        Using cmd As New NpgsqlCommand("SELECT COUNT(*) FROM sis_migraciones WHERE version=@v AND exitosa=true", cn, tx)
            cmd.Parameters.AddWithValue("@v", marca)
            Return Convert.ToInt64(cmd.ExecuteScalar()) > 0
        End Using
    End Function

    ''' <summary>
    ''' Silently does nothing without sis_migraciones; ON CONFLICT DO NOTHING keeps a repeated
    ''' marker from raising an error inside the caller's transaction.
    ''' </summary>
    Private Sub PonerMarca(cn As NpgsqlConnection, tx As NpgsqlTransaction, marca As String, descripcion As String)
        If Not Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "sis_migraciones") Then Return
        Using cmd As New NpgsqlCommand(
"INSERT INTO sis_migraciones (version, descripcion, modulo, fecha_aplicada, exitosa, error)
VALUES (@v, @d, 'Tesoreria', NOW(), true, NULL) ON CONFLICT DO NOTHING", cn, tx)
            cmd.Parameters.AddWithValue("@v", marca)
            ' Caps the description at 300 characters. A 350-character text keeps its first 297
            ' characters plus "...", exactly 300.
            cmd.Parameters.AddWithValue("@d", If(descripcion.Length > 300, descripcion.Substring(0, 297) & "...", descripcion))
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Lowest tes_empresas id. MIN over an empty table is NULL, so COALESCE returns 1, matching the
    ''' column default used in AsegurarEstructura.
    ''' </summary>
    Private Function EmpresaDelEsquema(cn As NpgsqlConnection, tx As NpgsqlTransaction) As Integer
        Using cmd As New NpgsqlCommand("SELECT COALESCE(MIN(id), 1) FROM tes_empresas", cn, tx)
            Return Convert.ToInt32(cmd.ExecuteScalar())
        End Using
    End Function

    ''' <summary>Concepto de nomina dedicado a prestamos a empleados, para dejar la ligadura puesta.</summary>
    Private Function ConceptoNominaPrestamo(cn As NpgsqlConnection, tx As NpgsqlTransaction) As Integer?
        ' Returns Nothing when the payroll concept table is absent, so loan concepts are then
        ' seeded with a null nom_concepto_id.
        If Not Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "nom_conceptos") Then Return Nothing
        Using cmd As New NpgsqlCommand(
"SELECT id FROM nom_conceptos WHERE COALESCE(tipo_aplicacion,'')='PRESTAMO' AND activo ORDER BY (LOWER(nombre)='prestamo a empleado') DESC, id LIMIT 1", cn, tx)
            Dim r = cmd.ExecuteScalar()
            If r Is Nothing OrElse IsDBNull(r) Then Return Nothing
            Return Convert.ToInt32(r)
        End Using
    End Function

    ''' <summary>
    ''' Siembra idempotente de familias y conceptos base. Por codigo canonico (clave_base
    ''' de la familia y nombre del concepto) decide crear, actualizar o adoptar sin tocar
    ''' lo capturado despues a mano. Si la marca ya esta puesta y algun concepto ya tiene
    ''' familia, sale sin tocar nada.
    ''' </summary>
    Public Sub SembrarBase(cn As NpgsqlConnection)
        ' Everything below is one transaction: an exception before Commit leaves every family,
        ' concept and the marker unwritten.
        Using tx As NpgsqlTransaction = cn.BeginTransaction()
            ' A marker alone is not enough to skip: seeding only stops when the marker exists and
            ' some concept already has a family. With the marker but no assigned concepts, seeding
            ' runs again.
            If MarcaPuesta(cn, tx, MarcaSiembra) Then
                Dim yaTieneNuevo As Boolean
                Using chk As New NpgsqlCommand(
"SELECT EXISTS (SELECT 1 FROM cat_conceptos_gasto WHERE familia_id IS NOT NULL)", cn, tx)
                    yaTieneNuevo = Convert.ToBoolean(chk.ExecuteScalar())
                End Using
                If yaTieneNuevo Then tx.Rollback() : Return
            End If

            Dim emp = EmpresaDelEsquema(cn, tx)
            ' Looked up once and reused for every loan concept in the loop.
            Dim cNomina = ConceptoNominaPrestamo(cn, tx)
            Dim nuevas = 0, sembrados = 0, adoptados = 0

            For Each f In FamiliasBase
                Dim fid = 0
                Using b As New NpgsqlCommand(
"SELECT id, clave_base FROM cat_familias_gasto WHERE clave_base=@c OR (clave_base IS NULL AND LOWER(nombre)=LOWER(@n)) ORDER BY (clave_base=@c) DESC NULLS LAST, id LIMIT 1", cn, tx)
                    b.Parameters.AddWithValue("@c", f.Clave)
                    b.Parameters.AddWithValue("@n", f.Nombre)
                    Using r = b.ExecuteReader()
                        If r.Read() Then fid = r.GetInt32(0)
                    End Using
                End Using

                ' No family found, so a new row gets a code from the "familias-gasto" catalog (no
                ' code requested) and the base key stamped in clave_base.
                If fid = 0 Then
                    Dim codigo = CodigosPos.AsegurarCodigo(cn, tx, "familias-gasto", emp, "")
                    Using ins As New NpgsqlCommand(
"INSERT INTO cat_familias_gasto (empresa_id, codigo, nombre, cuenta_en_utilidad, requiere_empleado, clave_base) VALUES (@e, @cod, @n, @u, @r, @c) RETURNING id", cn, tx)
                        ins.Parameters.AddWithValue("@e", emp)
                        ins.Parameters.AddWithValue("@cod", codigo)
                        ins.Parameters.AddWithValue("@n", f.Nombre)
                        ins.Parameters.AddWithValue("@u", f.CuentaEnUtilidad)
                        ins.Parameters.AddWithValue("@r", f.RequiereEmpleado)
                        ins.Parameters.AddWithValue("@c", f.Clave)
                        fid = Convert.ToInt32(ins.ExecuteScalar())
                    End Using
                    nuevas += 1
                Else
                    ' An adopted hand-made family receives the base key only if it had none. Its
                    ' name, flags and code are left as the user set them.
                    Using u As New NpgsqlCommand(
                        "UPDATE cat_familias_gasto SET clave_base=@c WHERE id=@id AND clave_base IS NULL", cn, tx)
                        u.Parameters.AddWithValue("@c", f.Clave)
                        u.Parameters.AddWithValue("@id", fid)
                        u.ExecuteNonQuery()
                    End Using
                End If

                ' Concepts are matched by trimmed, case-insensitive name across the whole catalog,
                ' not only within this family.
                For Each c As ConceptoBase In f.Conceptos
                    ' Loan concepts carry the payroll loan id when one was found; everything else
                    ' gets a database null.
                    Dim nom As Object = If(c.EsPrestamo AndAlso cNomina.HasValue, CType(cNomina.Value, Object), DBNull.Value)
                    Dim cid = 0
                    Using b As New NpgsqlCommand(
"SELECT id FROM cat_conceptos_gasto WHERE LOWER(TRIM(nombre))=LOWER(@n) ORDER BY (familia_id IS NULL) DESC, id LIMIT 1", cn, tx)
                        b.Parameters.AddWithValue("@n", c.Nombre)
                        Dim r = b.ExecuteScalar()
                        If r IsNot Nothing AndAlso Not IsDBNull(r) Then cid = Convert.ToInt32(r)
                    End Using

                    If cid > 0 Then
                        ' familia_id IS NULL in the WHERE protects concepts that already have a
                        ' family: the update then touches 0 rows and adoptados does not grow.
                        ' COALESCE keeps any existing nom_concepto_id.
                        Using u As New NpgsqlCommand(
"UPDATE cat_conceptos_gasto SET familia_id=@f, nom_concepto_id=COALESCE(nom_concepto_id, @nom) WHERE id=@id AND familia_id IS NULL", cn, tx)
                            u.Parameters.AddWithValue("@f", fid)
                            ' The parameter is typed as integer explicitly, so a DBNull value is
                            ' still sent with a known type.
                            u.Parameters.Add(New NpgsqlParameter("@nom", NpgsqlDbType.Integer) With {.Value = nom})
                            u.Parameters.AddWithValue("@id", cid)
                            adoptados += u.ExecuteNonQuery()
                        End Using
                    Else
                        ' A concept with no match by name at all is inserted as new and active, in
                        ' the current family.
                        Dim codigo = CodigosPos.AsegurarCodigo(cn, tx, "conceptos-gasto", emp, "")
                        Using ins As New NpgsqlCommand(
"INSERT INTO cat_conceptos_gasto (empresa_id, codigo, nombre, familia_id, nom_concepto_id, activo) VALUES (@e, @cod, @n, @f, @nom, true)", cn, tx)
                            ins.Parameters.AddWithValue("@e", emp)
                            ins.Parameters.AddWithValue("@cod", codigo)
                            ins.Parameters.AddWithValue("@n", c.Nombre)
                            ins.Parameters.AddWithValue("@f", fid)
                            ins.Parameters.Add(New NpgsqlParameter("@nom", NpgsqlDbType.Integer) With {.Value = nom})
                            ins.ExecuteNonQuery()
                        End Using
                        sembrados += 1
                    End If
                Next
            Next

            ' The marker is written even when nothing was created or adopted; the counts in the
            ' description record what this run did.
            PonerMarca(cn, tx, MarcaSiembra,
                "Familias de gasto base: " & nuevas & " familias y " & sembrados & " conceptos sembrados, " & adoptados & " conceptos existentes adoptados.")
            tx.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' Quita el prefijo que el sistema anteponia a las observaciones de los gastos de
    ''' Tesoreria. El resto de la observacion, cuando trae texto propio despues del prefijo,
    ''' se conserva intacto. Idempotente por marca.
    ''' </summary>
    Public Const MarcaObservacionesGasto As String = "FG20261119"

    ''' <summary>
    ''' Runs once per database: it skips when the marker exists or there is no ven_documentos table,
    ''' and otherwise marks even if nothing changed.
    ''' </summary>
    Public Sub LimpiarObservacionesDeGastos(cn As NpgsqlConnection)
        Using tx As NpgsqlTransaction = cn.BeginTransaction()
            If MarcaPuesta(cn, tx, MarcaObservacionesGasto) OrElse Not Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "ven_documentos") Then
                tx.Rollback() : Return
            End If

            Dim nuevas As New List(Of (Id As Long, Obs As String))
            Dim analizados = 0
            Using cmd As New NpgsqlCommand(
"SELECT d.id, d.observaciones, c.nombre, COALESCE(TRIM(d.beneficiario),''), COALESCE(u.nombre,''), COALESCE(u.usuario::text,'') FROM ven_documentos d JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id AND td.codigo = 'TS0202' JOIN cat_conceptos_gasto c ON c.id = d.concepto_gasto_id LEFT JOIN sis_usuarios u ON u.id = d.usuario_id WHERE d.total > 0 AND COALESCE(d.observaciones,'') <> '' FOR UPDATE OF d", cn, tx)
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        analizados += 1
                        ' Both the display name and the login are offered as possible author
                        ' prefixes; the first that matches is removed.
                        Dim nueva = QuitarPrefijoGasto(rd.GetString(1), rd.GetString(2), rd.GetString(3),
                                                       {rd.GetString(4), rd.GetString(5)})
                        ' Changes are gathered in memory because the open reader occupies the
                        ' connection; the updates can run only after it is closed.
                        If nueva IsNot Nothing Then nuevas.Add((rd.GetInt64(0), nueva))
                    End While
                End Using
            End Using

            For Each x In nuevas
                Using u As New NpgsqlCommand("UPDATE ven_documentos SET observaciones=@o WHERE id=@id", cn, tx)
                    u.Parameters.AddWithValue("@o", x.Obs)
                    u.Parameters.AddWithValue("@id", x.Id)
                    u.ExecuteNonQuery()
                End Using
            Next

            PonerMarca(cn, tx, MarcaObservacionesGasto,
                "Observaciones de gastos de tesoreria: " & nuevas.Count & " de " & analizados & " sin el prefijo del sistema")
            tx.Commit()
        End Using
    End Sub

    ''' <summary>Quita el prefijo del sistema de una observacion de gasto; devuelve Nothing si no cambia nada.</summary>
    Public Function QuitarPrefijoGasto(observaciones As String, concepto As String, beneficiario As String, nombresUsuario As String()) As String
        ' The expected prefix is the concept name, followed by " - beneficiary" only when a
        ' beneficiary exists. Comparisons are ordinal, so case and accents must match exactly.
        Dim o = If(observaciones, "")
        Dim head = concepto & If(beneficiario <> "", " - " & beneficiario, "")
        Dim r As String

        ' A note that is exactly the prefix becomes "", which is still a change and is written
        ' back. A note that does not start with "prefix: " returns Nothing and is left untouched.
        If o = head Then
            r = ""
        ElseIf o.StartsWith(head & ": ", StringComparison.Ordinal) Then
            r = o.Substring(head.Length + 2)
        Else
            Return Nothing
        End If

        For Each u In nombresUsuario
            ' The author part must be "user HH:MM": the user text, a space, and five characters
            ' shaped like two digits, a colon and two digits. The length test keeps Substring
            ' inside the string.
            If u <> "" AndAlso r.StartsWith(u & " ", StringComparison.Ordinal) AndAlso r.Length >= u.Length + 6 _
                AndAlso Text.RegularExpressions.Regex.IsMatch(r.Substring(u.Length + 1, 5), "^\d{2}:\d{2}$") Then
                ' Trace with concept "Cafe", beneficiary "Tienda", user "admin" and note "Cafe -
                ' Tienda: admin 09:30 Cafe - compra semanal": r is "admin 09:30 Cafe - compra
                ' semanal", resto becomes " Cafe - compra semanal", then " - compra semanal", and
                ' the function returns "compra semanal".
                Dim resto = r.Substring(u.Length + 6)
                If resto.StartsWith(" " & concepto, StringComparison.Ordinal) Then resto = resto.Substring(concepto.Length + 1)
                If resto.StartsWith(" - ", StringComparison.Ordinal) Then resto = resto.Substring(3)
                r = resto
                Exit For
            End If
        Next

        ' Trim also tidies text whose author part did not match; a note that only had the prefix
        ' yields "".
        Return r.Trim()
    End Function

    ''' <summary>
    ''' Siembra el concepto Nomina extemporanea en la familia Nomina, marcado sin empleado.
    ''' Idempotente por marca.
    ''' </summary>
    Public Const MarcaNominaExtemporanea As String = "FG20261019"

    Public Sub SembrarNominaExtemporanea(cn As NpgsqlConnection)
        Using tx As NpgsqlTransaction = cn.BeginTransaction()
            ' A present marker skips everything; later steps only run when it is missing.
            If MarcaPuesta(cn, tx, MarcaNominaExtemporanea) Then tx.Rollback() : Return

            Dim fid = 0
            ' The family is found only through clave_base NOMINA, so a NOMINA family not yet
            ' stamped by SembrarBase is not found.
            Using b As New NpgsqlCommand("SELECT id FROM cat_familias_gasto WHERE clave_base=@c ORDER BY id LIMIT 1", cn, tx)
                b.Parameters.AddWithValue("@c", ClaveNomina)
                Dim r = b.ExecuteScalar()
                If r IsNot Nothing AndAlso Not IsDBNull(r) Then fid = Convert.ToInt32(r)
            End Using
            ' Leaves without a marker, so the step is retried on the next start once the family
            ' exists.
            If fid = 0 Then tx.Rollback() : Return

            Dim yaExiste As Boolean
            Using chk As New NpgsqlCommand(
                "SELECT EXISTS (SELECT 1 FROM cat_conceptos_gasto WHERE familia_id=@f AND LOWER(TRIM(nombre))='nomina extemporanea')", cn, tx)
                chk.Parameters.AddWithValue("@f", fid)
                yaExiste = Convert.ToBoolean(chk.ExecuteScalar())
            End Using

            If Not yaExiste Then
                Dim emp = EmpresaDelEsquema(cn, tx)
                Dim codigo = CodigosPos.AsegurarCodigo(cn, tx, "conceptos-gasto", emp, "")
                Using ins As New NpgsqlCommand(
"INSERT INTO cat_conceptos_gasto (empresa_id, codigo, nombre, familia_id, sin_empleado, activo) VALUES (@e, @cod, 'Nomina extemporanea', @f, true, true)", cn, tx)
                    ins.Parameters.AddWithValue("@e", emp)
                    ins.Parameters.AddWithValue("@cod", codigo)
                    ins.Parameters.AddWithValue("@f", fid)
                    ins.ExecuteNonQuery()
                End Using
            End If

            ' The marker is written whether the concept was inserted now or already existed.
            PonerMarca(cn, tx, MarcaNominaExtemporanea,
                "Concepto Nomina extemporanea (sin empleado) en la familia Nomina.")
            tx.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' Accumulates one sweep's outcome. PorFamilia is keyed by family display name, or by the label
    ''' "no es gasto" for deactivated concepts.
    ''' </summary>
    Public Class ResultadoClasificacion
        Public Property Clasificados As Integer
        Public ReadOnly Property PorFamilia As New Dictionary(Of String, Integer)
        Public ReadOnly Property Desactivados As New List(Of String)
        Public ReadOnly Property Resumen As String
            Get
                ' Example: 3 classified, with Servicios 2 and "no es gasto" 1, and Desactivados
                ' holding "Transferencia", gives "3 conceptos clasificados (Servicios 2, no es
                ' gasto 1); 1 no son gasto y quedaron inactivos: Transferencia."
                If Clasificados = 0 Then Return "sin conceptos por clasificar."
                Dim s = Clasificados & " conceptos clasificados (" &
                    String.Join(", ", PorFamilia.OrderByDescending(Function(p) p.Value).Select(Function(p) p.Key & " " & p.Value)) & ")"
                If Desactivados.Count > 0 Then s &= "; " & Desactivados.Count & " no son gasto y quedaron inactivos: " & String.Join(", ", Desactivados)
                Return s & "."
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Clasifica los conceptos sin familia con el diccionario: los ligados a la nomina van a
    ''' Nomina y los que no son gasto quedan inactivos. Siempre barre los nuevos (entran al
    ''' catalogo por cualquier ruta); la marca se registra una sola vez y el resultado queda
    ''' en la bitacora.
    ''' </summary>
    Public Function ClasificarHuerfanos(cn As NpgsqlConnection) As ResultadoClasificacion
        Dim r As New ResultadoClasificacion
        Using tx As NpgsqlTransaction = cn.BeginTransaction()
            ' Only families with a base key can receive concepts. The dictionary ignores case, and
            ' with duplicate keys the lowest id wins because rows arrive ordered by id and later
            ' ones are skipped.
            Dim familias As New Dictionary(Of String, (Id As Integer, Nombre As String))(StringComparer.OrdinalIgnoreCase)
            Using cmd As New NpgsqlCommand(
"SELECT clave_base, id, nombre FROM cat_familias_gasto WHERE clave_base IS NOT NULL ORDER BY id", cn, tx)
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        If Not familias.ContainsKey(rd.GetString(0)) Then
                            familias(rd.GetString(0)) = (rd.GetInt32(1), rd.GetString(2))
                        End If
                    End While
                End Using
            End Using
            ' Without the fallback family nothing is written, and the caller gets an empty result
            ' whose Clasificados is 0.
            If Not familias.ContainsKey(ClavePorClasificar) Then tx.Rollback() : Return r

            Dim pendientes As New List(Of (Id As Integer, Codigo As String, Nombre As String, EsNomina As Boolean))
            Using cmd As New NpgsqlCommand(
"SELECT id, codigo::text, nombre, nom_concepto_id IS NOT NULL FROM cat_conceptos_gasto WHERE familia_id IS NULL ORDER BY id FOR UPDATE", cn, tx)
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        pendientes.Add((rd.GetInt32(0), rd.GetString(1), rd.GetString(2), rd.GetBoolean(3)))
                    End While
                End Using
            End Using

            For Each c As (Id As Integer, Codigo As String, Nombre As String, EsNomina As Boolean) In pendientes
                ' A concept tied to a payroll concept goes to NOMINA no matter what its name says;
                ' only the rest go through the dictionary.
                Dim clave = If(c.EsNomina, ClaveNomina, Clasificar(c.Nombre, c.Codigo))
                Dim noEsGasto = (clave = FamiliasGastoPos.NoEsGasto)
                ' Non-expenses are parked in POR_CLASIFICAR and deactivated in the same update.
                If noEsGasto Then clave = ClavePorClasificar
                ' A key whose family is missing from the table falls back to POR_CLASIFICAR, which
                ' the earlier check guarantees exists, so the lookup on the next line cannot fail.
                If Not familias.ContainsKey(clave) Then clave = ClavePorClasificar

                Dim f = familias(clave)
                Using u As New NpgsqlCommand(
                    "UPDATE cat_conceptos_gasto SET familia_id=@f" & If(noEsGasto, ", activo=false", "") & " WHERE id=@id", cn, tx)
                    u.Parameters.AddWithValue("@f", f.Id)
                    u.Parameters.AddWithValue("@id", c.Id)
                    u.ExecuteNonQuery()
                End Using

                r.Clasificados += 1
                Dim etiquetaResumen = If(noEsGasto, "no es gasto", f.Nombre)
                ' Increments the per-label count, starting from 0 when the label is new.
                r.PorFamilia(etiquetaResumen) = If(r.PorFamilia.ContainsKey(etiquetaResumen), r.PorFamilia(etiquetaResumen), 0) + 1
                If noEsGasto Then r.Desactivados.Add(c.Nombre)
            Next

            ' The migration marker is written only by the first sweep that reaches this point,
            ' even one that classified nothing; its description keeps that run's summary. Later
            ' sweeps still run and commit.
            If Not MarcaPuesta(cn, tx, MarcaMigracion) Then
                PonerMarca(cn, tx, MarcaMigracion, "Conceptos de gasto a familias: " & r.Resumen)
            End If
            tx.Commit()
        End Using

        ' The audit entry is written after commit and only when something changed. Any failure in
        ' it is swallowed, so logging can neither undo nor interrupt the classification.
        If r.Clasificados > 0 Then
            Try
                Dim detalle = r.Resumen
                ' Keeps the summary within 4000 characters.
                If detalle.Length > 4000 Then detalle = detalle.Substring(0, 4000)
                Bitacora.RegistrarBitacora("CLASIFICAR_CONCEPTOS_GASTO", "conceptos_gasto", 0, detalle)
            Catch
            End Try
        End If
        Return r
    End Function

    ''' <summary>Clasifica los conceptos sin familia con una conexion propia.</summary>
    Public Function ClasificarHuerfanos() As ResultadoClasificacion
        ' Opens and disposes its own connection; the transaction and logging behave exactly as in
        ' the overload that takes a connection.
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Return ClasificarHuerfanos(cn)
        End Using
    End Function

    ''' <summary>Familias con el numero de conceptos activos y de movimientos de los ultimos 90 dias que las usan.</summary>
    Public Function ObtenerFamilias(incluirInactivas As Boolean) As DataTable
        Dim dt As New DataTable()
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using da As New NpgsqlDataAdapter(New NpgsqlCommand(
"SELECT f.id, f.codigo::text codigo, f.nombre, f.cuenta_en_utilidad, f.requiere_empleado, f.empleado_obligatorio, f.activo,        (SELECT COUNT(*) FROM cat_conceptos_gasto g WHERE g.familia_id = f.id AND g.activo)::int conceptos,        COALESCE(f.clave_base,'') clave_base,        (CASE WHEN f.clave_base = 'POR_CLASIFICAR' OR f.codigo::text = 'PROYECTOS' THEN 0 ELSE (SELECT COUNT(*) FROM ven_caja_movimientos m JOIN cat_conceptos_gasto g ON g.id = m.concepto_gasto_id           WHERE g.familia_id = f.id AND m.naturaleza = 'EGRESO' AND m.estatus = 'VIGENTE' AND m.fecha >= CURRENT_DATE - 90) +         (SELECT COUNT(*) FROM ven_documentos d JOIN cat_conceptos_gasto g ON g.id = d.concepto_gasto_id           WHERE g.familia_id = f.id AND d.estatus <> 'CANCELADO' AND d.fecha >= CURRENT_DATE - 90) END)::int usos FROM cat_familias_gasto f WHERE (@todas OR f.activo) ORDER BY (f.clave_base = 'POR_CLASIFICAR') NULLS FIRST, f.nombre", cn))
                ' True returns inactive families too; false keeps only active ones.
                da.SelectCommand.Parameters.AddWithValue("@todas", incluirInactivas)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Returns zero rows when the id does not exist, and otherwise one row shaped like
    ''' ObtenerFamilias but without the counts.
    ''' </summary>
    Public Function ObtenerFamiliaDetalle(id As Integer) As DataTable
        Dim dt As New DataTable()
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using da As New NpgsqlDataAdapter(New NpgsqlCommand(
"SELECT id, codigo::text codigo, nombre, cuenta_en_utilidad, requiere_empleado, empleado_obligatorio, activo, COALESCE(clave_base,'') clave_base FROM cat_familias_gasto WHERE id=@id", cn))
                da.SelectCommand.Parameters.AddWithValue("@id", id)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>Crea o actualiza una familia; no deja apagar una familia con conceptos activos.</summary>
    Public Function GuardarFamilia(id As Integer, codigo As String, nombre As String,
                                   cuentaEnUtilidad As Boolean, requiereEmpleado As Boolean, activo As Boolean,
                                   Optional empleadoObligatorio As Boolean = False) As Integer
        ' A mandatory employee only makes sense when the family requires one, so the flag is
        ' forced off otherwise.
        empleadoObligatorio = empleadoObligatorio AndAlso requiereEmpleado
        If String.IsNullOrWhiteSpace(nombre) Then Throw New ArgumentException("El nombre de la familia es obligatorio.")
        nombre = nombre.Trim()

        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using tx As NpgsqlTransaction = cn.BeginTransaction()
                Dim emp = EmpresaDelEsquema(cn, tx)

                Using b As New NpgsqlCommand(
"SELECT COUNT(*) FROM cat_familias_gasto WHERE LOWER(nombre)=LOWER(@n) AND id<>@id", cn, tx)
                    b.Parameters.AddWithValue("@n", nombre)
                    b.Parameters.AddWithValue("@id", id)
                    If Convert.ToInt64(b.ExecuteScalar()) > 0 Then _
                        Throw New InvalidOperationException("Ya existe una familia de gasto llamada '" & nombre & "'.")
                End Using

                ' Deactivation is refused while active concepts point at the family; deactivating
                ' those concepts first allows it.
                If id > 0 AndAlso Not activo Then
                    Using d As New NpgsqlCommand(
                        "SELECT COUNT(*) FROM cat_conceptos_gasto WHERE familia_id=@id AND activo", cn, tx)
                        d.Parameters.AddWithValue("@id", id)
                        Dim cuantos = Convert.ToInt64(d.ExecuteScalar())
                        If cuantos > 0 Then _
                            Throw New InvalidOperationException("La familia tiene " & cuantos & " concepto(s) activo(s): muevelos a otra familia o desactivalos antes de apagarla.")
                    End Using
                End If

                ' Id 0 means a new family; the requested code goes through
                ' CodigosPos.AsegurarCodigo for this catalog. No clave_base is set, so a family
                ' created here is never a target of the automatic sweep.
                If id = 0 Then
                    Dim cod = CodigosPos.AsegurarCodigo(cn, tx, "familias-gasto", emp, codigo)
                    Using ins As New NpgsqlCommand(
"INSERT INTO cat_familias_gasto (empresa_id, codigo, nombre, cuenta_en_utilidad, requiere_empleado, empleado_obligatorio, activo) VALUES (@e, @cod, @n, @u, @r, @ob, @a) RETURNING id", cn, tx)
                        ins.Parameters.AddWithValue("@ob", empleadoObligatorio)
                        ins.Parameters.AddWithValue("@e", emp)
                        ins.Parameters.AddWithValue("@cod", cod)
                        ins.Parameters.AddWithValue("@n", nombre)
                        ins.Parameters.AddWithValue("@u", cuentaEnUtilidad)
                        ins.Parameters.AddWithValue("@r", requiereEmpleado)
                        ins.Parameters.AddWithValue("@a", activo)
                        id = Convert.ToInt32(ins.ExecuteScalar())
                    End Using
                Else
                    Using u As New NpgsqlCommand(
"UPDATE cat_familias_gasto SET codigo=COALESCE(NULLIF(@cod,''), codigo::text)::citext, nombre=@n, cuenta_en_utilidad=@u, requiere_empleado=@r, empleado_obligatorio=@ob, activo=@a WHERE id=@id", cn, tx)
                        u.Parameters.AddWithValue("@ob", empleadoObligatorio)
                        u.Parameters.AddWithValue("@cod", If(codigo, "").Trim())
                        u.Parameters.AddWithValue("@n", nombre)
                        u.Parameters.AddWithValue("@u", cuentaEnUtilidad)
                        u.Parameters.AddWithValue("@r", requiereEmpleado)
                        u.Parameters.AddWithValue("@a", activo)
                        u.Parameters.AddWithValue("@id", id)
                        ' Zero updated rows means the id no longer exists; the exception leaves
                        ' the transaction uncommitted.
                        If u.ExecuteNonQuery() = 0 Then _
                            Throw New InvalidOperationException("La familia de gasto ya no existe.")
                    End Using
                End If

                tx.Commit()
                ' Returns the new identity on insert, or the same id on update.
                Return id
            End Using
        End Using
    End Function

    ''' <summary>Codigo sugerido para el siguiente registro del catalogo de familias o de conceptos.</summary>
    Public Function SiguienteCodigo(catalogo As String) As String
        ' Only the two catalogs handled in this module are accepted; the name comparison ignores
        ' case.
        If Not String.Equals(catalogo, "familias-gasto", StringComparison.OrdinalIgnoreCase) _
            AndAlso Not String.Equals(catalogo, "conceptos-gasto", StringComparison.OrdinalIgnoreCase) Then
            Throw New ArgumentException("Catalogo sin codigo sugerido aqui: " & catalogo)
        End If
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using tx As NpgsqlTransaction = cn.BeginTransaction()
                ' CodigosPos.Siguiente runs inside a transaction that is committed before its
                ' result is returned.
                Dim c = CodigosPos.Siguiente(cn, tx, catalogo, EmpresaDelEsquema(cn, tx))
                tx.Commit()
                Return c
            End Using
        End Using
    End Function

    ''' <summary>Empresa del esquema, expuesta para otros modulos.</summary>
    Public Function EmpresaActual(cn As NpgsqlConnection, tx As NpgsqlTransaction) As Integer
        ' Same rule as EmpresaDelEsquema: the lowest company id, or 1 when tes_empresas is empty.
        Return EmpresaDelEsquema(cn, tx)
    End Function

End Module
