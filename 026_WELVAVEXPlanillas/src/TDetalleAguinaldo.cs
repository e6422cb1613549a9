/*
 * Reads one employee's monthly rows from the salary ledger Pl_LibroSalarios to build aguinaldo pay
 * stubs, and totals that ledger. Each method builds a TQuery on the connection of the inherited
 * transaction, opens it and, when rows come back, copies them into TRegDetalleAguinaldo records.
 * The two detail methods publish their rows through ListaAguinaldo. getTotalAguinaldo leaves its
 * sums in cols, and the detail methods also reuse cols while building rows. On no rows, a failed
 * open or an exception, every method returns false, with the reason in MsgError or in
 * cols.MsgError.
 */
using WELVAVEX.AccesoTablas;
using WELVAVEX.Mensajes;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace WELVAVEX.Planillas
{
    public class TDetalleAguinaldo : TManagerTable
    {
        /// <summary>
        /// Replaced only when a detail query returns rows, so a failed call leaves the previous
        /// list in place.
        /// </summary>
        public List<TRegDetalleAguinaldo> ListaAguinaldo { get; set; }
        /// <summary>
        /// Holds the result of getTotalAguinaldo and, during the detail methods, the record being
        /// built; the catch blocks write their error text here rather than in MsgError.
        /// </summary>
        public TRegDetalleAguinaldo cols { get; set; }

        public TDetalleAguinaldo(Acceso_Generico pConexion)
            : base(pConexion)
        {
            cols = new TRegDetalleAguinaldo();
        }

        /// <summary>
        /// Lists one employee's ledger months in one company whose Ano*100+Mes lies after Desde and
        /// up to Hasta, each joined to the pl_aguinaldo row of the same employee, company and year.
        /// With Desde "202212" and Hasta "202311", 202212 is excluded and January to November 2023
        /// are returned.
        /// </summary>
        public bool getColillaAguinaldo(int empresa_id, int empleado_id,string Desde,string Hasta)
        {
            List<TRegDetalleAguinaldo> Lista = new List<TRegDetalleAguinaldo>();

            // An inner join, so a ledger month whose year has no pl_aguinaldo row for that
            // employee and company is not returned at all.
            TJoin join = new TJoin(TTipoJoin.Inner, "pl_aguinaldo", "AG");
            join.Where(new TField("AG", "empresa"), OperadoresFiltros.Igual, new TField("L", "empresa"));
            join.Where(new TField("AG", "empleado"), OperadoresFiltros.Igual, new TField("L", "empleado"));
            join.Where(new TField("AG", "Ano"), OperadoresFiltros.Igual, new TField("L", "Ano"));

            try
            {
                TQuery qConsulta = new TQuery(_Transaccion.Conexion);
                qConsulta.Selected(new TField("L", "Empleado"));
                qConsulta.Selected(new TField("L", "Ingresos"));
                qConsulta.Selected(new TField("L", "Mes"));
                qConsulta.Selected(new TField("L", "Ano"));
                // ISNULL turns a null acumulado or Monto into 0, so the Field<decimal> reads below
                // never meet DBNull for these two columns.
                qConsulta.Selected(new TField("", "ISNULL(AG.acumulado, 0)", "Acumulado"));
                qConsulta.Selected(new TField("", "ISNULL(AG.Monto,0)", "Aguinaldo"));
                qConsulta.From(new TFrom("Pl_LibroSalarios", "L", true));
                qConsulta.From(join);
                qConsulta.Where(new TField("L", "empleado"), OperadoresFiltros.Igual, new TValue(empleado_id));
                qConsulta.Where(new TField("L", "empresa"), OperadoresFiltros.Igual, new TValue(empresa_id));
                // Ano*100+Mes folds year and month into one comparable number, e.g. 2023 and 4
                // give 202304; the upper bound on the next line writes the same expression as raw
                // SQL text.
                qConsulta.Where(new TCast(new TExpOperation(new TExpOperation(new TField("L", "Ano"), OperacionExp.Mult, new TValue(100)), OperacionExp.Suma, new TField("L", "Mes")), TypeField.Int), OperadoresFiltros.Mayor, new TValue(Desde));
                qConsulta.Where(new TField("", "Cast((L.Ano * 100) + L.mes as int)"), OperadoresFiltros.MenorOIgual, new TValue(Hasta));

                if (qConsulta.Open())
                {
                    // Zero rows is reported as a failure with a message, not returned as an empty
                    // list.
                    if (qConsulta.RowCount > 0)
                    {
                        for (int i = 0; i < qConsulta.Data.Rows.Count; i++)
                        {
                            // A new record per row keeps each list entry separate; when the loop
                            // ends, cols refers to the last one.
                            cols = new TRegDetalleAguinaldo();
                            cols.Empleado = qConsulta.Data.Rows[i].Field<int>("empleado");
                            cols.Mes = qConsulta.Data.Rows[i].Field<int>("mes");
                            cols.Ano = qConsulta.Data.Rows[i].Field<int>("Ano");
                            cols.Monto = qConsulta.Data.Rows[i].Field<decimal>("Ingresos");
                            cols.Aguinaldo = qConsulta.Data.Rows[i].Field<decimal>("Aguinaldo");
                            cols.Acumulado = qConsulta.Data.Rows[i].Field<decimal>("acumulado");
                            Lista.Add(cols);
                        }
                    }
                    else
                    {
                        MsgError = "No hay datos que mostrar";
                        return false;
                    }

                }
                else
                    return false;


                ListaAguinaldo = Lista;

                if (ListaAguinaldo != null) return true;
                return false;
            }
            catch (Exception ex)
            {
                cols.MsgError = ex.Message;
                return false;
            }
        }
        /// <summary>
        /// Variant for mailed stubs that reads only Pl_LibroSalarios, without pl_aguinaldo. It
        /// filters by pParam.Empresa and optionally by employee, keeps the months from Anno/Mes
        /// through Anno2/Mes2, both inclusive, and orders them by year and month. Each row carries
        /// a Periodo label.
        /// </summary>
        public bool getColillaAguinaldoCorreo(ParamFilter pParam)
        {
            List<TRegDetalleAguinaldo> Lista = new List<TRegDetalleAguinaldo>();

            try
            {
                // CASE on L.Mes that pairs each month number from 1 to 12 with a month name and
                // the year cast to varchar, joined with " - "; a Mes outside 1 to 12 matches no
                // branch.
                TCase periodo = new TCase(new TField("L", "Mes"), "Periodo");
                periodo.AddWhen(new TValue(1), new TConcat(new TValue("Enero"), new TCast(new TField("L", "Ano"), TypeField.Varchar), " - "));
                periodo.AddWhen(new TValue(2), new TConcat(new TValue("Febrero"), new TCast(new TField("L", "Ano"), TypeField.Varchar), " - "));
                periodo.AddWhen(new TValue(3), new TConcat(new TValue("Marzo"), new TCast(new TField("L", "Ano"), TypeField.Varchar), " - "));
                periodo.AddWhen(new TValue(4), new TConcat(new TValue("Abril"), new TCast(new TField("L", "Ano"), TypeField.Varchar), " - "));
                periodo.AddWhen(new TValue(5), new TConcat(new TValue("Mayo"), new TCast(new TField("L", "Ano"), TypeField.Varchar), " - "));
                periodo.AddWhen(new TValue(6), new TConcat(new TValue("Junio"), new TCast(new TField("L", "Ano"), TypeField.Varchar), " - "));
                periodo.AddWhen(new TValue(7), new TConcat(new TValue("Julio"), new TCast(new TField("L", "Ano"), TypeField.Varchar), " - "));
                periodo.AddWhen(new TValue(8), new TConcat(new TValue("Agosto"), new TCast(new TField("L", "Ano"), TypeField.Varchar), " - "));
                periodo.AddWhen(new TValue(9), new TConcat(new TValue("Septiembre"), new TCast(new TField("L", "Ano"), TypeField.Varchar), " - "));
                periodo.AddWhen(new TValue(10), new TConcat(new TValue("Octubre"), new TCast(new TField("L", "Ano"), TypeField.Varchar), " - "));
                periodo.AddWhen(new TValue(11), new TConcat(new TValue("Noviembre"), new TCast(new TField("L", "Ano"), TypeField.Varchar), " - "));
                periodo.AddWhen(new TValue(12), new TConcat(new TValue("Diciembre"), new TCast(new TField("L", "Ano"), TypeField.Varchar), " - "));

                TQuery qConsulta = new TQuery(_Transaccion.Conexion);
                qConsulta.Selected(new TField("L", "Empleado"));
                qConsulta.Selected(new TField("L", "Ingresos"));
                qConsulta.Selected(new TField("L", "Mes"));
                qConsulta.Selected(new TField("L", "Ano"));
                // Acumulado and Aguinaldo are constants cast to int here, not table columns. That
                // is why they are read below with Convert.ToDecimal: Field<decimal> cannot unbox
                // an int.
                qConsulta.Selected(new TCast(new TValue("0.0"), TypeField.Int, "Acumulado"));
                qConsulta.Selected(new TCast(new TValue("0.0"), TypeField.Int, "Aguinaldo"));
                qConsulta.Selected(periodo);
                qConsulta.From(new TFrom("Pl_LibroSalarios", "L", true));
                qConsulta.Where(new TField("L", "Empresa"), OperadoresFiltros.Igual, new TValue(pParam.Empresa));

                // An Empleado of 0 or less drops the employee filter, so every employee of the
                // company is listed.
                if (pParam.Empleado > 0)
                {
                    qConsulta.Where(new TField("L", "Empleado"), OperadoresFiltros.Igual, new TValue(pParam.Empleado));
                }

                qConsulta.Where(new TField("L", "Ano"), OperadoresFiltros.Diferente, null);
                qConsulta.Where(new TField("L", "Mes"), OperadoresFiltros.Diferente, null);
                // Raw SQL fragment. With Anno 2023, Mes 1, Anno2 2023 and Mes2 11 it keeps periods
                // 202301 through 202311 inclusive. It ends in "and L.Empleado", so the not-null
                // comparison that the builder appends applies to the employee column.
                qConsulta.Where(new TField("", "(L.Ano*100)+ L.Mes between (" + pParam.Anno.ToString() + " * 100 + " + pParam.Mes.ToString() + ") and (" + pParam.Anno2.ToString() + " * 100 + " + pParam.Mes2.ToString() + ") and L.Empleado "), OperadoresFiltros.Diferente, null);
                qConsulta.OrdenBy("L", "Ano", TipoOrden.Ascendente);
                qConsulta.OrdenBy("L", "Mes", TipoOrden.Ascendente);
                if(qConsulta.Open())
                {
                    if (qConsulta.RowCount > 0)
                    {
                        for (int i = 0; i < qConsulta.Data.Rows.Count; i++)
                        {
                            cols = new TRegDetalleAguinaldo();
                            cols.Empleado = qConsulta.Data.Rows[i].Field<int>("empleado");
                            cols.Mes = qConsulta.Data.Rows[i].Field<int>("mes");
                            cols.Ano = qConsulta.Data.Rows[i].Field<int>("Ano");
                            cols.Monto = qConsulta.Data.Rows[i].Field<decimal>("Ingresos");
                            cols.Aguinaldo = Convert.ToDecimal(qConsulta.Data.Rows[i]["Aguinaldo"]);
                            cols.Acumulado = Convert.ToDecimal(qConsulta.Data.Rows[i]["acumulado"]);
                            cols.Periodo = qConsulta.Data.Rows[i].Field<string>("Periodo");
                            Lista.Add(cols);
                        }
                    }
                    else
                    {
                        MsgError = "No hay datos que mostrar";
                        return false;
                    }

                }
                else
                    return false;


                ListaAguinaldo = Lista;

                if (ListaAguinaldo != null) return true;
                return false;

            }
            catch (Exception ex)
            {
                cols.MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Sums Ingresos and Ingresos_Moneda_Extranjera for one employee from the month after
        /// December of AnoIni through November of AnoFin. With AnoIni 2022 and AnoFin 2023 the
        /// window is 202301 to 202311. The inner join with Pl_Empleados restricts the sums to rows
        /// where the employee's Estado is "A".
        /// </summary>
        public bool getTotalAguinaldo(int empresa_id, int empleado_id,int AnoIni, int AnoFin)
        {
            TJoin join = new TJoin(TTipoJoin.Inner, "Pl_Empleados", "E");
            join.Where(new TField("E", "Empresa"), OperadoresFiltros.Igual, new TField("L", "Empresa"));
            join.Where(new TField("E", "Empleado"), OperadoresFiltros.Igual, new TField("L", "Empleado"));

            try
            {
                TQuery qConsulta = new TQuery(_Transaccion.Conexion);
                // ISNULL inside SUM counts null months as zero. The sum itself is still null when
                // no month matches, because an aggregate without GROUP BY returns one row; this is
                // the reason for the DBNull checks below.
                qConsulta.Selected(new TSum(new TIsNull(new TField("L", "Ingresos"), new TValue(0.0m)), "Ingresos"));
                qConsulta.Selected(new TSum(new TIsNull(new TField("L", "Ingresos_Moneda_Extranjera"), new TValue(0.0m)), "Ingresos_Moneda_Extranjera"));

                qConsulta.From(new TFrom("Pl_LibroSalarios", "L", true));
                qConsulta.From(join);
                qConsulta.Where(new TField("L", "Empleado"), OperadoresFiltros.Igual, new TValue(empleado_id));
                qConsulta.Where(new TField("L", "Empresa"), OperadoresFiltros.Igual, new TValue(empresa_id));
                qConsulta.Where(new TField("E", "Estado"), OperadoresFiltros.Igual, new TValue("A"));
                qConsulta.Where(new TField("", "(L.Ano*100)+L.Mes"), OperadoresFiltros.Mayor, new TValue((AnoIni * 100 + 12)));
                qConsulta.Where(new TField("", "(L.Ano*100)+L.Mes"), OperadoresFiltros.MenorOIgual, new TValue((AnoFin * 100 + 11)));
 
                if (qConsulta.Open())
                {
                    // A fresh record is created before reading, so no earlier totals survive in
                    // cols.
                    cols = new TRegDetalleAguinaldo();
                    if (qConsulta.RowCount > 0)
                    {
                        cols.Acumulado = qConsulta.Data.Rows[0]["Ingresos"] != DBNull.Value ? qConsulta.Data.Rows[0].Field<decimal>("Ingresos") : 0.0m;
                        // The foreign-currency total is a decimal sum like the local one; the record keeps it as double.
                        cols.AcumuladoMonedaExtranjera = qConsulta.Data.Rows[0]["Ingresos_Moneda_Extranjera"] != DBNull.Value ? Convert.ToDouble(qConsulta.Data.Rows[0]["Ingresos_Moneda_Extranjera"]) : 0.0;
                    }
                    else
                    {
                        MsgError = "No hay datos que mostrar";
                        return false;
                    }

                }
                else
                    return false;

                if (cols != null) return true;
                return false;

            }
            catch (Exception ex)
            {
                cols.MsgError = ex.Message;
                return false;
            }
        }
    }
}
