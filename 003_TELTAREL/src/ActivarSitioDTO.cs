/*
 * Plain data carriers for a site activation request and response and a site registration request
 * and response. Each class holds its values in private fields behind get/set properties, with no
 * validation or other logic. The constructors set every string property to empty and the
 * Sucursales list to a new empty list, so those start non-null.
 */
using System.Collections.Generic;

namespace TELTAREL
{
    public class ActivarSitioRequestDTO
    {
        private string _Codigo;
        private string _Nombre;
        private bool _EsCentral;
        private int _BloqueId;
        private string _UrlCentral;

        /// <summary>
        /// Only the strings are set here, so EsCentral starts false and BloqueId starts at 0, the
        /// defaults for their types.
        /// </summary>
        public ActivarSitioRequestDTO()
        {
            Codigo = "";
            Nombre = "";
            UrlCentral = "";
        }

        public string Codigo
        {
            get { return _Codigo; }
            set { _Codigo = value; }
        }

        public string Nombre
        {
            get { return _Nombre; }
            set { _Nombre = value; }
        }

        public bool EsCentral
        {
            get { return _EsCentral; }
            set { _EsCentral = value; }
        }

        public int BloqueId
        {
            get { return _BloqueId; }
            set { _BloqueId = value; }
        }

        public string UrlCentral
        {
            get { return _UrlCentral; }
            set { _UrlCentral = value; }
        }
    }

    public class RegistrarSitioRequestDTO
    {
        private SitioSyncDTO _Sitio;
        /// <summary>
        /// A plain List keeps ints in the order added and does not reject duplicates.
        /// </summary>
        private List<int> _Sucursales;

        /// <summary>
        /// Sitio is left unset, so it stays null until assigned, while Sucursales can be added to
        /// right away.
        /// </summary>
        public RegistrarSitioRequestDTO()
        {
            Sucursales = new List<int>();
        }

        public SitioSyncDTO Sitio
        {
            get { return _Sitio; }
            set { _Sitio = value; }
        }

        /// <summary>
        /// The setter accepts any list, null included, and replaces the one the constructor
        /// created.
        /// </summary>
        public List<int> Sucursales
        {
            get { return _Sucursales; }
            set { _Sucursales = value; }
        }
    }

    public class ActivarSitioResponseDTO
    {
        private string _Codigo;

        public ActivarSitioResponseDTO()
        {
            Codigo = "";
        }

        public string Codigo
        {
            get { return _Codigo; }
            set { _Codigo = value; }
        }
    }

    public class RegistrarSitioResponseDTO
    {
        private string _Token;

        public RegistrarSitioResponseDTO()
        {
            Token = "";
        }

        public string Token
        {
            get { return _Token; }
            set { _Token = value; }
        }
    }
}
