/*
 * Methods for TSucursal records keyed by Emp_Id and Suc_Id, shaped like the general-module
 * methods. Each validates the connection name, builds a TSucursal on the inherited
 * _Transaccion.Conexion, runs one table call and closes the connection. Failures are reported
 * inside the result through MsgError rather than thrown, and each caught exception is also logged
 * through Save_Msg.
 */
using WELVAVEX.AccesoTablas;
using WELVAVEX.Operacion;
using System;
using System.Collections.Generic;

namespace WELVAVEX.ControlBusiness
{
    public class TOperacion : TControlBusiness
    {
        /// <summary>
        /// Shared by all methods and replaced on every call.
        /// </summary>
        private TSucursal _Sucursal;

        public TOperacion() : base(GalvoVel.LDOPERACION, GalvoVel.LDSeguridad)
        {
        }

        #region Sucursal

        /// <summary>
        /// Both key parts are set before ListKey. When nothing matches, the empty record comes back
        /// with no MsgError.
        /// </summary>
        public TRegSucursal Sucursal_Consulta(string pConexion, Int16 pEmp_Id, Int16 pSuc_Id)
        {
            TRegSucursal lcol = new TRegSucursal();
            try
            {
                if (base.ValidarConexion(pConexion))
                {
                    _Sucursal = new TSucursal(_Transaccion.Conexion);
                    _Sucursal.Cols.Emp_Id = pEmp_Id;
                    _Sucursal.Cols.Suc_Id = pSuc_Id;

                    if (_Sucursal.ListKey())
                    {
                        lcol = _Sucursal.Cols;
                    }
                }
                else
                {
                    TRegSucursal pCol = new TRegSucursal();
                    pCol.MsgError = "Conexión inválida";
                    lcol = pCol;
                }

                _Transaccion.Conexion.Close();

                return lcol;
            }
            catch (Exception ex)
            {
                TRegSucursal pCol = new TRegSucursal();
                pCol.MsgError = ex.Message;
                lcol = pCol;

                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "Sucursal_Consulta ");

                return lcol;
            }
        }

        /// <summary>
        /// Skips ValidarConexion and uses _Transaccion.Conexion as the base class set it up, so no
        /// connection name is needed. Its errors log under "Sucursal_Listar ", the same tag as
        /// Sucursal_Listar, so log entries do not show which of the two failed.
        /// </summary>
        public List<TRegSucursal> Sucursal_ListarSinVal(ParamFilter pParam)
        {
            List<TRegSucursal> lcol = new List<TRegSucursal>();
            try
            {
                _Sucursal = new TSucursal(_Transaccion.Conexion);
                if (_Sucursal.Listar(pParam))
                {
                    lcol = _Sucursal.ColsList;
                }
                else
                {
                    TRegSucursal pCol = new TRegSucursal();
                    pCol.MsgError = _Sucursal.MsgError;
                    lcol.Add(pCol);
                }
                _Transaccion.Conexion.Close();
                return lcol;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();

                TRegSucursal pCol = new TRegSucursal();
                pCol.MsgError = ex.Message;
                lcol.Add(pCol);

                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "Sucursal_Listar ");

                return lcol;

            }
        }

        /// <summary>
        /// Validated counterpart of Sucursal_ListarSinVal. An invalid connection name yields a
        /// one-element list whose record holds "Conexión inválida".
        /// </summary>
        public List<TRegSucursal> Sucursal_Listar(string pConexion, ParamFilter pParam)
        {
            List<TRegSucursal> lcol = new List<TRegSucursal>();
            try
            {
                if (base.ValidarConexion(pConexion))
                {
                    _Sucursal = new TSucursal(_Transaccion.Conexion);
                    if (_Sucursal.Listar(pParam))
                    {
                        lcol = _Sucursal.ColsList;
                    }
                    else
                    {
                        TRegSucursal pCol = new TRegSucursal();
                        pCol.MsgError = _Sucursal.MsgError;
                        lcol.Add(pCol);
                    }
                }
                else
                {
                    TRegSucursal pCol = new TRegSucursal();
                    pCol.MsgError = "Conexión inválida";
                    lcol.Add(pCol);
                }

                _Transaccion.Conexion.Close();
                return lcol;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();

                TRegSucursal pCol = new TRegSucursal();
                pCol.MsgError = ex.Message;
                lcol.Add(pCol);

                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "Sucursal_Listar ");

                return lcol;

            }
        }

        #endregion Fin Sucursal
    }
}
