/*
 * Holds TPlanilla's schedule and clock-in operations: assigning schedules, reading and saving
 * global parameters, listing clock-in records, saving, modifying, applying and querying
 * justifications, listing areas and departments, and running the mail queue. Each method builds a
 * fresh table-access object on _Transaccion.Conexion, the connection this TPlanilla instance
 * keeps, and hands it the caller's records. It then turns the object's boolean result and MsgError
 * into a return value, so most failures reach the caller as data rather than as exceptions. Write
 * methods open a transaction and end with Commit or RollBack. List methods read without opening
 * one and close the connection on their normal path.
 */
using System;
using System.Collections.Generic;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Planillas;
using WELVAVEX.Mensajes;

namespace WELVAVEX.ControlBusiness
{
    public partial class TPlanilla : TControlBusiness
    {
        /// <summary>
        /// Sends the whole batch pRegistros to ProcesarAsignacion in one call inside a single
        /// transaction, so a failure rolls back everything the call wrote. Returns an empty string
        /// on success. Otherwise it returns the table object's MsgError, "Conexión inválida" when
        /// the key is rejected, or the exception text, which is also logged under Horario_Guardar.
        /// </summary>
        public string HorarioMarcasAsignacion_ProcesarHorarios(string pConexion, List<TRegHorarioMarcasAsignacion> pRegistros)
        {

            _Transaccion.BeginTransaction();
            string vMsg = "";


            try
            {
                _HorarioMarcasAsignacion = new WELVAVEX.Planillas.THorarioMarcasAsignacion(_Transaccion.Conexion);
                _HorarioMarcasAsignacion.ColsList = pRegistros;
                if (ValidarConexion(pConexion))
                {
                    // ProcesarAsignacion works from the ColsList assigned just above, so that
                    // assignment has to come before this call.
                    if (!_HorarioMarcasAsignacion.ProcesarAsignacion())
                    {
                        _Transaccion.RollBack();
                        return vMsg = _HorarioMarcasAsignacion.MsgError;
                    }
                    

                }
                else
                {
                    _Transaccion.RollBack();
                    return vMsg = "Conexión inválida";
                }

                // Commit is reached only when the key passed and ProcesarAsignacion succeeded.
                // vMsg is still empty at this point, and that empty string is what this method
                // returns for success.
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();

                return vMsg;


            }
            catch (Exception E)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, E.Message, "Horario_Guardar ");
                return E.Message;

            }


        }


        /// <summary>
        /// Returns the parameter rows of pEmpresa. Failures are reported in-band: the list then
        /// holds one otherwise blank TRegHorarioMarcasParametro whose MsgError carries the table
        /// object's message, "Conexión inválida" or the exception text. Callers therefore have to
        /// inspect MsgError on the returned items and cannot rely on Count alone.
        /// </summary>
        public List<TRegHorarioMarcasParametro> HorarioMarcasParametro_Listar(string pConexion, int pEmpresa)
        {

            


            List<TRegHorarioMarcasParametro> vColeccion = new List<TRegHorarioMarcasParametro>();

            try
            {
                if (ValidarConexion(pConexion))
                {
                    _HorarioMarcasParametro = new THorarioMarcasParametro(_Transaccion.Conexion);
                    if (_HorarioMarcasParametro.Listar(pEmpresa))
                    {
                        // Returns the table object's own list by reference, not a copy.
                        vColeccion = _HorarioMarcasParametro.ColsList;
                    }
                    else
                    {
                        TRegHorarioMarcasParametro vCols = new TRegHorarioMarcasParametro();
                        vCols.MsgError = _HorarioMarcasParametro.MsgError;
                        vColeccion.Add(vCols);
                    }
                }
                else
                {
                    TRegHorarioMarcasParametro vCols = new TRegHorarioMarcasParametro();
                    vCols.MsgError = "Conexión inválida";
                    vColeccion.Add(vCols);
                }


                // Closes the shared connection after both the success branch and the in-band error
                // branches. The catch block below does not pass through this line.
                _Transaccion.Conexion.Close();

                return vColeccion;
            }
            catch (Exception E)
            {
                _Transaccion.RollBack();
                TRegHorarioMarcasParametro vCols = new TRegHorarioMarcasParametro();
                vCols.MsgError = E.Message;
                vColeccion.Add(vCols);

                Metodos.Save_Msg(this, E.Message, "Horario_Listar ");
                return vColeccion;

            }


        }

        /// <summary>
        /// Saves the global schedule parameters of pEmpresa from pParametros through one Insertar
        /// call inside a transaction. Success returns "Proceso Exitoso" rather than the empty
        /// string that HorarioMarcasAsignacion_ProcesarHorarios returns, so a caller comparing
        /// against a fixed value must know which method it called.
        /// </summary>
        public string HorarioMarcasParametro_Guardar(string pConexion, int pEmpresa, List<WELVAVEX.AccesoTablas.TRegHorarioMarcasParametro> pParametros)
        {

            try
            {
                _Transaccion.BeginTransaction();
                string vMsg = "";


                if (ValidarConexion(pConexion))
                {
                    

                    _HorarioMarcasParametro = new THorarioMarcasParametro(_Transaccion.Conexion);
                    // Insertar reads its rows from ColsList, so this assignment must come first.
                    // The company is passed to the call separately.
                    _HorarioMarcasParametro.ColsList = pParametros;
                    //no es mas que un mantenimiento de parametros globales
                    if (!_HorarioMarcasParametro.Insertar(pEmpresa))
                    {
                        _Transaccion.RollBack();
                        return vMsg = _HorarioMarcasParametro.MsgError;
                    }
                    else
                    {
                        vMsg = "Proceso Exitoso";
                    }
                    





                }
                else
                {
                    _Transaccion.RollBack();
                    return vMsg = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();

                return vMsg;


            }
            catch (Exception E)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, E.Message, "Horario_Guardar ");
                return E.Message;

            }


        }

        /// <summary>
        /// Lists clock-in records that match Param through THorarioMarcasIngreso.Listar. It uses
        /// the same in-band convention as HorarioMarcasParametro_Listar: on failure the list holds
        /// one record whose MsgError carries the failure text.
        /// </summary>
        public List<TRegHorarioMarcasIngreso> HorarioMarcasIngreso_Listar(string pConexion, ParamFilter Param)
        {

            


            List<TRegHorarioMarcasIngreso> vColeccion = new List<TRegHorarioMarcasIngreso>();

            try
            {
                if (ValidarConexion(pConexion))
                {
                    _HorarioMarcasIngreso = new THorarioMarcasIngreso(_Transaccion.Conexion);
                    if (_HorarioMarcasIngreso.Listar(Param))
                    {
                        vColeccion = _HorarioMarcasIngreso.ColsList;
                    }
                    else
                    {
                        TRegHorarioMarcasIngreso vCols = new TRegHorarioMarcasIngreso();
                        vCols.MsgError = _HorarioMarcasIngreso.MsgError;
                        vColeccion.Add(vCols);
                    }
                }
                else
                {
                    TRegHorarioMarcasIngreso vCols = new TRegHorarioMarcasIngreso();
                    vCols.MsgError = "Conexión inválida";
                    vColeccion.Add(vCols);
                }


                _Transaccion.Conexion.Close();

                return vColeccion;
            }
            catch (Exception E)
            {
                _Transaccion.RollBack();
                TRegHorarioMarcasIngreso vCols = new TRegHorarioMarcasIngreso();
                vCols.MsgError = E.Message;
                vColeccion.Add(vCols);

                Metodos.Save_Msg(this, E.Message, "Horario_Listar ");
                return vColeccion;

            }


        }

        /// <summary>
        /// Same shape as HorarioMarcasIngreso_Listar, but it reads through ListKey with the same
        /// ParamFilter. It returns the table object's ColsList when that call succeeds, and an
        /// exception is reported as one record carrying E.Message.
        /// </summary>
        public List<TRegHorarioMarcasIngreso> HorarioMarcasIngreso_ListarXDia(string pConexion, ParamFilter Param)
        {




            List<TRegHorarioMarcasIngreso> vColeccion = new List<TRegHorarioMarcasIngreso>();

            try
            {
                if (ValidarConexion(pConexion))
                {
                    _HorarioMarcasIngreso = new THorarioMarcasIngreso(_Transaccion.Conexion);
                    if (_HorarioMarcasIngreso.ListKey(Param))
                    {
                        vColeccion = _HorarioMarcasIngreso.ColsList;
                    }
                    else
                    {
                        TRegHorarioMarcasIngreso vCols = new TRegHorarioMarcasIngreso();
                        vCols.MsgError = _HorarioMarcasIngreso.MsgError;
                    }
                }
                else
                {
                    TRegHorarioMarcasIngreso vCols = new TRegHorarioMarcasIngreso();
                    vCols.MsgError = "Conexión inválida";
                }


                _Transaccion.Conexion.Close();

                return vColeccion;
            }
            catch (Exception E)
            {
                _Transaccion.RollBack();
                TRegHorarioMarcasIngreso vCols = new TRegHorarioMarcasIngreso();
                vCols.MsgError = E.Message;
                vColeccion.Add(vCols);

                Metodos.Save_Msg(this, E.Message, "Horario_Listar ");
                return vColeccion;

            }


        }


        /// <summary>
        /// Saves a justification as a header plus its detail rows in one transaction. Guardar
        /// stores the header and yields its new key in vPK. The detail object then saves
        /// pJustificacion.Detalle under that key, so the header must be written first. If the
        /// detail save fails, the rollback also undoes the header insert. Success returns "Proceso
        /// Exitoso".
        /// </summary>
        public string HorarioMarcasJustificacion_Guardar(string pConexion, TRegHorarioMarcasJustificacion pJustificacion)
        {

            try
            {
                _Transaccion.BeginTransaction();
                string vMsg = "";


                if (ValidarConexion(pConexion))
                {
                    _HorarioMarcasJustificacion = new THorarioMarcasJustificacion(_Transaccion.Conexion);
                    // Both table objects sit on the same connection, so the header and detail
                    // writes belong to the one transaction begun above.
                    _HorarioMarcasJustificacionDeta = new THorarioMarcasJustificacionDeta(_Transaccion.Conexion);
                    _HorarioMarcasJustificacion.Cols = pJustificacion;
                    // vPK holds a real key only after Guardar succeeds. When Guardar fails the
                    // method returns before vPK is read.
                    int vPK = 0;
                    if (!_HorarioMarcasJustificacion.Guardar(out vPK))
                    {
                        _Transaccion.RollBack();
                        return vMsg = _HorarioMarcasJustificacion.MsgError;
                    }

                    _HorarioMarcasJustificacionDeta.ColsList = pJustificacion.Detalle;
                    if (!_HorarioMarcasJustificacionDeta.Guardar(vPK))
                    {
                        _Transaccion.RollBack();
                        return vMsg = _HorarioMarcasJustificacionDeta.MsgError;
                    }

                    vMsg = "Proceso Exitoso";





                }
                else
                {
                    _Transaccion.RollBack();
                    return vMsg = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();

                return vMsg;


            }
            catch (Exception E)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, E.Message, "Horario_Guardar ");
                return E.Message;

            }


        }


        /// <summary>
        /// Updates an existing justification and its detail rows together. Unlike
        /// HorarioMarcasJustificacion_Guardar, no key is generated: the detail rows are written
        /// under pJustificacion.JustificacionID, so the caller must supply the identifier of a
        /// stored justification.
        /// </summary>
        public string HorarioMarcasJustificacion_Modificar(string pConexion, TRegHorarioMarcasJustificacion pJustificacion)
        {

            try
            {
                _Transaccion.BeginTransaction();
                string vMsg = "";


                if (ValidarConexion(pConexion))
                {
                    _HorarioMarcasJustificacion = new THorarioMarcasJustificacion(_Transaccion.Conexion);
                    _HorarioMarcasJustificacionDeta = new THorarioMarcasJustificacionDeta(_Transaccion.Conexion);
                    _HorarioMarcasJustificacion.Cols = pJustificacion;
                    int vPK = pJustificacion.JustificacionID;
                    if (!_HorarioMarcasJustificacion.Modifica())
                    {
                        _Transaccion.RollBack();
                        return vMsg = _HorarioMarcasJustificacion.MsgError;
                    }

                    _HorarioMarcasJustificacionDeta.ColsList = pJustificacion.Detalle;
                    // A failure here also rolls back the header update already made by Modifica,
                    // because both run in the same transaction.
                    if (!_HorarioMarcasJustificacionDeta.Modificar(vPK))
                    {
                        _Transaccion.RollBack();
                        return vMsg = _HorarioMarcasJustificacionDeta.MsgError;
                    }

                    vMsg = "Proceso Exitoso";





                }
                else
                {
                    _Transaccion.RollBack();
                    return vMsg = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();

                return vMsg;


            }
            catch (Exception E)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, E.Message, "Horario_Guardar ");
                return E.Message;

            }


        }

        /// <summary>
        /// Changes the state of a justification through CambiarEstado, using whatever values
        /// pJustificacion carries. Success returns an empty string, not "Proceso Exitoso", because
        /// vMsg is never assigned on that path.
        /// </summary>
        public string HorarioMarcasJustificacion_Aplicar(string pConexion, TRegHorarioMarcasJustificacion pJustificacion)
        {

            try
            {
                _Transaccion.BeginTransaction();
                string vMsg = "";


                if (ValidarConexion(pConexion))
                {
                    _HorarioMarcasJustificacion = new THorarioMarcasJustificacion(_Transaccion.Conexion);
                    _HorarioMarcasJustificacion.Cols = pJustificacion;
                    if (!_HorarioMarcasJustificacion.CambiarEstado())
                    {
                        _Transaccion.RollBack();
                        return vMsg = _HorarioMarcasJustificacion.MsgError;
                    }
                    

                    

                }
                else
                {
                    _Transaccion.RollBack();
                    return vMsg = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();

                return vMsg;


            }
            catch (Exception E)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, E.Message, "Horario_Justificar_Aplicar ");
                return E.Message;

            }


        }

        /// <summary>
        /// Returns the first table of the data set that ObtenerSemanasAJustificar fills for
        /// pEmpresa and pEmpleado. When the key is rejected, the query fails or an exception is
        /// thrown, the caller receives an empty DataTable with no columns in every case.
        /// </summary>
        public System.Data.DataTable HorarioMarcasJustificacion_ObtenerSemanas(string pConexion, int pEmpresa, int pEmpleado)
        {


            System.Data.DataTable vResultado = new System.Data.DataTable();
            try
            {
                _Transaccion.BeginTransaction();

                if (ValidarConexion(pConexion))
                {
                    _HorarioMarcasJustificacion = new THorarioMarcasJustificacion(_Transaccion.Conexion);
                    if (!_HorarioMarcasJustificacion.ObtenerSemanasAJustificar(pEmpresa,pEmpleado))
                    {
                        _Transaccion.RollBack();
                    }
                    else
                    {
                        // Copy detaches the table from the object's Data set, so the caller gets
                        // an independent table.
                        vResultado = _HorarioMarcasJustificacion.Data.Tables[0].Copy();
                    }



                }
                else
                {
                    _Transaccion.RollBack();
                    
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();

                return vResultado;


            }
            catch (Exception E)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, E.Message, "Horario_Justificar_Aplicar ");
                return new System.Data.DataTable();

            }


        }

        


        /// <summary>
        /// Lists the areas of pEmpresa. The filter carries pId and pEmpresa, and the company is
        /// also set on the table object's Cols before ListarEmpresa runs. Failures come back as one
        /// TRegAreas whose MsgError holds the text, and exceptions are logged under
        /// AreaMarca_Listar.
        /// </summary>
        public List<TRegAreas> AreaMarca_Listar(string pConexion, int pEmpresa,int pId)
        {


            ParamFilter pParametros = new ParamFilter();
            pParametros.Id = pId;
            pParametros.Empresa = pEmpresa;

            List<TRegAreas> vColeccion = new List<TRegAreas>();

            try
            {
                if (ValidarConexion(pConexion))
                {
                    _Areas = new TAreas(_Transaccion.Conexion);
                    _Areas.Cols.Empresa = pEmpresa;
                    if (_Areas.ListarEmpresa(pParametros))
                    {
                        vColeccion = _Areas.ColsList;
                    }
                    else
                    {
                        TRegAreas vCols = new TRegAreas();
                        vCols.MsgError = _Areas.MsgError;
                        vColeccion.Add(vCols);
                    }
                }
                else
                {
                    TRegAreas vCols = new TRegAreas();
                    vCols.MsgError = "Conexión inválida";
                    vColeccion.Add(vCols);
                }


                _Transaccion.Conexion.Close();

                return vColeccion;
            }
            catch (Exception E)
            {
                _Transaccion.RollBack();
                TRegAreas vCols = new TRegAreas();
                vCols.MsgError = E.Message;
                vColeccion.Add(vCols);

                Metodos.Save_Msg(this, E.Message, "AreaMarca_Listar ");
                return vColeccion;

            }


        }


        /// <summary>
        /// Lists departments filtered by the company, area and department identifiers copied into a
        /// new ParamFilter, with the company also placed on _Departamentos.Cols. Failures use the
        /// same single-record MsgError convention as the other list methods.
        /// </summary>
        public List<TRegDepartamentos> DepartamentoMarca_Listar(string pConexion, int pEmpresa, int pArea, int pDepa)
        {


            ParamFilter pParametros = new ParamFilter();
            pParametros.Area = pArea;
            pParametros.Depto = pDepa;
            pParametros.Empresa = pEmpresa;

            List<TRegDepartamentos> vColeccion = new List<TRegDepartamentos>();

            try
            {
                if (ValidarConexion(pConexion))
                {
                    _Departamentos = new TDepartamentos(_Transaccion.Conexion);
                    _Departamentos.Cols.Empresa = pEmpresa;
                    if (_Departamentos.Listar(pParametros))
                    {
                        vColeccion = _Departamentos.ColsList;
                    }
                    else
                    {
                        TRegDepartamentos vCols = new TRegDepartamentos();
                        vCols.MsgError = _Departamentos.MsgError;
                        vColeccion.Add(vCols);
                    }
                }
                else
                {
                    TRegDepartamentos vCols = new TRegDepartamentos();
                    vCols.MsgError = "Conexión inválida";
                    vColeccion.Add(vCols);
                }


                _Transaccion.Conexion.Close();

                return vColeccion;
            }
            catch (Exception E)
            {
                _Transaccion.RollBack();
                TRegDepartamentos vCols = new TRegDepartamentos();
                vCols.MsgError = E.Message;
                vColeccion.Add(vCols);

                Metodos.Save_Msg(this, E.Message, "DepartamentoMarca_Listar ");
                return vColeccion;

            }


        }

        /// <summary>
        /// Runs one pass over the mail queue, handing pCantidadSimultanea (500 by default) to
        /// ProcesarColaCorreos. Returns an empty string unless that call returns 0, in which case
        /// it returns the mail object's MensajeError. It does not use _Transaccion or its
        /// connection, and exceptions from TEmail are not caught here.
        /// </summary>
        public string EnvioCorreo(int pCantidadSimultanea = 500, int pCantidadHilos = 1)
        {
            string rtn = "";
            
            TEmail vCorreo = new TEmail();

            if (vCorreo.ProcesarColaCorreos(pCantidadSimultanea) == 0)
            {
                rtn = vCorreo.MensajeError;
            }

            return rtn;


        }

    }
}
