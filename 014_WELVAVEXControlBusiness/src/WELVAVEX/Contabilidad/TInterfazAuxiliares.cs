using System;
using System.Linq;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.Contabilidad
{
    /// <summary>Rows of CB_InterfazAuxiliares, one TRegInterfazAuxiliares each: entries coming from the auxiliary modules.</summary>
    public partial class TInterfazAuxiliares : TTablaRegistros<TRegInterfazAuxiliares>
    {
        public TInterfazAuxiliares(Acceso_Generico pConexion) : base(pConexion, "CB_InterfazAuxiliares", "Empresa", "ID") { }

        /// <summary>Saves the entry under the company's next free ID when Cols.ID is 0.</summary>
        public override bool Guardar()
        {
            if (Cols.ID == 0)
                Cols.ID = Siguiente("ID", "Empresa");
            return base.Guardar();
        }

        public bool ModificarTerminado()
        {
            return Actualizar("ModificarTerminado", "Terminado");
        }

        /// <summary>Number of interface entries of the company dated in the month of pFecha and not finished, in Cols.Total.</summary>
        public bool ObtenerTotalAsientosInterfaz(int pEmpresa, DateTime pFecha)
        {
            DateTime inicio = new DateTime(pFecha.Year, pFecha.Month, 1);
            if (!Listar(new ParamFilter { Empresa = pEmpresa }) && MsgError != "No hay datos por mostrar")
                return false;
            int total = ColsList.Count(x => x.Fecha >= inicio && x.Fecha < inicio.AddMonths(1) && !x.Terminado);
            Cols = new TRegInterfazAuxiliares { Empresa = pEmpresa, Total = total };
            MsgError = "";
            return true;
        }
    }
}
