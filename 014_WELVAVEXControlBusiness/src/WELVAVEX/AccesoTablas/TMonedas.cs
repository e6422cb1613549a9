using System.Collections.Generic;
using System.Linq;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.AccesoTablas
{
    /// <summary>Rows of Monedas, one TRegMonedas each.</summary>
    public partial class TMonedas : TTablaRegistros<TRegMonedas>
    {
        public TMonedas(Acceso_Generico pConexion) : base(pConexion, "Monedas", "ID") { }

        /// <summary>The row's columns; Empresas and Codigo_Tributacion of the record are not in Monedas.</summary>
        static TMonedas()
        {
            CamposTabla = new[] { "ID", "Empresa", "Nombre", "Nombre_Corto", "Descripcion", "Es_Base", "Fecha_Actualizacion", "Codigo" };
        }

        /// <summary>The currencies that match pParam (Empresa), as the web pages show them; empty when there are none.</summary>
        public List<TREG_Monedas> Lista_Web(ParamFilter pParam)
        {
            if (!Listar(pParam)) return new List<TREG_Monedas>();
            return ColsList.Select(m => new TREG_Monedas
            {
                ID = m.ID,
                Empresa = m.Empresa ?? 0,
                Nombre = m.Nombre,
                Nombre_Corto = m.Nombre_Corto,
                Descripcion = m.Descripcion,
                EsBase = m.Es_Base
            }).ToList();
        }
    }
}
