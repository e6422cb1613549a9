/*
 * Reads severance-advance detail rows from Pl_AdelantoCesantia together with their
 * Pl_Encabezado_AdelantoCesantia header, building each query with TQuery on _Transaccion's
 * connection. Every public method follows the same path: it builds and opens the query, returns
 * false with a message in cols.MsgError when the query yields no rows or throws, and otherwise
 * puts the result table in _Data and maps it. One path maps a single row into cols, one maps every
 * employee row into ColsList, and one sets cols to summed days and amounts. The private Record_Col
 * mapper writes into cols as it works, so cols is shared by all of them and changes on each
 * successful load.
 */
using WELVAVEX.Mensajes;
using WELVAVEX.AccesoDatos;
using WELVAVEX.AccesoTablas;
using System;
using System.Data;
using System.Collections.Generic;

namespace WELVAVEX.Planillas
{
    public class TAdelantoCesantia : TManagerTable
    {
        #region    "Propiedades del objeto"
        /// <summary>
        /// Holds a single result or totals. Record_Col replaces it on each call, and failures write
        /// their text to its MsgError while leaving any earlier data in place.
        /// </summary>
        public TRegDetalleAdelantoCesantia cols { get; set; }
        /// <summary>
        /// Filled by getAdelantoCesantiaSalario. Entries are only appended and never cleared here,
        /// so a repeated call adds to the earlier entries.
        /// </summary>
        public List<TRegDetalleAdelantoCesantia> ColsList { get; set; }
        #endregion

        #region     "Constructor"
        public TAdelantoCesantia(Acceso_Generico pconexion) : base(pconexion)
        {
            cols = new TRegDetalleAdelantoCesantia();
            ColsList = new List<TRegDetalleAdelantoCesantia>();
            MsgError = "";
        }
        #endregion

        #region     " Metodos Publicos"

        /// <summary>
        /// Trae el detalle del adelanto de cesantía
        /// </summary>
        /// <param name="empresa_id"></param>
        /// <param name="empleado_id"></param>
        /// <param name="pID"></param>
        /// <returns></returns>
        public bool getAdelantoCesantia(int empresa_id, int empleado_id, int tipoPlanilla, int pID)
        {
            try
            {
                TJoin tjHeader = new TJoin(TTipoJoin.Left, "Pl_Encabezado_AdelantoCesantia", "I");
                tjHeader.Where(new TField("A", "empresa"), OperadoresFiltros.Igual, new TField("I", "empresa"));
                tjHeader.Where(new TField("A", "id"), OperadoresFiltros.Igual, new TField("I", "id"));

                TQuery tqResultado = new TQuery(this._Transaccion.Conexion);
                tqResultado.Selected(new TField("I", "Id"));
                tqResultado.Selected(new TField("A", "Empleado"));
                tqResultado.Selected(new TField("I", "Fecha_Ejecucion"));
                tqResultado.Selected(new TField("I", "Estado"));
                tqResultado.Selected(new TField("A", "Empresa"));
                tqResultado.Selected(new TField("A", "Dias_Cesantia"));
                tqResultado.Selected(new TField("A", "Total_Salarios"));
                tqResultado.Selected(new TField("A", "Promedio_Salario"));
                tqResultado.Selected(new TField("A", "Total_Cesantia"));
                tqResultado.From(new TFrom("Pl_AdelantoCesantia", "A"));
                tqResultado.From(tjHeader);
                tqResultado.Where(new TField("A", "empresa"), OperadoresFiltros.Igual, new TValue(empresa_id));
                tqResultado.Where(new TField("A", "empleado"), OperadoresFiltros.Igual, new TValue(empleado_id));
                // These two filters are on header columns, so only lines whose header has this
                // payroll type and the id pID are returned.
                tqResultado.Where(new TField("I", "TipoPlanilla"), OperadoresFiltros.Igual, new TValue(tipoPlanilla));
                tqResultado.Where(new TField("I", "ID"), OperadoresFiltros.Igual, new TValue(pID));

                // A false Open leaves cols.MsgError untouched; only an empty result or an
                // exception sets it.
                if (tqResultado.Open())
                {
                    if (tqResultado.RowCount > 0)
                    {
                        _Eof = false;
                        Clear();
                        _Data.Tables.Add(tqResultado.Data);
                        // Only the first row is mapped into cols, while the whole table stays in
                        // _Data.
                        Record_Load();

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
                // Errors go to cols.MsgError, not to the MsgError that the constructor clears.
                cols.MsgError = xX.Message;
                return false;
            }
        }

        /// <summary>
        /// Lists every employee of one company and payroll type with the severance-advance detail
        /// and header of the run executed on pFecha_Ejecucion, ordered by full name. Pl_Empleados E
        /// drives the query, DA is left-joined on company and employee, and EA is left-joined to DA
        /// on company and id.
        /// </summary>
        public bool getAdelantoCesantiaSalario(int pEmpresa, int pTipoPlanilla, DateTime pFecha_Ejecucion)
        {
            try
            {
                TJoin tjHeader = new TJoin(TTipoJoin.Left, "Pl_Encabezado_AdelantoCesantia", "EA");
                tjHeader.Where(new TField("EA", "empresa"), OperadoresFiltros.Igual, new TField("DA", "empresa"));
                tjHeader.Where(new TField("EA", "id"), OperadoresFiltros.Igual, new TField("DA", "id"));
                // The header must also share the employee's payroll type, so a detail whose header
                // belongs to another TipoPlanilla gets no EA values.
                tjHeader.Where(new TField("EA", "TipoPlanilla"), OperadoresFiltros.Igual, new TField("E", "TipoPlanilla"));

                TJoin DetalleAdelantoCesantia = new TJoin(TTipoJoin.Left, "Pl_AdelantoCesantia", "DA");
                DetalleAdelantoCesantia.Where(new TField("DA", "empresa"), OperadoresFiltros.Igual, new TField("E", "empresa"));
                DetalleAdelantoCesantia.Where(new TField("DA", "empleado"), OperadoresFiltros.Igual, new TField("E", "empleado"));

                TQuery tqResultado = new TQuery(this._Transaccion.Conexion);
                tqResultado.Selected(new TField("E", "Empleado"));
                tqResultado.Selected(new TField("EA", "Fecha_Ejecucion"));
                tqResultado.Selected(new TField("EA", "Estado"));
                tqResultado.Selected(new TField("DA", "Id"));
                tqResultado.Selected(new TField("DA", "Empresa"));
                tqResultado.Selected(new TField("DA", "Dias_Cesantia"));
                tqResultado.Selected(new TField("DA", "Total_Salarios"));
                tqResultado.Selected(new TField("DA", "Promedio_Salario"));
                tqResultado.Selected(new TField("DA", "Total_Cesantia"));
                // NomCompleto joins the trimmed Apellido1, Apellido2 and Nombre with single
                // spaces; for example ' Apellido1', 'Apellido2 ' and 'Nombre' become 'Apellido1
                // Apellido2 Nombre'.
                tqResultado.Selected(new TConcat(new TConcat(new TTrim(new TField("E", "Apellido1")), new TTrim(new TField("E", "Apellido2")), " "), new TTrim(new TField("E", "Nombre")), "NomCompleto", " "));
                tqResultado.From(new TFrom("Pl_Empleados", "E"));
                tqResultado.From(DetalleAdelantoCesantia);
                tqResultado.From(tjHeader);
                tqResultado.Where(new TField("E", "empresa"), OperadoresFiltros.Igual, new TValue(pEmpresa));
                tqResultado.Where(new TField("E", "TipoPlanilla"), OperadoresFiltros.Igual, new TValue(pTipoPlanilla));
                tqResultado.Where(new TField("EA", "Fecha_Ejecucion"), OperadoresFiltros.Igual, new TValue(pFecha_Ejecucion));
                // The table alias is empty because NomCompleto is the computed alias built above,
                // not a column of E, DA or EA.
                tqResultado.OrdenBy("", "NomCompleto");

                if (tqResultado.Open())
                {
                    if (tqResultado.RowCount > 0)
                    {
                        _Eof = false;
                        Clear();
                        _Data.Tables.Add(tqResultado.Data);
                        // Each row becomes a new ColsList entry. Because Record_Col writes into
                        // cols, cols is left equal to the last row's entry.
                        Record_Load_List();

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

        /// <summary>
        /// Trae el detalle cuando ya se calcularon los días de adelanto de cesantía
        /// </summary>
        /// <param name="empresa_id"></param>
        /// <param name="empleado_id"></param>
        /// <param name="tipoPlanilla"></param>
        /// <returns></returns>
        public bool ConsultarDiasAdelantoCesantia(int empresa_id, int empleado_id, int tipoPlanilla)
        {
            try
            {
                // Totals the days and amount of all detail lines of one employee and payroll type
                // whose header Estado is 'A'. With no grouping the result is one row; for example,
                // lines of 10 and 5 days give Dias_Cesantia 15.
                TJoin tjHeader = new TJoin(TTipoJoin.Right, "Pl_Encabezado_AdelantoCesantia", "I");
                tjHeader.Where(new TField("A", "empresa"), OperadoresFiltros.Igual, new TField("I", "empresa"));
                tjHeader.Where(new TField("A", "id"), OperadoresFiltros.Igual, new TField("I", "id"));

                TQuery tqResultado = new TQuery(this._Transaccion.Conexion);
                tqResultado.Selected(new TSum(new TField("A", "Dias_Cesantia"), "Dias_Cesantia"));
                tqResultado.Selected(new TSum(new TField("A", "Total_Cesantia"), "Total_Cesantia"));
                tqResultado.From(new TFrom("Pl_AdelantoCesantia", "A"));
                tqResultado.From(tjHeader);
                tqResultado.Where(new TField("A", "empresa"), OperadoresFiltros.Igual, new TValue(empresa_id));
                tqResultado.Where(new TField("A", "empleado"), OperadoresFiltros.Igual, new TValue(empleado_id));
                tqResultado.Where(new TField("I", "TipoPlanilla"), OperadoresFiltros.Igual, new TValue(tipoPlanilla));
                tqResultado.Where(new TField("I", "Estado"), OperadoresFiltros.Igual, new TValue("A"));

                if (tqResultado.Open())
                {
                    if (tqResultado.RowCount > 0)
                    {
                        _Eof = false;
                        Clear();
                        _Data.Tables.Add(tqResultado.Data);
                        // A null sum is read as zero, so an employee with no matching headers gets
                        // zero totals.
                        cols = new TRegDetalleAdelantoCesantia
                        {
                            Dias_Cesantia = _Data.Tables[0].Rows[0].Field<decimal?>("Dias_Cesantia") ?? 0m,
                            Total_Cesantia = _Data.Tables[0].Rows[0].Field<decimal?>("Total_Cesantia") ?? 0m
                        };

                        // Only the two totals are set, and every other field of the new cols keeps
                        // its default.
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
        /// <summary>
        /// Metodos Privados de la Clase
        /// </summary>
        #region     "Metodos Privados"

        private void Record_Load_List()
        {
            // A null Id, Empleado, Empresa or amount, as the left join gives for an employee
            // without detail, makes Field throw. The public method's catch then returns false, and
            // the entries added before that row stay in ColsList.
            foreach (DataRow _item in _Data.Tables[0].Rows)
            {
                TRegDetalleAdelantoCesantia Row = new TRegDetalleAdelantoCesantia();
                Row = Record_Col(_item);
                ColsList.Add(Row);
            }
        }

        private void Record_Load()
        {
            cols = new TRegDetalleAdelantoCesantia();
            cols = Record_Col(_Data.Tables[0].Rows[0]);
        }

        /// <summary>
        /// Writes one row into a new object held in cols and returns that same object. NomCompleto
        /// is read only when the row's table has that column, and in this class only the
        /// getAdelantoCesantiaSalario query selects it.
        /// </summary>
        private TRegDetalleAdelantoCesantia Record_Col(DataRow pItem)
        {
            cols = new TRegDetalleAdelantoCesantia();
            cols.Id = pItem.Field<int>("Id");
            cols.Empleado = pItem.Field<int>("Empleado");
            cols.Empresa = pItem.Field<int>("Empresa");
            cols.Dias_Cesantia = pItem.Field<decimal>("Dias_Cesantia");
            cols.Promedio_Salario = pItem.Field<decimal>("Promedio_Salario");
            cols.Total_Cesantia = pItem.Field<decimal>("Total_Cesantia");
            cols.Total_Salarios = pItem.Field<decimal>("Total_Salarios");
            if (pItem.Table.Columns.Contains("NomCompleto"))
                cols.NomCompleto = pItem.Field<string>("NomCompleto");
            return cols;
        }
        #endregion
    }
}
