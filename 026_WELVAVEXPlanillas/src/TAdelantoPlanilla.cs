/*
 * Looks up the salary advance that applies to one employee in a given payroll run. It reads
 * Pl_Empleados left-joined to pl_SalarioAdelanto on company, employee and payroll type, then
 * copies the first matching row's indicator and value into cols. A false return means no row, a
 * failed query or an exception, with the message, when there is one, on cols.MsgError.
 */
using WELVAVEX.Mensajes;
using WELVAVEX.AccesoDatos;
using WELVAVEX.AccesoTablas;
using System;
using System.Data;

namespace WELVAVEX.Planillas
{
    public class TAdelantoPlanilla : TManagerTable
    {
        #region    "Propiedades del objeto"
        /// <summary>
        /// Receives the result of getAdelantoSalario. The same object is updated in place on each
        /// successful call rather than replaced.
        /// </summary>
        public TRegDetalleAdelanto cols { get; set; }
        #endregion

        #region     "Constructor"
        public TAdelantoPlanilla(Acceso_Generico pconexion) : base(pconexion)
        {
            cols = new TRegDetalleAdelanto();
            MsgError = "";
        }
        #endregion



        #region     " Metodos Publicos"

        /// <summary>
        /// Trae el monto a aplicar del adelanto del salario
        /// </summary>
        /// <param name="empresa_id"></param>
        /// <param name="empleado_id"></param>
        /// <param name="tipoPlanilla"></param>
        /// <param name="NumNomina"></param>
        /// <returns></returns>
        public bool getAdelantoSalario(int empresa_id, int empleado_id, int tipoPlanilla, string NumNomina)
        {
            try
            {
                TJoin tjHeader = new TJoin(TTipoJoin.Left, "pl_SalarioAdelanto", "A");
                tjHeader.Where(new TField("A", "empresa"), OperadoresFiltros.Igual, new TField("I", "empresa"));
                tjHeader.Where(new TField("A", "empleado"), OperadoresFiltros.Igual, new TField("I", "empleado"));
                tjHeader.Where(new TField("A", "TipoPlanilla"), OperadoresFiltros.Igual, new TField("I", "TipoPlanilla"));

                TQuery tqResultado = new TQuery(this._Transaccion.Conexion);
                tqResultado.Selected(new TField("I", "Empleado"));
                tqResultado.Selected(new TField("I", "Empresa"));
                tqResultado.Selected(new TField("A", "IndMontoPorc"));
                tqResultado.Selected(new TField("A", "Valor"));
                tqResultado.From(new TFrom("Pl_Empleados", "I"));
                tqResultado.From(tjHeader);
                tqResultado.Where(new TField("I", "empresa"), OperadoresFiltros.Igual, new TValue(empresa_id));
                tqResultado.Where(new TField("I", "empleado"), OperadoresFiltros.Igual, new TValue(empleado_id));
                tqResultado.Where(new TField("I", "TipoPlanilla"), OperadoresFiltros.Igual, new TValue(tipoPlanilla));
                // NumNomina is converted to int, so a non-numeric string throws a FormatException
                // that the catch reports, and a null string converts to 0. The filter is on the
                // joined table A, so an employee with no advance row for that run does not match.
                tqResultado.Where(new TField("A", "NumNomina"), OperadoresFiltros.Igual, new TValue(Convert.ToInt32(NumNomina)));

                if (tqResultado.Open())
                {
                    if (tqResultado.RowCount > 0)
                    {
                        // Only the first row is read, and Valor is stored as Adelanto. A null
                        // Empleado, Empresa or Valor makes Field throw into the catch.
                        cols.Empleado = tqResultado.Data.Rows[0].Field<int>("Empleado");
                        cols.Empresa = tqResultado.Data.Rows[0].Field<int>("Empresa");
                        cols.IndMontoPorc = tqResultado.Data.Rows[0].Field<string>("IndMontoPorc");
                        cols.Adelanto = tqResultado.Data.Rows[0].Field<decimal>("Valor");
                        return true;
                    }
                    else
                    {
                        cols.MsgError = "No hay datos por Mostrar";
                        return false;
                    }
                }
                else
                    return false;
            }
            catch (Exception xX)
            {
                cols.MsgError = xX.Message;
                return false;
            }
        }
        #endregion
    }
}
