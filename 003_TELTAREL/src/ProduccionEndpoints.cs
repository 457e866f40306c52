using System.Collections.Generic;
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Http;
using TELTAREL;

namespace TELTAREL
{
#if !SERVIDOR_VB // GuardarRecetaRequestDTO stands in the VB server
    public class GuardarRecetaRequestDTO
    {
        private int _ArticuloId;
        public int ArticuloId { get => _ArticuloId; set => _ArticuloId = value; }

        private decimal _CantidadRendimiento;
        public decimal CantidadRendimiento { get => _CantidadRendimiento; set => _CantidadRendimiento = value; }

        private int _UnidadId;
        public int UnidadId { get => _UnidadId; set => _UnidadId = value; }

        private List<LineaRecetaDTO> _Lineas;
        public List<LineaRecetaDTO> Lineas { get => _Lineas; set => _Lineas = value; }

        private List<CentroTrabajoRecetaDTO> _CentrosTrabajo;
        public List<CentroTrabajoRecetaDTO> CentrosTrabajo { get => _CentrosTrabajo; set => _CentrosTrabajo = value; }

        private string _Notas;
        public string Notas { get => _Notas; set => _Notas = value; }

        private int _UsuarioId;
        public int UsuarioId { get => _UsuarioId; set => _UsuarioId = value; }

        public GuardarRecetaRequestDTO() : base()
        {
        }
    }
#endif

#if !SERVIDOR_VB // IdResponseDTO stands in the VB server
    public class IdResponseDTO
    {
        private int _Id;
        public int Id { get => _Id; set => _Id = value; }

        public IdResponseDTO() : base()
        {
        }
    }
#endif

#if !SERVIDOR_VB // GuardarCentroTrabajoRequestDTO stands in the VB server
    public class GuardarCentroTrabajoRequestDTO
    {
        private int _Id;
        public int Id { get => _Id; set => _Id = value; }

        private string _Codigo;
        public string Codigo { get => _Codigo; set => _Codigo = value; }

        private string _Nombre;
        public string Nombre { get => _Nombre; set => _Nombre = value; }

        private string _Tipo;
        public string Tipo { get => _Tipo; set => _Tipo = value; }

        private decimal _CostoHora;
        public decimal CostoHora { get => _CostoHora; set => _CostoHora = value; }

        private string _Descripcion;
        public string Descripcion { get => _Descripcion; set => _Descripcion = value; }

        private bool _Activo;
        public bool Activo { get => _Activo; set => _Activo = value; }

        public GuardarCentroTrabajoRequestDTO() : base()
        {
        }
    }
#endif

#if !SERVIDOR_VB // ExplotarMaterialesRequestDTO stands in the VB server
    public class ExplotarMaterialesRequestDTO
    {
        private int _ArticuloId;
        public int ArticuloId { get => _ArticuloId; set => _ArticuloId = value; }

        private decimal _CantidadPlaneada;
        public decimal CantidadPlaneada { get => _CantidadPlaneada; set => _CantidadPlaneada = value; }

        private int _AlmacenMateriaPrimaId;
        public int AlmacenMateriaPrimaId { get => _AlmacenMateriaPrimaId; set => _AlmacenMateriaPrimaId = value; }

        public ExplotarMaterialesRequestDTO() : base()
        {
        }
    }
#endif

#if !SERVIDOR_VB // CrearOrdenRequestDTO stands in the VB server
    public class CrearOrdenRequestDTO
    {
        private int _ArticuloId;
        public int ArticuloId { get => _ArticuloId; set => _ArticuloId = value; }

        private decimal _CantidadPlaneada;
        public decimal CantidadPlaneada { get => _CantidadPlaneada; set => _CantidadPlaneada = value; }

        private int _SucursalId;
        public int SucursalId { get => _SucursalId; set => _SucursalId = value; }

        private int _AlmacenMateriaPrimaId;
        public int AlmacenMateriaPrimaId { get => _AlmacenMateriaPrimaId; set => _AlmacenMateriaPrimaId = value; }

        private int _AlmacenProductoTerminadoId;
        public int AlmacenProductoTerminadoId { get => _AlmacenProductoTerminadoId; set => _AlmacenProductoTerminadoId = value; }

        private int _UsuarioId;
        public int UsuarioId { get => _UsuarioId; set => _UsuarioId = value; }

        private string _Observaciones;
        public string Observaciones { get => _Observaciones; set => _Observaciones = value; }

        public CrearOrdenRequestDTO() : base()
        {
        }
    }
#endif

    public class OrdenAccionRequestDTO
    {
        private int _OrdenId;
        public int OrdenId { get => _OrdenId; set => _OrdenId = value; }

        private int _UsuarioId;
        public int UsuarioId { get => _UsuarioId; set => _UsuarioId = value; }

        private string _Motivo;
        public string Motivo { get => _Motivo; set => _Motivo = value; }

        public OrdenAccionRequestDTO() : base()
        {
        }
    }
}
