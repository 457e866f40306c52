using System;

namespace TELTAREL
{
    /// <summary>Respuesta con una sola fecha.</summary>
    public class FechaResponseDTO
    {
        private DateTime _Fecha;
        public DateTime Fecha { get => _Fecha; set => _Fecha = value; }
    }
    /// <summary>Respuesta con un Id numérico largo.</summary>
    public class IdLargoResponseDTO
    {
        private long _Id;
        public long Id { get => _Id; set => _Id = value; }
    }
    /// <summary>Resultado de guardar/actualizar un cliente.</summary>
    public class GuardarClienteResponseDTO
    {
        private int _Id;
        private bool _Duplicado;
        public int Id { get => _Id; set => _Id = value; }
        public bool Duplicado { get => _Duplicado; set => _Duplicado = value; }
    }
    /// <summary>Solicitud de validación de RFC duplicado de cliente.</summary>
    public class ValidarRfcClienteRequestDTO
    {
        private string _Rfc;
        private int _IdExcluir;
        private int _EmpresaId;
        public string Rfc { get => _Rfc; set => _Rfc = value; }
        public int IdExcluir { get => _IdExcluir; set => _IdExcluir = value; }
        public int EmpresaId { get => _EmpresaId; set => _EmpresaId = value; }
    }
}
