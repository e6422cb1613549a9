/*
 * Reads and writes one company's self-service parameters: a single row in
 * RH_Parametros_Autogestion and its mailbox rows in RH_Parametros_Autogestion_Buzon. ListKey loads
 * the parameter row into cols and attaches the mailboxes through ListKeyBuzones. Guardar and
 * Modificar insert or update that row from cols, Guardar_Buzon inserts one mailbox from Cols, and
 * Eliminar_Buzon deletes the mailboxes of cols.Empresa. All statements run on the connection of
 * the inherited _Transaccion. Each public method catches exceptions and reports failure by
 * returning false, with the message in cols.MsgError (ListKey) or the inherited MsgError (the
 * others).
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using WELVAVEX.AccesoDatos;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Mensajes;

namespace WELVAVEX.Planillas
{
    public class TParamAutogestion : WELVAVEX.AccesoTablas.TManagerTable
    {
        /// <summary>
        /// Parameter row shared by the methods: ListKey fills it, Guardar and Modificar read it,
        /// and Eliminar_Buzon takes only its Empresa.
        /// </summary>
        public WELVAVEX.AccesoTablas.TRegParamAutogestion cols { get; set; }
        /// <summary>
        /// Single mailbox row read by Guardar_Buzon; the constructor does not create it, so the
        /// caller must assign Cols before calling that method.
        /// </summary>
        public WELVAVEX.AccesoTablas.TRegParamAutogestion_Buzon Cols { get; set; }

        public TParamAutogestion(Acceso_Generico pConexion)
            : base(pConexion)
        {
            // Created empty here so ListKey can assign into it and Guardar or Modificar can be
            // filled by the caller.
            cols = new TRegParamAutogestion();
        }

        /// <summary>
        /// Selects the parameter columns for pEmpresa and copies only the first returned row into
        /// cols. Any other rows are ignored. Returns false with cols.MsgError set when the query
        /// fails, when no row exists for the company, or when any step throws.
        /// </summary>
        public bool ListKey(int pEmpresa)
        {
            try
            {
                TQuery cBusqueda = new TQuery(_Transaccion.Conexion);
                cBusqueda.Selected(new TField("A", "Empresa"));
                cBusqueda.Selected(new TField("A", "UbicacionImagen"));
                cBusqueda.Selected(new TField("A", "ComentarioInicio"));
                cBusqueda.Selected(new TField("A", "CantidadAnos"));
                cBusqueda.Selected(new TField("A", "Dias_Anular"));
                cBusqueda.Selected(new TField("A", "RutaAplicacion"));
                cBusqueda.Selected(new TField("A", "Fecha_Actualizacion"));
                cBusqueda.Selected(new TField("A", "CorreoSalida"));
                cBusqueda.Selected(new TField("A", "CorreoAsunto"));
                cBusqueda.Selected(new TField("A", "CorreoDestinatarioEnvios"));
                cBusqueda.From(new TFrom("RH_Parametros_Autogestion", "A", true));
                cBusqueda.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(pEmpresa));
                if (cBusqueda.Open())
                {
                    if (cBusqueda.RowCount > 0)
                    {
                        // Field<T> with a value type (Empresa, CantidadAnos, Dias_Anular,
                        // Fecha_Actualizacion) throws on a database NULL; the catch below turns
                        // that into false. CantidadAnos is read as Int16, so the column's type
                        // must map to a 16-bit integer or the cast fails the same way.
                        cols.Empresa = cBusqueda.Data.Rows[0].Field<Int32>("Empresa");
                        cols.UbicacionImagen = cBusqueda.Data.Rows[0].Field<String>("UbicacionImagen");
                        cols.ComentarioInicio = cBusqueda.Data.Rows[0].Field<String>("ComentarioInicio");
                        cols.CantidadAnos = cBusqueda.Data.Rows[0].Field<Int16>("CantidadAnos");
                        cols.RutaAplicacion = cBusqueda.Data.Rows[0].Field<String>("RutaAplicacion");
                        cols.DiasAnular = cBusqueda.Data.Rows[0].Field<Int32>("Dias_Anular");
                        cols.FechaActualizacion = cBusqueda.Data.Rows[0].Field<DateTime>("Fecha_Actualizacion");
                        cols.CorreoSalida = cBusqueda.Data.Rows[0].Field<String>("CorreoSalida");
                        cols.CorreoAsunto = cBusqueda.Data.Rows[0].Field<String>("CorreoAsunto");
                        // Mailboxes are loaded between the other fields. If ListKeyBuzones throws,
                        // the fields above already hold the new values, CorreoDestinatarioEnvios
                        // keeps its previous value, and the method returns false.
                        cols.Buzones = ListKeyBuzones(pEmpresa);
                        cols.CorreoDestinatarioEnvios = cBusqueda.Data.Rows[0].Field<String>("CorreoDestinatarioEnvios");
                    }
                    else
                    {
                        cols.MsgError = "No hay parámetros definidos";
                        return false;
                    }
                }
                else
                {
                    cols.MsgError = cBusqueda.MSG_Error;
                    return false;
                }
                return true;
            }
            catch (Exception e)
            {
                cols.MsgError = e.Message;
                return false;
            }
        }

        /// <summary>
        /// Builds one TRegParamAutogestion_Buzon per row for pEmpresa and returns an empty list
        /// when there are none. Unlike the public methods it throws on a failed query, so the
        /// failure reaches ListKey's catch and ends up in cols.MsgError.
        /// </summary>
        private List<WELVAVEX.AccesoTablas.TRegParamAutogestion_Buzon> ListKeyBuzones(int pEmpresa)
        {
            try
            {
                List<WELVAVEX.AccesoTablas.TRegParamAutogestion_Buzon> Datos = new List<WELVAVEX.AccesoTablas.TRegParamAutogestion_Buzon>();
                TQuery cBusqueda = new TQuery(_Transaccion.Conexion);
                cBusqueda.Selected(new TField("A", "Empresa"));
                cBusqueda.Selected(new TField("A", "Destinatario"));
                cBusqueda.Selected(new TField("A", "Correo"));
                cBusqueda.Selected(new TField("A", "Usuario_Modifica"));
                cBusqueda.From(new TFrom("RH_Parametros_Autogestion_Buzon", "A", true));
                cBusqueda.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(pEmpresa));
                if (cBusqueda.Open())
                {
                    if (cBusqueda.RowCount > 0)
                    {
                        foreach (DataRow cRow in cBusqueda.Data.Rows)
                        {
                            WELVAVEX.AccesoTablas.TRegParamAutogestion_Buzon r = new WELVAVEX.AccesoTablas.TRegParamAutogestion_Buzon();
                            r.Empresa = cRow.Field<Int32>("Empresa");
                            r.Destinatario = cRow.Field<String>("Destinatario");
                            r.Correo = cRow.Field<String>("Correo");
                            r.Usuario_Modifica = cRow.Field<String>("Usuario_Modifica");
                            Datos.Add(r);
                        }
                    }
                }
                else
                {
                    // Raised inside the try, so the catch below rethrows it as a new Exception
                    // carrying only the message.
                    throw new Exception(cBusqueda.MSG_Error);
                }
                return Datos;
            }
            catch (Exception e)
            {
                throw new Exception(e.Message);
            }
        }

        /// <summary>
        /// Inserts a new parameter row built from cols. Fecha_Actualizacion comes from TGetDate,
        /// not from cols.FechaActualizacion, and Usuario_Modifica is not written. On failure the
        /// message is logged through Metodos.Save_Msg under "Guardar" and copied into MsgError.
        /// </summary>
        public bool Guardar()
        {
            try
            {
                bool result = true;
                TInsert cInsert = new TInsert(_Transaccion.Conexion);
                cInsert.Table = "RH_Parametros_Autogestion";
                cInsert.Into("Empresa", new TValue(cols.Empresa));
                cInsert.Into("UbicacionImagen", new TValue(cols.UbicacionImagen));
                cInsert.Into("ComentarioInicio", new TValue(cols.ComentarioInicio));
                cInsert.Into("CantidadAnos", new TValue(cols.CantidadAnos));
                cInsert.Into("CorreoSalida", new TValue(cols.CorreoSalida));
                cInsert.Into("CorreoAsunto", new TValue(cols.CorreoAsunto));
                cInsert.Into("CorreoDestinatarioEnvios", new TValue(cols.CorreoDestinatarioEnvios));
                cInsert.Into("RutaAplicacion", new TValue(cols.RutaAplicacion));
                cInsert.Into("Dias_Anular", new TValue(cols.DiasAnular));
                cInsert.Into("Fecha_Actualizacion", new TGetDate());

                if (!cInsert.Execute())
                {
                    Metodos.Save_Msg(this, cInsert.MSG_Error, "Guardar");
                    base.MsgError = cInsert.MSG_Error;
                    result = false;
                }
                return result;
            }
            catch (Exception e)
            {
                Metodos.Save_Msg(this, e.Message, "Guardar");
                base.MsgError = e.Message;
                return false;
            }
        }

        /// <summary>
        /// Updates the row whose Empresa equals cols.Empresa. Empresa is only in the filter and not
        /// in the set list, so this method cannot move a row to another company. Both
        /// Fecha_Actualizacion and Usuario_Fecha_Actualiza are set from TGetDate, and
        /// Usuario_Modifica is taken from cols.
        /// </summary>
        public bool Modificar()
        {
            try
            {
                bool result = true;
                TUpdate cUpdate = new TUpdate(_Transaccion.Conexion);
                cUpdate.Table = "RH_Parametros_Autogestion";
                cUpdate.SetValue("UbicacionImagen", new TValue(cols.UbicacionImagen));
                cUpdate.SetValue("ComentarioInicio", new TValue(cols.ComentarioInicio));
                cUpdate.SetValue("CantidadAnos", new TValue(cols.CantidadAnos));
                cUpdate.SetValue("CorreoSalida", new TValue(cols.CorreoSalida));
                cUpdate.SetValue("CorreoAsunto", new TValue(cols.CorreoAsunto));
                cUpdate.SetValue("CorreoDestinatarioEnvios", new TValue(cols.CorreoDestinatarioEnvios));
                cUpdate.SetValue("RutaAplicacion", new TValue(cols.RutaAplicacion));
                cUpdate.SetValue("Dias_Anular", new TValue(cols.DiasAnular));
                cUpdate.SetValue("Fecha_Actualizacion", new TGetDate());
                cUpdate.SetValue("Usuario_Modifica", new TValue(cols.Usuario_Modifica));
                cUpdate.SetValue("Usuario_Fecha_Actualiza", new TGetDate());
                // The TField here has no table alias, unlike the aliased fields ListKey uses with
                // its TFrom.
                cUpdate.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(cols.Empresa));


                if (!cUpdate.Execute())
                {
                    Metodos.Save_Msg(this, cUpdate.MSG_Error, "Modificar");
                    base.MsgError = cUpdate.MSG_Error;
                    result = false;
                }
                return result;

            }
            catch (Exception e)
            {
                Metodos.Save_Msg(this, e.Message, "Modificar");
                base.MsgError = e.Message;
                return false;
            }
        }

        /// <summary>
        /// Inserts one mailbox row from Cols, stamping both date columns with TGetDate. Errors are
        /// logged under "Guardar", the same label Guardar uses, so log entries from the two methods
        /// share that name.
        /// </summary>
        public bool Guardar_Buzon()
        {
            try
            {
                bool result = true;
                TInsert cInsert = new TInsert(_Transaccion.Conexion);
                cInsert.Table = "RH_Parametros_Autogestion_Buzon";
                cInsert.Into("Empresa", new TValue(Cols.Empresa));
                cInsert.Into("Destinatario", new TValue(Cols.Destinatario));
                cInsert.Into("Correo", new TValue(Cols.Correo));
                cInsert.Into("Fecha_Actualizacion", new TGetDate());
                cInsert.Into("Usuario_Modifica", new TValue(Cols.Usuario_Modifica));
                cInsert.Into("Usuario_Fecha_Actualiza", new TGetDate());

                if (!cInsert.Execute())
                {
                    Metodos.Save_Msg(this, cInsert.MSG_Error, "Guardar");
                    base.MsgError = cInsert.MSG_Error;
                    result = false;
                }
                return result;
            }
            catch (Exception e)
            {
                Metodos.Save_Msg(this, e.Message, "Guardar");
                base.MsgError = e.Message;
                return false;
            }
        }

        /// <summary>
        /// Deletes by company only, so every mailbox row whose Empresa equals cols.Empresa is
        /// removed at once. The key comes from cols, not from Cols, so cols.Empresa must be set,
        /// either by ListKey or by the caller, before this runs.
        /// </summary>
        public bool Eliminar_Buzon()
        {
            try
            {
                bool result = true;
                TDelete cDelete = new TDelete(_Transaccion.Conexion);
                cDelete.Table = "RH_Parametros_Autogestion_Buzon";
                cDelete.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(cols.Empresa));
                if (!cDelete.Execute())
                {
                    Metodos.Save_Msg(this, cDelete.MSG_Error, "Eliminar Buzon");
                    base.MsgError = cDelete.MSG_Error;
                    result = false;
                }
                return result;
            }
            catch (Exception e)
            {
                Metodos.Save_Msg(this, e.Message, "Eliminar Buzon");
                base.MsgError = e.Message;
                return false;
            }
        }
    }
}
