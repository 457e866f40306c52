using Microsoft.AspNetCore.Builder;
using Microsoft.VisualBasic.CompilerServices;
using TELTAREL;
using System;
using System.Collections.Generic;

namespace TELTAREL
{
    public class ImpresoraServidorDTO
    {
        #region Campos privados

        private string _Elegida;
        private List<string> _Disponibles;
        private string _RutaConfiguracion;

        #endregion

        #region Propiedades públicas

        public string Elegida { get => _Elegida; set => _Elegida = value; }
        public List<string> Disponibles { get => _Disponibles; set => _Disponibles = value; }
        public string RutaConfiguracion { get => _RutaConfiguracion; set => _RutaConfiguracion = value; }

        #endregion
        public string ElegidaHojas { get; set; }
    }
}

namespace TELTAREL
{
#if !SERVIDOR_VB // TicketEndpoints stands in the VB server
    public static class TicketEndpoints
    {
        public static void Mapear(Microsoft.AspNetCore.Builder.WebApplication app)
        {
            app.MapGet("/api/tickets/venta/{documentoId}", Microsoft.AspNetCore.Http.IResult
                (long documentoId, string leyenda)
                    => Microsoft.AspNetCore.Http.Results.Ok(new TextoTicketResponseDTO { Texto = TicketServerPos.ConstruirTextoTicket(documentoId, leyenda) }));

            app.MapPost("/api/tickets/venta/{documentoId}/imprimir", Microsoft.AspNetCore.Http.IResult
                (long documentoId, int? cajaId, int? copias, bool? abrirCajon) =>
            {
                var denegado = PermisosApi.Denegado("posVenta");
                if (denegado is not null)
                    return denegado;

                try
                {
                    var enlaceAutofactura = TicketServerPos.EnlaceAutofacturaTicket(documentoId);
                    var abrirCajonFinal = false;
                    if (abrirCajon == true)
                    {
                        try
                        {
                            abrirCajonFinal = TicketServerPos.VentaRecibioEfectivo(documentoId);
                        }
                        catch (Exception ex)
                        {
                            ProjectData.SetProjectError(ex);
                            ProjectData.ClearProjectError();
                        }
                    }

                    var primera = true;
                    foreach (var texto in TicketServerPos.ConstruirTicketsDeVenta(documentoId, cajaId, copias))
                    {
                        ImpresionTicketServerPos.Imprimir(texto, cajaId, null, primera ? enlaceAutofactura : null, abrirCajonFinal && primera);
                        primera = false;
                    }

                    return Microsoft.AspNetCore.Http.Results.Ok(new ResultadoSimpleDTO { Exito = true, Mensaje = "Ticket enviado a la impresora." });
                }
                catch (Exception ex)
                {
                    ProjectData.SetProjectError(ex);
                    ProjectData.ClearProjectError();
                    return Microsoft.AspNetCore.Http.Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            app.MapGet("/api/tickets/venta/{documentoId}/textos", Microsoft.AspNetCore.Http.IResult
                (long documentoId, int? cajaId, int? copias) => Microsoft.AspNetCore.Http.Results.Ok(new TextosTicketResponseDTO { Textos = TicketServerPos.ConstruirTicketsDeVenta(documentoId, cajaId, copias), EnlaceAutofactura = TicketServerPos.EnlaceAutofacturaTicket(documentoId) }));

            app.MapGet("/api/tickets/impresora-servidor", (System.Func<Microsoft.AspNetCore.Http.IResult>)(() => Microsoft.AspNetCore.Http.Results.Ok(new ImpresoraServidorDTO
            {
                Elegida = ImpresionTicketServerPos.ImpresoraGuardada(),
                Disponibles = ImpresionTicketServerPos.ListarImpresoras(),
                RutaConfiguracion = ImpresionTicketServerPos.RutaConfiguracion
            })));

            app.MapPost("/api/tickets/impresora-servidor", Microsoft.AspNetCore.Http.IResult (ImpresoraServidorDTO req) =>
            {
                var denegado = PermisosApi.Denegado("impresoraConfig");
                if (denegado is not null)
                    return denegado;

                try
                {
                    ImpresionTicketServerPos.GuardarImpresora(req.Elegida);
                    return Microsoft.AspNetCore.Http.Results.Ok(new ResultadoSimpleDTO { Exito = true, Mensaje = "Impresora del servidor guardada." });
                }
                catch (Exception ex)
                {
                    ProjectData.SetProjectError(ex);
                    ProjectData.ClearProjectError();
                    return Microsoft.AspNetCore.Http.Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            app.MapGet("/api/tickets/pagare/{documentoId}", Microsoft.AspNetCore.Http.IResult
                (long documentoId, int? cajaId) => Microsoft.AspNetCore.Http.Results.Ok(new TextoTicketResponseDTO { Texto = TicketServerPos.ConstruirTextoPagare(documentoId, cajaId) }));

            app.MapGet("/api/tickets/corte/{cajaSesionId}", Microsoft.AspNetCore.Http.IResult
                (long cajaSesionId) => Microsoft.AspNetCore.Http.Results.Ok(new TextoTicketResponseDTO { Texto = TicketServerPos.ConstruirTextoCorte(cajaSesionId) }));

            app.MapPost("/api/tickets/corte/{cajaSesionId}/imprimir", Microsoft.AspNetCore.Http.IResult
                (long cajaSesionId, int? cajaId) =>
            {
                var denegado = PermisosApi.Denegado("posCaja");
                if (denegado is not null)
                    return denegado;

                try
                {
                    ImpresionTicketServerPos.Imprimir(TicketServerPos.ConstruirTextoCorte(cajaSesionId), cajaId, null, null, false);
                    return Microsoft.AspNetCore.Http.Results.Ok(new ResultadoSimpleDTO { Exito = true, Mensaje = "Corte enviado a la impresora." });
                }
                catch (Exception ex)
                {
                    ProjectData.SetProjectError(ex);
                    ProjectData.ClearProjectError();
                    return Microsoft.AspNetCore.Http.Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            app.MapGet("/api/tickets/movimiento-caja/{movimientoId}", Microsoft.AspNetCore.Http.IResult
                (long movimientoId) => Microsoft.AspNetCore.Http.Results.Ok(new TextoTicketResponseDTO { Texto = TicketServerPos.ConstruirTextoMovimientoCaja(movimientoId) }));

            app.MapPost("/api/tickets/movimiento-caja/{movimientoId}/imprimir", Microsoft.AspNetCore.Http.IResult
                (long movimientoId, int? cajaId) =>
            {
                var denegado = PermisosApi.Denegado("posCajaMovimiento");
                if (denegado is not null)
                    return denegado;

                try
                {
                    ImpresionTicketServerPos.Imprimir(TicketServerPos.ConstruirTextoMovimientoCaja(movimientoId), cajaId, null, null, false);
                    return Microsoft.AspNetCore.Http.Results.Ok(new ResultadoSimpleDTO { Exito = true, Mensaje = "Ticket enviado a la impresora." });
                }
                catch (Exception ex)
                {
                    ProjectData.SetProjectError(ex);
                    ProjectData.ClearProjectError();
                    return Microsoft.AspNetCore.Http.Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            app.MapGet("/api/tickets/arqueo-caja/{arqueoId}", Microsoft.AspNetCore.Http.IResult
                (long arqueoId) => Microsoft.AspNetCore.Http.Results.Ok(new TextoTicketResponseDTO { Texto = TicketServerPos.ConstruirTextoArqueoCaja(arqueoId) }));

            app.MapGet("/api/tickets/arqueo-tesoreria/{arqueoId}", Microsoft.AspNetCore.Http.IResult
                (long arqueoId) => Microsoft.AspNetCore.Http.Results.Ok(new TextoTicketResponseDTO { Texto = TicketServerPos.ConstruirTextoArqueoTesoreria(arqueoId) }));

            app.MapGet("/api/tickets/venta/{documentoId}/es-a-credito", Microsoft.AspNetCore.Http.IResult
                (long documentoId) => Microsoft.AspNetCore.Http.Results.Ok(new BooleanResponseDTO { Valor = TicketServerPos.EsVentaACredito(documentoId) }));

            app.MapGet("/api/tickets/traspaso/{documentoId}/tipo-codigo", Microsoft.AspNetCore.Http.IResult
                (long documentoId) => Microsoft.AspNetCore.Http.Results.Ok(new TextoTicketResponseDTO { Texto = TicketTraspasosServerPos.ObtenerTipoCodigoDocumento(documentoId) }));

            app.MapGet("/api/tickets/traspaso/{documentoId}", Microsoft.AspNetCore.Http.IResult
                (long documentoId, string copiaLeyenda, bool? esReimpresion) => Microsoft.AspNetCore.Http.Results.Ok(new TextoTicketResponseDTO { Texto = TicketTraspasosServerPos.ConstruirTextoDocumentoTraspaso(documentoId, copiaLeyenda, esReimpresion == true) }));

            app.MapPost("/api/tickets/traspaso/{documentoId}/marcar-impreso", Microsoft.AspNetCore.Http.IResult
                (long documentoId) =>
            {
                // Quien imprime el traspaso desde el cliente (consulta, panel o surtido) lo marca impreso.
                var denegado = PermisosApi.DenegadoSalvoTurno("TRASPASOS", "traMsConsulta", "traEaConsulta", "traMsSolicitud", "traMsSurtir", "traMsRecepcion", "traEaSurtir");
                if (denegado is not null)
                    return denegado;

                return Microsoft.AspNetCore.Http.Results.Ok(new BooleanResponseDTO { Valor = TicketTraspasosServerPos.MarcarImpresoYObtenerSiEsReimpresion(documentoId) });
            });
        }
    }
#endif
}

namespace TELTAREL
{
#if !SERVIDOR_VB // TextoTicketResponseDTO stands in the VB server
    public class TextoTicketResponseDTO
    {
        #region Campos privados

        private string _Texto;

        #endregion

        #region Propiedades públicas

        public string Texto { get => _Texto; set => _Texto = value; }

        #endregion
    }
#endif

#if !SERVIDOR_VB // TextosTicketResponseDTO stands in the VB server
    public class TextosTicketResponseDTO
    {
        #region Campos privados

        private List<string> _Textos;
        private string _EnlaceAutofactura;

        #endregion

        #region Constructores públicos

        public TextosTicketResponseDTO()
        {
            EnlaceAutofactura = "";
        }

        #endregion

        #region Propiedades públicas

        public List<string> Textos { get => _Textos; set => _Textos = value; }
        public string EnlaceAutofactura { get => _EnlaceAutofactura; set => _EnlaceAutofactura = value; }

        #endregion
    }
#endif
}

namespace TELTAREL
{
#if !SERVIDOR_VB // GenerosResponseDTO stands in the VB server
    public class GenerosResponseDTO
    {
        #region Campos privados

        private List<string> _Generos;

        #endregion

        #region Propiedades públicas

        public List<string> Generos { get => _Generos; set => _Generos = value; }

        #endregion
    }
#endif

#if !SERVIDOR_VB // ModulosResponseDTO stands in the VB server
    public class ModulosResponseDTO
    {
        #region Campos privados

        private List<string> _Modulos;

        #endregion

        #region Propiedades públicas

        public List<string> Modulos { get => _Modulos; set => _Modulos = value; }

        #endregion
    }
#endif

#if !SERVIDOR_VB // ProcesosResponseDTO stands in the VB server
    public class ProcesosResponseDTO
    {
        #region Campos privados

        private List<string> _Procesos;

        #endregion

        #region Propiedades públicas

        public List<string> Procesos { get => _Procesos; set => _Procesos = value; }

        #endregion
    }
#endif
}
