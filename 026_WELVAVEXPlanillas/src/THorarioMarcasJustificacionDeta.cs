/*
 * Reads and writes rows of the PLMarca_Justificacion_Horario_Detalle table over the inherited
 * transaction connection, and converts between those rows and TRegHorarioMarcasJustificacionDeta
 * records. Reads fill the inherited _Data set, and one mapping routine turns each row into a
 * record that lands in Cols (ListKey) or ColsList (Listar). Writes take their records from
 * ColsList: Guardar inserts each one under a caller-supplied identifier. Modificar updates each
 * record that a four-column key lookup finds and passes the others to GuardarNoExistentes. The
 * public methods catch exceptions and report failure by returning false, with text left in
 * MsgError.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using WELVAVEX.AccesoDatos;
using WELVAVEX.AccesoTablas;

namespace WELVAVEX.Planillas
{
    /// <summary>
    /// Cols and ColsList serve as inputs for writes and as outputs for reads, so a read replaces
    /// anything a caller had staged in them.
    /// </summary>
    public class THorarioMarcasJustificacionDeta : TManagerTable
    {
        #region Atributos

        /// <summary>
        /// Single-record slot: ListKey reads only its Empresa as the filter and then overwrites it
        /// with the mapped row, and Record_Col also reassigns it on every row it maps.
        /// </summary>
        public TRegHorarioMarcasJustificacionDeta Cols { get; set; }
        /// <summary>
        /// Input for Guardar and Modificar, output of Listar.
        /// </summary>
        public List<TRegHorarioMarcasJustificacionDeta> ColsList { get; set; }

        #endregion

        #region "Constructores"

        public THorarioMarcasJustificacionDeta(Acceso_Generico pConexion) : base(pConexion)
        {
            Cols = new TRegHorarioMarcasJustificacionDeta();
            ColsList = new List<TRegHorarioMarcasJustificacionDeta>();
            // Both collections start empty, so Guardar or Modificar on a fresh instance runs no
            // statements and returns true.
            MsgError = "";
        }

        #endregion

        /// <summary>
        /// Loads the justification detail lines for the value in Cols.Empresa and maps only the
        /// first returned row into Cols. Returns false both when the query fails and when it finds
        /// no rows.
        /// </summary>
        public bool ListKey() {

            try {
                var i = new TRegHorario();
                var query = new TQuery(_Transaccion.Conexion);

                query.Selected(new TField("A", "Empresa"));
                query.Selected(new TField("A", "Empleado"));
                query.Selected(new TField("A", "Justificacion"));
                query.Selected(new TField("A", "JustificacionID"));
                query.Selected(new TField("A", "JustificacionDetalleID"));
                query.Selected(new TField("A", "Estado"));
                query.Selected(new TField("A", "HorasLaborables"));
                query.Selected(new TField("A", "HorasLaboradas"));
                query.Selected(new TField("A", "FechaMarca"));
                query.Selected(new TField("A", "Dia"));

                query.From(new TFrom( "PLMarca_Justificacion_Horario_Detalle", "A", true));

                // Empresa is the only filter and no order is set, so when a company has several
                // detail lines, whichever row the query returns first becomes Cols.
                query.Where((new TField("A", "Empresa")), OperadoresFiltros.Igual, (new TValue(Cols.Empresa)));

                if (query.Open())
                {
                    if (query.RowCount > 0)
                    {
                        _Eof = false;
                        // Record_Load reads the first table of _Data, so this result is expected
                        // at index 0 after the inherited Clear runs.
                        Clear();
                        _Data.Tables.Add(query.Data);
                        Record_Load();

                        return true;
                    }
                    else
                    {
                        Mensajes.Metodos.Save_Msg(this, "No se encontró el registro", "ListKey");
                        // MsgError takes the query's own error text here, not the not-found
                        // message that was just logged.
                        MsgError = query.MSG_Error;
                        return false;
                    }
                }
                else
                {
                    Mensajes.Metodos.Save_Msg(this, query.MSG_Error, "ListKey");
                    MsgError = query.MSG_Error;
                    return false;
                }
            }
            catch (System.Exception err)
            {
                Mensajes.Metodos.Save_Msg(this, err.Message, "ListKey");
                MsgError = err.Message;
                return false;
            } 
        }

        /// <summary>
        /// Inserts every record in ColsList, with HorarioID as JustificacionID for all of them. A
        /// failed row does not stop the loop, so later rows are still attempted and MsgError keeps
        /// the last failure. Example: three records where the second insert fails means the first
        /// and third are written and the result is false.
        /// </summary>
        public bool Guardar(int HorarioID) {
            try
            {
                bool bs_Return = true;

                var q_Insert = new TInsert(_Transaccion.Conexion);

                foreach (TRegHorarioMarcasJustificacionDeta item in ColsList)
                {
                    // The table is named again on each pass because q_Insert.Clear runs at the end
                    // of the previous pass.
                    q_Insert.Table = "PLMarca_Justificacion_Horario_Detalle";

                    q_Insert.Into("Empresa", new TValue(item.Empresa));
                    q_Insert.Into("Empleado", new TValue(item.Empleado));
                    // The record's own JustificacionID is ignored here, unlike
                    // GuardarNoExistentes, which keeps it.
                    q_Insert.Into("JustificacionID", new TValue(HorarioID));
                    q_Insert.Into("JustificacionDetalleID", new TValue(item.JustificacionDetalleID));
                    // Neither read selects or maps Semana, so this column only carries what the
                    // caller set on the record.
                    q_Insert.Into("Semana", new TValue(item.Semana));
                    q_Insert.Into("Dia", new TValue(item.Dia));
                    q_Insert.Into("FechaMarca", new TValue(item.FechaMarca));
                    q_Insert.Into("Estado", new TValue(item.Estado));
                    q_Insert.Into("HorasLaborables", new TValue(item.HorasLaborables));
                    q_Insert.Into("HorasLaboradas", new TValue(item.HorasLaboradas));
                    q_Insert.Into("Justificacion", new TValue(item.Justificacion));

                    if (!q_Insert.Execute())
                    {
                        Mensajes.Metodos.Save_Msg(this, q_Insert.MSG_Error, "Insertar");
                        MsgError = q_Insert.MSG_Error;
                        bs_Return = false;
                    }

                    // Clear runs whether Execute succeeded or not, before the next record's values
                    // are added.
                    q_Insert.Clear();
                }

                return bs_Return;
            }
            catch (Exception err)
            {
                Mensajes.Metodos.Save_Msg(this, err.Message, "Insertar");
                MsgError = err.Message;

                return false;

            } 
        }


        /// <summary>
        /// Same column list and per-row error handling as Guardar, but each row keeps its own
        /// JustificacionID. Modificar uses it to insert the records its lookup did not find.
        /// </summary>
        public bool GuardarNoExistentes(List<TRegHorarioMarcasJustificacionDeta> pPendientes) {
            try
            {
                bool bs_Return = true;

                var q_Insert = new TInsert(_Transaccion.Conexion);

                foreach (TRegHorarioMarcasJustificacionDeta item in pPendientes)
                {
                    q_Insert.Table = "PLMarca_Justificacion_Horario_Detalle";

                    q_Insert.Into("Empresa", new TValue(item.Empresa));
                    q_Insert.Into("Empleado", new TValue(item.Empleado));
                    q_Insert.Into("JustificacionID", new TValue(item.JustificacionID));
                    q_Insert.Into("JustificacionDetalleID", new TValue(item.JustificacionDetalleID));
                    q_Insert.Into("Semana", new TValue(item.Semana));
                    q_Insert.Into("Dia", new TValue(item.Dia));
                    q_Insert.Into("FechaMarca", new TValue(item.FechaMarca));
                    q_Insert.Into("Estado", new TValue(item.Estado));
                    q_Insert.Into("HorasLaborables", new TValue(item.HorasLaborables));
                    q_Insert.Into("HorasLaboradas", new TValue(item.HorasLaboradas));
                    q_Insert.Into("Justificacion", new TValue(item.Justificacion));

                    if (!q_Insert.Execute())
                    {
                        Mensajes.Metodos.Save_Msg(this, q_Insert.MSG_Error, "Insertar");
                        MsgError = q_Insert.MSG_Error;
                        bs_Return = false;
                    }

                    q_Insert.Clear();
                }

                return bs_Return;
            }
            catch (Exception err)
            {
                Mensajes.Metodos.Save_Msg(this, err.Message, "Insertar");
                MsgError = err.Message;

                return false;
            }
        }

        /// <summary>
        /// Two phases. Each record in ColsList is looked up by Empresa, Empleado, JustificacionID
        /// and JustificacionDetalleID, and a match gets its non-key columns updated in place.
        /// Records without a match are collected and inserted together afterward. Example: detail
        /// IDs 1, 2 and 3 where only 1 and 2 exist give two updates, then one insert for 3.
        /// </summary>
        public bool Modificar(int HorarioID) {
            try
            {
                bool bs_Return = true;
                List<TRegHorarioMarcasJustificacionDeta> pPendientes = new List<TRegHorarioMarcasJustificacionDeta>();

                var q_Update = new TUpdate(_Transaccion.Conexion);

                foreach (TRegHorarioMarcasJustificacionDeta item in ColsList)
                {
                    // ExisteDetalle also returns false when its query fails to open or throws, so
                    // such a record goes to the insert pass instead of being updated.
                    if (ExisteDetalle(item))
                    {
                        q_Update.Table = "PLMarca_Justificacion_Horario_Detalle";

                        q_Update.SetValue("Semana", new TValue(item.Semana));
                        q_Update.SetValue("Dia", new TValue(item.Dia));
                        q_Update.SetValue("FechaMarca", new TValue(item.FechaMarca));
                        q_Update.SetValue("Estado", new TValue(item.Estado));
                        q_Update.SetValue("HorasLaborables", new TValue(item.HorasLaborables));
                        q_Update.SetValue("HorasLaboradas", new TValue(item.HorasLaboradas));
                        q_Update.SetValue("Justificacion", new TValue(item.Justificacion));

                        // These four conditions repeat ExisteDetalle's key, so the update touches
                        // exactly the rows the lookup counted.
                        q_Update.Where((new TField("Empresa")), OperadoresFiltros.Igual, (new TValue(item.Empresa)));
                        q_Update.Where((new TField("Empleado")), OperadoresFiltros.Igual, (new TValue(item.Empleado)));
                        q_Update.Where((new TField("JustificacionID")), OperadoresFiltros.Igual, (new TValue(item.JustificacionID)));
                        q_Update.Where((new TField("JustificacionDetalleID")), OperadoresFiltros.Igual, (new TValue(item.JustificacionDetalleID)));

                        if (!q_Update.Execute())
                        {
                            Mensajes.Metodos.Save_Msg(this, q_Update.MSG_Error, "Insertar");
                            MsgError = q_Update.MSG_Error;
                            bs_Return = false;
                        }

                        // Clear runs only in the update branch, so records queued for insertion
                        // leave the builder untouched.
                        q_Update.Clear();
                    }
                    else
                    {
                        pPendientes.Add(item);
                    }
                }


                if (pPendientes.Count > 0)
                {
                    // GuardarNoExistentes sets its own specific MsgError on failure, and the
                    // generic text below then replaces it.
                    if (!GuardarNoExistentes(pPendientes))
                    {
                        Mensajes.Metodos.Save_Msg(this, "Error al insertar pendientes", "Modificar - Ingreso de no existentes");
                        MsgError = "Error al insertar pendientes";
                        bs_Return = false;
                    }
                }

                return bs_Return;
            }
            catch (Exception err)
            {
                Mensajes.Metodos.Save_Msg(this, err.Message, "Insertar");
                MsgError = err.Message;

                return false;
            }
        }

        /// <summary>
        /// Loads every justification detail line with no filter into ColsList, emptied first, one
        /// mapped record per row. An empty table returns false, with no message logged.
        /// </summary>
        public bool Listar()
        {
            try
            {
                // ColsList is emptied before the query, so it stays empty after a failed open, an
                // empty table or an exception.
                ColsList.Clear();
                var i = new List<TRegHorario> ();
                var query = new TQuery(_Transaccion.Conexion);

                query.Selected(new TField("A", "Empresa"));
                query.Selected(new TField("A", "Empleado"));
                query.Selected(new TField("A", "Justificacion"));
                query.Selected(new TField("A", "JustificacionID"));
                query.Selected(new TField("A", "JustificacionDetalleID"));
                query.Selected(new TField("A", "Estado"));
                query.Selected(new TField("A", "HorasLaborables"));
                query.Selected(new TField("A", "HorasLaboradas"));
                query.Selected(new TField("A", "FechaMarca"));
                query.Selected(new TField("A", "Dia"));

                query.From(new TFrom("PLMarca_Justificacion_Horario_Detalle", "A", true));

               

                if (query.Open())
                {
                    if (query.RowCount > 0)
                    {
                        _Eof = false;
                        Clear();
                        
                        _Data.Tables.Add(query.Data);
                        Record_Load_List();

                        return true;
                    }
                    else
                    {

                        // Unlike ListKey, the empty case sets MsgError but logs nothing through
                        // Save_Msg.
                        MsgError =  "No hay datos por mostrar";
                        return false;
                    }
                }
                else
                {
                    Mensajes.Metodos.Save_Msg(this, query.MSG_Error, "Listar");
                    MsgError = query.MSG_Error;
                    return false;
                }


            }
            catch (Exception err)
            {
                Mensajes.Metodos.Save_Msg(this, err.Message, "Listar");
                MsgError = err.Message;
                return false;
            } 
        }

        /// <summary>
        /// Returns true when at least one row matches the four-column key. No rows and a failed
        /// open both return false without a message, and only an exception logs one.
        /// </summary>
        private bool ExisteDetalle(TRegHorarioMarcasJustificacionDeta item) {
            try
            {
                var query = new TQuery(_Transaccion.Conexion);

                query.Selected(new TField("A", "JustificacionID"));

                query.From(new TFrom("PLMarca_Justificacion_Horario_Detalle", "A", true));

                query.Where((new TField("Empresa")), OperadoresFiltros.Igual, (new TValue(item.Empresa)));
                query.Where((new TField("Empleado")), OperadoresFiltros.Igual, (new TValue(item.Empleado)));
                query.Where((new TField("JustificacionID")), OperadoresFiltros.Igual, (new TValue(item.JustificacionID)));
                query.Where((new TField("JustificacionDetalleID")), OperadoresFiltros.Igual, (new TValue(item.JustificacionDetalleID)));

                // Only the presence of rows matters; the selected JustificacionID value is never
                // read.
                if (query.Open())
                {
                    if (query.RowCount > 0)
                    {
                        return true;
                    }
                    else
                    {
                        return false;
                    }
                }
                else
                {
                    return false;
                }
            }
            catch (Exception err)
            {
                Mensajes.Metodos.Save_Msg(this, err.Message, "Next_Identity");
                MsgError = err.Message;
                return false;

            } 
        }

        #region "Privados"

        /// <summary>
        /// Appends to ColsList, which Listar empties first. Because Record_Col reassigns Cols, Cols
        /// ends up holding the last row.
        /// </summary>
        private void Record_Load_List()
        {
            foreach (System.Data.DataRow item in _Data.Tables[0].Rows)
            {
                TRegHorarioMarcasJustificacionDeta vT = new TRegHorarioMarcasJustificacionDeta();

                vT = Record_Col(item);
                ColsList.Add(vT);
            }
        }

        /// <summary>
        /// Maps only row 0 of the first table. Callers must guarantee at least one row, as ListKey
        /// does with RowCount &gt; 0, or Rows[0] throws.
        /// </summary>
        private void Record_Load() {
            Cols = new TRegHorarioMarcasJustificacionDeta();
            Cols = Record_Col(_Data.Tables[0].Rows[0]);
        }

        /// <summary>
        /// Field&lt;T&gt; with a non-nullable T such as int or DateTime throws on a database NULL.
        /// A null Empresa, Empleado, either ID, either hour count or FechaMarca therefore aborts
        /// the whole load in the caller's catch, while null strings map to null.
        /// </summary>
        private TRegHorarioMarcasJustificacionDeta Record_Col(System.Data.DataRow pItem) 
        {
            // A new instance per row keeps the ColsList entries distinct. Reusing one object would
            // make every list entry the same record holding the last row's values.
            Cols = new TRegHorarioMarcasJustificacionDeta();

            Cols.Empresa = pItem.Field<int>("Empresa");
            Cols.Empleado = pItem.Field<int>("Empleado");

            Cols.Justificacion = pItem.Field<string>("Justificacion");
            Cols.JustificacionID = pItem.Field<int>("JustificacionID");
            Cols.JustificacionDetalleID = pItem.Field<int>("JustificacionDetalleID");

            Cols.Estado = pItem.Field<string>("Estado");
            Cols.HorasLaborables = pItem.Field<int>("HorasLaborables");
            Cols.HorasLaboradas = pItem.Field<int>("HorasLaboradas");

            Cols.FechaMarca = pItem.Field<DateTime>("FechaMarca");
            Cols.Dia = pItem.Field<string>("Dia");

            return Cols;
        }

        /// <summary>
        /// Returns the highest JustificacionID in the PLMarca_Justificacion_Horario_Encabezado
        /// table plus one. Example: a maximum of 41 gives 42. A failed open returns 1, and an
        /// exception returns -1 after logging.
        /// </summary>
        private int Next_Identity()
        {
            try
            {
                var query = new TQuery(_Transaccion.Conexion);

                // The CONVERT to SMALLINT makes the maximum come back as a 16-bit value, which is
                // why it is read below with Field<short>.
                query.Selected(new TMax(new TField("CONVERT(SMALLINT, A.JustificacionID)"), "Maximo"));
                query.From(new TFrom("PLMarca_Justificacion_Horario_Encabezado", "A", true));

                if (query.Open())
                {
                    // MAX over an empty table yields NULL, which arrives as DBNull. Field<short>
                    // would throw on it, so an empty table starts numbering at 1.
                    if (System.DBNull.Value == query.Data.Rows[0]["Maximo"])
                        return 1;
                    else
                      return query.Data.Rows[0].Field<short>("Maximo") + 1;
                }
                else
                {
                    return 1;
                }
            }
            catch (Exception err)
            {
                Mensajes.Metodos.Save_Msg(this, err.Message, "Next_Identity");
                MsgError = err.Message;

                return -1;

            } 
        }

        #endregion
    }
}
