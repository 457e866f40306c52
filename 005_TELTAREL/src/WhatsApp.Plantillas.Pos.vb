Imports System.Collections.Generic
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports Npgsql
Imports NpgsqlTypes
Imports Serilog

''' <summary>
''' Capa de datos de las plantillas de WhatsApp: el catalogo de mensajes que la
''' sucursal manda al paciente. Dos responsabilidades:
'''  1. CRUD de plantillas (las que YA quedaron registradas/aprobadas en Meta, que
'''     el sistema solo referencia por <c>nombre_meta</c>).
'''  2. Renderizado: convertir una plantilla + los datos reales de un caso en el
'''     texto final que se captura y manda por WhatsApp.
''' </summary>
Public Module WhatsAppPlantillasPos

    ''' <summary>
    ''' Una fila de la tabla <c>wha_plantillas</c>.
    ''' </summary>
    Public Class PlantillaDTO
        ''' <summary>Clave identificadora del sistema (<c>0</c> si es nueva y aun no se guarda).</summary>
        Public Property Id As Integer
        ''' <summary>Slug estable del sistema que identifica la plantilla entre empresas.</summary>
        Public Property Codigo As String = ""
        ''' <summary>Empresa propietaria. <c>Nothing</c> si es una plantilla "de fabrica" compartida.</summary>
        Public Property EmpresaId As Integer?
        ''' <summary>Nombre exacto de la plantilla en Meta (referencia, no se controla localmente).</summary>
        Public Property NombreMeta As String = ""
        ''' <summary>Etiqueta legible del catalogo interno.</summary>
        Public Property Nombre As String = ""
        ''' <summary>Locale con el que se registro en Meta (p. ej. <c>es_MX</c>).</summary>
        Public Property Idioma As String = "es_MX"
        ''' <summary>Categoria de Meta: <c>UTILITY</c>, <c>MARKETING</c> o <c>AUTHENTICATION</c>.</summary>
        Public Property Categoria As String = "UTILITY"
        ''' <summary><c>NINGUNO</c> o <c>TEXT</c>.</summary>
        Public Property EncabezadoTipo As String = "NINGUNO"
        ''' <summary>Texto del encabezado cuando <see cref="EncabezadoTipo"/> es <c>TEXT</c>; puede llevar <c>{{1}}</c>.</summary>
        Public Property EncabezadoTexto As String = ""
        ''' <summary>Cuerpo con los placeholders <c>{{1}}</c>, <c>{{2}}</c>...</summary>
        Public Property Cuerpo As String = ""
        ''' <summary>Pie de nota; puede ser vacio.</summary>
        Public Property Pie As String = ""
        ''' <summary>Nombres descriptivos de las variables del cuerpo, en orden (<c>{{i+1}}</c> = Variables(i)).</summary>
        Public Property Variables As New List(Of String)
        ''' <summary>Nombres descriptivos de las variables del encabezado (<c>{{i+1}}</c>), en orden. Solo aplica con <see cref="EncabezadoTipo"/> = <c>TEXT</c>.</summary>
        Public Property VariablesEncabezado As New List(Of String)
        ''' <summary>Estado que reporta Meta: <c>BORRADOR</c>, <c>EN_REVISION</c>, <c>APROBADA</c>, <c>RECHAZADA</c>.</summary>
        Public Property EstadoMeta As String = "BORRADOR"
        ''' <summary>Si se puede elegir al disparar un mensaje.</summary>
        Public Property Activa As Boolean = True
        ''' <summary>Version de esta plantilla.</summary>
        Public Property Version As Integer = 1

        ''' <summary>
        ''' Huella SHA-256 del contenido de la plantilla al momento de sembrarse de
        ''' fabrica (<c>wha_plantillas.huella_fabrica</c>). No sigue al contenido actual
        ''' de la fila. Sirve para detectar si la plantilla se edito despues de
        ''' sembrarla (ver <see cref="ModificadaLocalmente"/>), y asi poder respetar la
        ''' edicion local sin atropellarla con la version de fabrica.
        ''' </summary>
        Public Property HuellaFabrica As String = ""

        ''' <summary>
        ''' Numero de la version de fabrica mas nueva que quedo pendiente porque la
        ''' plantilla estaba modificada localmente (<c>wha_plantillas.actualizacion_disponible</c>).
        ''' En vez de pisar la edicion local, se guarda aqui el numero de la version
        ''' disponible para que se decida despues si se adopta.
        ''' <c>0</c> = no hay actualizacion pendiente.
        ''' </summary>
        Public Property ActualizacionDisponible As Integer

        ''' <summary>
        ''' Verdadera si la fila actualmente en la base difiere del snapshot de fabrica
        ''' (<see cref="HuellaFabrica"/>), es decir, si fue editada localmente despues de
        ''' sembrarse. Se calcula al leer la fila (no es columna de BD) comparando
        ''' <c>CalcularHuella</c> con <see cref="HuellaFabrica"/>. Una plantilla sin
        ''' <see cref="HuellaFabrica"/> no cuenta como modificada.
        ''' </summary>
        Public Property ModificadaLocalmente As Boolean
    End Class

    ' ----------------------------------------------------------- CRUD

    Public Function Obtener(cn As NpgsqlConnection, id As Integer) As PlantillaDTO
        ' New DTOs carry Id 0, so a non-positive id returns Nothing without running a query.
        If id <= 0 Then Return Nothing
        Using cmd As New NpgsqlCommand(SelectBase() & " WHERE p.id=@id", cn)
            cmd.Parameters.AddWithValue("@id", id)
            Using dr = cmd.ExecuteReader()
                If Not dr.Read() Then Return Nothing
                Return Leer(dr)
            End Using
        End Using
    End Function

    Public Function ObtenerPorCodigo(cn As NpgsqlConnection, codigo As String, empresaId As Integer) As PlantillaDTO
        ' Resuelve el codigo dando preferencia a la plantilla propia de la empresa sobre
        ' la de fabrica compartida.
        Using cmd As New NpgsqlCommand(
            SelectBase() & " WHERE p.codigo=@c AND (p.empresa_id=@e OR p.empresa_id IS NULL) " &
            "ORDER BY p.empresa_id NULLS LAST LIMIT 1", cn)
            cmd.Parameters.AddWithValue("@c", codigo)
            cmd.Parameters.AddWithValue("@e", empresaId)
            Using dr = cmd.ExecuteReader()
                If Not dr.Read() Then Return Nothing
                Return Leer(dr)
            End Using
        End Using
    End Function

    Public Function Listar(empresaId As Integer) As List(Of PlantillaDTO)
        Dim lista As New List(Of PlantillaDTO)
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' NULLS FIRST lists the factory row of a codigo just before the company's own row with
            ' that codigo. Both rows are returned.
            Using cmd As New NpgsqlCommand(
                SelectBase() & " WHERE p.empresa_id=@e OR p.empresa_id IS NULL " &
                "ORDER BY p.codigo, p.empresa_id NULLS FIRST", cn)
                cmd.Parameters.AddWithValue("@e", empresaId)
                Using dr = cmd.ExecuteReader()
                    While dr.Read()
                        lista.Add(Leer(dr))
                    End While
                End Using
            End Using
        End Using
        Return lista
    End Function

    Private Function SelectBase() As String
        Return "SELECT p.id, p.codigo, p.empresa_id, p.nombre_meta, p.nombre, p.idioma, " &
               "p.categoria, COALESCE(p.encabezado_tipo,'NINGUNO'), COALESCE(p.encabezado_texto,''), " &
               "p.cuerpo, COALESCE(p.pie,''), COALESCE(p.variables,'[]'), " &
               "COALESCE(p.variables_encabezado,'[]'), COALESCE(p.estado_meta,'BORRADOR'), p.activa, p.version, " &
               "COALESCE(p.huella_fabrica,''), p.actualizacion_disponible FROM wha_plantillas p"
    End Function

    Private Function Leer(dr As NpgsqlDataReader) As PlantillaDTO
        ' The ordinals follow the column order of SelectBase. The COALESCE calls there keep
        ' GetString from meeting NULL in the optional columns.
        Dim d As New PlantillaDTO With {
            .Id = dr.GetInt32(0),
            .Codigo = dr.GetString(1),
            .EmpresaId = If(dr.IsDBNull(2), CType(Nothing, Integer?), CType(dr.GetInt32(2), Integer?)),
            .NombreMeta = dr.GetString(3),
            .Nombre = dr.GetString(4),
            .Idioma = dr.GetString(5),
            .Categoria = dr.GetString(6),
            .EncabezadoTipo = dr.GetString(7),
            .EncabezadoTexto = dr.GetString(8),
            .Cuerpo = dr.GetString(9),
            .Pie = dr.GetString(10),
            .Variables = LeerLista(dr.GetString(11)),
            .VariablesEncabezado = LeerLista(dr.GetString(12)),
            .EstadoMeta = dr.GetString(13),
            .Activa = Convert.ToBoolean(dr.GetValue(14)),
            .Version = dr.GetInt32(15),
            .HuellaFabrica = dr.GetString(16),
            .ActualizacionDisponible = dr.GetInt32(17)
            }
        ' ModificadaLocalmente compara la huella calculada al vuelo con el snapshot de
        ' fabrica; se resuelve aqui (despues de armar el DTO) para mantener una sola
        ' fuente de verdad: CalcularHuella.
        d.ModificadaLocalmente = d.HuellaFabrica <> "" AndAlso CalcularHuella(d) <> d.HuellaFabrica
        Return d
    End Function

    Private Function LeerLista(json As String) As List(Of String)
        Try
            ' Malformed JSON yields an empty list instead of failing the whole row read.
            Return System.Text.Json.JsonSerializer.Deserialize(Of List(Of String))(
                If(String.IsNullOrWhiteSpace(json), "[]", json))
        Catch
            Return New List(Of String)()
        End Try
    End Function

    ' ----------------------------------------------------------- Render

    ''' <summary>
    ''' Arma el texto final de un mensaje: encabezado (en negrita, mismo mecanismo que
    ''' el cuerpo) si aplica, el cuerpo sustituyendo los placeholders <c>{{1}}...</c> con
    ''' el diccionario de parametros, y el pie en cursiva al final. Los parametros que
    ''' falten se reemplazan por "-" para que el texto siga siendo legible.
    ''' </summary>
    Public Function Render(plantilla As PlantillaDTO, parametros As Dictionary(Of String, String)) As String
        If plantilla Is Nothing Then Return ""
        Dim sb As New StringBuilder()
        ' The header is wrapped in asterisks and the footer in underscores, WhatsApp's bold and
        ' italic markers. The footer goes out as stored, with no placeholder substitution.
        If plantilla.EncabezadoTipo = "TEXT" AndAlso plantilla.EncabezadoTexto <> "" Then
            sb.AppendLine("*" & Sustituir(plantilla.EncabezadoTexto, plantilla.VariablesEncabezado, parametros) & "*")
            sb.AppendLine()
        End If
        sb.Append(Sustituir(plantilla.Cuerpo, plantilla.Variables, parametros))
        If plantilla.Pie <> "" Then
            sb.AppendLine()
            sb.AppendLine()
            sb.Append("_" & plantilla.Pie & "_")
        End If
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Placeholder i+1 takes parametros(variables(i)), and numbers beyond the variables list stay
    ''' literal. Example: "Cita a las {{1}}" with Variables {"hora"} and hora = "10:30" gives "Cita
    ''' a las 10:30". With hora absent or blank it gives "Cita a las -".
    ''' </summary>
    Private Function Sustituir(texto As String, variables As List(Of String), parametros As Dictionary(Of String, String)) As String
        Dim r As String = If(texto, "")
        For i As Integer = 0 To variables.Count - 1
            Dim valor As String = ""
            If parametros IsNot Nothing Then parametros.TryGetValue(variables(i), valor)
            If String.IsNullOrWhiteSpace(valor) Then valor = "-"
            r = r.Replace("{{" & (i + 1) & "}}", valor)
        Next
        Return r
    End Function

    ' ----------------------------------------------------------- Persistencia

    ''' <summary>
    ''' Inserta o actualiza una plantilla en <c>wha_plantillas</c>. Devuelve id.
    ''' </summary>
    Public Function Guardar(dto As PlantillaDTO) As Integer
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Return GuardarEn(cn, dto)
        End Using
    End Function

    Public Function GuardarEn(cn As NpgsqlConnection, dto As PlantillaDTO) As Integer
        Dim jsonVars As String = System.Text.Json.JsonSerializer.Serialize(If(dto.Variables, New List(Of String)))
        Dim jsonVarsEnc As String = System.Text.Json.JsonSerializer.Serialize(If(dto.VariablesEncabezado, New List(Of String)))
        ' The UPDATE leaves huella_fabrica and actualizacion_disponible alone. Saving edited
        ' content therefore makes the row read as ModificadaLocalmente from then on.
        If dto.Id > 0 Then
            Using cmd As New NpgsqlCommand(
                "UPDATE wha_plantillas SET codigo=@c, empresa_id=@e, nombre_meta=@nm, nombre=@n, " &
                "idioma=@i, categoria=@cat, encabezado_tipo=@et, encabezado_texto=@ex, cuerpo=@cu, pie=@p, " &
                "variables=@v, variables_encabezado=@ve, estado_meta=@em, activa=@a, version=@ver, updated_at=CURRENT_TIMESTAMP WHERE id=@id", cn)
                AgregarParametros(cmd, dto, jsonVars, jsonVarsEnc)
                cmd.Parameters.AddWithValue("@id", dto.Id)
                cmd.ExecuteNonQuery()
            End Using
            Return dto.Id
        Else
            ' huella_fabrica is not written by this INSERT; the seeding code stamps it right
            ' after.
            Using cmd As New NpgsqlCommand(
                "INSERT INTO wha_plantillas (codigo, empresa_id, nombre_meta, nombre, idioma, categoria, " &
                "encabezado_tipo, encabezado_texto, cuerpo, pie, variables, variables_encabezado, estado_meta, " &
                "activa, version) VALUES (@c,@e,@nm,@n,@i,@cat,@et,@ex,@cu,@p,@v,@ve,@em,@a,@ver) RETURNING id", cn)
                AgregarParametros(cmd, dto, jsonVars, jsonVarsEnc)
                dto.Id = Convert.ToInt32(cmd.ExecuteScalar())
                Return dto.Id
            End Using
        End If
    End Function

    Private Sub AgregarParametros(cmd As NpgsqlCommand, dto As PlantillaDTO, vars As String, varsEnc As String)
        cmd.Parameters.AddWithValue("@c", dto.Codigo)
        If dto.EmpresaId.HasValue Then
            cmd.Parameters.AddWithValue("@e", dto.EmpresaId.Value)
        Else
            cmd.Parameters.AddWithValue("@e", DBNull.Value)
        End If
        cmd.Parameters.AddWithValue("@nm", dto.NombreMeta)
        cmd.Parameters.AddWithValue("@n", dto.Nombre)
        cmd.Parameters.AddWithValue("@i", dto.Idioma)
        cmd.Parameters.AddWithValue("@cat", dto.Categoria)
        cmd.Parameters.AddWithValue("@et", dto.EncabezadoTipo)
        cmd.Parameters.AddWithValue("@ex", If(dto.EncabezadoTexto, ""))
        cmd.Parameters.AddWithValue("@cu", dto.Cuerpo)
        cmd.Parameters.AddWithValue("@p", If(dto.Pie, ""))
        ' The parameter is typed as Jsonb so the serialized text is stored as jsonb rather than
        ' sent as plain text.
        cmd.Parameters.Add(New NpgsqlParameter("@v", NpgsqlDbType.Jsonb) With {.Value = vars})
        cmd.Parameters.Add(New NpgsqlParameter("@ve", NpgsqlDbType.Jsonb) With {.Value = varsEnc})
        cmd.Parameters.AddWithValue("@em", dto.EstadoMeta)
        cmd.Parameters.AddWithValue("@a", dto.Activa)
        ' Version is always stored as at least 1.
        cmd.Parameters.AddWithValue("@ver", Math.Max(1, dto.Version))
    End Sub

    ' ----------------------------------------------------------- Siembra de fabrica

    ''' <summary>Resultado de sembrar o actualizar las plantillas de fabrica desde
    ''' archivos <c>.json</c> (ver <see cref="SembrarDeFabrica"/>).</summary>
    Public Class ResultadoSiembraDTO
        ''' <summary>Plantillas de fabrica insertadas por primera vez.</summary>
        Public Property Sembradas As Integer
        ''' <summary>Plantillas de fabrica existentes que se actualizaron a una version
        ''' nueva sin haber sido editadas localmente.</summary>
        Public Property Actualizadas As Integer
        ''' <summary>Plantillas de fabrica existentes que trajeron una version nueva pero
        ''' que ya se habian editado en esta instalacion: NO se pisan con la
        ''' version de fabrica; se marcan con la actualizacion disponible.</summary>
        Public Property RespetadasPorEdicionLocal As Integer
    End Class

    ''' <summary>
    ''' Lee cada <c>*.json</c> de la carpeta (uno por plantilla de fabrica) y hace
    ''' upsert en <c>wha_plantillas</c> por <c>(codigo, empresa_id=NULL)</c>.
    ''' Compara <c>version</c>: siembra si es nueva; si la de disco es mayor, actualiza
    ''' cuando no hay edicion local y, si la hay, la respeta y marca la actualizacion
    ''' disponible. Si la de disco no es mayor no hace nada.
    ''' Tolerante a fallos por archivo (una entrada corrupta no aborta las demas).
    ''' Registra en la misma base que el arranque (<c>Conexion</c>).
    ''' </summary>
    Public Function SembrarDeFabrica(carpeta As String) As ResultadoSiembraDTO
        Dim res As New ResultadoSiembraDTO
        ' A missing folder returns every counter at 0 without opening a connection.
        If Not Directory.Exists(carpeta) Then Return res
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            For Each archivo In Directory.GetFiles(carpeta, "*.json")
                Try
                    Dim raiz = TryCast(System.Text.Json.Nodes.JsonNode.Parse(
                        File.ReadAllText(archivo, System.Text.Encoding.UTF8)), System.Text.Json.Nodes.JsonObject)
                    ' Files that are not JSON objects or lack the formato marker are skipped
                    ' without being counted or logged.
                    If raiz Is Nothing OrElse WhatsAppPos.TextoJson(raiz, "formato") <> "teltarel-whatsapp-plantilla" Then Continue For
                    Dim importado = DeJson(raiz)
                    Dim existente = ObtenerPorCodigoDeFabrica(cn, importado.Codigo)
                    If existente Is Nothing Then
                        ' Id 0 forces the INSERT branch of GuardarEn, which sets Id from RETURNING
                        ' before the footprint is stamped. EmpresaId Nothing keeps it a factory
                        ' row that ObtenerPorCodigoDeFabrica can find on later runs.
                        importado.Id = 0
                        importado.EmpresaId = Nothing
                        GuardarEn(cn, importado)
                        ' Primera siembra de fabrica: se estampa la huella en estado
                        ' limpio.
                        EstamparHuella(cn, importado.Id, CalcularHuella(importado))
                        res.Sembradas += 1
                    Else
                        ' Una fila de fabrica podria quedar sembrada SIN huella (ej. una
                        ' base armada antes de existir la columna huella_fabrica). Se
                        ' rellena aqui tomando el estado actual de la BD como el snapshot
                        ' de fabrica y se sigue normal.
                        If existente.HuellaFabrica = "" Then
                            ' Backfilling treats the row as it stands now as the factory snapshot.
                            ' Clearing ModificadaLocalmente means a newer disk version overwrites
                            ' the row in this same pass.
                            EstamparHuella(cn, existente.Id, CalcularHuella(existente))
                            existente.HuellaFabrica = CalcularHuella(existente)
                            existente.ModificadaLocalmente = False
                        End If
                        ' Only a strictly higher disk version acts. An equal or lower one leaves
                        ' the content, the footprint and any pending flag untouched, even if the
                        ' content differs.
                        If existente.Version < importado.Version Then
                            If existente.ModificadaLocalmente Then
                                ' Se edito localmente y fabrica brinco de version: no
                                ' se pisa el trabajo; se marca la version disponible.
                                MarcarActualizacionDisponible(cn, existente.Id, importado.Version)
                                res.RespetadasPorEdicionLocal += 1
                                Log.Information(
                                    "WhatsApp: la plantilla {Codigo} tiene version de fabrica {Version} pero esta modificada en esta instalacion; NO se piso",
                                    importado.Codigo, importado.Version)
                            Else
                                importado.Id = existente.Id
                                importado.EmpresaId = Nothing
                                ' The UPDATE writes the disk version number. The EstamparHuella
                                ' call right after resets actualizacion_disponible to 0, which
                                ' also clears a flag left by an earlier skipped version.
                                GuardarEn(cn, importado)
                                ' Se piso la fila con el contenido de fabrica: la nueva
                                ' huella queda estampada y actualizacion_disponible
                                ' vuelve a 0.
                                EstamparHuella(cn, importado.Id, CalcularHuella(importado))
                                res.Actualizadas += 1
                            End If
                        End If
                    End If
                Catch ex As Exception
                    ' The insert and the stamp are separate statements with no transaction. If the
                    ' stamp fails, the next run finds the row with an empty footprint and
                    ' backfills it.
                    Log.Warning(ex, "No se pudo sembrar la plantilla de WhatsApp {Archivo}", archivo)
                End Try
            Next
        End Using
        Return res
    End Function

    ''' <summary>
    ''' Reemplaza por completo el contenido editable de la fila
    ''' <paramref name="id"/> con el de la version de fabrica (busqueda
    ''' del .json por <c>codigo</c>, no por archivo). Usado para adoptar la version
    ''' nueva de una plantilla que se habia editado localmente. Estampa la
    ''' huella nueva y pone <c>actualizacion_disponible</c> en 0. Devuelve <c>False</c>
    ''' si no existe la fila o no se encuentra el .json de fabrica de ese codigo.
    ''' </summary>
    Public Function AdoptarVersionDeFabrica(id As Integer, carpeta As String) As Boolean
        If Not Directory.Exists(carpeta) Then Return False
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Dim actual = Obtener(cn, id)
            If actual Is Nothing Then Return False
            For Each archivo In Directory.GetFiles(carpeta, "*.json")
                ' An error in one file is swallowed and the search moves on. If no file succeeds,
                ' the method returns False, the same as when nothing matches.
                Try
                    Dim raiz = TryCast(System.Text.Json.Nodes.JsonNode.Parse(
                        File.ReadAllText(archivo, System.Text.Encoding.UTF8)), System.Text.Json.Nodes.JsonObject)
                    If raiz Is Nothing Then Continue For
                    ' Matching is by codigo, ignoring case. Unlike seeding, neither the formato
                    ' marker nor the version is checked, so whatever is on disk is adopted. The
                    ' first matching file in directory order wins.
                    If Not String.Equals(WhatsAppPos.TextoJson(raiz, "codigo"), actual.Codigo, StringComparison.OrdinalIgnoreCase) Then Continue For
                    Dim importado = DeJson(raiz)
                    importado.Id = id
                    importado.EmpresaId = Nothing
                    ' Saving with EmpresaId Nothing writes empresa_id as NULL, so the row ends up
                    ' as a factory row whatever its previous owner was.
                    GuardarEn(cn, importado)
                    EstamparHuella(cn, id, CalcularHuella(importado))
                    Return True
                Catch
                End Try
            Next
        End Using
        Return False
    End Function

    Private Function ObtenerPorCodigoDeFabrica(cn As NpgsqlConnection, codigo As String) As PlantillaDTO
        Using cmd As New NpgsqlCommand(
            SelectBase() & " WHERE p.codigo=@c AND p.empresa_id IS NULL", cn)
            cmd.Parameters.AddWithValue("@c", codigo)
            Using dr = cmd.ExecuteReader()
                If Not dr.Read() Then Return Nothing
                Return Leer(dr)
            End Using
        End Using
    End Function

    Private Function DeJson(raiz As System.Text.Json.Nodes.JsonObject) As PlantillaDTO
        ' Activa is always True and estado_meta defaults to BORRADOR. An overwrite from disk
        ' therefore re-enables a row deactivated locally; neither field is part of the footprint.
        Dim d As New PlantillaDTO With {
            .Codigo = WhatsAppPos.TextoJson(raiz, "codigo"),
            .NombreMeta = WhatsAppPos.TextoJson(raiz, "nombre_meta"),
            .Nombre = WhatsAppPos.TextoJson(raiz, "nombre"),
            .Idioma = If(WhatsAppPos.TextoJson(raiz, "idioma") = "", "es_MX", WhatsAppPos.TextoJson(raiz, "idioma")),
            .Categoria = If(WhatsAppPos.TextoJson(raiz, "categoria") = "", "UTILITY", WhatsAppPos.TextoJson(raiz, "categoria")),
            .EncabezadoTipo = If(WhatsAppPos.TextoJson(raiz, "encabezado_tipo") = "", "NINGUNO", WhatsAppPos.TextoJson(raiz, "encabezado_tipo")),
            .EncabezadoTexto = WhatsAppPos.TextoJson(raiz, "encabezado_texto"),
            .Cuerpo = WhatsAppPos.TextoJson(raiz, "cuerpo"),
            .Pie = WhatsAppPos.TextoJson(raiz, "pie"),
            .EstadoMeta = If(WhatsAppPos.TextoJson(raiz, "estado_meta") = "", "BORRADOR", WhatsAppPos.TextoJson(raiz, "estado_meta")),
            .Activa = True
        }
        ' Lectura tolerante de entero: si "version" viene vacio o invalido no truena,
        ' queda en 1.
        Dim v As Integer = 1
        ' TryParse sets v to 0 when the text is empty or invalid. The Max on the next line is what
        ' brings it back to 1.
        Integer.TryParse(WhatsAppPos.TextoJson(raiz, "version"), v)
        d.Version = Math.Max(1, v)
        d.Variables = ListaDeJson(raiz, "variables")
        d.VariablesEncabezado = ListaDeJson(raiz, "variables_encabezado")
        Return d
    End Function

    Private Function ListaDeJson(raiz As System.Text.Json.Nodes.JsonObject, clave As String) As List(Of String)
        Dim r As New List(Of String)()
        If raiz Is Nothing OrElse Not raiz.ContainsKey(clave) Then Return r
        Dim arr = TryCast(raiz(clave), System.Text.Json.Nodes.JsonArray)
        If arr Is Nothing Then Return r
        For Each n In arr
            ' Null items are dropped. Other items keep their ToString text, which for a JSON
            ' string is the bare value.
            If n Is Nothing Then Continue For
            r.Add(n.ToString())
        Next
        Return r
    End Function

    ''' <summary>
    ''' Huella SHA-256 (en hex minusculas) del "contenido versionable" de la plantilla:
    ''' <c>codigo</c> + <c>nombre_meta</c> + <c>nombre</c> + <c>idioma</c> + <c>categoria</c> +
    ''' <c>encabezado_tipo</c> + <c>encabezado_texto</c> + <c>cuerpo</c> + <c>pie</c> + las
    ''' variables del cuerpo y las del encabezado (unidas por <c>,</c>, en orden). De
    ''' proposito NO entran <c>id</c>, <c>empresa_id</c>, <c>estado_meta</c>, <c>activa</c> ni
    ''' <c>version</c>: un contenido identico aun con una version distinta o re-sembrada
    ''' tiene que dar el mismo hash; y a la inversa, cualquier cambio en el contenido
    ''' (un acento en el cuerpo) cambia el hash.
    ''' </summary>
    Public Function CalcularHuella(dto As PlantillaDTO) As String
        ' Changing these fields, their order or either separator changes every footprint, so every
        ' seeded row would read as modified. Example: Variables {"paciente","hora"} joins as
        ' "paciente,hora".
        Dim puro As String = String.Join("|",
                                         dto.Codigo, dto.NombreMeta, dto.Nombre, dto.Idioma, dto.Categoria,
                                         dto.EncabezadoTipo, dto.EncabezadoTexto, dto.Cuerpo, dto.Pie,
                                         String.Join(",", dto.Variables), String.Join(",", dto.VariablesEncabezado))
        Using sha As SHA256 = SHA256.Create()
            Dim bytes As Byte() = sha.ComputeHash(Encoding.UTF8.GetBytes(puro))
            ' This gives 64 lowercase hex characters, the form stored in huella_fabrica and
            ' compared in Leer.
            Return Net48Compat.ToHexString(bytes).ToLowerInvariant()
        End Using
    End Function

    ''' <summary>
    ''' Estampa la huella de fabrica en la fila <paramref name="id"/> y deja
    ''' <c>actualizacion_disponible</c> en 0.
    ''' </summary>
    Private Sub EstamparHuella(cn As NpgsqlConnection, id As Integer, huella As String)
        Using cmd As New NpgsqlCommand("UPDATE wha_plantillas SET huella_fabrica=@h, actualizacion_disponible=0 WHERE id=@id", cn)
            cmd.Parameters.AddWithValue("@h", huella)
            cmd.Parameters.AddWithValue("@id", id)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Marca en la fila <paramref name="id"/> que hay una version de fabrica mas nueva
    ''' que su edicion local. <paramref name="version"/> es el numero de la version de
    ''' fabrica disponible, para que la pantalla pueda avisar.
    ''' </summary>
    Private Sub MarcarActualizacionDisponible(cn As NpgsqlConnection, id As Integer, version As Integer)
        Using cmd As New NpgsqlCommand("UPDATE wha_plantillas SET actualizacion_disponible=@v WHERE id=@id", cn)
            cmd.Parameters.AddWithValue("@v", version)
            cmd.Parameters.AddWithValue("@id", id)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

End Module
