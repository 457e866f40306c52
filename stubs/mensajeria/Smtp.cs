// STAND-IN for the company's outgoing mail server (sis_correo_salida), which 005's CorreoSalidaPos
// reaches with System.Net.Mail: SMTP without TLS (seguridad NINGUNA) on 127.0.0.1, served by the
// SmtpServer package. Like a submission server it takes mail only after AUTH LOGIN/PLAIN for its one
// account (535 for another password, 530 for mail sent without login); each message it receives is kept whole (.eml) in memory and in a folder.
using System.Buffers;
using System.Collections.Concurrent;
using SmtpServer;
using SmtpServer.Authentication;
using SmtpServer.Protocol;
using SmtpServer.Storage;

namespace TELTAREL.Stubs;

public static class Smtp
{
    public static readonly ConcurrentQueue<string> Recibidos = new();

    public static Task Iniciar(int puerto, string usuario, string contrasena, string carpeta)
    {
        Directory.CreateDirectory(carpeta);
        var opciones = new SmtpServerOptionsBuilder().ServerName("localhost")
            .Endpoint(e => e.Endpoint(new System.Net.IPEndPoint(System.Net.IPAddress.Loopback, puerto)).AllowUnsecureAuthentication(true).AuthenticationRequired(true))
            .Build();
        var servicios = new SmtpServer.ComponentModel.ServiceProvider();
        servicios.Add(new DelegatingUserAuthenticator((u, c) => u == usuario && c == contrasena));
        servicios.Add(new Buzon(carpeta));
        _ = new SmtpServer.SmtpServer(opciones, servicios).StartAsync(CancellationToken.None);
        return Task.CompletedTask;
    }

    class Buzon(string carpeta) : MessageStore
    {
        public override async Task<SmtpResponse> SaveAsync(ISessionContext contexto, IMessageTransaction transaccion,
            ReadOnlySequence<byte> buffer, CancellationToken ct)
        {
            var texto = System.Text.Encoding.UTF8.GetString(buffer.ToArray());
            Recibidos.Enqueue(texto);
            await File.WriteAllTextAsync(Path.Combine(carpeta, DateTime.Now.ToString("yyyyMMddHHmmssfff") + "-" + Recibidos.Count + ".eml"), texto, ct);
            return SmtpResponse.Ok;
        }
    }
}
