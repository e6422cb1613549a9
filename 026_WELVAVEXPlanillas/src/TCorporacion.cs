/*
 * Reads and writes rows of the Corporacion table through the transaction connection held by the
 * TManagerTable base. Listar builds a SELECT whose conditions come only from the fields the caller
 * filled in. Guardar inserts a row after asking GetNext_Identity for the next id, so the id the
 * caller passes in is ignored on insert. Modificar and Eliminar find their row by Corporacion_Id
 * alone. On failure, each method logs the query's error through Metodos.Save_Msg, copies it into
 * MsgError, and returns false, an empty list or -1.
 */
using System;
using System.Data;
using System.Collections.Generic;
using WELVAVEX.AccesoTablas;
using WELVAVEX.AccesoDatos;
using WELVAVEX.Comunicaciones;
using WELVAVEX.Mensajes;

namespace WELVAVEX.Planillas
{
    public class TCorporacion : TManagerTable
    {
        public TCorporacion(Acceso_Generico pconexion)
            : base(pconexion)
        {
        }
		
        /// <summary>
        /// Uses pCorporacion as a filter template. For example, Corporacion_Id 3 with Nombre "X"
        /// and every other string null or empty adds two equality conditions. Id 0 with all strings
        /// empty adds none, so the query lists the whole table. Corporacion_Fecha_Actualizacion is
        /// never used as a filter.
        /// </summary>
        public List<TRegCorporacion> Listar(TRegCorporacion pCorporacion)
        {
            List<TRegCorporacion> resultado = new List<TRegCorporacion>();
            TQuery Consulta = new TQuery(_Transaccion.Conexion);

            Consulta.Selected(new TField("A", "Corporacion_Id"));
            Consulta.Selected(new TField("A", "Corporacion_Nombre"));
            Consulta.Selected(new TField("A", "Corporacion_Direccion"));
            Consulta.Selected(new TField("A", "Corporacion_Email"));
            Consulta.Selected(new TField("A", "Corporacion_Fax"));
            Consulta.Selected(new TField("A", "Corporacion_Telefono"));
            Consulta.Selected(new TField("A", "Corporacion_Site"));
            Consulta.Selected(new TField("A", "Corporacion_Fecha_Actualizacion"));
            Consulta.Selected(new TField("A", "Corporacion_CedulaJuridica"));

            Consulta.From(new TFrom("Corporacion", "A", true));
            // Ids of zero or below count as "no filter", so a negative id cannot narrow the query.
            if (pCorporacion.Corporacion_Id > 0)
            {
                 Consulta.Where(new TField("A", "Corporacion_Id"), OperadoresFiltros.Igual, new TValue(pCorporacion.Corporacion_Id));
            }

            if (pCorporacion.Corporacion_Nombre != null && pCorporacion.Corporacion_Nombre != "")
            {
                 Consulta.Where(new TField("A", "Corporacion_Nombre"), OperadoresFiltros.Igual, new TValue(pCorporacion.Corporacion_Nombre));
            }
            if (pCorporacion.Corporacion_Direccion != null && pCorporacion.Corporacion_Direccion != "")
            {
                 Consulta.Where(new TField("A", "Corporacion_Direccion"), OperadoresFiltros.Igual, new TValue(pCorporacion.Corporacion_Direccion));
            }
            if (pCorporacion.Corporacion_Email != null && pCorporacion.Corporacion_Email != "")
            {
                 Consulta.Where(new TField("A", "Corporacion_Email"), OperadoresFiltros.Igual, new TValue(pCorporacion.Corporacion_Email));
            }
            if (pCorporacion.Corporacion_Fax != null && pCorporacion.Corporacion_Fax != "")
            {
                 Consulta.Where(new TField("A", "Corporacion_Fax"), OperadoresFiltros.Igual, new TValue(pCorporacion.Corporacion_Fax));
            }
            if (pCorporacion.Corporacion_Telefono != null && pCorporacion.Corporacion_Telefono != "")
            {
                 Consulta.Where(new TField("A", "Corporacion_Telefono"), OperadoresFiltros.Igual, new TValue(pCorporacion.Corporacion_Telefono));
            }
            if (pCorporacion.Corporacion_Site != null && pCorporacion.Corporacion_Site != "")
            {
                 Consulta.Where(new TField("A", "Corporacion_Site"), OperadoresFiltros.Igual, new TValue(pCorporacion.Corporacion_Site));
            }
            if (pCorporacion.Corporacion_CedulaJuridica != null && pCorporacion.Corporacion_CedulaJuridica != "")
            {
                 Consulta.Where(new TField("A", "Corporacion_CedulaJuridica"), OperadoresFiltros.Igual, new TValue(pCorporacion.Corporacion_CedulaJuridica));
            }

            // When Open fails the returned list is still empty, just as for a query with no
            // matches. Callers can tell the two cases apart only through MsgError.
            if (Consulta.Open())
            {
                if (Consulta.RowCount > 0)
                {
                    foreach (DataRow row in Consulta.Data.Rows)
                    {
                        TRegCorporacion fila = new TRegCorporacion();
                        // The columns are read with fixed CLR types, so the database types must
                        // match: smallint for the id and a date/time type for Fecha_Actualizacion.
                        fila.Corporacion_Id = row.Field<short>("Corporacion_Id");
                        fila.Corporacion_Nombre = row.Field<string>("Corporacion_Nombre");
                        fila.Corporacion_Direccion = row.Field<string>("Corporacion_Direccion");
                        fila.Corporacion_Email = row.Field<string>("Corporacion_Email");
                        fila.Corporacion_Fax = row.Field<string>("Corporacion_Fax");
                        fila.Corporacion_Telefono = row.Field<string>("Corporacion_Telefono");
                        fila.Corporacion_Site = row.Field<string>("Corporacion_Site");
                        fila.Corporacion_Fecha_Actualizacion = row.Field<DateTime>("Corporacion_Fecha_Actualizacion");
                        fila.Corporacion_CedulaJuridica = row.Field<string>("Corporacion_CedulaJuridica");
                        resultado.Add(fila);
                    }       
                }
            }
            else
            {
                Metodos.Save_Msg(this, Consulta.MSG_Error, "Listar");
                MsgError = Consulta.MSG_Error;
            }

            return resultado;
        }
        /// <summary>
        /// Returns true unless Execute reports failure. The new id is not written back into
        /// pCorporacion, so a caller that needs it must query again.
        /// </summary>
        public Boolean Guardar(TRegCorporacion pCorporacion)
        {
            Boolean resultado = true;
            TInsert Insertar = new TInsert(_Transaccion.Conexion);
            Insertar.Table = "Corporacion";
            // GetNext_Identity runs its own query on the same connection before the insert
            // executes. If that query fails it yields -1, and that value is what goes into the
            // insert.
            Insertar.Into("Corporacion_Id", new TValue(GetNext_Identity(pCorporacion)));
            Insertar.Into("Corporacion_Nombre", new TValue(pCorporacion.Corporacion_Nombre));
            Insertar.Into("Corporacion_Direccion", new TValue(pCorporacion.Corporacion_Direccion));
            Insertar.Into("Corporacion_Email", new TValue(pCorporacion.Corporacion_Email));
            Insertar.Into("Corporacion_Fax", new TValue(pCorporacion.Corporacion_Fax));
            Insertar.Into("Corporacion_Telefono", new TValue(pCorporacion.Corporacion_Telefono));
            Insertar.Into("Corporacion_Site", new TValue(pCorporacion.Corporacion_Site));
            // The update date comes from TGetDate, not from pCorporacion, so any
            // Corporacion_Fecha_Actualizacion the caller sets is ignored here.
            Insertar.Into("Corporacion_Fecha_Actualizacion", new TGetDate());
            Insertar.Into("Corporacion_CedulaJuridica", new TValue(pCorporacion.Corporacion_CedulaJuridica));

            
            if (!Insertar.Execute())
            {
                Metodos.Save_Msg(this, Insertar.MSG_Error, "Guardar");
                MsgError = Insertar.MSG_Error;
                resultado=false;
            }
            return resultado;
        }
        /// <summary>
        /// Overwrites every editable column with pCorporacion's values, including null or empty
        /// strings. Callers must therefore pass the full record, not just the changed fields.
        /// Corporacion_Id is used only to find the row and is never changed.
        /// </summary>
        public Boolean Modificar(TRegCorporacion pCorporacion)
        {
            Boolean resultado = true;
            TUpdate Modificar = new TUpdate(_Transaccion.Conexion);
            Modificar.Table = "Corporacion";
            Modificar.SetValue("Corporacion_Nombre", new TValue(pCorporacion.Corporacion_Nombre));
            Modificar.SetValue("Corporacion_Direccion", new TValue(pCorporacion.Corporacion_Direccion));
            Modificar.SetValue("Corporacion_Email", new TValue(pCorporacion.Corporacion_Email));
            Modificar.SetValue("Corporacion_Fax", new TValue(pCorporacion.Corporacion_Fax));
            Modificar.SetValue("Corporacion_Telefono", new TValue(pCorporacion.Corporacion_Telefono));
            Modificar.SetValue("Corporacion_Site", new TValue(pCorporacion.Corporacion_Site));
            Modificar.SetValue("Corporacion_Fecha_Actualizacion", new TGetDate());
            Modificar.SetValue("Corporacion_CedulaJuridica", new TValue(pCorporacion.Corporacion_CedulaJuridica));

            // The field has no alias because the UPDATE names the table directly, unlike the
            // aliased "A" used in the queries.
            Modificar.Where(new TField("Corporacion_Id"), OperadoresFiltros.Igual, new TValue(pCorporacion.Corporacion_Id));
            if (!Modificar.Execute())
            {
               Metodos.Save_Msg(this, Modificar.MSG_Error, "Modificar");
               MsgError = Modificar.MSG_Error;
               resultado = false;
            }
            return resultado;
        }
        /// <summary>
        /// Only Corporacion_Id is read from pCorporacion, and the other fields are ignored. The
        /// return value reflects Execute alone and does not show whether a matching row existed.
        /// </summary>
        public Boolean Eliminar(TRegCorporacion pCorporacion)
        {
            Boolean resultado = true;
            TDelete borrar = new TDelete(_Transaccion.Conexion);
            borrar.Table = "Corporacion";
            borrar.Where(new TField("Corporacion_Id"), OperadoresFiltros.Igual, new TValue(pCorporacion.Corporacion_Id));
            if (!borrar.Execute())
            {
                Metodos.Save_Msg(this, borrar.MSG_Error, "Eliminar");
                MsgError = borrar.MSG_Error;
                resultado = false;
            }
            return resultado;
        }

        /// <summary>
        /// Computes MAX(Corporacion_Id) + 1 and ignores its parameter. For example, if the highest
        /// id is 7 it returns 8. It returns -1 when the query fails.
        /// </summary>
        public short GetNext_Identity(TRegCorporacion pCorporacion)
        {
            short resultado = -1;
            TMax Cantidad = new TMax(new TField("A", "Corporacion_Id"), "Maximo");
            TQuery Consulta = new TQuery(_Transaccion.Conexion);

            Consulta.Selected(Cantidad);
            Consulta.From(new TFrom("Corporacion", "A", true));

            if (Consulta.Open())
            {
                // MAX over an empty table yields a single row holding NULL, not zero rows, so
                // Rows[0] exists. That case starts numbering at 1.
                if (Consulta.Data.Rows[0].IsNull("Maximo"))
                {
                    resultado = 1;
                }
                else
                {
                    resultado = Consulta.Data.Rows[0].Field<short>("Maximo");
                    // The increment is done on a short, so a maximum of 32767 wraps to -32768
                    // instead of raising an error.
                    resultado++;
                }
                 
             }
             else
             {
                 Metodos.Save_Msg(this, Consulta.MSG_Error, "List");
                 MsgError = Consulta.MSG_Error;		   
             }
             return resultado;
        }
    }
}
