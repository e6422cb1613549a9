/*
 * Reads and writes monthly salary-book rows in the table Pl_LibroSalarios, each identified by
 * Empresa, Empleado, Ano and Mes, using the query-builder objects TQuery, TInsert, TUpdate and
 * TDelete. The cols property is shared state: Guardar, Modificar, Eliminar, ListKey and the
 * employee listings take their keys and values from it, and single-row loads replace it. The list
 * queries put their result into the inherited _Data, then Record_Load_List turns each row into a
 * TRegLibroSalario through Record_Col and appends it to ColsList. getLibroSalarios works on its
 * own and fills Lista instead. Failures come back as false with MsgError set, and most of them are
 * also passed to Save_Msg.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using WELVAVEX.AccesoTablas;
using System.Data;

namespace WELVAVEX.Planillas
{
    /// <summary>
    /// Uses the inherited connection in _Transaccion, the DataSet _Data, the _Eof flag, Clear and
    /// MsgError. Callers set cols first, then call an operation and check its Boolean result.
    /// </summary>
    public class TLibroSalarios : TManagerTable
    {
        /// <summary>
        /// Carries the key and values into every write and keyed query, and holds the row loaded by
        /// ListKey. Record_Col also reassigns it, so after a list load it refers to the same object
        /// as the last entry in ColsList.
        /// </summary>
        public TRegLibroSalario cols { get; set; }
        /// <summary>
        /// Written only by getLibroSalarios. It holds either the rows found or a single placeholder
        /// entry whose MsgError explains why no rows came back.
        /// </summary>
        public List<TRegLibroSalario> Lista { get; set; }
        /// <summary>
        /// Created once here. Record_Load_List only appends to it, and nothing in this class
        /// empties it later. Two list calls on one instance therefore leave both results in it
        /// unless the caller resets it.
        /// </summary>
        public List<TRegLibroSalario> ColsList { get; set; }

        /// <summary>
        /// Starts with an empty cols and an empty ColsList. Lista stays null until getLibroSalarios
        /// runs.
        /// </summary>
        public TLibroSalarios(Acceso_Generico pConexion)
            : base(pConexion)
        {
            cols = new TRegLibroSalario();
            this.ColsList = new List<TRegLibroSalario>();
            this.MsgError = "";
        }

        /// <summary>
        /// Returns every month stored for one employee of one company, newest first, as
        /// TRegLibroSalario objects in Lista. It reads its rows directly from vSql.Data and never
        /// uses _Data, cols or ColsList. A query that returns no rows or fails to open still
        /// produces a one-element Lista carrying MsgError, so callers must check that field and not
        /// just Count.
        /// </summary>
        public Boolean getLibroSalarios(int pempresa, int pempleado)
        {
            // Declared before the work starts so that the catch block can append its error entry
            // after any rows already added.
            List<TRegLibroSalario> lista = new List<TRegLibroSalario>();
            try
            {
                TQuery vSql = new TQuery(this._Transaccion.Conexion);
                vSql.Selected(new TField("L", "empresa"));
                vSql.Selected(new TField("L", "empleado"));
                vSql.Selected(new TField("L", "Ano"));
                vSql.Selected(new TField("L", "Mes"));
                vSql.Selected(new TField("L", "Ingresos"));
                vSql.Selected(new TField("L", "Deducciones"));
                vSql.Selected(new TField("L", "Renta"));
                vSql.Selected(new TField("L", "DiasLaborados"));
                vSql.Selected(new TField("L", "CreditoFiscal"));
                vSql.Selected(new TField("L", "DeduccionExcluyente"));

                vSql.From(new TFrom("PL_LibroSalarios", "L", true));
                vSql.Where(new TField("L", "empresa"), OperadoresFiltros.Igual, new TValue(pempresa));
                vSql.Where(new TField("L", "empleado"), OperadoresFiltros.Igual, new TValue(pempleado));
                // Sorting on Ano and then on Mes, both descending, puts the latest year first and,
                // within a year, month 12 before month 1.
                vSql.OrdenBy("L", "Ano", TipoOrden.Descendente);
                vSql.OrdenBy("L", "Mes", TipoOrden.Descendente);

                if (vSql.Open())
                {
                    if (vSql.RowCount > 0)
                    {
                        for (int i = 0; i < vSql.Data.Rows.Count; i++)
                        {
                            // This local shadows the cols property, so reading this history leaves
                            // this.cols untouched.
                            TRegLibroSalario cols = new TRegLibroSalario();

                            // Field<int> and Field<decimal> throw on a DBNull value. A null in any
                            // of these columns therefore jumps to the catch block, and the rows
                            // read before it stay in the list.
                            cols.Empresa = vSql.Data.Rows[i].Field<int>("empresa");
                            cols.Empleado = vSql.Data.Rows[i].Field<int>("empleado");
                            cols.Anno = vSql.Data.Rows[i].Field<int>("Ano");
                            cols.Mes = vSql.Data.Rows[i].Field<int>("Mes");
                            cols.Ingresos = vSql.Data.Rows[i].Field<decimal>("Ingresos");
                            cols.Deducciones = vSql.Data.Rows[i].Field<decimal>("Deducciones");
                            cols.Renta = vSql.Data.Rows[i].Field<decimal>("Renta");
                            cols.DiasLaborados = vSql.Data.Rows[i].Field<decimal>("DiasLaborados");
                            cols.CreditosFiscales = vSql.Data.Rows[i].Field<decimal>("CreditoFiscal");
                            // Derived here rather than read from the table, and only from Ingresos
                            // and Deducciones. For example, Ingresos 1000 and Deducciones 150 give
                            // SalarioNeto 850; Subsidios and Extraordinario are not part of this
                            // figure.
                            cols.SalarioNeto = cols.Ingresos - cols.Deducciones;
                            cols.DeduccionesExcluyentes = vSql.Data.Rows[i].Field<decimal>("DeduccionExcluyente");

                            lista.Add(cols);
                        }
                    }
                    else
                    {
                        // A query that opens but finds nothing still yields one entry. Its key
                        // fields keep their defaults and its MsgError carries the fixed no-data
                        // text.
                        TRegLibroSalario cols = new TRegLibroSalario();
                        cols.MsgError = "No hay datos por mostrar";
                        lista.Add(cols);
                    }
                }
                else
                {
                    // The placeholder carries the builder's own error text when the query could
                    // not be opened.
                    TRegLibroSalario cols = new TRegLibroSalario();
                    cols.MsgError = vSql.MSG_Error;
                    lista.Add(cols);
                }
                this.Lista = lista;
                if (this.Lista != null)
                    return true;
                return false;
            }
            catch (Exception e)
            {
                // Example: if the third row has a null Renta, Lista ends with the two rows already
                // read plus this entry holding the exception message, and the method returns
                // false.
                TRegLibroSalario cols = new TRegLibroSalario();
                cols.MsgError = e.Message;
                lista.Add(cols);
                this.Lista = lista;
                return false;
            }
        }

        /// <summary>
        /// Updates the stored row whose Empresa, Empleado, Ano and Mes match cols. The caller must
        /// fill cols first, for example through ListKey followed by edits. The five money columns
        /// are written in one of two ways, depending on cols.Moneda_Salario. The method returns
        /// false and sets MsgError when the exchange rate cannot be read, when Execute fails, or
        /// when an exception is thrown.
        /// </summary>
        public Boolean Modificar()
        {
            try
            {
                Boolean vResultado = true;
                TUpdate up = new TUpdate(this._Transaccion.Conexion);
                up.Table = "Pl_LibroSalarios";

                // Only the value 1 takes this branch. Any other value stores the amounts unchanged
                // as the base values and zeroes the _Moneda_Extranjera columns.
                if (this.cols.Moneda_Salario == 1)
                {
                    decimal tipoCambio = 0.00M;
                    WELVAVEX.Planillas.TParametrosGenerales parametros = new TParametrosGenerales(this._Transaccion.Conexion);
                    // The exchange rate always comes from the TParametrosGenerales row with ID 1.
                    parametros.Cols.ID = 1;
                    // On failure the method returns before Execute, so no column of the row
                    // changes.
                    if (!parametros.ListKey())
                    {
                        WELVAVEX.Mensajes.Metodos.Save_Msg(this, "No se pudo obtener el tipo de cambio", "Modificar");
                        this.MsgError = "No se pudo obtener el tipo de cambio";
                        return false;
                    }

                    // The same rate multiplies all five amounts. A rate of 0 stores zeros in the
                    // base columns while the _Moneda_Extranjera columns keep the entered values.
                    tipoCambio = parametros.Cols.Tipo_Cambio;

                    up.SetValue("Ingresos_Moneda_Extranjera", new TValue(this.cols.Ingresos));
                    up.SetValue("Subsidios_Moneda_Extranjera", new TValue(this.cols.Subsidios));
                    up.SetValue("Deducciones_Moneda_Extranjera", new TValue(this.cols.Deducciones));
                    up.SetValue("Renta_Moneda_Extranjera", new TValue(this.cols.Renta));
                    up.SetValue("Extraordinario_Moneda_Extranjera", new TValue(this.cols.Extraordinario));

                    // Example: Ingresos 1000 with Tipo_Cambio 540 stores 540000 in Ingresos and
                    // 1000 in Ingresos_Moneda_Extranjera. The rest of the five amounts follow the
                    // same rule.
                    up.SetValue("Ingresos", new TValue(this.cols.Ingresos * tipoCambio));
                    up.SetValue("Subsidios", new TValue(this.cols.Subsidios * tipoCambio));
                    up.SetValue("Deducciones", new TValue(this.cols.Deducciones * tipoCambio));
                    up.SetValue("Renta", new TValue(this.cols.Renta * tipoCambio));
                    up.SetValue("Extraordinario", new TValue(this.cols.Extraordinario * tipoCambio));
                }
                else
                {
                    // Zeroing these columns means a row switched away from Moneda_Salario 1 no
                    // longer keeps its old foreign amounts.
                    up.SetValue("Ingresos_Moneda_Extranjera", new TValue(0));
                    up.SetValue("Subsidios_Moneda_Extranjera", new TValue(0));
                    up.SetValue("Deducciones_Moneda_Extranjera", new TValue(0));
                    up.SetValue("Renta_Moneda_Extranjera", new TValue(0));
                    up.SetValue("Extraordinario_Moneda_Extranjera", new TValue(0));

                    up.SetValue("Ingresos", new TValue(this.cols.Ingresos));
                    up.SetValue("Subsidios", new TValue(this.cols.Subsidios));
                    up.SetValue("Deducciones", new TValue(this.cols.Deducciones));
                    up.SetValue("Renta", new TValue(this.cols.Renta));
                    up.SetValue("Extraordinario", new TValue(this.cols.Extraordinario));
                }

                // Area, Depto, Seccion and Oficina are not set by this update, unlike Guardar, so
                // an edit leaves the organisational columns as stored.
                up.SetValue("DiasLaborados", new TValue(this.cols.DiasLaborados));
                up.SetValue("CreditoFiscal", new TValue(this.cols.CreditosFiscales));
                up.SetValue("DeduccionExcluyente", new TValue(this.cols.DeduccionesExcluyentes));
                up.SetValue("DiasIns", new TValue(this.cols.DiasIns));
                up.SetValue("MontoSeguroObligatorio", new TValue(this.cols.MontoSeguroObligatorio));
                up.SetValue("Usuario_Modifica", new TValue(this.cols.Usuario_Modifica));
                // The modification stamp comes from TGetDate, not from
                // cols.Usuario_Fecha_Actualiza.
                up.SetValue("Usuario_Fecha_Actualiza", new TGetDate());
                // The four key columns from cols limit the update to a single year and month of
                // one employee.
                up.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(this.cols.Empresa));
                up.Where(new TField("Empleado"), OperadoresFiltros.Igual, new TValue(this.cols.Empleado));
                up.Where(new TField("Ano"), OperadoresFiltros.Igual, new TValue(this.cols.Anno));
                up.Where(new TField("Mes"), OperadoresFiltros.Igual, new TValue(this.cols.Mes));
                // The error text from the builder is both logged and copied into MsgError before
                // false is returned.
                if (!up.Execute())
                {
                    WELVAVEX.Mensajes.Metodos.Save_Msg(this, up.MSG_Error, "Modificar");
                    this.MsgError = up.MSG_Error;
                    vResultado = false;
                }
                return vResultado;
            }
            catch (Exception e)
            {
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, e.Message, "Modificar");
                this.MsgError = e.Message;
                return false;
            }
        }

        /// <summary>
        /// Deletes the stored row whose four key values match cols. Only cols.Empresa, Empleado,
        /// Anno and Mes are read; the other fields play no part.
        /// </summary>
        public Boolean Eliminar()
        {
            try
            {
                Boolean vResultado = true;
                TDelete de = new TDelete(this._Transaccion.Conexion);
                de.Table = "Pl_LibroSalarios";
                // The filters repeat the key that Modificar uses, so both methods act on the same
                // single month.
                de.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(this.cols.Empresa));
                de.Where(new TField("Empleado"), OperadoresFiltros.Igual, new TValue(this.cols.Empleado));
                de.Where(new TField("Ano"), OperadoresFiltros.Igual, new TValue(this.cols.Anno));
                de.Where(new TField("Mes"), OperadoresFiltros.Igual, new TValue(this.cols.Mes));
                if (!de.Execute())
                {
                    WELVAVEX.Mensajes.Metodos.Save_Msg(this, de.MSG_Error, "Eliminar");
                    this.MsgError = de.MSG_Error;
                    vResultado = false;
                }
                return vResultado;
            }
            catch (Exception e)
            {
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, e.Message, "Eliminar");
                this.MsgError = e.Message;
                return false;
            }
        }

        /// <summary>
        /// Loads the single row matching the four key fields of cols. It then replaces cols with a
        /// fresh record built from that row by Record_Load, so a later Modificar or Eliminar on the
        /// same instance targets the same row. The method returns true only when the query opens
        /// and finds at least one row.
        /// </summary>
        public Boolean ListKey()
        {
            try
            {
                TRegLibroSalario cols = new TRegLibroSalario();
                TQuery vSql = new TQuery(this._Transaccion.Conexion);
                vSql.Selected(new TField("A", "Empresa"));
                vSql.Selected(new TField("A", "Empleado"));
                vSql.Selected(new TField("A", "Ano"));
                vSql.Selected(new TField("A", "Mes"));
                vSql.Selected(new TField("A", "Ingresos"));
                vSql.Selected(new TField("A", "Deducciones"));
                vSql.Selected(new TField("A", "Renta"));
                vSql.Selected(new TField("A", "DiasLaborados"));
                vSql.Selected(new TField("A", "CreditoFiscal"));
                vSql.Selected(new TField("A", "DeduccionExcluyente"));
                // Record_Col reads Area, Depto, Seccion, Oficina, DiasIns, Subsidios,
                // Extraordinario, MontoSeguroObligatorio and the two Usuario columns without
                // checking that they exist, so every query feeding it must select them.
                vSql.Selected(new TField("A", "Area"));
                vSql.Selected(new TField("A", "Depto"));
                vSql.Selected(new TField("A", "Seccion"));
                vSql.Selected(new TField("A", "Oficina"));
                vSql.Selected(new TField("A", "DiasIns"));
                vSql.Selected(new TField("A", "Subsidios"));
                vSql.Selected(new TField("A", "Extraordinario"));
                vSql.Selected(new TField("A", "MontoSeguroObligatorio"));
                vSql.Selected(new TField("A", "Usuario_Modifica"));
                vSql.Selected(new TField("A", "Usuario_Fecha_Actualiza"));
                // A constant value is selected under the alias NomCompleto only so that Record_Col
                // finds that column. This query has no join to the employee table.
                vSql.Selected(new TValue("", "NomCompleto"));
                vSql.From(new TFrom("Pl_LibroSalarios", "A", true));
                // The key values are taken from cols before Record_Load replaces it, so cols must
                // be filled before the call.
                vSql.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(this.cols.Empresa));
                vSql.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TValue(this.cols.Empleado));
                vSql.Where(new TField("A", "Ano"), OperadoresFiltros.Igual, new TValue(this.cols.Anno));
                vSql.Where(new TField("A", "Mes"), OperadoresFiltros.Igual, new TValue(this.cols.Mes));
                if (vSql.Open())
                {
                    if (vSql.RowCount > 0)
                    {
                        // Record_Load reads _Data.Tables[0], so this result table has to be the
                        // first table in _Data when it runs.
                        this._Eof = false;
                        this.Clear();
                        this._Data.Tables.Add(vSql.Data);
                        this.Record_Load();
                        return true;
                    }
                    else
                    {
                        WELVAVEX.Mensajes.Metodos.Save_Msg(this, "No se encontró el registro", "ListKey");
                        this.MsgError = vSql.MSG_Error;
                        return false;
                    }
                }
                else
                {
                    WELVAVEX.Mensajes.Metodos.Save_Msg(this, vSql.MSG_Error, "ListKey");
                    this.MsgError = vSql.MSG_Error;
                    return false;
                }
            }
            catch (Exception e)
            {
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, e.Message, "ListKey");
                this.MsgError = e.Message;
                return false;
            }
        }

        /// <summary>
        /// Inserts a new salary-book row built from cols. The key columns come first, then the five
        /// money amounts under the same Moneda_Salario rule as Modificar, then the remaining
        /// values. If reading the exchange rate fails, nothing is inserted.
        /// </summary>
        public Boolean Guardar()
        {
            try
            {
                Boolean vResultado = true;
                TInsert vSql = new TInsert(this._Transaccion.Conexion);
                vSql.Table = "Pl_LibroSalarios";
                // The four key columns come straight from cols. Whether a duplicate key is
                // rejected depends on the table and surfaces through Execute and MsgError.
                vSql.Into("Empresa", new TValue(this.cols.Empresa));
                vSql.Into("Empleado", new TValue(this.cols.Empleado));
                vSql.Into("Ano", new TValue(this.cols.Anno));
                vSql.Into("Mes", new TValue(this.cols.Mes));

                // The amounts are handled exactly as in Modificar: with Moneda_Salario 1 the
                // entered amounts go to the _Moneda_Extranjera columns and the base columns get
                // them times Tipo_Cambio; otherwise the foreign columns are zero.
                if (this.cols.Moneda_Salario == 1)
                {
                    decimal tipoCambio = 0.00M;
                    WELVAVEX.Planillas.TParametrosGenerales parametros = new TParametrosGenerales(this._Transaccion.Conexion);
                    parametros.Cols.ID = 1;
                    if (!parametros.ListKey())
                    {
                        WELVAVEX.Mensajes.Metodos.Save_Msg(this, "No se pudo obtener el tipo de cambio", "Guardar");
                        this.MsgError = "No se pudo obtener el tipo de cambio";
                        return false;
                    }

                    tipoCambio = parametros.Cols.Tipo_Cambio;

                    vSql.Into("Ingresos_Moneda_Extranjera", new TValue(this.cols.Ingresos));
                    vSql.Into("Subsidios_Moneda_Extranjera", new TValue(this.cols.Subsidios));
                    vSql.Into("Deducciones_Moneda_Extranjera", new TValue(this.cols.Deducciones));
                    vSql.Into("Renta_Moneda_Extranjera", new TValue(this.cols.Renta));
                    vSql.Into("Extraordinario_Moneda_Extranjera", new TValue(this.cols.Extraordinario));

                    vSql.Into("Ingresos", new TValue(this.cols.Ingresos * tipoCambio));
                    vSql.Into("Subsidios", new TValue(this.cols.Subsidios * tipoCambio));
                    vSql.Into("Deducciones", new TValue(this.cols.Deducciones * tipoCambio));
                    vSql.Into("Renta", new TValue(this.cols.Renta * tipoCambio));
                    vSql.Into("Extraordinario", new TValue(this.cols.Extraordinario * tipoCambio));
                }
                else
                {
                    vSql.Into("Ingresos_Moneda_Extranjera", new TValue(0));
                    vSql.Into("Subsidios_Moneda_Extranjera", new TValue(0));
                    vSql.Into("Deducciones_Moneda_Extranjera", new TValue(0));
                    vSql.Into("Renta_Moneda_Extranjera", new TValue(0));
                    vSql.Into("Extraordinario_Moneda_Extranjera", new TValue(0));

                    vSql.Into("Ingresos", new TValue(this.cols.Ingresos));
                    vSql.Into("Subsidios", new TValue(this.cols.Subsidios));
                    vSql.Into("Deducciones", new TValue(this.cols.Deducciones));
                    vSql.Into("Renta", new TValue(this.cols.Renta));
                    vSql.Into("Extraordinario", new TValue(this.cols.Extraordinario));
                }

                vSql.Into("DiasLaborados", new TValue(this.cols.DiasLaborados));
                vSql.Into("CreditoFiscal", new TValue(this.cols.CreditosFiscales));
                vSql.Into("DeduccionExcluyente", new TValue(this.cols.DeduccionesExcluyentes));
                // The organisational columns are written only on insert. Modificar leaves them
                // untouched, so they keep their inserted values.
                vSql.Into("Area", new TValue(this.cols.Area));
                vSql.Into("Depto", new TValue(this.cols.Depto));
                vSql.Into("Seccion", new TValue(this.cols.Seccion));
                vSql.Into("Oficina", new TValue(this.cols.Oficina));
                vSql.Into("DiasIns", new TValue(this.cols.DiasIns));
                vSql.Into("MontoSeguroObligatorio", new TValue(this.cols.MontoSeguroObligatorio));
                vSql.Into("Usuario_Modifica", new TValue(this.cols.Usuario_Modifica));
                vSql.Into("Usuario_Fecha_Actualiza", new TGetDate());
                // When Execute fails, the builder's error text is logged and copied into MsgError,
                // and false is returned.
                if (!vSql.Execute())
                {
                    WELVAVEX.Mensajes.Metodos.Save_Msg(this, vSql.MSG_Error, "Guardar");
                    this.MsgError = vSql.MSG_Error;
                    vResultado = false;
                }
                return vResultado;
            }
            catch (Exception e)
            {
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, e.Message, "Guardar");
                this.MsgError = e.Message;
                return false;
            }
        }

        /// <summary>
        /// Filtered search over the whole table that fills ColsList. Each of the eight ParamFilter
        /// fields becomes an equality filter only when it is greater than 0, so 0 or a negative
        /// value means no filter on that column. With every field at 0, the query reads the entire
        /// table.
        /// </summary>
        public Boolean Listar(ParamFilter pParam)
        {
            try
            {
                List<TRegLibroSalario> lista = new List<TRegLibroSalario>();
                TQuery vSql = new TQuery(this._Transaccion.Conexion);
                vSql.Selected(new TField("A", "Empresa"));
                vSql.Selected(new TField("A", "Empleado"));
                vSql.Selected(new TField("A", "Ano"));
                vSql.Selected(new TField("A", "Mes"));
                vSql.Selected(new TField("A", "Ingresos"));
                vSql.Selected(new TField("A", "Deducciones"));
                vSql.Selected(new TField("A", "Renta"));
                vSql.Selected(new TField("A", "DiasLaborados"));
                vSql.Selected(new TField("A", "CreditoFiscal"));
                vSql.Selected(new TField("A", "DeduccionExcluyente"));
                vSql.Selected(new TField("A", "Area"));
                vSql.Selected(new TField("A", "Depto"));
                vSql.Selected(new TField("A", "Seccion"));
                vSql.Selected(new TField("A", "Oficina"));
                vSql.Selected(new TField("A", "DiasIns"));
                vSql.Selected(new TField("A", "Subsidios"));
                vSql.Selected(new TField("A", "Extraordinario"));
                vSql.Selected(new TField("A", "MontoSeguroObligatorio"));
                vSql.Selected(new TField("A", "Usuario_Modifica"));
                vSql.Selected(new TField("A", "Usuario_Fecha_Actualiza"));
                // As in ListKey, a constant NomCompleto column keeps Record_Col working without an
                // employee join.
                vSql.Selected(new TValue("", "NomCompleto"));
                vSql.From(new TFrom("Pl_LibroSalarios", "A", true));
                // Example: Empresa 3 with Mes 0 returns every month stored for company 3.
                if (pParam.Empresa > 0)
                {
                    vSql.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(pParam.Empresa));
                }
                if (pParam.Empleado > 0)
                {
                    vSql.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TValue(pParam.Empleado));
                }
                if (pParam.Anno > 0)
                {
                    vSql.Where(new TField("A", "Ano"), OperadoresFiltros.Igual, new TValue(pParam.Anno));
                }
                if (pParam.Mes > 0)
                {
                    vSql.Where(new TField("A", "Mes"), OperadoresFiltros.Igual, new TValue(pParam.Mes));
                }
                if (pParam.Area > 0)
                {
                    vSql.Where(new TField("A", "Area"), OperadoresFiltros.Igual, new TValue(pParam.Area));
                }
                if (pParam.Depto > 0)
                {
                    vSql.Where(new TField("A", "Depto"), OperadoresFiltros.Igual, new TValue(pParam.Depto));
                }
                if (pParam.Seccion > 0)
                {
                    vSql.Where(new TField("A", "Seccion"), OperadoresFiltros.Igual, new TValue(pParam.Seccion));
                }
                if (pParam.Oficina > 0)
                {
                    vSql.Where(new TField("A", "Oficina"), OperadoresFiltros.Igual, new TValue(pParam.Oficina));
                }
                // No ORDER BY is added, so the row order in ColsList is whatever the database
                // returns.
                if (vSql.Open())
                {
                    if (vSql.RowCount > 0)
                    {
                        this._Eof = false;
                        this.Clear();
                        this._Data.Tables.Add(vSql.Data);
                        // Unlike ListKey, this loads every row into ColsList through
                        // Record_Load_List instead of loading a single record.
                        this.Record_Load_List();
                        return true;
                    }
                    else
                    {
                        // An empty result sets MsgError and returns false without calling
                        // Save_Msg.
                        this.MsgError = "No hay datos por mostrar";
                        return false;
                    }
                }
                else
                {
                    WELVAVEX.Mensajes.Metodos.Save_Msg(this, vSql.MSG_Error, "Listar");
                    this.MsgError = vSql.MSG_Error;
                    return false;
                }
            }
            catch (Exception e)
            {
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, e.Message, "Listar");
                this.MsgError = e.Message;
                return false;
            }
        }

        /// <summary>
        /// Lists the salary history of the employee given by cols.Empresa and cols.Empleado, newest
        /// period first. It joins the employee table to get the full name, the Moneda_Salario flag
        /// and optionally a state filter. Two net salary figures and a month-name period label are
        /// also computed in the query. Record_Col then picks either the base or the
        /// foreign-currency amounts for each row according to the joined Moneda_Salario.
        /// </summary>
        public Boolean ListarEmpleado()
        {
            try
            {
                List<TRegLibroSalario> lista = new List<TRegLibroSalario>();
                // A left join keeps salary rows even when no matching employee exists. For such
                // rows the E columns are null, and Field<int> on the null Moneda_Salario in
                // Record_Col then throws, so the call returns false.
                TJoin vJoin = new TJoin(TTipoJoin.Left, "Pl_Empleados", "E");
                vJoin.Where(new TField("E", "Empresa"), OperadoresFiltros.Igual, new TField("A", "Empresa"));
                vJoin.Where(new TField("E", "Empleado"), OperadoresFiltros.Igual, new TField("A", "Empleado"));

                // Salario is computed as Ingresos + (Extraordinario + Subsidios) − Deducciones.
                // For example, 1000 + (200 + 50) − 150 gives 1100.
                TExpOperation oSumIngr = new TExpOperation(new TField("A", "Ingresos"), OperacionExp.Suma, new TExpOperation(new TField("A", "Extraordinario"), OperacionExp.Suma, new TField("A", "Subsidios")));
                TExpOperation oSalario = new TExpOperation(oSumIngr, OperacionExp.Resta, new TField("A", "Deducciones"),"Salario");

                // The same formula applied to the _Moneda_Extranjera columns, aliased
                // Salario_Moneda_Extranjera. Record_Col reads this figure in place of Salario when
                // Moneda_Salario is not 0.
                TExpOperation oSumIngrUSD = new TExpOperation(new TField("A", "Ingresos_Moneda_Extranjera"), OperacionExp.Suma, new TExpOperation(new TField("A", "Extraordinario_Moneda_Extranjera"), OperacionExp.Suma, new TField("A", "Subsidios_Moneda_Extranjera")));
                TExpOperation oSalarioUSD = new TExpOperation(oSumIngrUSD, OperacionExp.Resta, new TField("A", "Deducciones_Moneda_Extranjera"), "Salario_Moneda_Extranjera");

                // The sort key is Ano × 100 + Mes. For year Y, month 12 gives 100Y + 12, which
                // sorts below 100(Y + 1) + 1 for January of the next year. Year and month together
                // therefore order correctly in one descending sort.
                TExpOperation anxxxx = new TExpOperation(new TField("A", "Ano"), OperacionExp.Mult, new TValue(100));
                TExpOperation aAxxxxMM = new TExpOperation(anxxxx, OperacionExp.Suma, new TField("A", "Mes"));
                
                // A CASE on Mes maps 1 to 12 onto Spanish month names and joins each name to the
                // year, cast to text, with the separator " - ". The result is aliased Periodo,
                // which Record_Col picks up when present.
                TCase cPeriodo = new TCase(new TField("A", "Mes"), "Periodo");
                cPeriodo.AddWhen(new TValue(1), new TConcat(new TValue("Enero"), new TCast(new TField("A", "Ano"), TypeField.Varchar), " - "));
                cPeriodo.AddWhen(new TValue(2), new TConcat(new TValue("Febrero"), new TCast(new TField("A", "Ano"), TypeField.Varchar), " - "));
                cPeriodo.AddWhen(new TValue(3), new TConcat(new TValue("Marzo"), new TCast(new TField("A", "Ano"), TypeField.Varchar), " - "));
                cPeriodo.AddWhen(new TValue(4), new TConcat(new TValue("Abril"), new TCast(new TField("A", "Ano"), TypeField.Varchar), " - "));
                cPeriodo.AddWhen(new TValue(5), new TConcat(new TValue("Mayo"), new TCast(new TField("A", "Ano"), TypeField.Varchar), " - "));
                cPeriodo.AddWhen(new TValue(6), new TConcat(new TValue("Junio"), new TCast(new TField("A", "Ano"), TypeField.Varchar), " - "));
                cPeriodo.AddWhen(new TValue(7), new TConcat(new TValue("Julio"), new TCast(new TField("A", "Ano"), TypeField.Varchar), " - "));
                cPeriodo.AddWhen(new TValue(8), new TConcat(new TValue("Agosto"), new TCast(new TField("A", "Ano"), TypeField.Varchar), " - "));
                cPeriodo.AddWhen(new TValue(9), new TConcat(new TValue("Septiembre"), new TCast(new TField("A", "Ano"), TypeField.Varchar), " - "));
                cPeriodo.AddWhen(new TValue(10), new TConcat(new TValue("Octubre"), new TCast(new TField("A", "Ano"), TypeField.Varchar), " - "));
                cPeriodo.AddWhen(new TValue(11), new TConcat(new TValue("Noviembre"), new TCast(new TField("A", "Ano"), TypeField.Varchar), " - "));
                cPeriodo.AddWhen(new TValue(12), new TConcat(new TValue("Diciembre"), new TCast(new TField("A", "Ano"), TypeField.Varchar), " - "));

                TQuery vSql = new TQuery(this._Transaccion.Conexion);
                vSql.Selected(new TField("A", "Empresa"));
                vSql.Selected(new TField("A", "Empleado"));
                // NomCompleto joins the trimmed Apellido1 and Apellido2 with a space, then adds
                // the trimmed Nombre with another space.
                vSql.Selected(new TConcat(new TConcat(new TTrim(new TField("E", "Apellido1")), new TTrim(new TField("E", "Apellido2")), " "), new TTrim(new TField("E", "Nombre")), "NomCompleto", " "));
                vSql.Selected(new TField("A", "Ano"));
                vSql.Selected(new TField("A", "Mes"));
                vSql.Selected(new TField("A", "Ingresos"));
                vSql.Selected(new TField("A", "Deducciones"));
                vSql.Selected(new TField("A", "Renta"));
                vSql.Selected(new TField("A", "DiasLaborados"));
                vSql.Selected(new TField("A", "CreditoFiscal"));
                vSql.Selected(new TField("A", "DeduccionExcluyente"));
                vSql.Selected(new TField("A", "Area"));
                vSql.Selected(new TField("A", "Depto"));
                vSql.Selected(new TField("A", "Seccion"));
                vSql.Selected(new TField("A", "Oficina"));
                vSql.Selected(new TField("A", "DiasIns"));
                vSql.Selected(new TField("A", "Subsidios"));
                vSql.Selected(new TField("A", "Extraordinario"));
                vSql.Selected(new TField("A", "MontoSeguroObligatorio"));
                vSql.Selected(new TField("A", "Usuario_Modifica"));
                vSql.Selected(new TField("A", "Usuario_Fecha_Actualiza"));

                vSql.Selected(new TField("A", "Ingresos_Moneda_Extranjera"));
                vSql.Selected(new TField("A", "Deducciones_Moneda_Extranjera"));
                vSql.Selected(new TField("A", "Renta_Moneda_Extranjera"));
                vSql.Selected(new TField("A", "Subsidios_Moneda_Extranjera"));
                vSql.Selected(new TField("A", "Extraordinario_Moneda_Extranjera"));
                // This is the only list that selects Moneda_Salario. It is therefore the only list
                // in which Record_Col can switch to the foreign-currency amounts.
                vSql.Selected(new TField("E", "Moneda_Salario"));

                vSql.Selected(oSalario);
                vSql.Selected(oSalarioUSD);

                vSql.Selected(cPeriodo);

                vSql.From(new TFrom("Pl_LibroSalarios", "A", true));
                vSql.From(vJoin);
                // Requires cols.Empresa and cols.Empleado to be set. The year and month in cols
                // are not used as filters here.
                vSql.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(this.cols.Empresa));
                vSql.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TValue(this.cols.Empleado));
                vSql.Where(new TField("A", "Ano"), OperadoresFiltros.Diferente);
                vSql.Where(new TField("A", "Mes"), OperadoresFiltros.Diferente);

                // An empty or blank EstadoEmp adds no state filter. A null EstadoEmp makes Trim
                // throw, so the call returns false with the exception message.
                if (this.cols.EstadoEmp.Trim().Length > 0)
                {
                    vSql.Where(new TField("E", "Estado"), OperadoresFiltros.Igual, new TValue(this.cols.EstadoEmp));
                }

                // Sorting on the computed Ano × 100 + Mes expression, rather than on two columns,
                // puts the most recent period first.
                vSql.OrdenBy(aAxxxxMM, TipoOrden.Descendente);

                if (vSql.Open())
                {
                    if (vSql.RowCount > 0)
                    {
                        this._Eof = false;
                        this.Clear();
                        this._Data.Tables.Add(vSql.Data);
                        this.Record_Load_List();
                        return true;
                    }
                    else
                    {
                        this.MsgError = "No hay datos por mostrar";
                        return false;
                    }
                }
                else
                {
                    WELVAVEX.Mensajes.Metodos.Save_Msg(this, vSql.MSG_Error, "Listar");
                    this.MsgError = vSql.MSG_Error;
                    return false;
                }
            }
            catch (Exception e)
            {
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, e.Message, "Listar");
                this.MsgError = e.Message;
                return false;
            }
        }

        /// <summary>
        /// Lists every employee of cols.Empresa for the single year and month in cols, sorted by
        /// full name, with the Salario formula and an optional employee-state filter.
        /// Moneda_Salario is not selected, so Record_Col always reads the base-currency amounts. No
        /// Periodo column is produced either.
        /// </summary>
        public Boolean ListarEmpleadoMensual()
        {
            try
            {
                List<TRegLibroSalario> lista = new List<TRegLibroSalario>();
                TJoin vJoin = new TJoin(TTipoJoin.Left, "Pl_Empleados", "E");
                vJoin.Where(new TField("E", "Empresa"), OperadoresFiltros.Igual, new TField("A", "Empresa"));
                vJoin.Where(new TField("E", "Empleado"), OperadoresFiltros.Igual, new TField("A", "Empleado"));

                // Uses the same Ingresos + (Extraordinario + Subsidios) − Deducciones formula as
                // ListarEmpleado, in base currency only.
                TExpOperation oSumIngr = new TExpOperation(new TField("A", "Ingresos"), OperacionExp.Suma, new TExpOperation(new TField("A", "Extraordinario"), OperacionExp.Suma, new TField("A", "Subsidios")));
                TExpOperation oSalario = new TExpOperation(oSumIngr, OperacionExp.Resta, new TField("A", "Deducciones"), "Salario");

                TQuery vSql = new TQuery(this._Transaccion.Conexion);
                vSql.Selected(new TField("A", "Empleado"));
                vSql.Selected(new TConcat(new TConcat(new TTrim(new TField("E", "Apellido1")), new TTrim(new TField("E", "Apellido2")), " "), new TTrim(new TField("E", "Nombre")), "NomCompleto", " "));
                vSql.Selected(new TField("A", "Empresa"));
                vSql.Selected(new TField("A", "Ano"));
                vSql.Selected(new TField("A", "Mes"));
                vSql.Selected(new TField("A", "Ingresos"));
                vSql.Selected(new TField("A", "Deducciones"));
                vSql.Selected(new TField("A", "Renta"));
                vSql.Selected(new TField("A", "DiasLaborados"));
                vSql.Selected(new TField("A", "CreditoFiscal"));
                vSql.Selected(new TField("A", "DeduccionExcluyente"));
                vSql.Selected(new TField("A", "Area"));
                vSql.Selected(new TField("A", "Depto"));
                vSql.Selected(new TField("A", "Seccion"));
                vSql.Selected(new TField("A", "Oficina"));
                vSql.Selected(new TField("A", "DiasIns"));
                vSql.Selected(new TField("A", "Subsidios"));
                vSql.Selected(new TField("A", "Extraordinario"));
                vSql.Selected(new TField("A", "MontoSeguroObligatorio"));
                vSql.Selected(new TField("A", "Usuario_Modifica"));
                vSql.Selected(new TField("A", "Usuario_Fecha_Actualiza"));
                vSql.Selected(oSalario);
                vSql.From(new TFrom("Pl_LibroSalarios", "A", true));
                vSql.From(vJoin);
                // cols.Empleado is ignored here. Empresa, Anno and Mes must be set, and each
                // employee with a row for that month yields one entry.
                vSql.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(this.cols.Empresa));
                vSql.Where(new TField("A", "Ano"), OperadoresFiltros.Igual, new TValue(this.cols.Anno));
                vSql.Where(new TField("A", "Mes"), OperadoresFiltros.Igual, new TValue(this.cols.Mes));
                if (this.cols.EstadoEmp.Trim().Length > 0)
                {
                    vSql.Where(new TField("E", "Estado"), OperadoresFiltros.Igual, new TValue(this.cols.EstadoEmp));
                }
                // Sorts on the computed alias NomCompleto, which is why no table alias is given.
                vSql.OrdenBy("", "NomCompleto", TipoOrden.Ascendente);
                if (vSql.Open())
                {
                    if (vSql.RowCount > 0)
                    {
                        this._Eof = false;
                        this.Clear();
                        this._Data.Tables.Add(vSql.Data);
                        this.Record_Load_List();
                        return true;
                    }
                    else
                    {
                        this.MsgError = "No hay datos por mostrar";
                        return false;
                    }
                }
                else
                {
                    WELVAVEX.Mensajes.Metodos.Save_Msg(this, vSql.MSG_Error, "Listar");
                    this.MsgError = vSql.MSG_Error;
                    return false;
                }
            }
            catch (Exception e)
            {
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, e.Message, "Listar");
                this.MsgError = e.Message;
                return false;
            }
        }

        /// <summary>
        /// Returns the row for cols.Empleado in the year and month of cols, together with the full
        /// name, the base-currency Salario and the Periodo label. Moneda_Salario is not selected,
        /// so Record_Col reads the base amounts.
        /// </summary>
        public Boolean ListarPeriodos()
        {
            try
            {
                List<TRegLibroSalario> lista = new List<TRegLibroSalario>();
                TJoin vJoin = new TJoin(TTipoJoin.Left, "Pl_Empleados", "E");
                vJoin.Where(new TField("E", "Empresa"), OperadoresFiltros.Igual, new TField("A", "Empresa"));
                vJoin.Where(new TField("E", "Empleado"), OperadoresFiltros.Igual, new TField("A", "Empleado"));

                TExpOperation oSumIngr = new TExpOperation(new TField("A", "Ingresos"), OperacionExp.Suma, new TExpOperation(new TField("A", "Extraordinario"), OperacionExp.Suma, new TField("A", "Subsidios")));
                TExpOperation oSalario = new TExpOperation(oSumIngr, OperacionExp.Resta, new TField("A", "Deducciones"), "Salario");

                // Builds the same month-name CASE as ListarEmpleado, so ColsList entries from this
                // list also carry Periodo.
                TCase cPeriodo = new TCase(new TField("A", "Mes"), "Periodo");
                cPeriodo.AddWhen(new TValue(1), new TConcat(new TValue("Enero"), new TCast(new TField("A", "Ano"), TypeField.Varchar), " - "));
                cPeriodo.AddWhen(new TValue(2), new TConcat(new TValue("Febrero"), new TCast(new TField("A", "Ano"), TypeField.Varchar), " - "));
                cPeriodo.AddWhen(new TValue(3), new TConcat(new TValue("Marzo"), new TCast(new TField("A", "Ano"), TypeField.Varchar), " - "));
                cPeriodo.AddWhen(new TValue(4), new TConcat(new TValue("Abril"), new TCast(new TField("A", "Ano"), TypeField.Varchar), " - "));
                cPeriodo.AddWhen(new TValue(5), new TConcat(new TValue("Mayo"), new TCast(new TField("A", "Ano"), TypeField.Varchar), " - "));
                cPeriodo.AddWhen(new TValue(6), new TConcat(new TValue("Junio"), new TCast(new TField("A", "Ano"), TypeField.Varchar), " - "));
                cPeriodo.AddWhen(new TValue(7), new TConcat(new TValue("Julio"), new TCast(new TField("A", "Ano"), TypeField.Varchar), " - "));
                cPeriodo.AddWhen(new TValue(8), new TConcat(new TValue("Agosto"), new TCast(new TField("A", "Ano"), TypeField.Varchar), " - "));
                cPeriodo.AddWhen(new TValue(9), new TConcat(new TValue("Septiembre"), new TCast(new TField("A", "Ano"), TypeField.Varchar), " - "));
                cPeriodo.AddWhen(new TValue(10), new TConcat(new TValue("Octubre"), new TCast(new TField("A", "Ano"), TypeField.Varchar), " - "));
                cPeriodo.AddWhen(new TValue(11), new TConcat(new TValue("Noviembre"), new TCast(new TField("A", "Ano"), TypeField.Varchar), " - "));
                cPeriodo.AddWhen(new TValue(12), new TConcat(new TValue("Diciembre"), new TCast(new TField("A", "Ano"), TypeField.Varchar), " - "));

                TQuery vSql = new TQuery(this._Transaccion.Conexion);
                vSql.Selected(new TField("A", "Empresa"));
                vSql.Selected(new TField("A", "Empleado"));
                vSql.Selected(new TField("A", "Ano"));
                vSql.Selected(new TField("A", "Mes"));
                vSql.Selected(new TField("A", "Ingresos"));
                vSql.Selected(new TField("A", "Deducciones"));
                vSql.Selected(new TField("A", "Renta"));
                vSql.Selected(new TField("A", "DiasLaborados"));
                vSql.Selected(new TField("A", "CreditoFiscal"));
                vSql.Selected(new TField("A", "DeduccionExcluyente"));
                vSql.Selected(new TField("A", "Area"));
                vSql.Selected(new TField("A", "Depto"));
                vSql.Selected(new TField("A", "Seccion"));
                vSql.Selected(new TField("A", "Oficina"));
                vSql.Selected(new TField("A", "DiasIns"));
                vSql.Selected(new TField("A", "Subsidios"));
                vSql.Selected(new TField("A", "Extraordinario"));
                vSql.Selected(new TField("A", "MontoSeguroObligatorio"));
                vSql.Selected(new TField("A", "Usuario_Modifica"));
                vSql.Selected(new TField("A", "Usuario_Fecha_Actualiza"));
                vSql.Selected(new TConcat(new TConcat(new TTrim(new TField("E", "Apellido1")), new TTrim(new TField("E", "Apellido2")), " "), new TTrim(new TField("E", "Nombre")), "NomCompleto", " "));
                vSql.Selected(oSalario);
                vSql.Selected(cPeriodo);
                vSql.From(new TFrom("Pl_LibroSalarios", "A", true));
                vSql.From(vJoin);
                // Empresa, Empleado, Anno and Mes from cols all become filters, plus EstadoEmp
                // when it is not blank.
                vSql.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(this.cols.Empresa));
                vSql.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TValue(this.cols.Empleado));
                if (this.cols.EstadoEmp.Trim().Length > 0)
                {
                    vSql.Where(new TField("E", "Estado"), OperadoresFiltros.Igual, new TValue(this.cols.EstadoEmp));
                }
                vSql.Where(new TField("A", "Empleado"), OperadoresFiltros.Diferente);
                vSql.Where(new TField("A", "Ano"), OperadoresFiltros.Igual, new TValue(this.cols.Anno));
                vSql.Where(new TField("A", "Mes"), OperadoresFiltros.Igual, new TValue(this.cols.Mes));
                vSql.OrdenBy("", "NomCompleto", TipoOrden.Ascendente);
                if (vSql.Open())
                {
                    if (vSql.RowCount > 0)
                    {
                        this._Eof = false;
                        this.Clear();
                        this._Data.Tables.Add(vSql.Data);
                        this.Record_Load_List();
                        return true;
                    }
                    else
                    {
                        this.MsgError = "No hay datos por mostrar";
                        return false;
                    }
                }
                else
                {
                    WELVAVEX.Mensajes.Metodos.Save_Msg(this, vSql.MSG_Error, "Listar");
                    this.MsgError = vSql.MSG_Error;
                    return false;
                }
            }
            catch (Exception e)
            {
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, e.Message, "Listar");
                this.MsgError = e.Message;
                return false;
            }
        }

        /// <summary>
        /// Turns every row of _Data.Tables[0] into a record and appends it to ColsList. Existing
        /// entries are kept, which is why repeated list calls accumulate.
        /// </summary>
        private void Record_Load_List()
        {
            foreach (DataRow row in this._Data.Tables[0].Rows)
            {
                TRegLibroSalario col = new TRegLibroSalario();
                // Record_Col builds a new object for each row, so list entries are distinct. It
                // also leaves this.cols pointing at the entry just added, so after the loop,
                // editing cols changes the last element of ColsList.
                col = this.Record_Col(row);
                this.ColsList.Add(col);
            }
        }

        /// <summary>
        /// Replaces cols with a record built from the first row of _Data.Tables[0]. Callers run it
        /// only after confirming that RowCount is above 0, since Rows[0] on an empty table throws.
        /// </summary>
        private void Record_Load()
        {
            this.cols = new TRegLibroSalario();
            this.cols = this.Record_Col(this._Data.Tables[0].Rows[0]);
        }

        /// <summary>
        /// Maps one result row onto a new TRegLibroSalario, assigns it to this.cols and returns it.
        /// Columns that only some queries produce, namely Moneda_Salario, Salario and Periodo, are
        /// checked with Columns.Contains. Every other column is read unconditionally and must be in
        /// the query.
        /// </summary>
        private TRegLibroSalario Record_Col(DataRow pItem)
        {
            this.cols = new TRegLibroSalario();
            this.cols.Empresa = pItem.Field<int>("Empresa");
            this.cols.Empleado = pItem.Field<int>("Empleado");
            this.cols.Anno = pItem.Field<int>("Ano");
            this.cols.Mes = pItem.Field<int>("Mes");

            // When the query did not select Moneda_Salario, it defaults to 0, and every amount
            // below comes from the base columns.
            this.cols.Moneda_Salario = pItem.Table.Columns.Contains("Moneda_Salario") ? pItem.Field<int>("Moneda_Salario") : 0;

            // A non-zero Moneda_Salario reads the _Moneda_Extranjera columns through
            // Convert.ToDecimal instead of Field<decimal>. That path only occurs in
            // ListarEmpleado, the one query that selects both the flag and those columns.
            this.cols.Ingresos = this.cols.Moneda_Salario == 0 ? pItem.Field<decimal>("Ingresos") : Convert.ToDecimal(pItem["Ingresos_Moneda_Extranjera"]);
            this.cols.Deducciones = this.cols.Moneda_Salario == 0 ? pItem.Field<decimal>("Deducciones") : Convert.ToDecimal(pItem["Deducciones_Moneda_Extranjera"]);
            this.cols.Renta = this.cols.Moneda_Salario == 0 ? pItem.Field<decimal>("Renta") : Convert.ToDecimal(pItem["Renta_Moneda_Extranjera"]);

            // These are read with Field of a value type, which throws on DBNull. A null in any of
            // them ends the load in the caller's catch block.
            this.cols.DiasLaborados = pItem.Field<decimal>("DiasLaborados");
            this.cols.CreditosFiscales = pItem.Field<decimal>("CreditoFiscal");
            this.cols.DeduccionesExcluyentes = pItem.Field<decimal>("DeduccionExcluyente");
            this.cols.Area = pItem.Field<int>("Area");
            this.cols.Depto = pItem.Field<int>("Depto");
            this.cols.Seccion = pItem.Field<int>("Seccion");
            this.cols.Oficina = pItem.Field<int>("Oficina");
            this.cols.DiasIns = pItem.Field<decimal>("DiasIns");

            this.cols.Subsidios = this.cols.Moneda_Salario == 0 ? pItem.Field<decimal>("Subsidios") : Convert.ToDecimal(pItem["Subsidios_Moneda_Extranjera"]);
            this.cols.Extraordinario = this.cols.Moneda_Salario == 0 ? pItem.Field<decimal>("Extraordinario") : Convert.ToDecimal(pItem["Extraordinario_Moneda_Extranjera"]);

            this.cols.MontoSeguroObligatorio = pItem.Field<decimal>("MontoSeguroObligatorio");
            // Field<string> returns null for DBNull, so a missing user name or NomCompleto does
            // not throw.
            this.cols.Usuario_Modifica = pItem.Field<string>("Usuario_Modifica");
            this.cols.Usuario_Fecha_Actualiza = pItem.Field<DateTime>("Usuario_Fecha_Actualiza");
            this.cols.NomCompleto = pItem.Field<string>("NomCompleto");

            // Salario is 0 when the query computed none, as in ListKey and Listar. Otherwise it
            // follows the same currency choice as the amounts above. Example: with Moneda_Salario
            // 0 in ListarEmpleado, the value is the computed Salario, such as 1100.
            this.cols.Salario = pItem.Table.Columns.Contains("Salario") ? (this.cols.Moneda_Salario == 0 ? pItem.Field<decimal>("Salario") : Convert.ToDecimal(pItem["Salario_Moneda_Extranjera"])) : 0M;

            // Periodo is set only when the query built it, so records from other lists keep
            // whatever default TRegLibroSalario gives that field.
            if(pItem.Table.Columns.Contains("Periodo"))
            {
                this.cols.Periodo = pItem.Field<string>("Periodo");
            }
            return this.cols;
        }

        /// <summary>
        /// Runs a stored procedure through TStoreProcedure with ResultData set, and returns the
        /// integer in the first column of the first result row. On failure or on any exception it
        /// returns -1, and MsgError holds the reason.
        /// </summary>
        public int Next_Identity()
        {
            try
            {
                Int32 oidsalida = -1;
                TStoreProcedure up = new TStoreProcedure(this._Transaccion.Conexion);
                up.ResultData = true;
                if (up.Execute())
                {
                    // The result table is named Consecutivo and appended to _Data. An existing
                    // Tables[0] stays first, so Record_Load still reads the earlier result.
                    up.Data.TableName = "Consecutivo";
                    this._Data.Tables.Add(up.Data);
                    // An empty result makes Rows[0] throw, so the catch block returns -1.
                    oidsalida = up.Data.Rows[0].Field<Int32>(0);
                }
                else
                {
                    // This failure path sets MsgError without calling Save_Msg, unlike the
                    // exception path below.
                    this.MsgError = up.MSG_Error;
                    oidsalida = -1;
                }
                return oidsalida;
            }
            catch (Exception e)
            {
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, e.Message, "Next_Identity");
                this.MsgError = e.Message;
                return -1;
            }
        }
    }
}
