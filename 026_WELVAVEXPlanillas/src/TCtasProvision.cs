/*
 * Stores and reads rows of the Pl_CtasProvision table, where each row maps a key (Empresa, Area,
 * Depto, Seccion, Oficina, Provision) to an accounting account and up to five cost-centre ids.
 * Writes (Guardar, Modificar, Eliminar) build a statement from the fields of Cols and run it on
 * the shared transaction connection. Reads run a query, put its result table into the inherited
 * _Data set, and turn its rows into TRegCtasProvision objects, either in Cols (one row) or in
 * ColsList (many rows). Every public method reports failure by returning false or -1, setting
 * MsgError and, in most paths, logging through Metodos.Save_Msg.
 */
using WELVAVEX.AccesoDatos;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Mensajes;
using System;
using System.Collections.Generic;
using System.Data;

namespace WELVAVEX.Planillas
{
    /// <summary>
    /// Record manager for the provision-account table; Cols serves as both the input key for each
    /// operation and the output of ListKey, while ColsList receives the rows of the listing
    /// methods.
    /// </summary>
    public class TCtasProvision : TManagerTable
    {
        /// <summary>
        /// Current record. Its six key fields select the row for Modificar, Eliminar and ListKey,
        /// and Next_Identity reads its Empresa. It is overwritten by Record_Col on every loaded
        /// row, so after a list load it holds the last row read.
        /// </summary>
        public TRegCtasProvision Cols { get; set; }
        /// <summary>
        /// Output of Listar and the two Listar_CtasProvisionContables methods; Record_Load_List
        /// appends to it, one entry per result row.
        /// </summary>
        public List<TRegCtasProvision> ColsList { get; set; }

        /// <summary>
        /// Starts with an empty Cols and ColsList and an empty MsgError, so callers must fill Cols
        /// before calling any method that reads its key.
        /// </summary>
        public TCtasProvision(Acceso_Generico pConexion)
            : base(pConexion)
        {
            Cols = new TRegCtasProvision();
            ColsList = new List<TRegCtasProvision>();

            base.MsgError = "";
        }

        /// <summary>
        /// Updates the account, cost centres and modifying user of the row whose six key columns
        /// equal those in Cols; returns true when Execute succeeds, false with MsgError set
        /// otherwise.
        /// </summary>
        public bool Modificar()
        {
            try
            {
                bool lResult = true;
                TUpdate Update = new TUpdate(_Transaccion.Conexion);

                // The six key columns are used only in the filters and never in SetValue, so a key
                // cannot be changed here; changing one takes Eliminar followed by Guardar.
                Update.Table = "Pl_CtasProvision";
                Update.SetValue("CtaContable", new TValue(Cols.CtaContable));
                Update.SetValue("Centro_Costo", new TValue(Cols.Centro_Costo));
                Update.SetValue("Usuario_Modifica", new TValue(Cols.Usuario_Modifica));
                // The update timestamp comes from TGetDate, not from Cols, so any value in
                // Cols.Usuario_Fecha_Actualiza is ignored when writing.
                Update.SetValue("Usuario_Fecha_Actualiza", new TGetDate());

                // Each Where call adds one equality test on a key column. If no row matches, the
                // code still reports success, since it only checks Execute's result.
                Update.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                Update.Where(new TField("Area"), OperadoresFiltros.Igual, new TValue(Cols.Area));
                Update.Where(new TField("Depto"), OperadoresFiltros.Igual, new TValue(Cols.Depto));
                Update.Where(new TField("Seccion"), OperadoresFiltros.Igual, new TValue(Cols.Seccion));
                Update.Where(new TField("Oficina"), OperadoresFiltros.Igual, new TValue(Cols.Oficina));
                Update.Where(new TField("Provision"), OperadoresFiltros.Igual, new TValue(Cols.Provision));
                Update.SetValue("Centro_Costo2", new TValue(Cols.Centro_Costo2));
                Update.SetValue("Centro_Costo3", new TValue(Cols.Centro_Costo3));
                Update.SetValue("Centro_Costo4", new TValue(Cols.Centro_Costo4));
                Update.SetValue("Centro_Costo5", new TValue(Cols.Centro_Costo5));

                // A false result from Execute is logged with the statement's own error text and
                // also copied into MsgError, so the caller can read it after getting false.
                if (!Update.Execute())
                {
                    Metodos.Save_Msg(this, Update.MSG_Error, "Modificar");

                    base.MsgError = Update.MSG_Error;

                    lResult = false;
                }

                return lResult;
            }
            catch (Exception e)
            {
                // Any exception thrown while building or running the update ends up here: its
                // message is logged and kept in MsgError, and the method returns false instead of
                // rethrowing.
                Metodos.Save_Msg(this, e.Message, "Modificar");

                base.MsgError = e.Message;

                return false;
            }
        }

        /// <summary>
        /// Deletes the row(s) of Pl_CtasProvision that match all six key fields of Cols; returns
        /// false with MsgError set when Execute fails or throws.
        /// </summary>
        public bool Eliminar()
        {
            try
            {
                bool lResult = true;
                TDelete Delete = new TDelete(_Transaccion.Conexion);

                Delete.Table = "Pl_CtasProvision";

                // All six filters are always added, so a zero key field in Cols matches only rows
                // whose column is zero and never widens the delete.
                Delete.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                Delete.Where(new TField("Area"), OperadoresFiltros.Igual, new TValue(Cols.Area));
                Delete.Where(new TField("Depto"), OperadoresFiltros.Igual, new TValue(Cols.Depto));
                Delete.Where(new TField("Seccion"), OperadoresFiltros.Igual, new TValue(Cols.Seccion));
                Delete.Where(new TField("Oficina"), OperadoresFiltros.Igual, new TValue(Cols.Oficina));
                Delete.Where(new TField("Provision"), OperadoresFiltros.Igual, new TValue(Cols.Provision));

                if (!Delete.Execute())
                {
                    Metodos.Save_Msg(this, Delete.MSG_Error, "Eliminar");

                    base.MsgError = Delete.MSG_Error;

                    lResult = false;
                }

                return lResult;
            }
            catch (Exception e)
            {
                Metodos.Save_Msg(this, e.Message, "Eliminar");

                base.MsgError = e.Message;

                return false;
            }
        }

        /// <summary>
        /// Loads the single row matching the full key in Cols back into Cols. It returns true only
        /// when the query opens and yields at least one row; otherwise it returns false with a
        /// message.
        /// </summary>
        public bool ListKey()
        {
            try
            {
                TRegCtasProvision Col = new TRegCtasProvision();
                TQuery Query = new TQuery(_Transaccion.Conexion);

                Query.Selected(new TField("A", "Empresa"));
                Query.Selected(new TField("A", "Area"));
                Query.Selected(new TField("A", "Depto"));
                Query.Selected(new TField("A", "Seccion"));
                Query.Selected(new TField("A", "Oficina"));
                Query.Selected(new TField("A", "Provision"));
                Query.Selected(new TField("A", "CtaContable"));
                Query.Selected(new TField("A", "Centro_Costo"));
                Query.Selected(new TField("A", "Usuario_Modifica"));
                Query.Selected(new TField("A", "Usuario_Fecha_Actualiza"));
                // These constant empty-string columns carry the names that Record_Col reads
                // without checking, so the result table has every column it needs even though this
                // table holds no descriptions.
                Query.Selected(new TValue("", "Descripcion"));
                Query.Selected(new TValue("", "Centro_CostoStr"));
                Query.Selected(new TValue("", "Centro_CostoNom"));
                Query.Selected(new TValue("", "CtaContableStr"));
                Query.Selected(new TValue("", "CtaContableNom"));
                // Centro_Costo2 to 5 are selected here, but their Str/Nom names are not, so
                // Record_Col fills those texts with "" and sets DebeGuardar to -1 because that
                // column is absent.
                Query.Selected(new TField("A", "Centro_Costo2"));
                Query.Selected(new TField("A", "Centro_Costo3"));
                Query.Selected(new TField("A", "Centro_Costo4"));
                Query.Selected(new TField("A", "Centro_Costo5"));

                Query.From(new TFrom("Pl_CtasProvision", "A", true));

                Query.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                Query.Where(new TField("A", "Area"), OperadoresFiltros.Igual, new TValue(Cols.Area));
                Query.Where(new TField("A", "Depto"), OperadoresFiltros.Igual, new TValue(Cols.Depto));
                Query.Where(new TField("A", "Seccion"), OperadoresFiltros.Igual, new TValue(Cols.Seccion));
                Query.Where(new TField("A", "Oficina"), OperadoresFiltros.Igual, new TValue(Cols.Oficina));
                Query.Where(new TField("A", "Provision"), OperadoresFiltros.Igual, new TValue(Cols.Provision));

                // Open failing and Open returning no rows are separate cases: the first reports
                // the query's error, the second the "not found" message.
                if (Query.Open())
                {
                    if (Query.RowCount > 0)
                    {
                        // The old result is replaced before loading: _Eof is reset, Clear() is
                        // called, and the new table is added so that Record_Load can read it as
                        // Tables[0].
                        base._Eof = false;
                        Clear();
                        base._Data.Tables.Add(Query.Data);

                        // Only the first row is read, so if the key matched more than one row the
                        // rest are ignored.
                        Record_Load();

                        return true;
                    }
                    else
                    {
                        // In the not-found case the logged text is the fixed message, while
                        // MsgError takes Query.MSG_Error.
                        Metodos.Save_Msg(this, "No se encontró el registro", "ListKey");

                        base.MsgError = Query.MSG_Error;

                        return false;
                    }
                }
                else
                {
                    Metodos.Save_Msg(this, Query.MSG_Error, "ListKey");

                    base.MsgError = Query.MSG_Error;

                    return false;
                }
            }
            catch (Exception e)
            {
                Metodos.Save_Msg(this, e.Message, "ListKey");

                base.MsgError = e.Message;

                return false;
            }
        }

        /// <summary>
        /// Inserts one Pl_CtasProvision row built from all key and value fields of Cols, with the
        /// timestamp taken from TGetDate; returns true when Execute succeeds.
        /// </summary>
        public bool Guardar()
        {
            try
            {
                bool lResult = true;
                TInsert Insert = new TInsert(_Transaccion.Conexion);

                Insert.Table = "Pl_CtasProvision";

                Insert.Into("Empresa", new TValue(Cols.Empresa));
                Insert.Into("Area", new TValue(Cols.Area));
                Insert.Into("Depto", new TValue(Cols.Depto));
                Insert.Into("Seccion", new TValue(Cols.Seccion));
                Insert.Into("Oficina", new TValue(Cols.Oficina));
                Insert.Into("Provision", new TValue(Cols.Provision));
                Insert.Into("CtaContable", new TValue(Cols.CtaContable));
                Insert.Into("Centro_Costo", new TValue(Cols.Centro_Costo));
                Insert.Into("Usuario_Modifica", new TValue(Cols.Usuario_Modifica));
                Insert.Into("Usuario_Fecha_Actualiza", new TGetDate());
                // Centro_Costo2 to 5 are written as they are in Cols; when a record was loaded
                // from a result without those columns, Record_Col had set them to 0.
                Insert.Into("Centro_Costo2", new TValue(Cols.Centro_Costo2));
                Insert.Into("Centro_Costo3", new TValue(Cols.Centro_Costo3));
                Insert.Into("Centro_Costo4", new TValue(Cols.Centro_Costo4));
                Insert.Into("Centro_Costo5", new TValue(Cols.Centro_Costo5));

                // An insert that Execute rejects, for example one with an existing key, is
                // reported through MsgError and a false result, not through an exception.
                if (!Insert.Execute())
                {
                    Metodos.Save_Msg(this, Insert.MSG_Error, "Guardar");

                    base.MsgError = Insert.MSG_Error;

                    lResult = false;
                }

                return lResult;
            }
            catch (Exception e)
            {
                Metodos.Save_Msg(this, e.Message, "Guardar");

                base.MsgError = e.Message;

                return false;
            }
        }

        /// <summary>
        /// Lists the mapping rows into ColsList, filtering only on the key columns of pParam whose
        /// value is above zero.
        /// </summary>
        public bool Listar(ParamFilter pParam)
        {
            try
            {
                List<TRegCtasProvision> col = new List<TRegCtasProvision>();
                TQuery Query = new TQuery(_Transaccion.Conexion);

                Query.Selected(new TField("A", "Empresa"));
                Query.Selected(new TField("A", "Area"));
                Query.Selected(new TField("A", "Depto"));
                Query.Selected(new TField("A", "Seccion"));
                Query.Selected(new TField("A", "Oficina"));
                Query.Selected(new TField("A", "Provision"));
                Query.Selected(new TField("A", "CtaContable"));
                Query.Selected(new TField("A", "Centro_Costo"));
                Query.Selected(new TField("A", "Usuario_Modifica"));
                Query.Selected(new TField("A", "Usuario_Fecha_Actualiza"));
                Query.Selected(new TValue("", "Descripcion"));
                Query.Selected(new TValue("", "Centro_CostoStr"));
                Query.Selected(new TValue("", "Centro_CostoNom"));
                Query.Selected(new TValue("", "CtaContableStr"));
                Query.Selected(new TValue("", "CtaContableNom"));
                Query.Selected(new TField("A", "Centro_Costo2"));
                Query.Selected(new TField("A", "Centro_Costo3"));
                Query.Selected(new TField("A", "Centro_Costo4"));
                Query.Selected(new TField("A", "Centro_Costo5"));

                Query.From(new TFrom("Pl_CtasProvision", "A", true));

                // A value of 0 or less leaves that column unfiltered. For example, Empresa = 3
                // with every other field 0 gives a single filter, Empresa = 3, and lists all rows
                // of company 3; all zeros list the whole table.
                if (pParam.Empresa > 0)
                    Query.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(pParam.Empresa));

                if (pParam.Area > 0)
                    Query.Where(new TField("A", "Area"), OperadoresFiltros.Igual, new TValue(pParam.Area));

                if (pParam.Depto > 0)
                    Query.Where(new TField("A", "Depto"), OperadoresFiltros.Igual, new TValue(pParam.Depto));

                if (pParam.Seccion > 0)
                    Query.Where(new TField("A", "Seccion"), OperadoresFiltros.Igual, new TValue(pParam.Seccion));

                if (pParam.Oficina > 0)
                    Query.Where(new TField("A", "Oficina"), OperadoresFiltros.Igual, new TValue(pParam.Oficina));

                if (pParam.Provision > 0)
                    Query.Where(new TField("A", "Provision"), OperadoresFiltros.Igual, new TValue(pParam.Provision));

                // On success the rows are appended through Record_Load_List; when there are no
                // rows, false is returned with a message that is not passed to Save_Msg.
                if (Query.Open())
                {
                    if (Query.RowCount > 0)
                    {
                        base._Eof = false;
                        Clear();
                        base._Data.Tables.Add(Query.Data);

                        Record_Load_List();

                        return true;
                    }
                    else
                    {
                        base.MsgError = "No hay datos por mostrar";

                        return false;
                    }
                }
                else
                {
                    Metodos.Save_Msg(this, Query.MSG_Error, "Listar");

                    base.MsgError = Query.MSG_Error;

                    return false;
                }
            }
            catch (Exception e)
            {
                Metodos.Save_Msg(this, e.Message, "Listar");

                base.MsgError = e.Message;

                return false;
            }
        }

        /// <summary>
        /// Builds one row per provision of the company for the office given in Cols. It merges the
        /// saved mapping, where one exists, with fallbacks taken from the provision's own expense
        /// account, and loads the result into ColsList.
        /// </summary>
        public bool Listar_CtasProvisionContables()
        {
            try
            {
                bool lResult = true;
                TQuery Query = new TQuery(_Transaccion.Conexion);

                // Pl_Provisiones P is the driving table. Right-joining PL_Oficinas on Empresa
                // pairs each office with every provision of the same company; the Where clauses
                // below then narrow it to the single office in Cols.
                TJoin JPlOficinas = new TJoin(TTipoJoin.Right, "PL_Oficinas", "C");
                JPlOficinas.Where(new TField("C", "Empresa"), OperadoresFiltros.Igual, new TField("P", "Empresa"));

                // The saved mapping B is left-joined on the full six-column key, so a provision
                // with no saved row still appears, with every B column null.
                TJoin JCtasProvision = new TJoin(TTipoJoin.Left, "Pl_CtasProvision", "B");
                JCtasProvision.Where(new TField("B", "Empresa"), OperadoresFiltros.Igual, new TField("C", "Empresa"));
                JCtasProvision.Where(new TField("B", "Area"), OperadoresFiltros.Igual, new TField("C", "Area"));
                JCtasProvision.Where(new TField("B", "Depto"), OperadoresFiltros.Igual, new TField("C", "Depto"));
                JCtasProvision.Where(new TField("B", "Seccion"), OperadoresFiltros.Igual, new TField("C", "Seccion"));
                JCtasProvision.Where(new TField("B", "Oficina"), OperadoresFiltros.Igual, new TField("C", "Id"));
                JCtasProvision.Where(new TField("B", "Provision"), OperadoresFiltros.Igual, new TField("P", "Id"));

                // These left joins look up the code and name of the saved cost centre (D) and of
                // the saved account (E); they give nulls when B is missing or points to an unknown
                // id.
                TJoin JCatalogo_Centro_Costo = new TJoin(TTipoJoin.Left, "Catalogo_Centro_Costo", "D");
                JCatalogo_Centro_Costo.Where(new TField("D", "Empresa"), OperadoresFiltros.Igual, new TField("C", "Empresa"));
                JCatalogo_Centro_Costo.Where(new TField("D", "ID"), OperadoresFiltros.Igual, new TField("B", "Centro_Costo"));

                TJoin JCatalogo1 = new TJoin(TTipoJoin.Left, "Catalogo", "E");
                JCatalogo1.Where(new TField("E", "Empresa"), OperadoresFiltros.Igual, new TField("B", "Empresa"));
                JCatalogo1.Where(new TField("E", "ID"), OperadoresFiltros.Igual, new TField("B", "CtaContable"));

                // An inner join on the provision's Cuenta_Gasto: a provision whose expense account
                // has no row in Catalogo for the company is dropped from the result altogether.
                TJoin JCatalogo2 = new TJoin(TTipoJoin.Inner, "Catalogo", "F");
                JCatalogo2.Where(new TField("F", "Empresa"), OperadoresFiltros.Igual, new TField("P", "Empresa"));
                JCatalogo2.Where(new TField("F", "ID"), OperadoresFiltros.Igual, new TField("P", "Cuenta_Gasto"));

                // Aliases G, H, J and K repeat the D lookup for Centro_Costo2 to 5, each one keyed
                // on its own column of B.
                TJoin JCatalogo_Centro_Costo2 = new TJoin(TTipoJoin.Left, "Catalogo_Centro_Costo", "G");
                JCatalogo_Centro_Costo2.Where(new TField("G", "Empresa"), OperadoresFiltros.Igual, new TField("B", "Empresa"));
                JCatalogo_Centro_Costo2.Where(new TField("G", "ID"), OperadoresFiltros.Igual, new TField("B", "Centro_Costo2"));

                TJoin JCatalogo_Centro_Costo3 = new TJoin(TTipoJoin.Left, "Catalogo_Centro_Costo", "H");
                JCatalogo_Centro_Costo3.Where(new TField("H", "Empresa"), OperadoresFiltros.Igual, new TField("B", "Empresa"));
                JCatalogo_Centro_Costo3.Where(new TField("H", "ID"), OperadoresFiltros.Igual, new TField("B", "Centro_Costo3"));

                TJoin JCatalogo_Centro_Costo4 = new TJoin(TTipoJoin.Left, "Catalogo_Centro_Costo", "J");
                JCatalogo_Centro_Costo4.Where(new TField("J", "Empresa"), OperadoresFiltros.Igual, new TField("B", "Empresa"));
                JCatalogo_Centro_Costo4.Where(new TField("J", "ID"), OperadoresFiltros.Igual, new TField("B", "Centro_Costo4"));

                TJoin JCatalogo_Centro_Costo5 = new TJoin(TTipoJoin.Left, "Catalogo_Centro_Costo", "K");
                JCatalogo_Centro_Costo5.Where(new TField("K", "Empresa"), OperadoresFiltros.Igual, new TField("B", "Empresa"));
                JCatalogo_Centro_Costo5.Where(new TField("K", "ID"), OperadoresFiltros.Igual, new TField("B", "Centro_Costo5"));

                Query.Selected(new TField("C", "Empresa"));
                Query.Selected(new TField("C", "Area"));
                Query.Selected(new TField("C", "Depto"));
                Query.Selected(new TField("C", "Seccion"));
                Query.Selected(new TField("C", "Id", "Oficina"));
                Query.Selected(new TField("P", "Id", "Provision"));
                // Unsaved numeric ids come back as -1, not null, so that Record_Col's Field<int>
                // reads do not meet DBNull, which would throw.
                Query.Selected(new TIsNull(new TField("B", "CtaContable", "CtaContable"), new TValue(-1), "CtaContable"));
                Query.Selected(new TIsNull(new TField("B", "Centro_Costo", "Centro_Costo"), new TValue(-1), "Centro_Costo"));
                // The user is fixed to an empty string and the timestamp to the current date,
                // because many rows here have no saved record to take them from.
                Query.Selected(new TValue("", "Usuario_Modifica"));
                Query.Selected(new TGetDate("Usuario_Fecha_Actualiza"));
                Query.Selected(new TField("P", "Descripcion"));
                Query.Selected(new TIsNull(new TField("D", "Centro_Costo", "Centro_CostoStr"), new TValue(""), "Centro_CostoStr"));
                Query.Selected(new TIsNull(new TField("D", "Nombre", "Centro_CostoNom"), new TValue(""), "Centro_CostoNom"));
                // Account code and name fall back from the saved account (E) to the provision's
                // expense account (F). For example, a provision with Cuenta_Gasto 40 and no saved
                // row shows the Catalogo code and name of id 40, while CtaContable stays -1.
                Query.Selected(new TIsNull(new TField("E", "Cuenta", "CtaContableStr"), new TField("F", "Cuenta", "CtaContableStr"), "CtaContableStr"));
                Query.Selected(new TIsNull(new TField("E", "Nombre", "CtaContableNom"), new TField("F", "Nombre", "CtaContableNom"), "CtaContableNom"));
                // DebeGuardar reads the same B.CtaContable with the same -1 fallback, so a value
                // of -1 marks rows with no saved account. It is the only query here that supplies
                // this column to Record_Col.
                Query.Selected(new TIsNull(new TField("B", "CtaContable", "CtaContable"), new TValue(-1), "DebeGuardar"));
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

                Query.From(new TFrom("Pl_Provisiones", "P", true));
                Query.From(JPlOficinas);
                Query.From(JCtasProvision);
                Query.From(JCatalogo_Centro_Costo);
                Query.From(JCatalogo1);
                Query.From(JCatalogo2);
                Query.From(JCatalogo_Centro_Costo2);
                Query.From(JCatalogo_Centro_Costo3);
                Query.From(JCatalogo_Centro_Costo4);
                Query.From(JCatalogo_Centro_Costo5);


                // The company filter is on P while the other four are on the office C; Oficina is
                // matched against C.Id, which is also the column selected as Oficina.
                Query.Where(new TField("P", "Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                Query.Where(new TField("C", "Area"), OperadoresFiltros.Igual, new TValue(Cols.Area));
                Query.Where(new TField("C", "Depto"), OperadoresFiltros.Igual, new TValue(Cols.Depto));
                Query.Where(new TField("C", "Seccion"), OperadoresFiltros.Igual, new TValue(Cols.Seccion));
                Query.Where(new TField("C", "Id"), OperadoresFiltros.Igual, new TValue(Cols.Oficina));

                // Rows are sorted by provision ascending, then by Cuenta_Gasto and Centro_Costo
                // descending.
                Query.OrdenBy(new TField("", "Provision"), TipoOrden.Ascendente);
                Query.OrdenBy(new TField("P", "Cuenta_Gasto"), TipoOrden.Descendente);
                Query.OrdenBy(new TField("", "Centro_Costo"), TipoOrden.Descendente);

                if (Query.Open())
                {
                    if (Query.RowCount > 0)
                    {
                        base._Eof = false;
                        Clear();
                        base._Data.Tables.Add(Query.Data);

                        // As in Listar, the rows go to ColsList. The failure paths log under the
                        // name "Listar", not this method's own name.
                        Record_Load_List();

                        lResult = true;
                    }
                    else
                    {
                        base.MsgError = "No hay datos por mostrar";

                        lResult = false;
                    }
                }
                else
                {
                    Metodos.Save_Msg(this, Query.MSG_Error, "Listar");

                    base.MsgError = Query.MSG_Error;

                    lResult = false;
                }

                return lResult;
            }
            catch (Exception e)
            {
                Metodos.Save_Msg(this, e.Message, "Listar");

                base.MsgError = e.Message;

                return false;
            }
        }

        /// <summary>
        /// Builds a UNION of two queries over the office in Cols and loads the combined rows into
        /// ColsList. The first query reads the saved mappings with their catalog texts; the second
        /// reads mapped offices with the provision's Cuenta_Gasto as the account.
        /// </summary>
        public bool Listar_CtasProvisionContablesAnterior()
        {
            try
            {
                bool lResult = true;
                TQuery Query = new TQuery(_Transaccion.Conexion);
                // TUnion holds both queries and is what actually opens; Query and Query2 are only
                // added to it and never opened on their own.
                TUnion Union = new TUnion(_Transaccion.Conexion);
                TQuery Query2 = new TQuery(_Transaccion.Conexion);

                // In the first part, C is the saved mapping table joined to the provision by
                // Empresa and Provision. The inner joins to D and E keep only rows whose cost
                // centre and account both exist in the catalogs.
                TJoin JCtasProvision = new TJoin(TTipoJoin.Right, "Pl_CtasProvision", "C");
                JCtasProvision.Where(new TField("C", "Empresa"), OperadoresFiltros.Igual, new TField("P", "Empresa"));
                JCtasProvision.Where(new TField("C", "Provision"), OperadoresFiltros.Igual, new TField("P", "Id"));

                TJoin JCatalogo_Centro_Costo = new TJoin(TTipoJoin.Inner, "Catalogo_Centro_Costo", "D");
                JCatalogo_Centro_Costo.Where(new TField("D", "Empresa"), OperadoresFiltros.Igual, new TField("C", "Empresa"));
                JCatalogo_Centro_Costo.Where(new TField("D", "ID"), OperadoresFiltros.Igual, new TField("C", "Centro_Costo"));

                TJoin JCatalogo = new TJoin(TTipoJoin.Inner, "Catalogo", "E");
                JCatalogo.Where(new TField("E", "Empresa"), OperadoresFiltros.Igual, new TField("C", "Empresa"));
                JCatalogo.Where(new TField("E", "ID"), OperadoresFiltros.Igual, new TField("C", "CtaContable"));

                // Both parts select a constant Ordene of 1 and the same column list in the same
                // order, which lets the union line them up. Centro_Costo2 to 5 are absent, so
                // Record_Col sets them to 0.
                Query.Selected(new TValue(1, "Ordene"));
                Query.Selected(new TField("C", "Empresa"));
                Query.Selected(new TField("C", "Area"));
                Query.Selected(new TField("C", "Depto"));
                Query.Selected(new TField("C", "Seccion"));
                Query.Selected(new TField("C", "Oficina"));
                Query.Selected(new TField("P", "Id", "Provision"));
                Query.Selected(new TField("C", "CtaContable"));
                Query.Selected(new TField("C", "Centro_Costo"));
                Query.Selected(new TValue(0, "Usuario_Modifica"));
                Query.Selected(new TGetDate("Usuario_Fecha_Actualiza"));
                Query.Selected(new TField("P", "Descripcion"));
                Query.Selected(new TField("D", "Centro_Costo", "Centro_CostoStr"));
                Query.Selected(new TField("D", "Nombre", "Centro_CostoNom"));
                Query.Selected(new TField("E", "Cuenta", "CtaContableStr"));
                Query.Selected(new TField("E", "Nombre", "CtaContableNom"));

                Query.From(new TFrom("Pl_Provisiones", "P", true));
                Query.From(JCtasProvision);
                Query.From(JCatalogo_Centro_Costo);
                Query.From(JCatalogo);

                // Here the office filters apply to the mapping table's columns, so only provisions
                // that already have a saved row for this office are returned.
                Query.Where(new TField("C", "Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                Query.Where(new TField("C", "Area"), OperadoresFiltros.Igual, new TValue(Cols.Area));
                Query.Where(new TField("C", "Depto"), OperadoresFiltros.Igual, new TValue(Cols.Depto));
                Query.Where(new TField("C", "Seccion"), OperadoresFiltros.Igual, new TValue(Cols.Seccion));
                Query.Where(new TField("C", "Oficina"), OperadoresFiltros.Igual, new TValue(Cols.Oficina));

                // In the second part, C is the office table again and B is the saved mapping,
                // inner-joined on the full key, so again only offices with a saved mapping
                // contribute rows.
                TJoin JPlOficinas = new TJoin(TTipoJoin.Right, "PL_Oficinas", "C");
                JPlOficinas.Where(new TField("C", "Empresa"), OperadoresFiltros.Igual, new TField("P", "Empresa"));

                TJoin JCtasProvision2 = new TJoin(TTipoJoin.Inner, "Pl_CtasProvision", "B");
                JCtasProvision2.Where(new TField("B", "Empresa"), OperadoresFiltros.Igual, new TField("C", "Empresa"));
                JCtasProvision2.Where(new TField("B", "Area"), OperadoresFiltros.Igual, new TField("C", "Area"));
                JCtasProvision2.Where(new TField("B", "Depto"), OperadoresFiltros.Igual, new TField("C", "Depto"));
                JCtasProvision2.Where(new TField("B", "Seccion"), OperadoresFiltros.Igual, new TField("C", "Seccion"));
                JCtasProvision2.Where(new TField("B", "Oficina"), OperadoresFiltros.Igual, new TField("C", "Id"));
                JCtasProvision2.Where(new TField("B", "Provision"), OperadoresFiltros.Igual, new TField("P", "Id"));

                TJoin JCatalogo_Centro_Costo2 = new TJoin(TTipoJoin.Inner, "Catalogo_Centro_Costo", "D");
                JCatalogo_Centro_Costo2.Where(new TField("D", "Empresa"), OperadoresFiltros.Igual, new TField("C", "Empresa"));
                JCatalogo_Centro_Costo2.Where(new TField("D", "ID"), OperadoresFiltros.Igual, new TField("C", "Centro_Costo"));

                TJoin JCatalogo2 = new TJoin(TTipoJoin.Inner, "Catalogo", "E");
                JCatalogo2.Where(new TField("E", "Empresa"), OperadoresFiltros.Igual, new TField("P", "Empresa"));
                JCatalogo2.Where(new TField("E", "ID"), OperadoresFiltros.Igual, new TField("P", "CtaContable"));

                Query2.Selected(new TValue(1, "Ordene"));
                Query2.Selected(new TField("C", "Empresa"));
                Query2.Selected(new TField("C", "Area"));
                Query2.Selected(new TField("C", "Depto"));
                Query2.Selected(new TField("C", "Seccion"));
                Query2.Selected(new TField("C", "Oficina"));
                Query2.Selected(new TField("P", "Id", "Provision"));
                // In this part the account column is the provision's Cuenta_Gasto, not the saved
                // account, while the cost centre is read from alias C.
                Query2.Selected(new TField("P", "Cuenta_Gasto", "CtaContable"));
                Query2.Selected(new TField("C", "Centro_Costo"));
                Query2.Selected(new TValue("", "Usuario_Modifica"));
                Query2.Selected(new TGetDate("Usuario_Fecha_Actualiza"));
                Query2.Selected(new TField("P", "Descripcion"));

                Query2.Selected(new TField("D", "Centro_Costo", "Centro_CostoStr"));
                Query2.Selected(new TField("D", "Nombre", "Centro_CostoNom"));
                Query2.Selected(new TField("E", "Cuenta", "CtaContableStr"));
                Query2.Selected(new TField("E", "Nombre", "CtaContableNom"));

                Query2.From(new TFrom("Pl_Provisiones", "P", true));
                Query2.From(JPlOficinas);
                Query2.From(JCtasProvision2);
                Query2.From(JCatalogo_Centro_Costo2);
                Query2.From(JCatalogo2);

                Query2.Where(new TField("P", "Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                Query2.Where(new TField("C", "Area"), OperadoresFiltros.Igual, new TValue(Cols.Area));
                Query2.Where(new TField("C", "Depto"), OperadoresFiltros.Igual, new TValue(Cols.Depto));
                Query2.Where(new TField("C", "Seccion"), OperadoresFiltros.Igual, new TValue(Cols.Seccion));
                Query2.Where(new TField("C", "Oficina"), OperadoresFiltros.Igual, new TValue(Cols.Oficina));

                // The sort on Ordene and then Provision is attached to Query2, the last query
                // added to the union.
                Query2.OrdenBy(new TField("Ordene"), TipoOrden.Ascendente);
                Query2.OrdenBy(new TField("", "Provision"), TipoOrden.Ascendente);

                Union.AddSql(Query);
                Union.AddSql(Query2);

                // Open is called on the union, and its Data table is added to _Data as the one
                // that Record_Load_List reads.
                if (Union.Open())
                {
                    if (Union.RowCount > 0)
                    {
                        base._Eof = false;
                        Clear();
                        base._Data.Tables.Add(Union.Data);

                        Record_Load_List();

                        lResult = true;
                    }
                    else
                    {
                        base.MsgError = "No hay datos por mostrar";

                        lResult = false;
                    }
                }
                else
                {
                    Metodos.Save_Msg(this, Union.MSG_Error, "Listar");

                    base.MsgError = Union.MSG_Error;

                    lResult = false;
                }

                return lResult;
            }
            catch (Exception e)
            {
                Metodos.Save_Msg(this, e.Message, "Listar");

                base.MsgError = e.Message;

                return false;
            }
        }


        #region Private

        /// <summary>
        /// Turns every row of the first table in _Data into a record and appends it to ColsList. It
        /// depends on callers having added the fresh query table right after calling Clear().
        /// </summary>
        private void Record_Load_List()
        {
            foreach (var item in base._Data.Tables[0].Rows)
            {
                TRegCtasProvision Col = new TRegCtasProvision();

                // Record_Col also assigns the record it builds to Cols, so this loop leaves Cols
                // holding the last row's record.
                Col = Record_Col((System.Data.DataRow)item);

                ColsList.Add(Col);
            }
        }

        /// <summary>
        /// Fills Cols from the first row of the first table in _Data. With no rows, Rows[0] throws,
        /// but ListKey calls it only after checking RowCount &gt; 0.
        /// </summary>
        private void Record_Load()
        {
            Cols = new TRegCtasProvision();
            Cols = Record_Col(base._Data.Tables[0].Rows[0]);
        }

        /// <summary>
        /// Maps one DataRow to a new record, which is both stored in Cols and returned.
        /// </summary>
        private TRegCtasProvision Record_Col(DataRow pItem)
        {
            Cols = new TRegCtasProvision();
            // These reads expect the columns to exist and hold a value; Field<int> throws on a
            // missing column or on DBNull, which is why every query above selects all of them.
            Cols.Empresa = pItem.Field<int>("Empresa");
            Cols.Area = pItem.Field<int>("Area");
            Cols.Depto = pItem.Field<int>("Depto");
            Cols.Seccion = pItem.Field<int>("Seccion");
            Cols.Oficina = pItem.Field<int>("Oficina");
            Cols.Provision = pItem.Field<int>("Provision");
            Cols.CtaContable = pItem.Field<int>("CtaContable");
            Cols.Centro_Costo = pItem.Field<int>("Centro_Costo");
            // Field<string> returns null for DBNull, so text columns may come back null; the
            // numeric ones may not.
            Cols.Usuario_Modifica = pItem.Field<string>("Usuario_Modifica");
            Cols.Usuario_Fecha_Actualiza = pItem.Field<DateTime>("Usuario_Fecha_Actualiza");
            Cols.Descripcion = pItem.Field<string>("Descripcion");
            Cols.Centro_CostoStr = pItem.Field<string>("Centro_CostoStr");
            Cols.Centro_CostoNom = pItem.Field<string>("Centro_CostoNom");
            Cols.CtaContableStr = pItem.Field<string>("CtaContableStr");
            Cols.CtaContableNom = pItem.Field<string>("CtaContableNom");
            // Optional columns are checked with Columns.Contains first, so one mapper serves
            // results with different column sets: DebeGuardar defaults to -1, the extra
            // cost-centre ids to 0 and their texts to "".
            Cols.DebeGuardar = (pItem.Table.Columns.Contains("DebeGuardar")) ? pItem.Field<int>("DebeGuardar") : -1;
            Cols.Centro_Costo2 = (pItem.Table.Columns.Contains("Centro_Costo2")) ? pItem.Field<int>("Centro_Costo2") : 0;
            Cols.Centro_Costo3 = (pItem.Table.Columns.Contains("Centro_Costo3")) ? pItem.Field<int>("Centro_Costo3") : 0;
            Cols.Centro_Costo4 = (pItem.Table.Columns.Contains("Centro_Costo4")) ? pItem.Field<int>("Centro_Costo4") : 0;
            Cols.Centro_Costo5 = (pItem.Table.Columns.Contains("Centro_Costo5")) ? pItem.Field<int>("Centro_Costo5") : 0;
            Cols.Centro_CostoStr2 = (pItem.Table.Columns.Contains("Centro_CostoStr2")) ? pItem.Field<string>("Centro_CostoStr2") : "";
            Cols.Centro_CostoNom2 = (pItem.Table.Columns.Contains("Centro_CostoNom2")) ? pItem.Field<string>("Centro_CostoNom2") : "";
            Cols.Centro_CostoStr3 = (pItem.Table.Columns.Contains("Centro_CostoStr3")) ? pItem.Field<string>("Centro_CostoStr3") : "";
            Cols.Centro_CostoNom3 = (pItem.Table.Columns.Contains("Centro_CostoNom3")) ? pItem.Field<string>("Centro_CostoNom3") : "";
            Cols.Centro_CostoStr4 = (pItem.Table.Columns.Contains("Centro_CostoStr4")) ? pItem.Field<string>("Centro_CostoStr4") : "";
            Cols.Centro_CostoNom4 = (pItem.Table.Columns.Contains("Centro_CostoNom4")) ? pItem.Field<string>("Centro_CostoNom4") : "";
            Cols.Centro_CostoStr5 = (pItem.Table.Columns.Contains("Centro_CostoStr5")) ? pItem.Field<string>("Centro_CostoStr5") : "";
            Cols.Centro_CostoNom5 = (pItem.Table.Columns.Contains("Centro_CostoNom5")) ? pItem.Field<string>("Centro_CostoNom5") : "";

            return Cols;
        }

        #endregion

        /// <summary>
        /// Runs the PL_Consecutivo stored procedure for Cols.Empresa and returns the integer in the
        /// first column of its first row, or -1 when the call fails or throws.
        /// </summary>
        public int Next_Identity()
        {
            try
            {
                int lConsecutivo = -1;
                TStoreProcedure SP = new TStoreProcedure(_Transaccion.Conexion);

                // ResultData asks for the procedure's result set in SP.Data, which is read below.
                SP.ResultData = true;
                SP.SpName = "PL_Consecutivo";
                SP.Param(new TValue(Cols.Empresa), TTipoParamSP.Input);
                
                if (SP.Execute())
                {
                    // The result is stored in _Data under the name "Consecutivo", next to any
                    // query table already there.
                    SP.Data.TableName = "Consecutivo";

                    // An older "Consecutivo" table is removed first, because
                    // DataTableCollection.Add throws DuplicateNameException when a table of that
                    // name is already present.
                    if (_Data.Tables.Contains("Consecutivo"))
                        _Data.Tables.Remove("Consecutivo");

                    _Data.Tables.Add(SP.Data);

                    // When the procedure returns no rows, Rows[0] throws. The catch below then
                    // logs it and returns -1, so a caller cannot tell this case apart from any
                    // other failure.
                    lConsecutivo = SP.Data.Rows[0].Field<int>(0);
                }
                else
                {
                    // A failed Execute sets MsgError but, unlike the exception path, does not call
                    // Save_Msg.
                    MsgError = SP.MSG_Error;

                    lConsecutivo = -1;
                }

                return lConsecutivo;
            }
            catch (Exception e)
            {
                // -1 is the failure result throughout, so callers have to check for it before
                // using the value as an id.
                Metodos.Save_Msg(this, e.Message, "Next_Identity");
                MsgError = e.Message;
                return -1;
            }
        }
    }
}
