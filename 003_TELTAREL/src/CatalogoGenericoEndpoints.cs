/*
 * Registers minimal-API routes that read catalog rows from PostgreSQL and save simple catalog
 * records. Read routes fill a DataTable and return it through DataTableJson.AJson. The generic
 * table route checks the name against an allowlist and probes information_schema before it builds
 * its SELECT. The save route checks a narrower allowlist and passes the fields to
 * CatalogosPos.GuardarCatalogoSimple on a connection it opens. The table-read and save routes turn
 * exceptions into 400 responses carrying ErrorResponseDTO.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Routing;
using Microsoft.Extensions.DependencyInjection;
using Npgsql;

namespace TELTAREL
{
	/// <summary>
	/// Body of the simple-catalog save route. Tabla is checked against
	/// TablasCatalogoSimplePermitidas before Id, Campos and Activo are passed on unchanged to
	/// GuardarCatalogoSimple.
	/// </summary>
	public class GuardarCatalogoSimpleRequestDTO
	{
		private string _Tabla;
		
		private int _Id;
		
		private System.Collections.Generic.Dictionary<string, string> _Campos;
		
		private bool _Activo;
		
		public GuardarCatalogoSimpleRequestDTO()
		{
		}
		
		public string Tabla
		{
			get
			{
				return this._Tabla;
			}
			set
			{
				this._Tabla = value;
			}
		}
		
		public int Id
		{
			get
			{
				return this._Id;
			}
			set
			{
				this._Id = value;
			}
		}
		
		public System.Collections.Generic.Dictionary<string, string> Campos
		{
			get
			{
				return this._Campos;
			}
			set
			{
				this._Campos = value;
			}
		}
		
		public bool Activo
		{
			get
			{
				return this._Activo;
			}
			set
			{
				this._Activo = value;
			}
		}
	}
	
	/// <summary>
	/// Returns the id that GuardarCatalogoSimple reports for the saved row.
	/// </summary>
	public class GuardarCatalogoSimpleResponseDTO
	{
		private int _Id;
		
		public GuardarCatalogoSimpleResponseDTO()
		{
		}
		
		public int Id
		{
			get
			{
				return this._Id;
			}
			set
			{
				this._Id = value;
			}
		}
	}
	
	[Microsoft.VisualBasic.CompilerServices.StandardModule()]
	public sealed class CatalogoGenericoEndpoints
	{
/// <summary>
/// The only tables the generic read route accepts. The table name is concatenated into the SQL
/// text, so this membership check is what limits which names reach the query. Matching ignores
/// case, so "CAT_ZONAS" passes and is then lowercased.
/// </summary>
static readonly HashSet < string > TablasPermitidas = new HashSet < string > ( new [] { "sis_sucursales", "cat_proveedores", "cat_clientes", "cat_almacenes", "tes_empresas", "cat_formas_pago", "cat_conceptos_gasto", "sis_monedas", "cat_unidades_medida", "tes_repositorios_financieros", "cat_impuestos", "cat_listas_precios", "cat_lineas_articulo", "cat_zonas", "log_vehiculos", "log_choferes", "pro_centros_trabajo", "cat_cajas", "cat_grupos_articulo", "cat_grupos_clientes", "cat_grupos_proveedores", "cat_marcas", "cat_vendedores", "sis_modulos", "ven_tipos_documento", "tes_cuentas_contables", "log_puntos_revision", "cat_articulo_codigos_barras", "cat_sat_objeto_impuesto", "cat_sat_pais", "sis_perfiles", "cat_agrupadores", "cat_conceptos_cobranza", "cat_tipos_producto", "nom_puestos" } , StringComparer.OrdinalIgnoreCase ) ;

/// <summary>
/// Tables the save route accepts. Each of its 16 names is also in TablasPermitidas, so every table
/// that can be saved can also be listed.
/// </summary>
static readonly HashSet < string > TablasCatalogoSimplePermitidas = new HashSet < string > ( new [] { "cat_grupos_articulo", "cat_marcas", "cat_unidades_medida", "sis_monedas", "cat_impuestos", "cat_formas_pago", "cat_grupos_clientes", "cat_zonas", "cat_listas_precios", "cat_vendedores", "cat_grupos_proveedores", "log_puntos_revision", "sis_modulos", "cat_agrupadores", "cat_conceptos_cobranza", "cat_tipos_producto" } , StringComparer.OrdinalIgnoreCase ) ;

/// <summary>
/// Must run during startup, before the app starts serving, so that these five routes exist.
/// </summary>
public static void Mapear ( WebApplication app )
{
// Has no try block, so a database error here propagates instead of becoming a 400.
app . MapGet ( "/api/catalogos/usuarios-activos" , ( ) => { using NpgsqlConnection conn = Conexion . ObtenerConexion ( ) ; conn . Open ( ) ; using NpgsqlDataAdapter da = new NpgsqlDataAdapter ( "SELECT id, nombre, usuario FROM sis_usuarios WHERE activo=true ORDER BY nombre" , conn ) ; DataTable dt = new DataTable ( ) ; da . Fill ( dt ) ; return Results . Ok ( DataTableJson . AJson ( dt ) ) ; } ) ;

app . MapGet ( "/api/catalogos/sucursales-con-acceso" , ( ) => { return Results . Ok ( DataTableJson . AJson ( CatalogosPos . ObtenerSucursalesConAcceso ( ) ) ) ; } ) ;

app . MapGet ( "/api/catalogos/tabla/{tabla}" , ( string tabla , bool ? soloActivos ) =>
{
 // Worked example: for GET /tabla/CAT_ZONAS with no query, the name becomes cat_zonas, which
 // information_schema matches because unquoted PostgreSQL names are stored in lowercase. If the
 // table has activo, a missing soloActivos defaults to true and adds "AND activo=true". If it has
 // empresa_id, the Sesion company fragment is appended. Sorting uses nombre when present, then
 // codigo, and otherwise there is no ORDER BY. "WHERE 1=1" lets every optional filter start with
 // AND.
 if ( ! TablasPermitidas . Contains ( tabla ) ) return Results . BadRequest ( new ErrorResponseDTO { Mensaje = "Tabla no permitida: " + tabla } ) ; tabla = tabla . ToLowerInvariant ( ) ; try { using NpgsqlConnection conn = Conexion . ObtenerConexion ( ) ; conn . Open ( ) ; bool tieneEmpresa = false ; bool tieneActivo = false ; using ( NpgsqlCommand chk = new NpgsqlCommand ( "SELECT COUNT(*) FROM information_schema.columns WHERE table_schema=current_schema() AND table_name=@t AND column_name='empresa_id'" , conn ) ) { chk . Parameters . AddWithValue ( "@t" , tabla ) ; tieneEmpresa = Convert . ToInt32 ( chk . ExecuteScalar ( ) ) > 0 ; } using ( NpgsqlCommand chk = new NpgsqlCommand ( "SELECT COUNT(*) FROM information_schema.columns WHERE table_schema=current_schema() AND table_name=@t AND column_name='activo'" , conn ) ) { chk . Parameters . AddWithValue ( "@t" , tabla ) ; tieneActivo = Convert . ToInt32 ( chk . ExecuteScalar ( ) ) > 0 ; } string colOrden = null ; using ( NpgsqlCommand chk = new NpgsqlCommand ( "SELECT column_name FROM information_schema.columns WHERE table_schema=current_schema() AND table_name=@t AND column_name IN ('nombre','codigo') ORDER BY CASE column_name::text WHEN 'nombre' THEN 1 WHEN 'codigo' THEN 2 ELSE 3 END LIMIT 1" , conn ) ) { chk . Parameters . AddWithValue ( "@t" , tabla ) ; object o = chk . ExecuteScalar ( ) ; if ( o != null ) colOrden = o . ToString ( ) ; } string sql = "SELECT * FROM " + tabla + " WHERE 1=1" ; if ( tieneActivo && soloActivos . GetValueOrDefault ( true ) ) sql += " AND activo=true" ; if ( tieneEmpresa ) sql += Sesion . FragmentoFiltroEmpresa ( "empresa_id" , false ) ; if ( colOrden != null ) sql += " ORDER BY " + colOrden ; using NpgsqlDataAdapter da = new NpgsqlDataAdapter ( sql , conn ) ; DataTable dt = new DataTable ( ) ; da . Fill ( dt ) ; return Results . Ok ( DataTableJson . AJson ( dt ) ) ; } catch ( Exception ex ) { return Results . BadRequest ( new ErrorResponseDTO { Mensaje = ex . Message } ) ; }
} ) ;

// Only ArgumentException is turned into a 400 here; any other exception propagates.
app . MapGet ( "/api/catalogos/sat-combo/{tabla}" , ( string tabla ) => { try { return Results . Ok ( DataTableJson . AJson ( CatalogosPos . ObtenerCatalogoSatCombo ( tabla ) ) ) ; } catch ( ArgumentException ex ) { return Results . BadRequest ( new ErrorResponseDTO { Mensaje = ex . Message } ) ; } } ) ;

app . MapPost ( "/api/catalogos/simple/guardar" , ( GuardarCatalogoSimpleRequestDTO req ) =>
{
 // The table name is lowercased before the save, matching the form used by the read route.
 if ( ! TablasCatalogoSimplePermitidas . Contains ( req . Tabla ) ) return Results . BadRequest ( new ErrorResponseDTO { Mensaje = "Tabla no permitida: " + req . Tabla } ) ; try { using var conn = Conexion . ObtenerConexion ( ) ; conn . Open ( ) ; int id = CatalogosPos . GuardarCatalogoSimple ( conn , req . Tabla . ToLowerInvariant ( ) , req . Id , req . Campos , req . Activo ) ; return Results . Ok ( new GuardarCatalogoSimpleResponseDTO { Id = id } ) ; } catch ( Exception ex ) { return Results . BadRequest ( new ErrorResponseDTO { Mensaje = ex . Message } ) ; }
} ) ;
}
}
}
