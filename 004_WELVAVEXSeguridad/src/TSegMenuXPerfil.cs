/*
 * Reads, inserts and deletes rows of the menu-by-profile table, where each row links a module id,
 * a menu id and an access-profile id with an update date. Every statement is built with the query,
 * insert and delete builders on the transaction connection, and the filter values come from a
 * TRegSegMenuXPerfil passed in. Results come back as a new list. Any failure is thrown as an
 * Exception that carries the builder's error text.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace WELVAVEX.Seguridad
{
    using global::WELVAVEX.AccesoTablas;
    using global::WELVAVEX.AccesoDatos;
    using global::System.Data;

    public class TSegMenuXPerfil : TManagerTable
    {
        public TSegMenuXPerfil(Acceso_Generico pConexion):base(pConexion)
        {
        }

        /// <summary>
        /// Returns the matching rows sorted by module id and then menu id. An id left at zero in
        /// pReg adds no filter, so a record with all three ids at zero returns the whole table.
        /// </summary>
        public List<TRegSegMenuXPerfil> getMenuXPerfil(TRegSegMenuXPerfil pReg)
        {
            List<TRegSegMenuXPerfil> lista = new List<TRegSegMenuXPerfil>();
            TQuery q = new TQuery(_Transaccion.Conexion);

            q.Selected(new TField("MxP", Seg_MenuXPerfil.Modulo_Id));
            q.Selected(new TField("MxP", Seg_MenuXPerfil.Menu_Id));
            q.Selected(new TField("MxP", Seg_MenuXPerfil.PerfilAcceso_ID));
            q.Selected(new TField("MxP", Seg_MenuXPerfil.MxR_Fec_Actualizacion));

            q.From( new TFrom(Seg_MenuXPerfil._NombreTabla,"MxP",true));
           
            // Example: ModuloID 2, MenuID 0 and PerfilAccesoID 9 add two equality conditions,
            // module 2 and profile 9, so every menu of that pair is returned.
            if (pReg.ModuloID != 0) { q.Where(new TField("MxP", Seg_MenuXPerfil.Modulo_Id),
                OperadoresFiltros.Igual,new TValue(pReg.ModuloID)); }

            if (pReg.MenuID != 0)
            {
                q.Where(new TField("MxP", Seg_MenuXPerfil.Menu_Id), OperadoresFiltros.Igual, new TValue(pReg.MenuID));
            }

            if (pReg.PerfilAccesoID != 0)
            {
                q.Where(new TField("MxP", Seg_MenuXPerfil.PerfilAcceso_ID), OperadoresFiltros.Igual, new TValue(pReg.PerfilAccesoID));
            }

            q.OrdenBy(new TField("MxP", Seg_MenuXPerfil.Modulo_Id), TipoOrden.Ascendente);
            q.OrdenBy(new TField("MxP", Seg_MenuXPerfil.Menu_Id), TipoOrden.Ascendente);

            // A failed Open throws with the query's message, while a successful Open with no rows
            // returns the empty list.
            if (q.Open())
            {
                if (q.Data.Rows.Count > 0)
                {
                    foreach (System.Data.DataRow r in q.Data.Rows)
                    {
                        TRegSegMenuXPerfil reg = new TRegSegMenuXPerfil();
                        // Field<T> needs the stored column type to match: module and menu ids are
                        // read as Int16 and the profile id as Int32. A null in any of these
                        // columns makes the read throw.
                        reg.ModuloID = r.Field<Int16>(Seg_MenuXPerfil.Modulo_Id);
                        reg.MenuID = r.Field<Int16>(Seg_MenuXPerfil.Menu_Id);
                        reg.PerfilAccesoID = r.Field<Int32>(Seg_MenuXPerfil.PerfilAcceso_ID);
                        reg.FechaActualizacion = r.Field<DateTime>(Seg_MenuXPerfil.MxR_Fec_Actualizacion);
                        lista.Add(reg);
                    }
                }
            }
            else
            {
                throw new Exception(q.MSG_Error);
            }
            return lista;
        }

        /// <summary>
        /// Returns true on success and throws otherwise, so it never returns false.
        /// </summary>
        public bool insertMenuXPerfil(TRegSegMenuXPerfil pReg)
        {
            TInsert r = new TInsert(_Transaccion.Conexion);
            r.Clear();
            r.Table = Seg_MenuXPerfil._NombreTabla;
            r.Into(Seg_MenuXPerfil.Modulo_Id, new TValue(pReg.ModuloID));
            r.Into(Seg_MenuXPerfil.Menu_Id, new TValue(pReg.MenuID));
            r.Into(Seg_MenuXPerfil.PerfilAcceso_ID, new TValue(pReg.PerfilAccesoID));
            // The update date comes from TGetDate, not from pReg.FechaActualizacion.
            r.Into(Seg_MenuXPerfil.MxR_Fec_Actualizacion, new TGetDate());
            if (r.Execute())
            {
                return true;
            }
            else
            {
                throw new Exception(r.MSG_Error);
            }
        }

        public bool deleteMenuXPerfil(TRegSegMenuXPerfil pReg)
        {
            bool flag = false;
            try
            {
                TDelete query = new TDelete(_Transaccion.Conexion);
                query.Table = Seg_MenuXPerfil._NombreTabla;

                if (pReg.ModuloID != 0) { query.Where(new TField(Seg_MenuXPerfil.Modulo_Id), OperadoresFiltros.Igual, new TValue(pReg.ModuloID)); }
                if (pReg.MenuID != 0) { query.Where(new TField(Seg_MenuXPerfil.Menu_Id), OperadoresFiltros.Igual, new TValue(pReg.MenuID)); }
                // The profile condition is added even when PerfilAccesoID is zero, unlike module
                // and menu. Example: Modulo 3, Menu 0 and Perfil 12 delete every menu of module 3
                // for profile 12.
                query.Where(new TField(Seg_MenuXPerfil.PerfilAcceso_ID), OperadoresFiltros.Igual, new TValue(pReg.PerfilAccesoID));

                if (query.Execute())
                {
                    flag = true;
                }
                else
                {
                    throw new Exception(query.MSG_Error);
                }
            }
            catch (Exception ex)
            {
                // Any failure, including the one thrown just above, reaches the caller as a new
                // plain Exception that keeps only the message text.
                throw new Exception(ex.Message);
            }
            return flag;
        }
    }
}
