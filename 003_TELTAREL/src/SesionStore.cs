using System;
using System.Collections.Concurrent;

namespace TELTAREL
{
    //'---------------------------------------------------
    //' SesionStore
    //'
    //' Almacén en memoria de tokens de sesión, indexado por el token (GUID).
    //' Resolver devuelve el ContextoSesion guardado para el token.
    //'---------------------------------------------------
    public sealed class SesionStore
    {
        /// <summary>
        /// The store is static, so every instance and request shares one map. Entries have no
        /// expiry and stay until Invalidar is called or the process ends.
        /// </summary>
        private static readonly ConcurrentDictionary<string, ContextoSesion> _tokens =
            new ConcurrentDictionary<string, ContextoSesion>();

        public static string CrearToken(ContextoSesion contexto)
        {
            // Format "N" gives 32 hex digits with no hyphens, so clients must send the token in
            // that exact form.
            var token = Guid.NewGuid().ToString("N");
            _tokens[token] = contexto;
            return token;
        }

        public static ContextoSesion? Resolver(string token)
        {
            ContextoSesion? contexto = null;
            // An unknown token returns null. A null token makes ConcurrentDictionary throw
            // ArgumentNullException.
            return _tokens.TryGetValue(token, out contexto) ? contexto : null;
        }

        public static void Invalidar(string token)
        {
            ContextoSesion? retirado = null;
            // Removing a token that is not present does nothing.
            _tokens.TryRemove(token, out retirado);
        }
    }
}
