using System;
using System.Collections.Generic;
using System.Text.Json;
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Routing;
using Microsoft.Extensions.DependencyInjection;

namespace TELTAREL
{
#if !SERVIDOR_VB // EliminarOBajaRequestDTO stands in the VB server
	/// <summary>
	/// Identifies one row by table and id for delete or deactivation, with an optional company
	/// filter passed as text.
	/// </summary>
	public class EliminarOBajaRequestDTO
	{
		private string _Tabla;
		
		private int _Id;
		
		private string _FiltroEmpresa;
		
		public EliminarOBajaRequestDTO()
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
		
		public string FiltroEmpresa
		{
			get
			{
				return this._FiltroEmpresa;
			}
			set
			{
				this._FiltroEmpresa = value;
			}
		}
	}
#endif
	
#if !SERVIDOR_VB // DesactivarLoteRequestDTO stands in the VB server
	/// <summary>
	/// Same as the single-row request but carries a list of ids, so one call covers a batch. Ids
	/// can be null if the client omits it.
	/// </summary>
	public class DesactivarLoteRequestDTO
	{
		private string _Tabla;
		
		private System.Collections.Generic.List<int> _Ids;
		
		private string _FiltroEmpresa;
		
		public DesactivarLoteRequestDTO()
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
		
		public System.Collections.Generic.List<int> Ids
		{
			get
			{
				return this._Ids;
			}
			set
			{
				this._Ids = value;
			}
		}
		
		public string FiltroEmpresa
		{
			get
			{
				return this._FiltroEmpresa;
			}
			set
			{
				this._FiltroEmpresa = value;
			}
		}
	}
#endif
	
#if !SERVIDOR_VB // BooleanResponseDTO stands in the VB server
	/// <summary>
	/// Wraps a single yes/no answer so the response is a JSON object rather than a bare true or
	/// false.
	/// </summary>
	public class BooleanResponseDTO
	{
		private bool _Valor;
		
		public BooleanResponseDTO()
		{
		}
		
		public bool Valor
		{
			get
			{
				return this._Valor;
			}
			set
			{
				this._Valor = value;
			}
		}
	}
#endif
	
#if !SERVIDOR_VB // GuardarAlmacenRequestDTO stands in the VB server
	/// <summary>
	/// Warehouse save data. SucursalId and ResponsableUsuarioId are nullable, so a null means the
	/// value was not set, not zero.
	/// </summary>
	public class GuardarAlmacenRequestDTO
	{
		private int _Id;
		
		private System.Nullable < int > _SucursalId;
		
		private string _Codigo;
		
		private string _Nombre;
		
		private string _Tipo;
		
		private System.Nullable < int > _ResponsableUsuarioId;
		
		private bool _Activo;
		
		public GuardarAlmacenRequestDTO()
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
		
		public System.Nullable<int> SucursalId
		{
			get
			{
				return this._SucursalId;
			}
			set
			{
				this._SucursalId = value;
			}
		}
		
		public string Codigo
		{
			get
			{
				return this._Codigo;
			}
			set
			{
				this._Codigo = value;
			}
		}
		
		public string Nombre
		{
			get
			{
				return this._Nombre;
			}
			set
			{
				this._Nombre = value;
			}
		}
		
		public string Tipo
		{
			get
			{
				return this._Tipo;
			}
			set
			{
				this._Tipo = value;
			}
		}
		
		public System.Nullable<int> ResponsableUsuarioId
		{
			get
			{
				return this._ResponsableUsuarioId;
			}
			set
			{
				this._ResponsableUsuarioId = value;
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
#endif
	
	/// <summary>
	/// Article line save data. It has up to two optional tax references; the ImpuestosPorArticulo
	/// flag travels alongside them, and Orden is a plain integer position.
	/// </summary>
	public class GuardarLineaArticuloRequestDTO
	{
		private int _Id;
		
		private string _Codigo;
		
		private string _Descripcion;
		
		private bool _Activo;
		
		private System.Nullable < int > _ImpuestoId;
		
		private System.Nullable < int > _Impuesto2Id;
		
		private bool _ImpuestosPorArticulo;
		
		private string _Ambitos;
		
		private int _Orden;
		
		public GuardarLineaArticuloRequestDTO()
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
		
		public string Codigo
		{
			get
			{
				return this._Codigo;
			}
			set
			{
				this._Codigo = value;
			}
		}
		
		public string Descripcion
		{
			get
			{
				return this._Descripcion;
			}
			set
			{
				this._Descripcion = value;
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
		
		public System.Nullable<int> ImpuestoId
		{
			get
			{
				return this._ImpuestoId;
			}
			set
			{
				this._ImpuestoId = value;
			}
		}
		
		public System.Nullable<int> Impuesto2Id
		{
			get
			{
				return this._Impuesto2Id;
			}
			set
			{
				this._Impuesto2Id = value;
			}
		}
		
		public bool ImpuestosPorArticulo
		{
			get
			{
				return this._ImpuestosPorArticulo;
			}
			set
			{
				this._ImpuestosPorArticulo = value;
			}
		}
		
		public string Ambitos
		{
			get
			{
				return this._Ambitos;
			}
			set
			{
				this._Ambitos = value;
			}
		}
		
		public int Orden
		{
			get
			{
				return this._Orden;
			}
			set
			{
				this._Orden = value;
			}
		}
	}
	
	/// <summary>
	/// Carries image bytes. System.Text.Json writes a byte array as a base64 string.
	/// </summary>
	public class ImagenResponseDTO
	{
		private byte[] _Contenido;
		
		public ImagenResponseDTO()
		{
		}
		
		public byte[] Contenido
		{
			get
			{
				return this._Contenido;
			}
			set
			{
				this._Contenido = value;
			}
		}
	}
	
	/// <summary>
	/// Branch save data. PosOcultarSinExistencia is nullable, so an omitted value can be told apart
	/// from an explicit false.
	/// </summary>
	public class GuardarSucursalRequestDTO
	{
		private int _Id;
		
		private string _Nombre;
		
		private string _Domicilio;
		
		private string _Telefono;
		
		private bool _Activo;
		
		private string _CodigoPostal;
		
		private System.Nullable < bool > _PosOcultarSinExistencia;
		
		public GuardarSucursalRequestDTO()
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
		
		public string Nombre
		{
			get
			{
				return this._Nombre;
			}
			set
			{
				this._Nombre = value;
			}
		}
		
		public string Domicilio
		{
			get
			{
				return this._Domicilio;
			}
			set
			{
				this._Domicilio = value;
			}
		}
		
		public string Telefono
		{
			get
			{
				return this._Telefono;
			}
			set
			{
				this._Telefono = value;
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
		
		public string CodigoPostal
		{
			get
			{
				return this._CodigoPostal;
			}
			set
			{
				this._CodigoPostal = value;
			}
		}
		
		public System.Nullable<bool> PosOcultarSinExistencia
		{
			get
			{
				return this._PosOcultarSinExistencia;
			}
			set
			{
				this._PosOcultarSinExistencia = value;
			}
		}
		public bool? BloquearVentaBajoCosto { get; set; }
		public bool? RedondearTotal { get; set; }
		public decimal? RedondeoPaso { get; set; }
		public bool? FaltantePermitidoActivo { get; set; }
		public decimal? FaltantePermitido { get; set; }
		public int? ValeDevolucionDias { get; set; }
	}
	
#if !SERVIDOR_VB // EvaluarPreciosRequestDTO stands in 005 (SitioDistribuidoDTO.vb)
	/// <summary>
	/// Renglones starts as an empty list, so a body without it deserializes to zero rows instead of
	/// null. An explicit null in the JSON still overwrites it.
	/// </summary>
	public class EvaluarPreciosRequestDTO
	{
		private System.Collections.Generic.List < RenglonPrecioDTO > _Renglones;
		
		public EvaluarPreciosRequestDTO()
			: base()
		{
			this.Renglones = new System.Collections.Generic.List<RenglonPrecioDTO>();
		}
		
		public System.Collections.Generic.List<RenglonPrecioDTO> Renglones
		{
			get
			{
				return this._Renglones;
			}
			set
			{
				this._Renglones = value;
			}
		}
	}
#endif
	
	/// <summary>
	/// Asks for a new key for one user id.
	/// </summary>
	public class GenerarClaveRequestDTO
	{
		private int _UsuarioId;
		
		public GenerarClaveRequestDTO()
		{
		}
		
		public int UsuarioId
		{
			get
			{
				return this._UsuarioId;
			}
			set
			{
				this._UsuarioId = value;
			}
		}
	}
	
	/// <summary>
	/// The current key together with the time it was generated.
	/// </summary>
	public class ClaveVigenteDTO
	{
		private string _Clave;
		
		private System.DateTime _FechaGeneracion;
		
		public ClaveVigenteDTO()
		{
		}
		
		public string Clave
		{
			get
			{
				return this._Clave;
			}
			set
			{
				this._Clave = value;
			}
		}
		
		public System.DateTime FechaGeneracion
		{
			get
			{
				return this._FechaGeneracion;
			}
			set
			{
				this._FechaGeneracion = value;
			}
		}
	}
	
	/// <summary>
	/// Returns the newly generated key text.
	/// </summary>
	public class ClaveGeneradaDTO
	{
		private string _Clave;
		
		public ClaveGeneradaDTO()
		{
		}
		
		public string Clave
		{
			get
			{
				return this._Clave;
			}
			set
			{
				this._Clave = value;
			}
		}
	}
}
