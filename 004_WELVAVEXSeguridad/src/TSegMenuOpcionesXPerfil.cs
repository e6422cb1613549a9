/*
 * Queries, adds and removes the options assigned to an access profile in Seg_MenuOpcionesXPerfil.
 * Lookups join with Seg_MenuOpciones to return each option's name, image, validation flag and
 * Consecutivo. Unlike the Cols-based managers beside it, the methods keep no record state and
 * signal failure by throwing an Exception carrying the query's MSG_Error rather than returning
 * false. A filter key equal to zero is left out of the query, which widens both the lookup and the
 * delete.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;
using WELVAVEX.Mensajes;
using WELVAVEX.AccesoTablas;
using WELVAVEX.AccesoDatos;
using Welvavex.Parametros;

namespace WELVAVEX.Seguridad
{
    public class TSegMenuOpcionesXPerfil: TManagerTable
    {

        /// <summary>
        /// No Cols or ColsList is set up; each method receives its values in a
        /// TRegSegMenuOpcionesXPerfil argument.
        /// </summary>
        public TSegMenuOpcionesXPerfil(Acceso_Generico pConexion) : base(pConexion)
        {
           
        }

        #region Metodos Públicos     
        /// <summary>
        /// Returns options ordered by Modulo_Id, Menu_Id and Opcion_Id, filtered by each non-zero
        /// key of pReg. An empty list means no match, while a failed Open throws.
        /// </summary>
        public List<TRegSegMenuOpcionesXPerfil> getMenuOpcionesXPerfil(TRegSegMenuOpcionesXPerfil pReg)
        {
            List<TRegSegMenuOpcionesXPerfil> mDatos = new List<TRegSegMenuOpcionesXPerfil>();

            TQuery mConsulta = new TQuery(this._Transaccion.Conexion);
            mConsulta.Selected(new TField("MOxP", "Modulo_Id"));
            mConsulta.Selected(new TField("MOxP", "Menu_Id"));
            mConsulta.Selected(new TField("MOxP", "Opcion_Id"));
            mConsulta.Selected(new TField("MOxP", "PerfilAcceso_ID"));
            mConsulta.Selected(new TField("MOxP", "MOxP_Fec_Actualizacion"));
            mConsulta.Selected(new TField("MO", "Opcion_Nombre"));
            mConsulta.Selected(new TField("MO", "Opcion_Imagen"));
            mConsulta.Selected(new TField("MO", "Opcion_Validar"));
            mConsulta.Selected(new TField("MO", "Consecutivo"));
            mConsulta.From(new TFrom("Seg_MenuOpcionesXPerfil", "MOxP", true));
            // The three column equalities added below join the two tables, so only assignments
            // with a matching option row are returned.
            mConsulta.From(new TFrom("Seg_MenuOpciones", "MO", true));
            // The test is != 0, so negative ids still filter, unlike the > 0 checks used with
            // ParamFilter.
            if(pReg.ModuloID!= 0)
            {
                mConsulta.Where(new TField("MOxP", "Modulo_Id"), OperadoresFiltros.Igual, new TValue(pReg.ModuloID));
            }
            if(pReg.MenuID!= 0)
            {
                mConsulta.Where(new TField("MOxP", "Menu_Id"), OperadoresFiltros.Igual, new TValue(pReg.MenuID));
            }
            if(pReg.OpcionID!= 0)
            {
                mConsulta.Where(new TField("MOxP", "Opcion_Id"), OperadoresFiltros.Igual, new TValue(pReg.OpcionID));
            }
            if (pReg.PerfilAccesoID != 0)
            {
                mConsulta.Where(new TField("MOxP", "PerfilAcceso_ID"), OperadoresFiltros.Igual, new TValue(pReg.PerfilAccesoID));
            }
            mConsulta.Where(new TField("MO", "Modulo_Id"), OperadoresFiltros.Igual, new TField("MOxP", "Modulo_Id"));
            mConsulta.Where(new TField("MO", "Menu_Id"), OperadoresFiltros.Igual, new TField("MOxP", "Menu_Id"));
            mConsulta.Where(new TField("MO", "Opcion_Id"), OperadoresFiltros.Igual, new TField("MOxP", "Opcion_Id"));
            mConsulta.OrdenBy( new TField("MOxP", "Modulo_Id"),TipoOrden.Ascendente);
            mConsulta.OrdenBy(new TField("MOxP", "Menu_Id"), TipoOrden.Ascendente);
            mConsulta.OrdenBy(new TField("MOxP", "Opcion_Id"), TipoOrden.Ascendente);
            if (mConsulta.Open())
            {
                if (mConsulta.Data.Rows.Count > 0)
                {
                    foreach (DataRow mReg in mConsulta.Data.Rows)
                    {
                        TRegSegMenuOpcionesXPerfil mMenu = new TRegSegMenuOpcionesXPerfil();
                        // Field<T> needs short for the three keys, int for the profile and
                        // Consecutivo, and bool for Opcion_Validar. A null in any value-typed
                        // column throws.
                        mMenu.ModuloID = mReg.Field<short>("Modulo_Id");
                        mMenu.MenuID = mReg.Field<short>("Menu_Id");
                        mMenu.OpcionID = mReg.Field<short>("Opcion_Id");
                        mMenu.PerfilAccesoID = mReg.Field<int>("PerfilAcceso_ID");
                        mMenu.FechaActualizacion = mReg.Field<DateTime>("MOxP_Fec_Actualizacion");
                        mMenu.OpcionNombre = mReg.Field<string>("Opcion_Nombre");
                        mMenu.OpcionImagen = mReg.Field<string>("Opcion_Imagen");
                        mMenu.OpcionValidar = mReg.Field<bool>("Opcion_Validar");
                        mMenu.Consecutivo = mReg.Field<int>("Consecutivo");
                        mDatos.Add(mMenu);
                    }
                }
            }
            else
            {
                throw new Exception(mConsulta.MSG_Error);
            }
            return mDatos;
        }

        /// <summary>
        /// Either returns true or throws, so a false result never reaches the caller. The date
        /// column is filled with TGetDate rather than a value from pReg.
        /// </summary>
        public Boolean insertMenuOpcionesXPerfil(TRegSegMenuOpcionesXPerfil pReg)
        {
            TInsert mConsulta = new TInsert(this._Transaccion.Conexion);
            mConsulta.Clear();
            mConsulta.Table = "Seg_MenuOpcionesXPerfil";
            mConsulta.Into("Modulo_Id", new TValue(pReg.ModuloID));
            mConsulta.Into("Menu_Id", new TValue(pReg.MenuID));
            mConsulta.Into("Opcion_Id", new TValue(pReg.OpcionID));
            mConsulta.Into("PerfilAcceso_ID", new TValue(pReg.PerfilAccesoID));
            mConsulta.Into("MOxP_Fec_Actualizacion", new TGetDate());
            if (mConsulta.Execute())
            {
                return true;
            }
            else
            {
                throw new Exception(mConsulta.MSG_Error);
            }
        }

        /// <summary>
        /// PerfilAcceso_ID is always a condition, while module, menu and option are added only when
        /// non-zero. With all three zero, every row of that profile is deleted.
        /// </summary>
        public Boolean deleteMenuOpcionesXPerfil(TRegSegMenuOpcionesXPerfil pReg)
        {
            bool mValor = false;
            try
            {
                TDelete mConsulta = new TDelete(this._Transaccion.Conexion);
                mConsulta.Table = "Seg_MenuOpcionesXPerfil";
                if (pReg.ModuloID != 0)
                {
                    mConsulta.Where(new TField("Modulo_Id"), OperadoresFiltros.Igual, new TValue(pReg.ModuloID));
                }
                if (pReg.MenuID != 0)
                {
                    mConsulta.Where(new TField("Menu_Id"), OperadoresFiltros.Igual, new TValue(pReg.MenuID));
                }
                if (pReg.OpcionID != 0)
                {
                    mConsulta.Where(new TField("Opcion_Id"), OperadoresFiltros.Igual, new TValue(pReg.OpcionID));
                }
                mConsulta.Where(new TField("PerfilAcceso_ID"), OperadoresFiltros.Igual, new TValue(pReg.PerfilAccesoID));
                if (mConsulta.Execute())
                {
                    mValor = true;
                }
                else
                {
                    throw new Exception(mConsulta.MSG_Error);
                }
            }
            catch(Exception ex)
            {
                // Any failure, including the one thrown above, reaches the caller as a new plain
                // Exception holding only the original message.
                throw new Exception(ex.Message);
            }
            return mValor;
        }
        #endregion
    }
}
