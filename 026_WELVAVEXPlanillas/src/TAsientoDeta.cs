/*
 * Reads and writes the detail lines of a payroll accounting entry kept in table Pl_AsientoDeta,
 * using the query builders of the data-access layer on _Transaccion.Conexion. A line is identified
 * by six columns: Empresa, TipoPlanilla, NumNomina, Linea, Mes and Ano. Modificar, Eliminar and
 * ListKey match all six from Cols, and Guardar inserts Cols as a new row. The listing methods fill
 * ColsList instead, either through optional filters or through the key without Linea, and some of
 * them join the account and cost-center catalogs or split amounts into credits and debits. Every
 * result passes through Record_Col, so each SELECT here supplies the same set of column names, and
 * failures return false (or -1) with the message kept in MsgError.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;
using WELVAVEX.AccesoDatos;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Mensajes;
namespace WELVAVEX.Planillas
{
    public class TAsientoDeta : TManagerTable
    {

        /// <summary>
        /// Cols is the current record. Its key fields select the rows for Modificar, Eliminar,
        /// ListKey and every listing method except Listar, and its other fields supply the values
        /// written by Modificar and Guardar. ListKey replaces it with the row read, and Record_Col
        /// reassigns it for every row it converts.
        /// </summary>
        public TRegAsientoDeta Cols { get; set; }
        /// <summary>
        /// Results of Listar, ListarCat, ListarCtasFaltantes and ListarCredDeb are appended here by
        /// Record_Load_List, which does not empty the list itself before appending.
        /// </summary>
        public List<TRegAsientoDeta> ColsList { get; set; }

        /// <summary>
        /// Starts with an empty record, an empty list and an empty error message; the connection
        /// goes to the base class, and every command below is built on _Transaccion.Conexion.
        /// </summary>
        public TAsientoDeta(Acceso_Generico pConexion) : base(pConexion)
        {
            Cols = new TRegAsientoDeta();
            ColsList = new List<TRegAsientoDeta>();
            MsgError = "";
        }
        /// <summary>
        /// Updates the descriptive, amount and cost-center columns of one existing line, found by
        /// all six key columns in Cols. The key columns are never changed here, so moving a line to
        /// another key takes Eliminar followed by Guardar. Returns true when Up.Execute succeeds;
        /// on failure or exception the message is logged under "Modificar" and copied to MsgError.
        /// </summary>
        public bool Modificar()
        {
            try
            {
                bool Correcto = true;
                TUpdate Up = new TUpdate(_Transaccion.Conexion);
                Up.Table = "Pl_AsientoDeta";
                Up.SetValue("CtaContable", new TValue(Cols.CtaContable));
                Up.SetValue("Descripcion", new TValue(Cols.Descripcion));
                Up.SetValue("Documento", new TValue(Cols.Documento));
                Up.SetValue("Credito", new TValue(Cols.Credito));
                Up.SetValue("Monto", new TValue(Cols.Monto));
                Up.SetValue("Centro_Costo", new TValue(Cols.Centro_Costo));
                Up.SetValue("Centro_Costo2", new TValue(Cols.Centro_Costo2));
                Up.SetValue("Centro_Costo3", new TValue(Cols.Centro_Costo3));
                Up.SetValue("Centro_Costo4", new TValue(Cols.Centro_Costo4));
                Up.SetValue("Centro_Costo5", new TValue(Cols.Centro_Costo5));
                // The six conditions are all required, so a key part left at its default value in
                // Cols targets a different row or none at all.
                Up.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                Up.Where(new TField("TipoPlanilla"), OperadoresFiltros.Igual, new TValue(Cols.TipoPlanilla));
                Up.Where(new TField("NumNomina"), OperadoresFiltros.Igual, new TValue(Cols.NumNomina));
                Up.Where(new TField("Linea"), OperadoresFiltros.Igual, new TValue(Cols.Linea));
                Up.Where(new TField("Mes"), OperadoresFiltros.Igual, new TValue(Cols.Mes));
                Up.Where(new TField("Ano"), OperadoresFiltros.Igual, new TValue(Cols.Ano));
                if (!Up.Execute())
                {
                    Metodos.Save_Msg(this, Up.MSG_Error, "Modificar");
                    MsgError = Up.MSG_Error;
                    Correcto = false;
                }

                return Correcto;

            }
            catch (Exception ex)
            {

                Metodos.Save_Msg(this, ex.Message, "Modificar");
                MsgError = ex.Message;
                return false;

            }
        }
        /// <summary>
        /// Deletes the line whose six key columns equal those in Cols, with the same logging and
        /// MsgError handling as Modificar.
        /// </summary>
        public bool Eliminar()
        {
            try
            {
                bool Correcto = true;
                TDelete Dele = new TDelete(_Transaccion.Conexion);
                Dele.Table = "Pl_AsientoDeta";
                Dele.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                Dele.Where(new TField("TipoPlanilla"), OperadoresFiltros.Igual, new TValue(Cols.TipoPlanilla));
                Dele.Where(new TField("NumNomina"), OperadoresFiltros.Igual, new TValue(Cols.NumNomina));
                Dele.Where(new TField("Linea"), OperadoresFiltros.Igual, new TValue(Cols.Linea));
                Dele.Where(new TField("Mes"), OperadoresFiltros.Igual, new TValue(Cols.Mes));
                Dele.Where(new TField("Ano"), OperadoresFiltros.Igual, new TValue(Cols.Ano));
                if (!Dele.Execute())
                {
                    Metodos.Save_Msg(this, Dele.MSG_Error, "Eliminar");
                    MsgError = Dele.MSG_Error;
                    Correcto = false;
                }
                return Correcto;

            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Eliminar");
                MsgError = ex.Message;
                return false;
            }

        }
        /// <summary>
        /// Reads the single line identified by the six key columns in Cols and, when found,
        /// replaces Cols with it through Record_Load. Zero rows log a not-found message and return
        /// false; a failed Open or an exception also returns false with the message in MsgError.
        /// </summary>
        public bool ListKey()
        {
            try
            {
                TRegAsientoDeta row = new TRegAsientoDeta();
                TQuery Query = new TQuery(_Transaccion.Conexion);
                Query.Selected(new TField("A", "Empresa"));
                Query.Selected(new TField("A", "TipoPlanilla"));
                Query.Selected(new TField("A", "NumNomina"));
                Query.Selected(new TField("A", "Linea"));
                Query.Selected(new TField("A", "CtaContable"));
                Query.Selected(new TField("A", "Descripcion"));
                Query.Selected(new TField("A", "Documento"));
                Query.Selected(new TField("A", "Credito"));
                Query.Selected(new TField("A", "Monto"));
                Query.Selected(new TField("A", "Centro_Costo"));
                Query.Selected(new TField("A", "Mes"));
                Query.Selected(new TField("A", "Ano"));
                // CuentaSAP through CuentaNomb are constant placeholder columns holding empty
                // strings or zero. Record_Col reads these names from every result table, and
                // reading a column that does not exist throws, so each query in this class selects
                // them even when it has nothing to put in them.
                Query.Selected(new TValue("", "CuentaSAP"));
                Query.Selected(new TValue(0.00m, "Creditos"));
                Query.Selected(new TValue(0.00m, "Debitos"));
                Query.Selected(new TValue("", "CentroCosto"));
                Query.Selected(new TValue("", "CentroCostoNomb"));
                Query.Selected(new TValue("", "Cuenta"));
                Query.Selected(new TValue("", "CuentaNomb"));
                Query.Selected(new TField("A", "Centro_Costo2"));
                Query.Selected(new TField("A", "Centro_Costo3"));
                Query.Selected(new TField("A", "Centro_Costo4"));
                Query.Selected(new TField("A", "Centro_Costo5"));
                Query.From(new TFrom("Pl_AsientoDeta", "A", true));
                Query.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                Query.Where(new TField("A", "TipoPlanilla"), OperadoresFiltros.Igual, new TValue(Cols.TipoPlanilla));
                Query.Where(new TField("A", "NumNomina"), OperadoresFiltros.Igual, new TValue(Cols.NumNomina));
                Query.Where(new TField("A", "Linea"), OperadoresFiltros.Igual, new TValue(Cols.Linea));
                Query.Where(new TField("A", "Mes"), OperadoresFiltros.Igual, new TValue(Cols.Mes));
                Query.Where(new TField("A", "Ano"), OperadoresFiltros.Igual, new TValue(Cols.Ano));

                if (Query.Open())
                {
                    if (Query.RowCount > 0)
                    {
                        // Record_Load reads _Data.Tables[0], so the fresh result has to be in that
                        // position; Clear() is called before the new table is added.
                        _Eof = false;
                        Clear();
                        _Data.Tables.Add(Query.Data);
                        Record_Load();
                        return true;
                    }
                    else
                    {
                        Metodos.Save_Msg(this, "No se encontró el registro", "ListKey");
                        MsgError = Query.MSG_Error;
                        return false;
                    }

                }
                else
                {
                    Metodos.Save_Msg(this, Query.MSG_Error, "ListKey");
                    MsgError = Query.MSG_Error;
                    return false;
                }

            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "ListKey");
                MsgError = ex.Message;
                return false;
            }
        }
        /// <summary>
        /// Inserts Cols as a new line with its sixteen stored columns, key columns included.
        /// Creditos, Debitos, CuentaSAP, CentroCosto, CentroCostoNomb, Cuenta and CuentaNomb are
        /// not written; the queries produce them as constants or computed values.
        /// </summary>
        public bool Guardar()
        {
            try
            {
                bool correcto = true;
                TInsert Ins = new TInsert(_Transaccion.Conexion);
                Ins.Table = "Pl_AsientoDeta";
                Ins.Into("Empresa", new TValue(Cols.Empresa));
                Ins.Into("TipoPlanilla", new TValue(Cols.TipoPlanilla));
                Ins.Into("NumNomina", new TValue(Cols.NumNomina));
                Ins.Into("Linea", new TValue(Cols.Linea));
                Ins.Into("CtaContable", new TValue(Cols.CtaContable));
                Ins.Into("Descripcion", new TValue(Cols.Descripcion));
                Ins.Into("Documento", new TValue(Cols.Documento));
                Ins.Into("Credito", new TValue(Cols.Credito));
                Ins.Into("Monto", new TValue(Cols.Monto));
                Ins.Into("Centro_Costo", new TValue(Cols.Centro_Costo));
                Ins.Into("Mes", new TValue(Cols.Mes));
                Ins.Into("Ano", new TValue(Cols.Ano));
                Ins.Into("Centro_Costo2", new TValue(Cols.Centro_Costo2));
                Ins.Into("Centro_Costo3", new TValue(Cols.Centro_Costo3));
                Ins.Into("Centro_Costo4", new TValue(Cols.Centro_Costo4));
                Ins.Into("Centro_Costo5", new TValue(Cols.Centro_Costo5));
                if (!Ins.Execute())
                {
                    Metodos.Save_Msg(this, Ins.MSG_Error, "Guardar");
                    MsgError = Ins.MSG_Error;
                    correcto = false;
                }
                return correcto;
            }
            catch (Exception ex)
            {

                Metodos.Save_Msg(this, ex.Message, "Guardar");
                MsgError = ex.Message;
                return false;
            }
        }
        /// <summary>
        /// Lists the lines matching pParam. Each numeric filter is applied only when it is greater
        /// than zero, and Descripcion only when it is non-null and non-empty, so zero or empty
        /// means no restriction on that column. For example, Empresa = 1 and Mes = 3 with every
        /// other field zero returns all lines of company 1 in month 3, for any year, payroll type
        /// or number. With every field zero or empty, no condition is added and the whole table is
        /// returned.
        /// </summary>
        public bool Listar(ParamFilter pParam)
        {
            try
            {
                List<TRegAsientoDeta> lstData = new List<TRegAsientoDeta>();
                TQuery Query = new TQuery(_Transaccion.Conexion);
                Query.Selected(new TField("A", "Empresa"));
                Query.Selected(new TField("A", "TipoPlanilla"));
                Query.Selected(new TField("A", "NumNomina"));
                Query.Selected(new TField("A", "Linea"));
                Query.Selected(new TField("A", "CtaContable"));
                Query.Selected(new TField("A", "Descripcion"));
                Query.Selected(new TField("A", "Documento"));
                Query.Selected(new TField("A", "Credito"));
                Query.Selected(new TField("A", "Monto"));
                Query.Selected(new TField("A", "Centro_Costo"));
                Query.Selected(new TField("A", "Mes"));
                Query.Selected(new TField("A", "Ano"));
                Query.Selected(new TValue("", "CuentaSAP"));
                Query.Selected(new TValue(0.00m, "Creditos"));
                Query.Selected(new TValue(0.00m, "Debitos"));
                Query.Selected(new TValue("", "CentroCosto"));
                Query.Selected(new TValue("", "CentroCostoNomb"));
                Query.Selected(new TValue("", "Cuenta"));
                Query.Selected(new TValue("", "CuentaNomb"));
                Query.Selected(new TField("A", "Centro_Costo2"));
                Query.Selected(new TField("A", "Centro_Costo3"));
                Query.Selected(new TField("A", "Centro_Costo4"));
                Query.Selected(new TField("A", "Centro_Costo5"));
                Query.From(new TFrom("Pl_AsientoDeta", "A", true));
                if (pParam.Empresa > 0)
                {
                    Query.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(pParam.Empresa));
                }
                if (pParam.TipoPlanilla > 0)
                {
                    Query.Where(new TField("A", "TipoPlanilla"), OperadoresFiltros.Igual, new TValue(pParam.TipoPlanilla));
                }
                if (pParam.NumNomina > 0)
                {
                    Query.Where(new TField("A", "NumNomina"), OperadoresFiltros.Igual, new TValue(pParam.NumNomina));
                }
                if (pParam.CtaContable > 0)
                {
                    Query.Where(new TField("A", "CtaContable"), OperadoresFiltros.Igual, new TValue(pParam.CtaContable));
                }
               
                // Descripcion is compared for equality, not as a partial match.
                if (pParam.Descripcion != null && pParam.Descripcion != "")
                {
                    Query.Where(new TField("A", "Descripcion"), OperadoresFiltros.Igual, new TValue(pParam.Descripcion));
                }
                if (pParam.Centro_Costo > 0)
                {
                    Query.Where(new TField("A", "Centro_Costo"), OperadoresFiltros.Igual, new TValue(pParam.Centro_Costo));
                }
                if (pParam.Mes > 0)
                {
                    Query.Where(new TField("A", "Mes"), OperadoresFiltros.Igual, new TValue(pParam.Mes));
                }
                // The parameter is named Anno but filters the stored column Ano.
                if (pParam.Anno > 0)
                {
                    Query.Where(new TField("A", "Ano"), OperadoresFiltros.Igual, new TValue(pParam.Anno));
                }
                
                

                if (Query.Open())
                {
                    if (Query.RowCount > 0)
                    {
                        _Eof = false;
                        Clear();
                        _Data.Tables.Add(Query.Data);
                        Record_Load_List();
                        return true;
                    }
                    else
                    {
                        // An empty result is not logged, unlike a failed Open; the caller sees
                        // false with this text in MsgError.
                        MsgError = "No hay datos por mostrar";
                        return false;
                    }

                }
                else
                {
                    Metodos.Save_Msg(this, Query.MSG_Error, "Listar");
                    MsgError = Query.MSG_Error;
                    return false;
                }


            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Listar");
                MsgError = ex.Message;
                return false;
            }
        }
        /// <summary>
        /// Lists every line of one payroll, matched on Empresa, TipoPlanilla, NumNomina, Mes and
        /// Ano from Cols, with CuentaSAP taken from the Catalogo row of the same company whose id
        /// equals the line's CtaContable. Because the join is LEFT, a line without a catalog match
        /// is still returned, and its CuentaSAP comes back as DBNull, which Field&lt;string&gt;
        /// reads as null.
        /// </summary>
        public bool ListarCat()
        {
            try
            {
                List<TRegAsientoDeta> lstData = new List<TRegAsientoDeta>();

                TJoin CatalogoJoin = new TJoin(TTipoJoin.Left, "Catalogo", "C");
                CatalogoJoin.Where(new TField("C", "Empresa"), OperadoresFiltros.Igual, new TField("A", "Empresa"));
                CatalogoJoin.Where(new TField("C", "id"), OperadoresFiltros.Igual, new TField("A", "CtaContable")); 

                TQuery Query = new TQuery(_Transaccion.Conexion);
                Query.Selected(new TField("A", "Empresa"));
                Query.Selected(new TField("A", "TipoPlanilla"));
                Query.Selected(new TField("A", "NumNomina"));
                Query.Selected(new TField("A", "Linea"));
                Query.Selected(new TField("A", "CtaContable"));
                Query.Selected(new TField("A", "Descripcion"));
                Query.Selected(new TField("A", "Documento"));
                Query.Selected(new TField("A", "Credito"));
                Query.Selected(new TField("A", "Monto"));
                Query.Selected(new TField("A", "Centro_Costo"));
                Query.Selected(new TField("A", "Mes"));
                Query.Selected(new TField("A", "Ano"));
                Query.Selected(new TField("C", "CuentaSAP", "CuentaSAP"));
                Query.Selected(new TValue(0.00m, "Creditos"));
                Query.Selected(new TValue(0.00m, "Debitos"));
                Query.Selected(new TValue("", "CentroCosto"));
                Query.Selected(new TValue("", "CentroCostoNomb"));
                Query.Selected(new TValue("", "Cuenta"));
                Query.Selected(new TValue("", "CuentaNomb"));
                Query.Selected(new TField("A", "Centro_Costo2"));
                Query.Selected(new TField("A", "Centro_Costo3"));
                Query.Selected(new TField("A", "Centro_Costo4"));
                Query.Selected(new TField("A", "Centro_Costo5"));
                Query.From(new TFrom("Pl_AsientoDeta", "A", true));
                Query.From(CatalogoJoin);
                Query.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                Query.Where(new TField("A", "TipoPlanilla"), OperadoresFiltros.Igual, new TValue(Cols.TipoPlanilla));
                Query.Where(new TField("A", "NumNomina"), OperadoresFiltros.Igual, new TValue(Cols.NumNomina));
                // Linea is compared with null through Diferente rather than with Cols.Linea, so
                // Cols.Linea does not narrow the result; the exact SQL for this condition is
                // produced by the query builder.
                Query.Where(new TField("A", "Linea"), OperadoresFiltros.Diferente, null);
                Query.Where(new TField("A", "Mes"), OperadoresFiltros.Igual, new TValue(Cols.Mes));
                Query.Where(new TField("A", "Ano"), OperadoresFiltros.Igual, new TValue(Cols.Ano));



                if (Query.Open())
                {
                    if (Query.RowCount > 0)
                    {
                        _Eof = false;
                        Clear();
                        _Data.Tables.Add(Query.Data);
                        Record_Load_List();
                        return true;
                    }
                    else
                    {
                        MsgError = "No hay datos por mostrar";
                        return false;
                    }

                }
                else
                {
                    // Failures here are logged with the label "Listar", so their log entries look
                    // the same as those of Listar itself.
                    Metodos.Save_Msg(this, Query.MSG_Error, "Listar");
                    MsgError = Query.MSG_Error;
                    return false;
                }


            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Listar");
                MsgError = ex.Message;
                return false;
            }
        }
        /// <summary>
        /// Lists the lines of one payroll, selected as in ListarCat, for which no Catalogo row of
        /// the same Empresa has an id equal to the line's CtaContable. The placeholder columns stay
        /// empty because there is no catalog row to take them from.
        /// </summary>
        public bool ListarCtasFaltantes()
        {
            try
            {
                List<TRegAsientoDeta> lstData = new List<TRegAsientoDeta>();

                TExists ConNot = new TExists(_Transaccion.Conexion);
                
                TQuery Query = new TQuery(_Transaccion.Conexion);
                Query.Selected(new TField("A", "Empresa"));
                Query.Selected(new TField("A", "TipoPlanilla"));
                Query.Selected(new TField("A", "NumNomina"));
                Query.Selected(new TField("A", "Linea"));
                Query.Selected(new TField("A", "CtaContable"));
                Query.Selected(new TField("A", "Descripcion"));
                Query.Selected(new TField("A", "Documento"));
                Query.Selected(new TField("A", "Credito"));
                Query.Selected(new TField("A", "Monto"));
                Query.Selected(new TField("A", "Centro_Costo"));
                Query.Selected(new TField("A", "Mes"));
                Query.Selected(new TField("A", "Ano"));
                Query.Selected(new TValue("", "CuentaSAP"));
                Query.Selected(new TValue(0.00m, "Creditos"));
                Query.Selected(new TValue(0.00m, "Debitos"));
                Query.Selected(new TValue("", "CentroCosto"));
                Query.Selected(new TValue("", "CentroCostoNomb"));
                Query.Selected(new TValue("", "Cuenta"));
                Query.Selected(new TValue("", "CuentaNomb"));
                Query.Selected(new TField("A", "Centro_Costo2"));
                Query.Selected(new TField("A", "Centro_Costo3"));
                Query.Selected(new TField("A", "Centro_Costo4"));
                Query.Selected(new TField("A", "Centro_Costo5"));
                Query.From(new TFrom("Pl_AsientoDeta", "A", true));
                Query.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                Query.Where(new TField("A", "TipoPlanilla"), OperadoresFiltros.Igual, new TValue(Cols.TipoPlanilla));
                Query.Where(new TField("A", "NumNomina"), OperadoresFiltros.Igual, new TValue(Cols.NumNomina));
                Query.Where(new TField("A", "Linea"), OperadoresFiltros.Diferente, null);
                Query.Where(new TField("A", "Mes"), OperadoresFiltros.Igual, new TValue(Cols.Mes));
                Query.Where(new TField("A", "Ano"), OperadoresFiltros.Igual, new TValue(Cols.Ano));

                // NotExits makes this a negated existence test. Its conditions refer to alias A of
                // the outer query, so it is evaluated against each outer row, and it has no effect
                // until AndExits attaches it to Query.
                ConNot.NotExits = true;
                ConNot.From(new TFrom("Catalogo", "C", true));
                ConNot.Where(new TField("C", "Empresa"), OperadoresFiltros.Igual, new TField("A", "Empresa"));
                ConNot.Where(new TField("C", "id"), OperadoresFiltros.Igual, new TField("A", "CtaContable"));

                

                // The subquery is added as one more condition alongside the key filters above, so
                // a line must pass both.
                Query.AndExits(ConNot);

                if (Query.Open())
                {
                    if (Query.RowCount > 0)
                    {
                        _Eof = false;
                        Clear();
                        _Data.Tables.Add(Query.Data);
                        Record_Load_List();
                        return true;
                    }
                    else
                    {
                        MsgError = "No hay datos por mostrar";
                        return false;
                    }

                }
                else
                {
                    Metodos.Save_Msg(this, Query.MSG_Error, "Listar");
                    MsgError = Query.MSG_Error;
                    return false;
                }


            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Listar");
                MsgError = ex.Message;
                return false;
            }
        }
        /// <summary>
        /// Lists the lines of one payroll ordered by Linea, with account code and name from
        /// Catalogo (alias C) and cost-center code and name from Catalogo_Centro_Costo (alias B),
        /// and splits each Monto into Creditos and Debitos. Both joins are LEFT, so lines without a
        /// matching account or cost center still appear, with null names. Only Centro_Costo is
        /// joined; Centro_Costo2 to Centro_Costo5 are returned as stored numbers.
        /// </summary>
        public bool ListarCredDeb()
        {
            try
            {
                List<TRegAsientoDeta> lstData = new List<TRegAsientoDeta>();

                TJoin CatalogoJoin = new TJoin(TTipoJoin.Left, "Catalogo", "C");
                CatalogoJoin.Where(new TField("C", "Empresa"), OperadoresFiltros.Igual, new TField("A", "Empresa"));
                CatalogoJoin.Where(new TField("C", "id"), OperadoresFiltros.Igual, new TField("A", "CtaContable"));


                // The cost center is matched on its ID equal to the line's Centro_Costo within the
                // same Empresa.
                TJoin CCostoJoin = new TJoin(TTipoJoin.Left, "Catalogo_Centro_Costo", "B");
                CCostoJoin.Where(new TField("B", "Empresa"), OperadoresFiltros.Igual, new TField("A", "Empresa"));
                CCostoJoin.Where(new TField("B", "ID"), OperadoresFiltros.Igual, new TField("A", "Centro_Costo")); 

                TQuery Query = new TQuery(_Transaccion.Conexion);
                Query.Selected(new TField("A", "Empresa"));
                Query.Selected(new TField("A", "TipoPlanilla"));
                Query.Selected(new TField("A", "NumNomina"));
                Query.Selected(new TField("A", "Linea"));
                Query.Selected(new TField("A", "CtaContable"));
                Query.Selected(new TField("A", "Descripcion"));
                Query.Selected(new TField("A", "Documento"));
                // A negative amount on a credit line is reported with Credito as false, so it
                // shows as a debit. A negative amount on a debit line is reported with Credito as
                // true, so it shows as a credit.
                // Together with the Creditos and Debitos columns, this presents every line as a
                // positive amount on the side it really affects.
                Query.Selected(new TField("", "CASE WHEN Monto < 0 AND Credito = 1 THEN 'False' WHEN Monto < 0 THEN 'True' ELSE Credito END", "Credito") );
                Query.Selected(new TField("A", "Monto"));
                Query.Selected(new TField("A", "Centro_Costo"));
                Query.Selected(new TField("A", "Mes"));
                Query.Selected(new TField("A", "Ano"));
                Query.Selected(new TValue("", "CuentaSAP"));
                // Creditos receives Monto for a credit line with Monto >= 0, or Abs(Monto) for a
                // debit line with a negative Monto, and 0 otherwise; Debitos mirrors it. Example:
                // Credito = 1 and Monto = -50 give Creditos 0 and Debitos 50; Credito = 0 and
                // Monto = 200 give Creditos 0 and Debitos 200. For Credito 0 or 1, exactly one of
                // the two is non-zero unless Monto is 0. The Monto column itself is still returned
                // unchanged, sign included.
                Query.Selected(new TField("", "CASE WHEN (Credito = 1 AND Monto >= 0) THEN Monto ELSE CASE WHEN (Credito = 0 AND Monto < 0) THEN Abs(Monto) ELSE 0 END END ", "Creditos") );
                Query.Selected(new TField("", "CASE WHEN (Credito = 0 AND Monto >= 0) THEN  Monto ELSE CASE WHEN (Credito = 1 AND Monto < 0) THEN Abs(Monto) ELSE 0 END END ", "Debitos"));

                Query.Selected(new TField("B", "Centro_Costo", "CentroCosto"));
                Query.Selected(new TField("B", "Nombre", "CentroCostoNomb"));
                Query.Selected(new TField("C", "Cuenta", "Cuenta"));
                Query.Selected(new TField("C", "Nombre", "CuentaNomb"));
                Query.Selected(new TField("A", "Centro_Costo2"));
                Query.Selected(new TField("A", "Centro_Costo3"));
                Query.Selected(new TField("A", "Centro_Costo4"));
                Query.Selected(new TField("A", "Centro_Costo5"));
                Query.From(new TFrom("Pl_AsientoDeta", "A", true));
                Query.From(CatalogoJoin);
                Query.From(CCostoJoin);
                Query.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                Query.Where(new TField("A", "TipoPlanilla"), OperadoresFiltros.Igual, new TValue(Cols.TipoPlanilla));
                Query.Where(new TField("A", "NumNomina"), OperadoresFiltros.Igual, new TValue(Cols.NumNomina));
                Query.Where(new TField("A", "Linea"), OperadoresFiltros.Diferente, null);
                Query.Where(new TField("A", "Mes"), OperadoresFiltros.Igual, new TValue(Cols.Mes));
                Query.Where(new TField("A", "Ano"), OperadoresFiltros.Igual, new TValue(Cols.Ano));

                // Only this listing sets an order, so only here does ColsList come back in Linea
                // order.
                Query.OrdenBy(new TField("A", "Linea"), TipoOrden.Ascendente);



                if (Query.Open())
                {
                    if (Query.RowCount > 0)
                    {
                        _Eof = false;
                        Clear();
                        _Data.Tables.Add(Query.Data);
                        Record_Load_List();
                        return true;
                    }
                    else
                    {
                        MsgError = "No hay datos por mostrar";
                        return false;
                    }

                }
                else
                {
                    Metodos.Save_Msg(this, Query.MSG_Error, "Listar");
                    MsgError = Query.MSG_Error;
                    return false;
                }


            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Listar");
                MsgError = ex.Message;
                return false;
            }
        }
        /// <summary>
        /// Converts every row of _Data.Tables[0] with Record_Col and appends it to ColsList.
        /// Record_Col reassigns Cols for each row, so afterwards Cols and the last entry of
        /// ColsList are the same object, and a change to one shows in the other.
        /// </summary>
        private void Record_Load_List()
        {
            foreach (DataRow item in _Data.Tables[0].Rows)
            {
                TRegAsientoDeta row = new TRegAsientoDeta();
                row = Record_Col(item);
                ColsList.Add(row);
            }
        }
        /// <summary>
        /// Loads the first row of _Data.Tables[0] into Cols. Callers check RowCount &gt; 0 first,
        /// because Rows[0] on an empty table throws.
        /// </summary>
        private void Record_Load()
        {
            Cols = new TRegAsientoDeta();
            Cols = Record_Col(_Data.Tables[0].Rows[0]);
        }
        /// <summary>
        /// Maps one result row to a new TRegAsientoDeta, stores it in Cols and returns it. The int,
        /// bool and decimal columns are read with Field&lt;T&gt; of a non-nullable type, which
        /// throws on DBNull, while string columns give null. A missing column name makes the read
        /// throw, except Centro_Costo2 to Centro_Costo5, which default to 0 when absent.
        /// </summary>
        private TRegAsientoDeta Record_Col(DataRow pItem)
        {
            Cols = new TRegAsientoDeta();
            Cols.Empresa = pItem.Field<int>("Empresa");
            Cols.TipoPlanilla = pItem.Field<int>("TipoPlanilla");
            Cols.NumNomina = pItem.Field<int>("NumNomina");
            Cols.Linea = pItem.Field<int>("Linea");
            Cols.CtaContable = pItem.Field<int>("CtaContable");
            Cols.Descripcion = pItem.Field<string>("Descripcion");
            Cols.Documento = pItem.Field<string>("Documento");
            Cols.Credito = pItem.Field<bool>("Credito");
            Cols.Monto = pItem.Field<decimal>("Monto");
            Cols.Centro_Costo = pItem.Field<int>("Centro_Costo");
            Cols.Mes = pItem.Field<int>("Mes");
            Cols.Ano = pItem.Field<int>("Ano");
            Cols.Creditos = pItem.Field<decimal>("Creditos");
            Cols.Debitos = pItem.Field<decimal>("Debitos");
            Cols.CentroCosto = pItem.Field<string>("CentroCosto");
            Cols.CentroCostoNomb = pItem.Field<string>("CentroCostoNomb");
            Cols.Cuenta = pItem.Field<string>("Cuenta");
            Cols.CuentaNomb = pItem.Field<string>("CuentaNomb");
            // Columns.Contains guards only against an absent column; a DBNull value in a present
            // column still throws.
            Cols.Centro_Costo2 = (pItem.Table.Columns.Contains("Centro_Costo2") ? pItem.Field<int>("Centro_Costo2") : 0);
            Cols.Centro_Costo3 = (pItem.Table.Columns.Contains("Centro_Costo3") ? pItem.Field<int>("Centro_Costo3") : 0);
            Cols.Centro_Costo4 = (pItem.Table.Columns.Contains("Centro_Costo4") ? pItem.Field<int>("Centro_Costo4") : 0);
            Cols.Centro_Costo5 = (pItem.Table.Columns.Contains("Centro_Costo5") ? pItem.Field<int>("Centro_Costo5") : 0);
            return Cols;
        }
        /// <summary>
        /// Runs a stored procedure that returns a result set and reads the first column of its
        /// first row as an int. The result table is kept in _Data under the name Consecutivo,
        /// replacing any earlier one. Returns -1 when Execute fails or anything throws; only the
        /// exception path is logged through Save_Msg.
        /// </summary>
        public int Next_Identity()
        {
            try
            {
                int correcto;
                TStoreProcedure SP = new TStoreProcedure(_Transaccion.Conexion);
                SP.ResultData = true;
                if (SP.Execute())
                {
                    SP.Data.TableName = "Consecutivo";
                    // DataSet.Tables.Add throws DuplicateNameException when a table with that name
                    // is already present, so a second call would fail without this removal.
                    if (_Data.Tables.Contains("Consecutivo")) _Data.Tables.Remove("Consecutivo");
                    _Data.Tables.Add(SP.Data);
                    // A result with no rows throws on Rows[0], and a DBNull in the first cell
                    // throws in Field<int>; both are caught below and give -1.
                    correcto = SP.Data.Rows[0].Field<int>(0);
                }
                else
                {
                    MsgError = SP.MSG_Error;
                    correcto = -1;
                }
                return correcto;

            }
            catch (Exception ex)
            {

                Metodos.Save_Msg(this, ex.Message, "Next_Identity");
                MsgError = ex.Message;
                return -1;
            }
        }
    }
}
