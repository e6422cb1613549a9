using System;
using System.Linq;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.Contabilidad
{
    /// <summary>Rows of CB_EncaPlantillas, one TRegEncaPlantillas each: entry templates, keyed by ID.</summary>
    public partial class TEncaPlantillas : TTablaRegistros<TRegEncaPlantillas>
    {
        public TEncaPlantillas(Acceso_Generico pConexion) : base(pConexion, "CB_EncaPlantillas", "ID") { }

        /// <summary>Saves the template under the next free ID when Cols.ID is 0.</summary>
        public override bool Guardar()
        {
            if (Cols.ID == 0)
                Cols.ID = Siguiente("ID");
            return base.Guardar();
        }

        public bool EncaPlantillas_Listar(ParamFilter pParam)
        {
            return Listar(pParam);
        }

        /// <summary>Recurring templates of the company in force in pPeriodo and not used yet in its month (FechaAct).</summary>
        public bool EncaPlantillas_ListarPlantillasRecurentesNoUsadas(int pEmpresa, DateTime pPeriodo)
        {
            DateTime inicio = new DateTime(pPeriodo.Year, pPeriodo.Month, 1);
            Listar(new ParamFilter { Empresa = pEmpresa });
            ColsList = ColsList.Where(x => x.Recurrencia
                                        && (x.FechaIni ?? inicio) < inicio.AddMonths(1)
                                        && ((x.FechaFin ?? new DateTime(1900, 1, 1)).Year <= 1900 || x.FechaFin >= inicio)
                                        && (x.FechaAct ?? new DateTime(1900, 1, 1)) < inicio).ToList();
            return ColsList.Count > 0;
        }

        /// <summary>Removes the template Cols.ID, and its lines first when pDetalle.</summary>
        public bool Eliminar(bool pDetalle)
        {
            if (pDetalle)
            {
                var detalle = new TDetallePlantillas(_Transaccion.Conexion);
                detalle.Cols.Plantilla = Cols.ID;
                if (!detalle.Eliminar())
                    return Fallo(detalle.MsgError, "Eliminar");
            }
            return Eliminar();
        }

        public bool ModificarFechaAct()
        {
            return Actualizar("ModificarFechaAct", "FechaAct", "Usuario_Modifica");
        }
    }
}
