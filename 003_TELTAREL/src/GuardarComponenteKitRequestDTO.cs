namespace TELTAREL
{
    /// <summary>
    /// Cuerpo del endpoint POST /api/kits/componentes/guardar: alta/modificación de un
    /// componente de un KIT.
    /// </summary>
    public class GuardarComponenteKitRequestDTO
    {
        #region Atributos

        private int _KitArticuloId;
        private ComponenteKitInfo _Componente;

        #endregion

        #region Propiedades

        public int KitArticuloId
        {
            get => _KitArticuloId;
            set => _KitArticuloId = value;
        }

        public ComponenteKitInfo Componente
        {
            get => _Componente;
            set => _Componente = value;
        }

        #endregion
    }
}
