using System.Data;
using System.Text;
using System.Text.RegularExpressions;
using ExcelDataReader;
using Microsoft.AspNetCore.Builder;
using Microsoft.VisualBasic.CompilerServices;
using Npgsql;
using NpgsqlTypes;
using TELTAREL.ImportadorChecador;

namespace TELTAREL;

/// <summary>
/// Actualizacion BAJADA desde el internet: el catalogo "Clave de Producto o Servicio" del
/// SAT (Anexo 20 - CFDI 4.0) se DESCUBRE en el portal, se DESCARGA y se carga directo,
/// sin un archivo que el usuario tenga que bajarse a mano.
///
/// Esta ruta no esta amarrada al SAT: cuando el portal cambie de URL basta con pasar la
/// nueva en el campo UrlDirecta.
/// </summary>
public sealed class CatalogosSatEndpoints
{
    /// <summary>Pagina del SAT donde se publican los catalogos CFDI y se descubre el archivo vigente.</summary>
    private static readonly string PaginaAnexo20 = "http://omawww.sat.gob.mx/tramitesyservicios/Paginas/anexo_20.htm";

    /// <summary>Carpeta del SAT donde se publican los archivos de Anexo 20.</summary>
    private static readonly string BaseDocumentos = "http://omawww.sat.gob.mx/tramitesyservicios/Paginas/documentos/";

    /// <summary>Registra la ruta que permite al sistema actualizar el catalogo del SAT.</summary>
    /// <param name="app">Aplicacion donde se conectara la ruta.</param>
    public static void Mapear(WebApplication app)
    {
        app.MapPost("/api/catalogos-sat/actualizar-prod-serv",
            (ActualizarCatalogoSatRequestDTO req) =>
            {
                try
                {
                    string url = null;
                    if (req != null)
                    {
                        url = req.UrlDirecta;
                    }
                    return global::Microsoft.AspNetCore.Http.Results.Ok(ActualizarProdServDesdeSat(url));
                }
                catch (Exception ex)
                {
                    return global::Microsoft.AspNetCore.Http.Results.Ok(new ActualizarCatalogoSatResponseDTO
                    {
                        Exitoso = false,
                        Mensaje = ex.Message
                    });
                }
            });
    }

    /// <summary>
    /// Descubre el archivo del catalogo vigente, lo descarga, lo carga y reconstruye la
    /// tabla. Devuelve un DTO con el resultado; los errores de red o de base de datos se
    /// propagan y la ruta los entrega como un DTO con el mensaje.
    /// </summary>
    /// <param name="urlDirecta">URL directa opcional por si el portal cambio la suya.</param>
    public static ActualizarCatalogoSatResponseDTO ActualizarProdServDesdeSat(string urlDirecta = null)
    {
        ActualizarCatalogoSatResponseDTO result;
        string url = !string.IsNullOrWhiteSpace(urlDirecta) ? urlDirecta.Trim() : DescubrirUrlCatalogo();
        if (string.IsNullOrWhiteSpace(url))
        {
            result = new ActualizarCatalogoSatResponseDTO
            {
                Exitoso = false,
                Mensaje = "No se pudo ubicar el archivo catCFDI en el portal del SAT. Descargalo manualmente de Anexo 20 y pega la URL directa."
            };
        }
        else
        {
            string rutaTemporal = Path.Combine(Path.GetTempPath(), "catCFDI_sat_" + Guid.NewGuid().ToString("N") + ".xls");
            try
            {
                DescargarArchivo(url, rutaTemporal);
                List<object[]> filas = LeerHojaClaveProdServ(rutaTemporal);
                if (filas.Count == 0)
                {
                    result = new ActualizarCatalogoSatResponseDTO
                    {
                        Exitoso = false,
                        Mensaje = "Se descargo el archivo pero no se encontro la hoja c_ClaveProdServ o venia vacia.",
                        ArchivoUrl = url
                    };
                    return result;
                }
                int claves = ReconstruirTabla(filas);
                result = new ActualizarCatalogoSatResponseDTO
                {
                    Exitoso = true,
                    ClavesCargadas = claves,
                    ArchivoUrl = url,
                    Mensaje = claves + " claves cargadas directo del SAT (" + Path.GetFileName(new Uri(url).AbsolutePath) + ")."
                };
            }
            finally
            {
                try
                {
                    if (File.Exists(rutaTemporal))
                    {
                        File.Delete(rutaTemporal);
                    }
                }
                catch (Exception)
                {
                }
            }
        }
        return result;
    }

    /// <summary>
    /// Lee la pagina del Anexo 20 y extrae el nombre del catCFDI publicado, en vez de
    /// escribir un numero de version que en cada reforma del CFDI se queda viejo. El SAT
    /// agrega un parametro anti-cache al href (?v4.7) que HAY que quitar.
    /// </summary>
    private static string DescubrirUrlCatalogo()
    {
        string result;
        using (HttpClient httpClient = new HttpClient())
        {
            httpClient.Timeout = TimeSpan.FromSeconds(60.0);
            string html = httpClient.GetStringAsync(PaginaAnexo20).GetAwaiter().GetResult();
            Match match = Regex.Match(html, "catCFDI_V_4[^\"'>\\s]*\\.xls", RegexOptions.IgnoreCase);
            if (!match.Success)
            {
                result = null;
            }
            else
            {
                string value = match.Value;
                string nombreArchivo = value.Substring(checked(value.LastIndexOf('/') + 1));
                result = BaseDocumentos + nombreArchivo;
            }
        }
        return result;
    }

    private static void DescargarArchivo(string url, string rutaDestino)
    {
        using (HttpClient httpClient = new HttpClient())
        {
            httpClient.Timeout = TimeSpan.FromMinutes(5.0);
            using HttpResponseMessage httpResponseMessage = httpClient.GetAsync(url).GetAwaiter().GetResult();
            httpResponseMessage.EnsureSuccessStatusCode();
            using FileStream destination = new FileStream(rutaDestino, FileMode.Create, FileAccess.Write);
            httpResponseMessage.Content.CopyToAsync((Stream)destination).GetAwaiter().GetResult();
        }
    }

    /// <summary>
    /// Lee la hoja c_ClaveProdServ por NOMBRE y DESCUBRE donde viven las columnas de clave,
    /// descripcion, palabras similares, iva/ieps y vigencias, en vez de fiarse de un indice
    /// fijo: el SAT agrega y reordena columnas seguido.
    /// </summary>
    private static List<object[]> LeerHojaClaveProdServ(string ruta)
    {
        List<object[]> list = new List<object[]>();
        using (FileStream stream = new FileStream(ruta, FileMode.Open, FileAccess.Read))
        {
            using IExcelDataReader excelDataReader = ExcelReaderFactory.CreateReader(stream);
            do
            {
                if (!NombreEsClaveProdServ(excelDataReader.Name))
                {
                    continue;
                }
                int colClave = -1;
                int colDescripcion = -1;
                int colIva = -1;
                int colIeps = -1;
                int colPalabras = -1;
                int colInicio = -1;
                int colFin = -1;
                bool encabezadoEncontrado = false;
                while (excelDataReader.Read())
                {
                    if (!encabezadoEncontrado)
                    {
                        int encClave = -1;
                        int encDescripcion = -1;
                        int encIva = -1;
                        int encIeps = -1;
                        int encPalabras = -1;
                        int encInicio = -1;
                        int encFin = -1;
                        for (int i = 0; i <= checked(excelDataReader.FieldCount - 1); i = checked(i + 1))
                        {
                            string valor = NormalizarEncabezado(Convert.ToString(excelDataReader.GetValue(i)));
                            if (Operators.CompareString(valor, "", TextCompare: false) == 0)
                            {
                                continue;
                            }
                            if (encClave < 0 && valor.Contains("CLAVEPRODSERV"))
                            {
                                encClave = i;
                            }
                            if (encDescripcion < 0 && valor.Contains("DESCRIPCION"))
                            {
                                encDescripcion = i;
                            }
                            if (encIva < 0 && valor.Contains("IVA"))
                            {
                                encIva = i;
                            }
                            if (encIeps < 0 && valor.Contains("IEPS"))
                            {
                                encIeps = i;
                            }
                            if (encPalabras < 0 && valor.Contains("PALABRAS"))
                            {
                                encPalabras = i;
                            }
                            if (encInicio < 0 && valor.Contains("INICIO"))
                            {
                                encInicio = i;
                            }
                            if (encFin < 0 && valor.Contains("FIN"))
                            {
                                encFin = i;
                            }
                        }
                        if (encClave >= 0 && encDescripcion >= 0)
                        {
                            colClave = encClave;
                            colDescripcion = encDescripcion;
                            colIva = encIva;
                            colIeps = encIeps;
                            colPalabras = encPalabras;
                            colInicio = encInicio;
                            colFin = encFin;
                            encabezadoEncontrado = true;
                        }
                        continue;
                    }
                    string text = TextoCelda(excelDataReader, colClave);
                    if (!string.IsNullOrWhiteSpace(text))
                    {
                        list.Add(new object[7]
                        {
                            Recortar(text, 10),
                            Recortar(TextoCelda(excelDataReader, colDescripcion), 255),
                            Recortar(TextoCelda(excelDataReader, colIva), 20),
                            Recortar(TextoCelda(excelDataReader, colIeps), 20),
                            Recortar(TextoCelda(excelDataReader, colPalabras), 500),
                            FechaCelda(excelDataReader, colInicio),
                            FechaCelda(excelDataReader, colFin)
                        });
                    }
                }
                return list;
            }
            while (excelDataReader.NextResult());
        }
        return list;
    }

    private static bool NombreEsClaveProdServ(string nombreHoja)
    {
        bool result;
        if (string.IsNullOrEmpty(nombreHoja))
        {
            result = false;
        }
        else
        {
            string normalizado = nombreHoja.ToUpperInvariant().Replace("_", "").Replace(" ", "");
            result = normalizado.Contains("CLAVEPRODSERV");
        }
        return result;
    }

    /// <summary>
    /// Normaliza un encabezado para compararlo sin caer en que el SAT a veces escribe
    /// "CLAVE PROD SERV", otras "Clave Prod Serv" o "clave_prod_serv". Se queda solo con
    /// letras y digitos, quita acentos y pasa a mayusculas.
    /// </summary>
    private static string NormalizarEncabezado(string s)
    {
        string result;
        if (s == null)
        {
            result = "";
        }
        else
        {
            StringBuilder stringBuilder = new StringBuilder();
            string mayusculas = s.ToUpperInvariant();
            for (int i = 0; i < mayusculas.Length; i = checked(i + 1))
            {
                char c = mayusculas[i];
                if (char.IsLetterOrDigit(c))
                {
                    stringBuilder.Append(RemoverAcento(c));
                }
            }
            result = stringBuilder.ToString();
        }
        return result;
    }

    private static char RemoverAcento(char ch)
    {
        return ch switch
        {
            'Á' => 'A',
            'É' => 'E',
            'Í' => 'I',
            'Ó' => 'O',
            'Ú' => 'U',
            _ => ch,
        };
    }

    /// <summary>Celda a texto ya con el trim puesto, o null si la columna no existe o viene nula.</summary>
    private static string TextoCelda(IDataReader reader, int indice)
    {
        string result;
        if (indice < 0 || indice >= reader.FieldCount)
        {
            result = null;
        }
        else
        {
            object value = reader.GetValue(indice);
            result = ((value != null) ? Convert.ToString(value).Trim() : null);
        }
        return result;
    }

    /// <summary>
    /// Celda a fecha: si viene como texto hay que parsearlo; DBNull si viene vacia o no se
    /// entiende (mejor NULL correcto que una fecha inventada).
    /// </summary>
    private static object FechaCelda(IDataReader reader, int indice)
    {
        object result;
        if (indice < 0 || indice >= reader.FieldCount)
        {
            result = DBNull.Value;
        }
        else
        {
            object value = reader.GetValue(indice);
            if (value == null || Operators.CompareString(Convert.ToString(value).Trim(), "", TextCompare: false) == 0)
            {
                result = DBNull.Value;
            }
            else if (value is DateTime)
            {
                result = Conversions.ToDate(value);
            }
            else
            {
                result = (DateTime.TryParse(Convert.ToString(value), out var fecha) ? ((object)fecha) : ((object)DBNull.Value));
            }
        }
        return result;
    }

    private static object Recortar(string s, int max)
    {
        object result;
        if (string.IsNullOrEmpty(s))
        {
            result = DBNull.Value;
        }
        else if (s.Length > max)
        {
            result = s.Substring(0, max);
        }
        else
        {
            result = s;
        }
        return result;
    }

    /// <summary>
    /// Es una sola transaccion: vacia la tabla y la vuelve a llenar en lotes de 500, asi una
    /// corrida que falle a la mitad no deja el catalogo a medias. Si una clave viene repetida
    /// se queda la ultima fila.
    /// </summary>
    private static int ReconstruirTabla(List<object[]> filas)
    {
        DateTime fechaActualizacion;
        int afectadas;
        int result;
        Dictionary<string, object[]> dictionary = new Dictionary<string, object[]>(StringComparer.OrdinalIgnoreCase);
        foreach (object[] current in filas)
        {
            string text = Convert.ToString(current[0]);
            if (!string.IsNullOrWhiteSpace(text))
            {
                dictionary[text] = current;
            }
        }
        filas = dictionary.Values.ToList();
        using NpgsqlConnection npgsqlConnection = Conexion.ObtenerConexion();
        npgsqlConnection.Open();
        using NpgsqlTransaction npgsqlTransaction = npgsqlConnection.BeginTransaction();
        try
        {
            using (NpgsqlCommand npgsqlCommand = new NpgsqlCommand("DELETE FROM cat_sat_clave_prod_serv", npgsqlConnection))
            {
                npgsqlCommand.Transaction = npgsqlTransaction;
                npgsqlCommand.ExecuteNonQuery();
            }
            fechaActualizacion = DateTime.Now;
            afectadas = 0;
            for (int offset = 0; offset < filas.Count; offset = checked(offset + 500))
            {
                List<object[]> lote = filas.Skip(offset).Take(500).ToList();
                StringBuilder stringBuilder = new StringBuilder("INSERT INTO cat_sat_clave_prod_serv (clave, descripcion, incluye_iva, incluye_ieps, palabras_similares, vigencia_inicio, vigencia_fin, actualizado_desde_sat, activo) VALUES ");
                using (NpgsqlCommand npgsqlCommand2 = new NpgsqlCommand())
                {
                    npgsqlCommand2.Connection = npgsqlConnection;
                    npgsqlCommand2.Transaction = npgsqlTransaction;
                    for (int i = 0; i <= checked(lote.Count - 1); i = checked(i + 1))
                    {
                        if (i > 0)
                        {
                            stringBuilder.Append(",");
                        }
                        stringBuilder.Append($"(@c{i},@d{i},@iva{i},@ieps{i},@p{i},@vi{i},@vf{i},@upd,true)");
                        npgsqlCommand2.Parameters.AddWithValue($"@c{i}", lote[i][0]);
                        npgsqlCommand2.Parameters.AddWithValue($"@d{i}", lote[i][1]);
                        npgsqlCommand2.Parameters.AddWithValue($"@iva{i}", lote[i][2]);
                        npgsqlCommand2.Parameters.AddWithValue($"@ieps{i}", lote[i][3]);
                        npgsqlCommand2.Parameters.AddWithValue($"@p{i}", lote[i][4]);
                        npgsqlCommand2.Parameters.AddWithValue($"@vi{i}", lote[i][5]);
                        npgsqlCommand2.Parameters.AddWithValue($"@vf{i}", lote[i][6]);
                    }
                    npgsqlCommand2.Parameters.AddWithValue("@upd", fechaActualizacion);
                    stringBuilder.Append(" ON CONFLICT (clave) DO UPDATE SET descripcion=EXCLUDED.descripcion, incluye_iva=EXCLUDED.incluye_iva, incluye_ieps=EXCLUDED.incluye_ieps, palabras_similares=EXCLUDED.palabras_similares, vigencia_inicio=EXCLUDED.vigencia_inicio, vigencia_fin=EXCLUDED.vigencia_fin, actualizado_desde_sat=EXCLUDED.actualizado_desde_sat, activo=true");
                    npgsqlCommand2.CommandText = stringBuilder.ToString();
                    afectadas = checked(afectadas + npgsqlCommand2.ExecuteNonQuery());
                }
            }
            npgsqlTransaction.Commit();
            result = filas.Count;
        }
        catch (Exception)
        {
            npgsqlTransaction.Rollback();
            throw;
        }
        return result;
    }
}
