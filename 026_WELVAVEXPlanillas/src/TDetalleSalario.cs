/*
 * Builds pay-stub detail lines for one employee. It queries salary records joined to the
 * income/deduction catalog and splits each record's Monto into an Ingreso or a Deduccion column by
 * its Tipo. The result is stored in ListaSalario. One method reads a single historical payroll
 * with fixed filters; the other takes a ParamFilter, chooses the historical or the current salary
 * table, and adds only the filters whose values are set. Both return true only when the query
 * opens and returns rows. An empty result sets MsgError, while an exception message goes to
 * cols.MsgError instead, so callers must look at both.
 */
using WELVAVEX.AccesoDatos;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Mensajes;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace WELVAVEX.Planillas
{
    public class TDetalleSalario : WELVAVEX.AccesoTablas.TManagerTable
    {
        /// <summary>
        /// Exists mainly so the catch blocks have a MsgError to write to; it is created in the
        /// constructor so it is never null when an exception is reported.
        /// </summary>
        public WELVAVEX.AccesoTablas.TRegDetalleSalario cols { get; set; }

        /// <summary>
        /// Replaced only after a query succeeds with rows; a failed or empty call leaves the
        /// previous list (null before the first success) untouched.
        /// </summary>
        public List<TRegDetalleSalario> ListaSalario { get; set; }

        public TDetalleSalario(Acceso_Generico pConexion) 
            : base(pConexion)
        {
            cols = new TRegDetalleSalario();
        }

        /// <summary>
        /// nomina is converted with Convert.ToInt32 while the query is built, inside the try; a
        /// non-numeric string throws FormatException, which is caught and turned into false with
        /// the message on cols.MsgError.
        /// </summary>
        public bool getDetalleColillaSalario(int empresa_id, int empleado_id, int tipoPlanilla, string nomina)
        {
            List<TRegDetalleSalario> detalles = new List<TRegDetalleSalario>();

            try
            {
                // The join matches both company and catalog id, so a catalog entry is only picked
                // up for the same company; unlike the mail variant it does not also match on Tipo.
                TJoin jIngresoDeduccion = new TJoin(TTipoJoin.Inner, "PL_Ingresos_Deducciones", "I");
                jIngresoDeduccion.Where(new TField("A", "empresa"), OperadoresFiltros.Igual, new TField("I", "empresa"));
                jIngresoDeduccion.Where(new TField("A", "IngresoDeduccion"), OperadoresFiltros.Igual, new TField("I", "id"));

                // The case yields A.Monto when A.Tipo is 'I' and the given value "0" otherwise;
                // the Deduccion case does the same for 'D'. For example, a 'D' row with Monto 5000
                // comes back as Ingreso 0 and Deduccion 5000.
                TCase Ingreso = new TCase(new TField("A", "Tipo"), new TValue("0"), "Ingreso");
                Ingreso.AddWhen(new TValue("I"), new TField("A", "Monto"));

                TCase Deduccion = new TCase(new TField("A", "Tipo"), new TValue("0"), "Deduccion");
                Deduccion.AddWhen(new TValue("D"), new TField("A", "Monto"));

                TQuery bdQuery = new TQuery(_Transaccion.Conexion);
                bdQuery.Selected(new TField("A", "Empresa"));
                bdQuery.Selected(new TField("A", "Empleado"));
                bdQuery.Selected(new TField("A", "TipoPlanilla"));
                bdQuery.Selected(new TField("A", "NumNomina"));
                bdQuery.Selected(Ingreso);
                bdQuery.Selected(Deduccion);
                bdQuery.Selected(new TField("I", "Descripcion", "Nombre"));
                bdQuery.Selected(new TField("A", "Cantidad"));
                bdQuery.Selected(new TField("A", "Prioridad"));
                bdQuery.Selected(new TField("A", "Tipo"));
                bdQuery.From(new TFrom("PL_SalarioHisto", "A", true));
                bdQuery.From(jIngresoDeduccion);

                bdQuery.Where(new TField("A", "empleado"), OperadoresFiltros.Igual, new TValue(empleado_id));
                bdQuery.Where(new TField("A", "empresa"), OperadoresFiltros.Igual, new TValue(empresa_id));
                bdQuery.Where(new TField("A", "tipoPlanilla"), OperadoresFiltros.Igual, new TValue(tipoPlanilla));
                bdQuery.Where(new TField("A", "NumNomina"), OperadoresFiltros.Igual,  new TValue(Convert.ToInt32(nomina)));
                // Descending on the one-letter Tipo puts 'I' (income) rows before 'D' (deduction)
                // rows; within each group rows follow the catalog id ascending.
                bdQuery.OrdenBy(new TField("A", "Tipo"), TipoOrden.Descendente);
                bdQuery.OrdenBy(new TField("A", "IngresoDeduccion"), TipoOrden.Ascendente);

                if (bdQuery.Open())
                {
                    // Zero rows is treated as failure: MsgError is set and ListaSalario keeps its
                    // old value.
                    if (bdQuery.RowCount > 0)
                    {
                        for (int i = 0; i < bdQuery.Data.Rows.Count; i++)
                        {
                            TRegDetalleSalario salario = new TRegDetalleSalario();

                            salario.Empleado = bdQuery.Data.Rows[i].Field<int>("empleado");
                            salario.NumNomina = bdQuery.Data.Rows[i].Field<int>("NumNomina");
                            salario.Ingreso = bdQuery.Data.Rows[i].Field<decimal>("Ingreso");
                            salario.Deduccion = bdQuery.Data.Rows[i].Field<decimal>("Deduccion");
                            // Only income rows with Cantidad above zero get the quantity appended,
                            // formatted with two decimals and a group separator from the current
                            // culture. For example, Nombre "Horas" with Cantidad 1234.5 becomes
                            // "Horas (1,234.50)"; deductions keep the bare name.
                            salario.Nombre = bdQuery.Data.Rows[i].Field<string>("Nombre") + (bdQuery.Data.Rows[i].Field<decimal>("Cantidad") > 0 && bdQuery.Data.Rows[i].Field<string>("Tipo") == "I" ? " (" + bdQuery.Data.Rows[i].Field<decimal>("Cantidad").ToString("#,##0.00") + ")" : "");
                            salario.Prioridad = bdQuery.Data.Rows[i].Field<int>("Prioridad");
                            detalles.Add(salario);
                        }
                    }
                    else
                    {
                        MsgError = "No hay datos por Mostrar";
                        return false;
                    }
                }
                else
                {
                    return false;
                }

                ListaSalario = detalles;
                // This is reached only after the rows were loaded into a new list, so it returns
                // true here.
                return ListaSalario != null ? true : false;
            }
            catch (Exception ex)
            {
                // Exceptions go to cols.MsgError, not to the inherited MsgError used for the
                // empty-result case.
                cols.MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// TipoColilla "SHI" reads PL_SalarioHisto with its real NumNomina, and "SAC" reads
        /// PL_SalarioActual with a constant 0 as NumNomina. Every other filter applies only when
        /// its value is positive.
        /// </summary>
        public bool getDetalleColillaSalarioCorreo(ParamFilter pParam)
        {
            List<TRegDetalleSalario> detalles = new List<TRegDetalleSalario>();

            try
            {

                TJoin jIngresoDeduccion = new TJoin(TTipoJoin.Inner, "PL_Ingresos_Deducciones", "I");
                jIngresoDeduccion.Where(new TField("A", "empresa"), OperadoresFiltros.Igual, new TField("I", "empresa"));
                jIngresoDeduccion.Where(new TField("A", "IngresoDeduccion"), OperadoresFiltros.Igual, new TField("I", "id"));
                // This join also requires the catalog entry's Tipo to equal the salary row's Tipo,
                // so an income record can only match an income catalog entry.
                jIngresoDeduccion.Where(new TField("A", "Tipo"), OperadoresFiltros.Igual, new TField("I", "Tipo"));

                TCase Ingreso = new TCase(new TField("A", "Tipo"), new TValue("0"), "Ingreso");
                Ingreso.AddWhen(new TValue("I"), new TField("A", "Monto"));

                TCase Deduccion = new TCase(new TField("A", "Tipo"), new TValue("0"), "Deduccion");
                Deduccion.AddWhen(new TValue("D"), new TField("A", "Monto"));

                TQuery bdQuery = new TQuery(_Transaccion.Conexion);
                bdQuery.Selected(new TField("A", "Empresa"));
                bdQuery.Selected(new TField("A", "Empleado"));
                bdQuery.Selected(new TField("A", "TipoPlanilla"));
                bdQuery.Selected(Ingreso);
                bdQuery.Selected(Deduccion);
                bdQuery.Selected(new TField("I", "Descripcion", "Nombre"));
                bdQuery.Selected(new TField("A", "Prioridad"));
                bdQuery.Selected(new TField("A", "Tipo"));
                bdQuery.Selected(new TField("A", "Cantidad"));
                // The catalog id is exposed as IngresoId so callers can identify the concept
                // without relying on its description.
                bdQuery.Selected(new TField("I", "Id", "IngresoId"));

                if (pParam.TipoColilla == "SHI")
                {
                    bdQuery.Selected(new TField("A", "NumNomina"));
                    bdQuery.From(new TFrom("PL_SalarioHisto", "A", true));
                }

                if (pParam.TipoColilla == "SAC")
                {
                    // A literal 0 aliased NumNomina keeps the result shape the same as the
                    // historical branch, so the shared row reader's Field<int>("NumNomina") works
                    // for both sources.
                    bdQuery.Selected(new TValue(0, "NumNomina"));
                    bdQuery.From(new TFrom("PL_SalarioActual", "A", true));
                }

                bdQuery.From(jIngresoDeduccion);

                // A value of zero or less means "no filter", so a ParamFilter left at defaults
                // returns every company and employee in the chosen table.
                if (pParam.Empresa > 0)
                {
                    bdQuery.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(pParam.Empresa));
                }
                if (pParam.Empleado > 0)
                {
                    bdQuery.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TValue(pParam.Empleado));
                }

                // Payroll number and month filters exist only for the historical table; for "SAC"
                // they are ignored even when set.
                if (pParam.TipoColilla == "SHI")
                {
                    if (pParam.NumNomina > 0)
                    {
                        bdQuery.Where(new TField("A", "NumNomina"), OperadoresFiltros.Igual, new TValue(pParam.NumNomina));
                    }

                    //Colillas Historico
                    if (pParam.Mensual)
                    {
                        // Year and month are taken from A.Hasta and each applies only when
                        // positive; Anno set with Mes 0 returns every payroll whose Hasta falls in
                        // that year.
                        if (pParam.Anno > 0)
                        {
                            bdQuery.Where(new TDatePart(new TField("A", "Hasta"), PartOfDate.YYYY, ""), OperadoresFiltros.Igual, new TValue(pParam.Anno));
                        }
                        if (pParam.Mes > 0)
                        {
                            bdQuery.Where(new TDatePart(new TField("A", "Hasta"), PartOfDate.MM, ""), OperadoresFiltros.Igual, new TValue(pParam.Mes));
                        }
                    }
                }


                if (pParam.TipoPlanilla > 0)
                {
                    bdQuery.Where(new TField("A", "TipoPlanilla"), OperadoresFiltros.Igual, new TValue(pParam.TipoPlanilla));
                }

                if (bdQuery.Open())
                {
                    if (bdQuery.RowCount > 0)
                    {
                        for (int i = 0; i < bdQuery.Data.Rows.Count; i++)
                        {
                            TRegDetalleSalario salario = new TRegDetalleSalario();

                            salario.Empleado = bdQuery.Data.Rows[i].Field<int>("empleado");
                            salario.NumNomina = bdQuery.Data.Rows[i].Field<int>("NumNomina");
                            salario.Ingreso = bdQuery.Data.Rows[i].Field<decimal>("Ingreso");
                            salario.Deduccion = bdQuery.Data.Rows[i].Field<decimal>("Deduccion");
                            // Unlike the single-payroll method, the quantity is not appended to
                            // Nombre here; it is returned separately in Cantidad together with
                            // Tipo.
                            salario.Nombre = bdQuery.Data.Rows[i].Field<string>("Nombre");                          
                            salario.Prioridad = bdQuery.Data.Rows[i].Field<int>("Prioridad");
                            salario.Tipo = bdQuery.Data.Rows[i].Field<string>("Tipo");
                            salario.IngresoId = bdQuery.Data.Rows[i].Field<int>("IngresoId");
                            salario.Cantidad= bdQuery.Data.Rows[i].Field<decimal>("Cantidad");

                            detalles.Add(salario);
                        }
                    }
                    else
                    {
                        MsgError = "No hay datos por Mostrar";
                        return false;
                    }
                }
                else
                {
                    return false;
                }

                ListaSalario = detalles;
                return ListaSalario != null ? true : false;
            }
            catch (Exception ex)
            {
                // As in the first method, exceptions are reported on cols.MsgError rather than
                // MsgError.
                cols.MsgError = ex.Message;
                return false;
            }
        }
    }
}
