/*
 * Reads and writes rows of the Pl_CtasOficinas table through query-builder objects bound to the
 * connection of the inherited _Transaccion. Each row is identified by seven key columns: Empresa,
 * Area, Depto, Seccion, Oficina, Ingreso and Tipo. Guardar, Modificar and Eliminar take their
 * values from the Cols record. The read methods replace the inherited _Data set's tables with the
 * query result and convert rows through Record_Col, either into Cols (ListKey) or appended to
 * ColsList (the Listar methods). Every public method catches exceptions and signals failure
 * through its return value plus MsgError, so callers must check the result rather than expect an
 * exception.
 */
using System;
using System.Collections.Generic;
using WELVAVEX.AccesoTablas;
using System.Data;
using WELVAVEX.Mensajes;

namespace WELVAVEX.Planillas
{
    /// <summary>
    /// Table manager for one office-level accounting setting per key combination; it inherits the
    /// connection holder _Transaccion, the DataSet _Data, the _Eof flag, Clear and MsgError from
    /// TManagerTable.
    /// </summary>
    public class TCtasOficinas : TManagerTable
    {
        /// <summary>
        /// Current record, with two roles: callers fill it before a write or a keyed read, and
        /// Record_Col replaces it on every row it converts. After a list load it therefore holds
        /// the last row read, not the caller's input.
        /// </summary>
        public TRegCtasOficinas Cols { get; set; }
        /// <summary>
        /// Destination of list reads; Record_Load_List only appends to it, so entries from earlier
        /// loads remain unless something else empties the list.
        /// </summary>
        public List<TRegCtasOficinas> ColsList { get; set; }

        /// <summary>
        /// Hands the connection to the base class and initialises Cols and ColsList so neither is
        /// null before the first read, and starts with an empty MsgError.
        /// </summary>
        public TCtasOficinas(Acceso_Generico pConexion)
            : base(pConexion)
        {
            Cols = new TRegCtasOficinas();
            ColsList = new List<TRegCtasOficinas>();
            MsgError = "";
        }

        /// <summary>
        /// Updates the non-key columns of the row whose seven key values equal those in Cols. The
        /// key columns are only filters, so changing a key requires Eliminar followed by Guardar.
        /// Returns true when TUpdate.Execute reports success; on failure it returns false, logs via
        /// Save_Msg and copies the builder's error into MsgError.
        /// </summary>
        public bool Modificar()
        {
            try
            {
                bool result = true;
                TUpdate Query = new TUpdate(_Transaccion.Conexion);

                Query.Table = "Pl_CtasOficinas";
                Query.SetValue("CtaContable", new TValue(Cols.CtaContable));
                Query.SetValue("Centro_Costo", new TValue(Cols.Centro_Costo));
                Query.SetValue("Usuario_Modifica", new TValue(Cols.Usuario_Modifica));
                // TGetDate is passed instead of a TValue, so the timestamp is produced by the
                // query itself and whatever the caller put in Cols.Usuario_Fecha_Actualiza is not
                // written.
                Query.SetValue("Usuario_Fecha_Actualiza", new TGetDate());
                Query.SetValue("Centro_Costo2", new TValue(Cols.Centro_Costo2));
                Query.SetValue("Centro_Costo3", new TValue(Cols.Centro_Costo3));
                Query.SetValue("Centro_Costo4", new TValue(Cols.Centro_Costo4));
                Query.SetValue("Centro_Costo5", new TValue(Cols.Centro_Costo5));

                // All seven filters are added, combined by the builder; leaving a key field in
                // Cols at its default still filters on that default value rather than skipping the
                // column.
                Query.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                Query.Where(new TField("Area"), OperadoresFiltros.Igual, new TValue(Cols.Area));
                Query.Where(new TField("Depto"), OperadoresFiltros.Igual, new TValue(Cols.Depto));
                Query.Where(new TField("Seccion"), OperadoresFiltros.Igual, new TValue(Cols.Seccion));
                Query.Where(new TField("Oficina"), OperadoresFiltros.Igual, new TValue(Cols.Oficina));
                Query.Where(new TField("Ingreso"), OperadoresFiltros.Igual, new TValue(Cols.Ingreso));
                Query.Where(new TField("Tipo"), OperadoresFiltros.Igual, new TValue(Cols.Tipo));

                // A failed execution is reported three ways: logged with the method label, copied
                // to MsgError for the caller, and returned as false.
                if (!Query.Execute())
                {
                    Metodos.Save_Msg(this, Query.MSG_Error, "Modificar");
                    this.MsgError = Query.MSG_Error;
                    result = false;
                }
                return result;
            }
            catch (Exception ex)
            {
                // Exceptions from building or running the statement become a false result with the
                // exception text as MsgError, so callers never see them thrown.
                Metodos.Save_Msg(this, ex.Message, "Modificar");
                this.MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Deletes the rows matching all seven key values in Cols, using the same filter set as
        /// Modificar. The outcome of TDelete.Execute decides the result; errors are logged and
        /// copied to MsgError.
        /// </summary>
        public bool Eliminar()
        {
            try
            {
                bool result = true;
                TDelete Query = new TDelete(_Transaccion.Conexion);

                Query.Table = "Pl_CtasOficinas";

                Query.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                Query.Where(new TField("Area"), OperadoresFiltros.Igual, new TValue(Cols.Area));
                Query.Where(new TField("Depto"), OperadoresFiltros.Igual, new TValue(Cols.Depto));
                Query.Where(new TField("Seccion"), OperadoresFiltros.Igual, new TValue(Cols.Seccion));
                Query.Where(new TField("Oficina"), OperadoresFiltros.Igual, new TValue(Cols.Oficina));
                Query.Where(new TField("Ingreso"), OperadoresFiltros.Igual, new TValue(Cols.Ingreso));
                Query.Where(new TField("Tipo"), OperadoresFiltros.Igual, new TValue(Cols.Tipo));

                if (!Query.Execute())
                {
                    Metodos.Save_Msg(this, Query.MSG_Error, "Eliminar");
                    this.MsgError = Query.MSG_Error;
                    result = false;
                }
                return result;
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Eliminar");
                this.MsgError = ex.Message;
                return false;
            }
        }

        public bool ListKey()
        {
            try
            {
                TRegCtasOficinas vReg = new TRegCtasOficinas();
                TQuery Query = new TQuery(_Transaccion.Conexion);

                Query.Selected(new TField("A", "Empresa"));
                Query.Selected(new TField("A", "Area"));
                Query.Selected(new TField("A", "Depto"));
                Query.Selected(new TField("A", "Seccion"));
                Query.Selected(new TField("A", "Oficina"));
                Query.Selected(new TField("A", "Ingreso"));
                Query.Selected(new TField("A", "Tipo"));
                Query.Selected(new TField("A", "CtaContable"));
                Query.Selected(new TField("A", "Centro_Costo"));
                Query.Selected(new TField("A", "Usuario_Modifica"));
                Query.Selected(new TField("A", "Usuario_Fecha_Actualiza"));
                // Constant placeholders keep the result shape the same as
                // Listar_CtasOficinasContables, so one Record_Col mapping serves every query.
                Query.Selected(new TValue("", "Descripcion"));
                Query.Selected(new TValue("", "Centro_CostoStr"));
                Query.Selected(new TValue("", "Centro_CostoNom"));
                Query.Selected(new TValue("", "CtaContableStr"));
                Query.Selected(new TValue("", "CtaContableNom"));
                Query.Selected(new TField("A", "Centro_Costo2"));
                Query.Selected(new TField("A", "Centro_Costo3"));
                Query.Selected(new TField("A", "Centro_Costo4"));
                Query.Selected(new TField("A", "Centro_Costo5"));

                Query.From(new TFrom("Pl_CtasOficinas", "A"));

                Query.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                Query.Where(new TField("A", "Area"), OperadoresFiltros.Igual, new TValue(Cols.Area));
                Query.Where(new TField("A", "Depto"), OperadoresFiltros.Igual, new TValue(Cols.Depto));
                Query.Where(new TField("A", "Seccion"), OperadoresFiltros.Igual, new TValue(Cols.Seccion));
                Query.Where(new TField("A", "Oficina"), OperadoresFiltros.Igual, new TValue(Cols.Oficina));
                Query.Where(new TField("A", "Ingreso"), OperadoresFiltros.Igual, new TValue(Cols.Ingreso));
                Query.Where(new TField("A", "Tipo"), OperadoresFiltros.Igual, new TValue(Cols.Tipo));

                if (Query.Open())
                {
                    // An empty result is logged as not found and returns false, leaving Cols
                    // holding the caller's key values.
                    if (Query.RowCount > 0)
                    {
                        _Eof = false;

                        // Clear runs before the new table is added, so the result becomes
                        // Tables[0], the table Record_Load reads.
                        Clear();
                        _Data.Tables.Add(Query.Data);

                        // Only the first row is converted; with the full key filter more than one
                        // row is not expected, and any extra rows are ignored.
                        Record_Load();
                        return true;
                    }
                    else
                    {
                        Metodos.Save_Msg(this, "No se encontró el registro", "ListKey");
                        this.MsgError = Query.MSG_Error;
                        return false;
                    }
                }
                else
                {
                    Metodos.Save_Msg(this, Query.MSG_Error, "ListKey");
                    this.MsgError = Query.MSG_Error;
                    return false;
                }
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "ListKey");
                this.MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Inserts one row built from all fifteen columns of Cols, key fields included, with the
        /// update timestamp generated by TGetDate as in Modificar. Returns the outcome of
        /// TInsert.Execute; any duplicate-key error surfaces through MsgError and a false result.
        /// </summary>
        public bool Guardar()
        {
            try
            {
                bool result = true;
                TInsert Query = new TInsert(_Transaccion.Conexion);

                Query.Table = "Pl_CtasOficinas";

                Query.Into("Empresa", new TValue(Cols.Empresa));
                Query.Into("Area", new TValue(Cols.Area));
                Query.Into("Depto", new TValue(Cols.Depto));
                Query.Into("Seccion", new TValue(Cols.Seccion));
                Query.Into("Oficina", new TValue(Cols.Oficina));
                Query.Into("Ingreso", new TValue(Cols.Ingreso));
                Query.Into("Tipo", new TValue(Cols.Tipo));
                Query.Into("CtaContable", new TValue(Cols.CtaContable));
                Query.Into("Centro_Costo", new TValue(Cols.Centro_Costo));
                Query.Into("Usuario_Modifica", new TValue(Cols.Usuario_Modifica));
                Query.Into("Usuario_Fecha_Actualiza", new TGetDate());
                Query.Into("Centro_Costo2", new TValue(Cols.Centro_Costo2));
                Query.Into("Centro_Costo3", new TValue(Cols.Centro_Costo3));
                Query.Into("Centro_Costo4", new TValue(Cols.Centro_Costo4));
                Query.Into("Centro_Costo5", new TValue(Cols.Centro_Costo5));
                if (!Query.Execute())
                {
                    Metodos.Save_Msg(this, Query.MSG_Error, "Guardar");
                    this.MsgError = Query.MSG_Error;
                    result = false;
                }
                return result;
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Guardar");
                this.MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Lists rows of Pl_CtasOficinas filtered only by the ParamFilter fields that are set;
        /// numeric fields count as set when greater than zero, Tipo when neither null nor empty.
        /// For example, Empresa = 3 with every other field 0 and Tipo "" produces only A.Empresa =
        /// 3, and an all-zero filter returns the whole table.
        /// </summary>
        public bool Listar(ParamFilter pParam)
        {
            try
            {
                List<TRegCtasOficinas> pCols = new List<TRegCtasOficinas>();
                TQuery Query = new TQuery(_Transaccion.Conexion);

                Query.Selected(new TField("A", "Empresa"));
                Query.Selected(new TField("A", "Area"));
                Query.Selected(new TField("A", "Depto"));
                Query.Selected(new TField("A", "Seccion"));
                Query.Selected(new TField("A", "Oficina"));
                Query.Selected(new TField("A", "Ingreso"));
                Query.Selected(new TField("A", "Tipo"));
                Query.Selected(new TField("A", "CtaContable"));
                Query.Selected(new TField("A", "Centro_Costo"));
                Query.Selected(new TField("A", "Usuario_Modifica"));
                Query.Selected(new TField("A", "Usuario_Fecha_Actualiza"));
                // Same empty-string placeholders as ListKey, needed because Record_Col reads these
                // columns unconditionally.
                Query.Selected(new TValue("", "Descripcion"));
                Query.Selected(new TValue("", "Centro_CostoStr"));
                Query.Selected(new TValue("", "Centro_CostoNom"));
                Query.Selected(new TValue("", "CtaContableStr"));
                Query.Selected(new TValue("", "CtaContableNom"));
                Query.Selected(new TField("A", "Centro_Costo2"));
                Query.Selected(new TField("A", "Centro_Costo3"));
                Query.Selected(new TField("A", "Centro_Costo4"));
                Query.Selected(new TField("A", "Centro_Costo5"));

                Query.From(new TFrom("Pl_CtasOficinas", "A"));

                // Zero or negative values mean "no filter" here, so a key value of 0 cannot itself
                // be searched for through this method.
                if (pParam.Empresa > 0)
                {
                    Query.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(pParam.Empresa));
                }
                if (pParam.Area > 0)
                {
                    Query.Where(new TField("A", "Area"), OperadoresFiltros.Igual, new TValue(pParam.Area));
                }
                if (pParam.Depto > 0)
                {
                    Query.Where(new TField("A", "Depto"), OperadoresFiltros.Igual, new TValue(pParam.Depto));
                }
                if (pParam.Seccion > 0)
                {
                    Query.Where(new TField("A", "Seccion"), OperadoresFiltros.Igual, new TValue(pParam.Seccion));
                }
                if (pParam.Oficina > 0)
                {
                    Query.Where(new TField("A", "Oficina"), OperadoresFiltros.Igual, new TValue(pParam.Oficina));
                }
                if (pParam.Ingreso > 0)
                {
                    Query.Where(new TField("A", "Ingreso"), OperadoresFiltros.Igual, new TValue(pParam.Ingreso));
                }
                // Checks both null and empty so an unset Tipo adds no condition instead of
                // filtering on an empty string.
                if (pParam.Tipo != null && pParam.Tipo != "")
                {
                    Query.Where(new TField("A", "Tipo"), OperadoresFiltros.Igual, new TValue(pParam.Tipo));
                }

                if (Query.Open())
                {
                    if (Query.RowCount > 0)
                    {
                        _Eof = false;

                        Clear();
                        _Data.Tables.Add(Query.Data);

                        // Rows are appended to ColsList; as a side effect Cols ends up equal to
                        // the last row converted.
                        Record_Load_List();
                        return true;
                    }
                    else
                    {
                        // No rows is returned as false with a message but, unlike the error
                        // branches, is not logged through Save_Msg.
                        this.MsgError = "No hay datos por mostrar";
                        return false;
                    }
                }
                else
                {
                    Metodos.Save_Msg(this, Query.MSG_Error, "Listar");
                    this.MsgError = Query.MSG_Error;
                    return false;
                }
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Listar");
                this.MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Builds the per-office grid of Pl_Ingresos_Deducciones entries (alias I) for the office
        /// in Cols, attaching any saved Pl_CtasOficinas row (B) and catalogue names for its account
        /// and five cost centres. Entries with no saved row still appear, with -1 ids and the
        /// entry's own account from Catalogo (F). Results go to ColsList via Record_Load_List.
        /// </summary>
        public bool Listar_CtasOficinasContables()
        {
            try
            {
                bool result = true;
                TQuery Query = new TQuery(base._Transaccion.Conexion);

                // The right join on Empresa alone pairs every office of the company with each
                // entry; the WHERE clause on C's Area, Depto, Seccion and id later narrows this to
                // the one office in Cols.
                TJoin Join2 = new TJoin(TTipoJoin.Right, "PL_Oficinas", "C");
                Join2.Where(new TField("C", "Empresa"), OperadoresFiltros.Igual, new TField("I", "Empresa"));

                // A left join, so an office/entry pair without a saved row is kept with B's
                // columns null; the TIsNull selections below turn those nulls into -1 or "".
                TJoin Join3 = new TJoin(TTipoJoin.Left, "Pl_CtasOficinas", "B");
                Join3.Where(new TField("B", "Empresa"), OperadoresFiltros.Igual, new TField("C", "Empresa"));
                Join3.Where(new TField("B", "Area"), OperadoresFiltros.Igual, new TField("C", "Area"));
                Join3.Where(new TField("B", "Depto"), OperadoresFiltros.Igual, new TField("C", "Depto"));
                Join3.Where(new TField("B", "Seccion"), OperadoresFiltros.Igual, new TField("C", "Seccion"));
                Join3.Where(new TField("B", "Oficina"), OperadoresFiltros.Igual, new TField("C", "Id"));
                Join3.Where(new TField("B", "Tipo"), OperadoresFiltros.Igual, new TField("I", "Tipo"));
                Join3.Where(new TField("B", "Ingreso"), OperadoresFiltros.Igual, new TField("I", "Id"));

                // D resolves the primary cost centre of the saved row; G, H, J and K below do the
                // same for Centro_Costo2 to Centro_Costo5, each as a left join so a missing
                // catalogue entry yields "" rather than dropping the row.
                TJoin Join4 = new TJoin(TTipoJoin.Left, "Catalogo_Centro_Costo", "D");
                Join4.Where(new TField("D", "Empresa"), OperadoresFiltros.Igual, new TField("B", "Empresa"));
                Join4.Where(new TField("D", "ID"), OperadoresFiltros.Igual, new TField("B", "Centro_Costo"));

                // E resolves the account stored in the saved row; it is null whenever there is no
                // saved row or the account is not in Catalogo.
                TJoin Join5 = new TJoin(TTipoJoin.Left, "Catalogo", "E");
                Join5.Where(new TField("E", "Empresa"), OperadoresFiltros.Igual, new TField("B", "Empresa"));
                Join5.Where(new TField("E", "ID"), OperadoresFiltros.Igual, new TField("B", "CtaContable"));

                // An inner join, so an entry whose CtaContable has no Catalogo row for the same
                // Empresa is excluded from the result entirely.
                TJoin Join6 = new TJoin(TTipoJoin.Inner, "Catalogo", "F");
                Join6.Where(new TField("F", "Empresa"), OperadoresFiltros.Igual, new TField("I", "Empresa"));
                Join6.Where(new TField("F", "ID"), OperadoresFiltros.Igual, new TField("I", "CtaContable"));

                TJoin Join7 = new TJoin(TTipoJoin.Left, "Catalogo_Centro_Costo", "G");
                Join7.Where(new TField("G", "Empresa"), OperadoresFiltros.Igual, new TField("B", "Empresa"));
                Join7.Where(new TField("G", "ID"), OperadoresFiltros.Igual, new TField("B", "Centro_Costo2"));

                TJoin Join8 = new TJoin(TTipoJoin.Left, "Catalogo_Centro_Costo", "H");
                Join8.Where(new TField("H", "Empresa"), OperadoresFiltros.Igual, new TField("B", "Empresa"));
                Join8.Where(new TField("H", "ID"), OperadoresFiltros.Igual, new TField("B", "Centro_Costo3"));

                TJoin Join9 = new TJoin(TTipoJoin.Left, "Catalogo_Centro_Costo", "J");
                Join9.Where(new TField("J", "Empresa"), OperadoresFiltros.Igual, new TField("B", "Empresa"));
                Join9.Where(new TField("J", "ID"), OperadoresFiltros.Igual, new TField("B", "Centro_Costo4"));

                TJoin Join10 = new TJoin(TTipoJoin.Left, "Catalogo_Centro_Costo", "K");
                Join10.Where(new TField("K", "Empresa"), OperadoresFiltros.Igual, new TField("B", "Empresa"));
                Join10.Where(new TField("K", "ID"), OperadoresFiltros.Igual, new TField("B", "Centro_Costo5"));

                Query.Selected(new TField("C", "Empresa"));
                Query.Selected(new TField("C", "Area"));
                Query.Selected(new TField("C", "Depto"));
                Query.Selected(new TField("C", "Seccion"));
                // The office id and entry id are renamed to Oficina and Ingreso so the row matches
                // the column names Record_Col reads.
                Query.Selected(new TField("C", "id", "Oficina"));
                Query.Selected(new TField("I", "Id", "Ingreso"));
                Query.Selected(new TField("I", "Tipo"));
                // -1 stands for "no saved account"; Record_Col reads this column with Field<int>,
                // which would throw on DBNull.
                Query.Selected(new TIsNull(new TField("B", "CtaContable", "CtaContable"), new TValue(-1), "CtaContable"));
                Query.Selected(new TIsNull(new TField("B", "Centro_Costo", "Centro_Costo"), new TValue(-1), "Centro_Costo"));
                // Usuario_Modifica is an empty constant and the timestamp is the current date,
                // because the grid is not a stored row and Record_Col requires both columns.
                Query.Selected(new TValue("", "Usuario_Modifica"));
                Query.Selected(new TGetDate("Usuario_Fecha_Actualiza"));
                Query.Selected(new TField("I", "Nombre", "Descripcion"));

                Query.Selected(new TIsNull(new TField("D", "Centro_Costo", "Centro_CostoStr"), new TValue(""), "Centro_CostoStr"));
                Query.Selected(new TIsNull(new TField("D", "Nombre", "Centro_CostoNom"), new TValue(""), "Centro_CostoNom"));
                // The account code falls back from the saved account (E) to the entry's own
                // account (F). For example, with no saved row CtaContable is -1 while
                // CtaContableStr and CtaContableNom show F's Cuenta and Nombre.
                Query.Selected(new TIsNull(new TField("E", "Cuenta", "CtaContableStr"),new TField("F", "Cuenta", "CtaContableStr"),"CtaContableStr"));
                Query.Selected(new TIsNull(new TField("E", "Nombre", "CtaContableNom"),new TField("F", "Nombre", "CtaContableNom"),"CtaContableNom"));
                // Re-reads the saved account under the name DebeGuardar; Record_Col copies it, so
                // -1 marks rows that have no Pl_CtasOficinas record yet.
                Query.Selected(new TIsNull(new TField("B", "CtaContable", "CtaContable"), new TValue(-1), "DebeGuardar"));

                // The extra cost centres get -1 when unset and "" for their code and name,
                // matching the convention of the primary cost centre.
                Query.Selected(new TIsNull(new TField("B", "Centro_Costo2", "Centro_Costo2"), new TValue(-1), "Centro_Costo2"));
                Query.Selected(new TIsNull(new TField("G", "Centro_Costo", "Centro_CostoStr2"), new TValue(""), "Centro_CostoStr2"));
                Query.Selected(new TIsNull(new TField("G", "Nombre", "Centro_CostoNom2"), new TValue(""), "Centro_CostoNom2"));
                Query.Selected(new TIsNull(new TField("B", "Centro_Costo3", "Centro_Costo3"), new TValue(-1), "Centro_Costo3"));
                Query.Selected(new TIsNull(new TField("H", "Centro_Costo", "Centro_CostoStr3"), new TValue(""), "Centro_CostoStr3"));
                Query.Selected(new TIsNull(new TField("H", "Nombre", "Centro_CostoNom3"), new TValue(""), "Centro_CostoNom3"));
                Query.Selected(new TIsNull(new TField("B", "Centro_Costo4", "Centro_Costo4"), new TValue(-1), "Centro_Costo4"));
                Query.Selected(new TIsNull(new TField("J", "Centro_Costo", "Centro_CostoStr4"), new TValue(""), "Centro_CostoStr4"));
                Query.Selected(new TIsNull(new TField("J", "Nombre", "Centro_CostoNom4"), new TValue(""), "Centro_CostoNom4"));
                Query.Selected(new TIsNull(new TField("B", "Centro_Costo5", "Centro_Costo5"), new TValue(-1), "Centro_Costo5"));
                Query.Selected(new TIsNull(new TField("K", "Centro_Costo", "Centro_CostoStr5"), new TValue(""), "Centro_CostoStr5"));
                Query.Selected(new TIsNull(new TField("k", "Nombre", "Centro_CostoNom5"), new TValue(""), "Centro_CostoNom5"));

                Query.From(new TFrom("Pl_Ingresos_Deducciones", "I"));
                Query.From(Join2);
                Query.From(Join3);
                Query.From(Join4);
                Query.From(Join5);
                Query.From(Join6);
                Query.From(Join7);
                Query.From(Join8);
                Query.From(Join9);
                Query.From(Join10);

                // Empresa and Tipo are filtered on the entries table, and the office location on
                // PL_Oficinas, so every key part except Ingreso comes from Cols.
                Query.Where(new TField("I", "Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                Query.Where(new TField("I", "Tipo"), OperadoresFiltros.Igual, new TValue(Cols.Tipo));
                Query.Where(new TField("C", "Area"), OperadoresFiltros.Igual, new TValue(Cols.Area));
                Query.Where(new TField("C", "Depto"), OperadoresFiltros.Igual, new TValue(Cols.Depto));
                Query.Where(new TField("C", "Seccion"), OperadoresFiltros.Igual, new TValue(Cols.Seccion));
                Query.Where(new TField("C", "id"), OperadoresFiltros.Igual, new TValue(Cols.Oficina));

                // Sorted by Ingreso ascending, then by account and cost centre descending. Within
                // the same Ingreso, a row with a real id such as 15 comes before one with -1.
                Query.OrdenBy(new TField("", "Ingreso"), TipoOrden.Ascendente);
                Query.OrdenBy(new TField("", "CtaContable"), TipoOrden.Descendente);
                Query.OrdenBy(new TField("", "Centro_Costo"), TipoOrden.Descendente);

                if (Query.Open())
                {
                    if (Query.RowCount > 0)
                    {
                        _Eof = false;

                        Clear();
                        _Data.Tables.Add(Query.Data);

                        // Same loading sequence as Listar: clear, add the result as Tables[0],
                        // append converted rows to ColsList.
                        Record_Load_List();
                        result = true;
                    }
                    else
                    {
                        this.MsgError = "No hay datos por mostrar";
                        result = false;
                    }
                }
                else
                {
                    // Errors in this method are logged under the label "Listar".
                    Metodos.Save_Msg(this, Query.MSG_Error, "Listar");
                    this.MsgError = Query.MSG_Error;
                    result = false;
                }


                return result;
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Listar");
                this.MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Combines two SELECT statements with TUnion. The first, tagged Ordene = 1, reads entries
        /// with their Pl_CtasOficinas rows and the names of the cost centre and account. The
        /// second, tagged Ordene = 2, pairs entries with the offices of the company through
        /// PL_Oficinas and the saved rows of each office. The result is loaded into ColsList the
        /// same way as the other list methods.
        /// </summary>
        public bool Listar_CtasOficinasContablesAnterior()
        {
            try
            {
                bool result = true;
                TQuery Query = new TQuery(_Transaccion.Conexion);
                TUnion Union = new TUnion(_Transaccion.Conexion);
                TQuery Query2 = new TQuery(_Transaccion.Conexion);

                TJoin Join1 = new TJoin(TTipoJoin.Right, "Pl_CtasOficinas", "C");
                Join1.Where(new TField("C", "Empresa"), OperadoresFiltros.Igual, new TField("I", "Empresa"));
                Join1.Where(new TField("C", "Ingreso"), OperadoresFiltros.Igual, new TField("I", "Id"));
                Join1.Where(new TField("C", "Tipo"), OperadoresFiltros.Igual, new TField("I", "Tipo"));

                TJoin Join2 = new TJoin(TTipoJoin.Inner, "Catalogo_Centro_Costo", "D");
                Join2.Where(new TField("D", "Empresa"), OperadoresFiltros.Igual, new TField("C", "Empresa"));
                Join2.Where(new TField("D", "ID"), OperadoresFiltros.Igual, new TField("C", "Centro_Costo"));

                TJoin Join3 = new TJoin(TTipoJoin.Inner, "Catalogo", "E");
                Join3.Where(new TField("E", "Empresa"), OperadoresFiltros.Igual, new TField("C", "Empresa"));
                Join3.Where(new TField("E", "ID"), OperadoresFiltros.Igual, new TField("C", "CtaContable"));


                // A constant branch marker: 1 here and 2 in Query2, and Query2 sorts on this
                // column first.
                Query.Selected(new TValue(1, "Ordene"));
                Query.Selected(new TField("I", "Empresa"));
                Query.Selected(new TField("I", "Area"));
                Query.Selected(new TField("I", "Depto"));
                Query.Selected(new TField("I", "Seccion"));
                Query.Selected(new TField("I", "Oficina"));
                Query.Selected(new TField("I", "Id", "Ingreso"));
                Query.Selected(new TField("I", "Tipo"));
                Query.Selected(new TField("C", "CtaContable"));
                Query.Selected(new TField("C", "Centro_Costo"));
                Query.Selected(new TValue(0, "Usuario_Modifica"));
                Query.Selected(new TGetDate("Usuario_Fecha_Actualiza"));
                Query.Selected(new TField("I", "NombreIngreso", "Descripcion"));
                Query.Selected(new TField("D", "Centro_Costo", "Centro_CostoStr"));
                Query.Selected(new TField("D", "Nombre", "Centro_CostoNom"));
                Query.Selected(new TField("E", "Cuenta", "CtaContableStr"));
                Query.Selected(new TField("E", "Nombre", "CtaContableNom"));

                Query.From(new TFrom("Pl_Ingresos_Deducciones", "I"));
                Query.From(Join1);
                Query.From(Join2);
                Query.From(Join3);

                Query.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                Query.Where(new TField("A", "Area"), OperadoresFiltros.Igual, new TValue(Cols.Area));
                Query.Where(new TField("A", "Depto"), OperadoresFiltros.Igual, new TValue(Cols.Depto));
                Query.Where(new TField("A", "Seccion"), OperadoresFiltros.Igual, new TValue(Cols.Seccion));
                Query.Where(new TField("A", "Oficina"), OperadoresFiltros.Igual, new TValue(Cols.Oficina));
                Query.Where(new TField("A", "Tipo"), OperadoresFiltros.Igual, new TValue(Cols.Tipo));

                // Second branch: entries of the company joined to its offices, then an inner join
                // to Pl_CtasOficinas on office key plus entry, so only office/entry pairs with a
                // saved row contribute.
                TJoin Join4 = new TJoin(TTipoJoin.Right, "PL_Oficinas", "C");
                Join4.Where(new TField("C", "Empresa"), OperadoresFiltros.Igual, new TField("I", "Empresa"));

                TJoin Join5 = new TJoin(TTipoJoin.Inner, "Pl_CtasOficinas", "B");
                Join5.Where(new TField("B", "Empresa"), OperadoresFiltros.Igual, new TField("C", "Empresa"));
                Join5.Where(new TField("B", "Area"), OperadoresFiltros.Igual, new TField("C", "Area"));
                Join5.Where(new TField("B", "Depto"), OperadoresFiltros.Igual, new TField("C", "Depto"));
                Join5.Where(new TField("B", "Seccion"), OperadoresFiltros.Igual, new TField("C", "Seccion"));
                Join5.Where(new TField("B", "Oficina"), OperadoresFiltros.Igual, new TField("C", "Id"));
                Join5.Where(new TField("B", "Tipo"), OperadoresFiltros.Igual, new TField("I", "Tipo"));
                Join5.Where(new TField("B", "Ingreso"), OperadoresFiltros.Igual, new TField("I", "Id"));

                TJoin Join6 = new TJoin(TTipoJoin.Inner, "Catalogo_Centro_Costo", "D");
                Join2.Where(new TField("D", "Empresa"), OperadoresFiltros.Igual, new TField("C", "Empresa"));
                Join2.Where(new TField("D", "ID"), OperadoresFiltros.Igual, new TField("C", "Centro_Costo"));

                TJoin Join7 = new TJoin(TTipoJoin.Inner, "Catalogo", "E");
                Join3.Where(new TField("E", "Empresa"), OperadoresFiltros.Igual, new TField("B", "Empresa"));
                Join3.Where(new TField("E", "ID"), OperadoresFiltros.Igual, new TField("B", "CtaContable"));


                Query2.Selected(new TValue(2, "Ordene"));
                Query2.Selected(new TField("C", "Empresa"));
                Query2.Selected(new TField("C", "Area"));
                Query2.Selected(new TField("C", "Depto"));
                Query2.Selected(new TField("C", "Seccion"));
                Query2.Selected(new TField("C", "id", "Oficina"));
                Query2.Selected(new TField("I", "Id", "Ingreso"));
                Query2.Selected(new TField("I", "Tipo"));
                Query2.Selected(new TField("I", "CtaContable"));
                Query2.Selected(new TField("C", "Centro_Costo"));
                Query2.Selected(new TValue(0, "Usuario_Modifica"));
                Query2.Selected(new TGetDate("Usuario_Fecha_Actualiza"));
                Query2.Selected(new TField("I", "Nombre", "Descripcion"));
                Query.Selected(new TField("D", "Centro_Costo", "Centro_CostoStr"));
                Query.Selected(new TField("D", "Nombre", "Centro_CostoNom"));
                Query.Selected(new TField("E", "Cuenta", "CtaContableStr"));
                Query.Selected(new TField("E", "Nombre", "CtaContableNom"));

                Query2.From(new TFrom("Pl_Ingresos_Deducciones", "I"));
                Query2.From(Join4);
                Query2.From(Join5);
                Query.From(Join6);
                Query.From(Join7);

                Query2.Where(new TField("I", "Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                Query2.Where(new TField("C", "Area"), OperadoresFiltros.Igual, new TValue(Cols.Area));
                Query2.Where(new TField("C", "Depto"), OperadoresFiltros.Igual, new TValue(Cols.Depto));
                Query2.Where(new TField("C", "Seccion"), OperadoresFiltros.Igual, new TValue(Cols.Seccion));
                Query2.Where(new TField("C", "Oficina"), OperadoresFiltros.Igual, new TValue(Cols.Oficina));
                Query2.Where(new TField("I", "Tipo"), OperadoresFiltros.Igual, new TValue(Cols.Tipo));

                Query2.OrdenBy(new TField("Ordene"), TipoOrden.Ascendente);
                Query2.OrdenBy(new TField("", "Ingreso"), TipoOrden.Ascendente);


                // Query is added before Query2, which fixes the order of the statements in the
                // union.
                Union.AddSql(Query);
                Union.AddSql(Query2);

                // The union as a whole is opened, and its RowCount decides between loading and the
                // "No hay datos por mostrar" message.
                if (Union.Open())
                {
                    if (Union.RowCount > 0)
                    {
                        _Eof = false;

                        Clear();
                        _Data.Tables.Add(Query.Data);

                        Record_Load_List();
                        result = true;
                    }
                    else
                    {
                        this.MsgError = "No hay datos por mostrar";
                        result = false;
                    }
                }
                else
                {
                    // Errors from the union itself are logged under "Listar" and copied to
                    // MsgError.
                    Metodos.Save_Msg(this, Union.MSG_Error, "Listar");
                    this.MsgError = Union.MSG_Error;
                    result = false;
                }


                return result;
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Listar");
                this.MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Converts every row of Tables[0] into a new record appended to ColsList, keeping the row
        /// order of the query. Because Record_Col assigns the field Cols on each call, Cols holds
        /// the last row when the loop ends. With an empty table nothing is appended.
        /// </summary>
        private void Record_Load_List()
        {
            foreach (DataRow dr in _Data.Tables[0].Rows)
            {
                TRegCtasOficinas ColsAux = new TRegCtasOficinas();
                ColsAux = Record_Col(dr);
                ColsList.Add(ColsAux);
            }
        }

        /// <summary>
        /// Converts the first row of Tables[0] into Cols. It requires at least one row; both
        /// callers only reach it after checking RowCount &gt; 0.
        /// </summary>
        private void Record_Load()
        {
            Cols = new TRegCtasOficinas();
            Cols = Record_Col(_Data.Tables[0].Rows[0]);
        }

        /// <summary>
        /// Builds a new TRegCtasOficinas from one DataRow, stores it in the field Cols and returns
        /// it. The first seventeen columns are read without checks, so every query passed here must
        /// supply them. Field&lt;int&gt; throws on DBNull, while Field&lt;string&gt; yields null
        /// for DBNull.
        /// </summary>
        private TRegCtasOficinas Record_Col(DataRow pItem)
        {
            Cols = new TRegCtasOficinas();

            Cols.Empresa = pItem.Field<int>("Empresa");
            Cols.Area = pItem.Field<int>("Area");
            Cols.Depto = pItem.Field<int>("Depto");
            Cols.Seccion = pItem.Field<int>("Seccion");
            Cols.Oficina = pItem.Field<int>("Oficina");
            Cols.Ingreso = pItem.Field<int>("Ingreso");
            Cols.Tipo = pItem.Field<string>("Tipo");
            Cols.CtaContable = pItem.Field<int>("CtaContable");
            Cols.Centro_Costo = pItem.Field<int>("Centro_Costo");
            Cols.Usuario_Modifica = pItem.Field<string>("Usuario_Modifica");
            Cols.Usuario_Fecha_Actualiza = pItem.Field<DateTime>("Usuario_Fecha_Actualiza");

            Cols.Descripcion = pItem.Field<string>("Descripcion");
            Cols.Centro_CostoStr = pItem.Field<string>("Centro_CostoStr");
            Cols.Centro_CostoNom = pItem.Field<string>("Centro_CostoNom");

            Cols.CtaContableStr = pItem.Field<string>("CtaContableStr");
            Cols.CtaContableNom = pItem.Field<string>("CtaContableNom");

            // DebeGuardar exists only in the result of Listar_CtasOficinasContables. Any other
            // result gets -1, the same value that method uses for a missing saved row.
            Cols.DebeGuardar = pItem.Table.Columns.Contains("DebeGuardar") ? pItem.Field<int>("DebeGuardar") : -1;


            // The extra cost-centre columns are optional. When absent they default to 0 for ids
            // and "" for texts, unlike the -1 the grid query supplies for an unset id. For
            // example, a result without Centro_Costo2 yields Centro_Costo2 = 0.
            Cols.Centro_Costo2 = pItem.Table.Columns.Contains("Centro_Costo2") ? pItem.Field<int>("Centro_Costo2") : 0;
            Cols.Centro_Costo3 = pItem.Table.Columns.Contains("Centro_Costo3") ? pItem.Field<int>("Centro_Costo3") : 0;
            Cols.Centro_Costo4 = pItem.Table.Columns.Contains("Centro_Costo4") ? pItem.Field<int>("Centro_Costo4") : 0;
            Cols.Centro_Costo5 = pItem.Table.Columns.Contains("Centro_Costo5") ? pItem.Field<int>("Centro_Costo5") : 0;
            Cols.Centro_CostoStr2 = pItem.Table.Columns.Contains("Centro_CostoStr2") ? pItem.Field<string>("Centro_CostoStr2") : "";
            Cols.Centro_CostoNom2 = pItem.Table.Columns.Contains("Centro_CostoNom2") ? pItem.Field<string>("Centro_CostoNom2") : "";
            Cols.Centro_CostoStr3 = pItem.Table.Columns.Contains("Centro_CostoStr3") ? pItem.Field<string>("Centro_CostoStr3") : "";
            Cols.Centro_CostoNom3 = pItem.Table.Columns.Contains("Centro_CostoNom3") ? pItem.Field<string>("Centro_CostoNom3") : "";
            Cols.Centro_CostoStr4 = pItem.Table.Columns.Contains("Centro_CostoStr4") ? pItem.Field<string>("Centro_CostoStr4") : "";
            Cols.Centro_CostoNom4 = pItem.Table.Columns.Contains("Centro_CostoNom4") ? pItem.Field<string>("Centro_CostoNom4") : "";
            Cols.Centro_CostoStr5 = pItem.Table.Columns.Contains("Centro_CostoStr5") ? pItem.Field<string>("Centro_CostoStr5") : "";
            Cols.Centro_CostoNom5 = pItem.Table.Columns.Contains("Centro_CostoNom5") ? pItem.Field<string>("Centro_CostoNom5") : "";

            return Cols;
        }

        /// <summary>
        /// Runs the stored procedure PL_Consecutivo with Cols.Empresa and returns the integer in
        /// the first column of its first row. Returns -1 when execution fails or any exception
        /// occurs, so callers must treat -1 as "no number obtained".
        /// </summary>
        public int Next_Identity()
        {
            try
            {
                int Consecutivo = -1;

                TStoreProcedure Query = new TStoreProcedure(base._Transaccion.Conexion);
                // Requests a result table, since the value is read from Query.Data afterwards.
                Query.ResultData = true;
                Query.SpName = "PL_Consecutivo";
                Query.Param(new TValue(Cols.Empresa));
                if (Query.Execute())
                {
                    // The result table is named Consecutivo and added to _Data without Clear, so a
                    // previously loaded Tables[0] stays in place.
                    Query.Data.TableName = "Consecutivo";
                    _Data.Tables.Add(Query.Data);

                    // If the procedure returns no rows, Rows[0] throws and the catch returns -1.
                    Consecutivo = Query.Data.Rows[0].Field<int>(0);
                }
                else
                {
                    // A failed execution sets MsgError but, unlike the other methods, is not
                    // logged through Save_Msg.
                    this.MsgError = Query.MSG_Error;
                    Consecutivo = -1;
                }

                return Consecutivo;
            }
            catch (Exception ex)
            {
                // Exceptions are logged with the method label and reported as -1.
                Metodos.Save_Msg(this, ex.Message, "Next_Identity");
                this.MsgError = ex.Message;
                return -1;
            }
        }
    }
}
