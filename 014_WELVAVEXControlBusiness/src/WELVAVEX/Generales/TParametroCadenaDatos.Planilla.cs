using WELVAVEX.AccesoTablas;

namespace WELVAVEX.Generales
{
    public partial class TParametroCadenaDatos
    {
        /// <summary>Loads into Cols the first row the filter matches (ParametroCadena_Listar).</summary>
        public bool ListKey(ParamFilter pParam)
        {
            return Listar(pParam);
        }
    }
}
