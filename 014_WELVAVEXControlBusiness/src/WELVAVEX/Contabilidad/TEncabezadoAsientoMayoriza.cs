using System;
using System.Linq;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.Contabilidad
{
    /// <summary>
    /// Rows of CB_EncabezadoAsientoMayoriza: the entries staged for one posting run. It has no
    /// key, so Eliminar empties it and Listar(new ParamFilter()) lists the whole run.
    /// </summary>
    public partial class TEncabezadoAsientoMayoriza : TTablaRegistros<TRegEncabezadoAsientoMayoriza>
    {
        public TEncabezadoAsientoMayoriza(Acceso_Generico pConexion) : base(pConexion, "CB_EncabezadoAsientoMayoriza") { }

        /// <summary>Stages the entries of the list (ids separated by commas).</summary>
        public bool GuardarMasivo(string pListaAsientos)
        {
            foreach (string id in pListaAsientos.Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries))
            {
                Cols = new TRegEncabezadoAsientoMayoriza { Id = Convert.ToInt32(id.Trim()), Fecha = DateTime.Now };
                if (!Guardar())
                    return false;
            }
            return true;
        }

        /// <summary>
        /// Stages the company's entries in state pParam.Estado dated in the month of pParam.Fecha;
        /// with pParam.intTipo, only that type numbered from NumeroInt to NumeroHastaInt.
        /// </summary>
        public bool GuardarMasivo(ParamFilter pParam)
        {
            DateTime inicio = new DateTime(pParam.Fecha.Year, pParam.Fecha.Month, 1);
            var encabezado = new TEncabezadoAsiento(_Transaccion.Conexion);
            encabezado.Listar(new ParamFilter { Empresa = pParam.Empresa });
            var asientos = encabezado.ColsList.Where(x => x.Estado == Convert.ToInt32(pParam.Estado)
                                                       && x.Fecha >= inicio && x.Fecha < inicio.AddMonths(1)
                                                       && (pParam.intTipo == 0 || (x.Tipo == pParam.intTipo && x.Numero >= pParam.NumeroInt && x.Numero <= pParam.NumeroHastaInt)));
            return GuardarMasivo(string.Join(",", asientos.Select(x => x.id)));
        }
    }
}
