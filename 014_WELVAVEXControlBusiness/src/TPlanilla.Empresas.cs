/*
 * Business-layer wrappers that run one or more table-access objects on the shared _Transaccion
 * connection and turn their results and failures into values the caller inspects: lists or records
 * carrying MsgError, or strings that are empty or hold a key on success and hold error text
 * otherwise. The write methods call BeginTransaction, check the connection with ValidarConexion
 * and run their steps in a fixed order. They roll back when a step fails, and commit and close the
 * connection once their steps succeed. The read methods open no transaction. Each call builds
 * fresh table objects into instance fields such as _Empresas, so those fields hold the state of
 * the most recent call. Deleting a company first runs Empresa_ValidadDato, which refuses the
 * removal while accounting data still refers to the company.
 */
using WELVAVEX.AccesoTablas;
using WELVAVEX.Contabilidad;
using WELVAVEX.Planillas;
using WELVAVEX.Mensajes;
using System;
using System.Collections.Generic;
using System.Linq;
using WELVAVEX.Generales;


namespace WELVAVEX.ControlBusiness
{
    public partial class TPlanilla : TControlBusiness
    {
        #region Metodos Public
        #region Planillas - Empleados

        #region EmpleadosUbicacion
        /// <summary>
        /// Returns the rows TEmpleadosUbicacion.Listar loads for pParam. When the listing fails or
        /// the connection is rejected, the list instead holds a single record whose MsgError
        /// carries the reason, so callers check MsgError on the first element before using the
        /// rows.
        /// </summary>
        public List<TRegEmpleadosUbicacion> EmpleadosUbicacion_Listar(string pConexion, ParamFilter pParam)
    {
            List<TRegEmpleadosUbicacion> regListaGeneral = new List<TRegEmpleadosUbicacion>();
            try
            {
                if (this.ValidarConexion(pConexion))
                {
                    // A new table object is bound to the current connection on each call,
                    // replacing whatever the field held before.
                    _EmpleadosUbicacion = new TEmpleadosUbicacion(_Transaccion.Conexion);
                    // On success the method hands back the table object's own ColsList instead of
                    // the empty list created above.
                    if (_EmpleadosUbicacion.Listar(pParam))
                        regListaGeneral = _EmpleadosUbicacion.ColsList;
                    else
                        regListaGeneral.Add(new TRegEmpleadosUbicacion() { MsgError = _EmpleadosUbicacion.MsgError });
                }
                else
                    regListaGeneral.Add(new TRegEmpleadosUbicacion() { MsgError = "Conexión inválida" });
                // Reached on both the success path and the error-record path, so the connection is
                // closed before the normal return.
                _Transaccion.Conexion.Close();
                return regListaGeneral;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                // Exceptions are logged under the method name through Metodos.Save_Msg and
                // reported as a one-record list, so this method returns instead of throwing to its
                // caller.
                regListaGeneral.Add(new TRegEmpleadosUbicacion() { MsgError = ex.Message });
                Metodos.Save_Msg(this, ex.Message, "EmpleadosUbicacion_Listar ");
                return regListaGeneral;
            }
        }
        /// <summary>
        /// Same flow and return convention as EmpleadosUbicacion_Listar, but the rows come from
        /// ListarAsociado with the same filter.
        /// </summary>
        public List<TRegEmpleadosUbicacion> EmpleadosUbicacion_ListarAsociado(string pConexion, ParamFilter pParam)
        {
            List<TRegEmpleadosUbicacion> regListaGeneral = new List<TRegEmpleadosUbicacion>();
            try
            {
                if (this.ValidarConexion(pConexion))
                {
                    _EmpleadosUbicacion = new TEmpleadosUbicacion(_Transaccion.Conexion);
                    if (_EmpleadosUbicacion.ListarAsociado(pParam))
                        regListaGeneral = _EmpleadosUbicacion.ColsList;
                    else
                        regListaGeneral.Add(new TRegEmpleadosUbicacion() { MsgError = _EmpleadosUbicacion.MsgError });
                }
                else
                    regListaGeneral.Add(new TRegEmpleadosUbicacion() { MsgError = "Conexión inválida" });
                _Transaccion.Conexion.Close();
                return regListaGeneral;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                regListaGeneral.Add(new TRegEmpleadosUbicacion() { MsgError = ex.Message });
                Metodos.Save_Msg(this, ex.Message, "EmpleadosUbicacion_ListarAsociado ");
                return regListaGeneral;
            }
        }
        /// <summary>
        /// Inserts one employee location inside its own transaction. On success the returned string
        /// is the saved record's Area value, for example "4"; on failure it is the error text from
        /// the table object or from the exception.
        /// </summary>
        public string EmpleadosUbicacion_Guardar(string pConexion, TRegEmpleadosUbicacion pEmpleadosUbicacion)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string msg = "";
                if (this.ValidarConexion(pConexion))
                {
                    _EmpleadosUbicacion = new TEmpleadosUbicacion(_Transaccion.Conexion);
                    // The caller's record becomes the row to insert, and Guardar works from Cols.
                    this._EmpleadosUbicacion.Cols = pEmpleadosUbicacion;
                    if (!_EmpleadosUbicacion.Guardar())
                    {
                        _Transaccion.RollBack();
                        return msg = _EmpleadosUbicacion.MsgError;
                    }
                    // Area is read back from Cols after Guardar, so the caller receives whatever
                    // value Guardar leaves there.
                    msg = _EmpleadosUbicacion.Cols.Area.ToString();
                }
                else
                {
                    _Transaccion.RollBack();
                    return msg = "Conexión inválida";
                }
                // The commit happens only after Guardar succeeded, because both failure paths
                // above have already rolled back and returned.
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return msg;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "EmpleadosUbicacion_Guardar ");
                return ex.Message;
            }
        }
        /// <summary>
        /// Updates one location from the caller's record. An empty string means success; any other
        /// text is an error message.
        /// </summary>
        public string EmpleadosUbicacion_Modificar(string pConexion, TRegEmpleadosUbicacion pEmpleadosUbicacion)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string msg = "";
                if (this.ValidarConexion(pConexion))
                {
                    _EmpleadosUbicacion = new TEmpleadosUbicacion(_Transaccion.Conexion);
                    this._EmpleadosUbicacion.Cols = pEmpleadosUbicacion;
                    if (!_EmpleadosUbicacion.Modificar())
                    {
                        _Transaccion.RollBack();
                        return msg = _EmpleadosUbicacion.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return msg = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return msg;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "EmpleadosUbicacion_Modificar ");
                return ex.Message;
            }
        }
        /// <summary>
        /// Deletes the single location identified by all six key parts: company, employee, area,
        /// department, section and office.
        /// </summary>
        public string EmpleadosUbicacion_Eliminar(string pConexion, int pEmpresa, int pEmpleado, int pArea, int pDepto,
                                                  int pSeccion, int pOficina)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string msg = "";
                if (this.ValidarConexion(pConexion))
                {
                    _EmpleadosUbicacion = new TEmpleadosUbicacion(_Transaccion.Conexion);
                    _EmpleadosUbicacion.Cols.Empresa = pEmpresa;
                    _EmpleadosUbicacion.Cols.Empleado = pEmpleado;
                    _EmpleadosUbicacion.Cols.Area = pArea;
                    _EmpleadosUbicacion.Cols.Depto = pDepto;
                    _EmpleadosUbicacion.Cols.Seccion = pSeccion;
                    _EmpleadosUbicacion.Cols.Oficina = pOficina;
                    // The flag is false here, where every key part is filled.
                    // EmpleadosUbicacion_GuardaElimina passes true with only company and employee
                    // set.
                    if (!_EmpleadosUbicacion.Eliminar(false))
                    {
                        _Transaccion.RollBack();
                        return msg = _EmpleadosUbicacion.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return msg = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return msg;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "EmpleadosUbicacion_Eliminar ");
                return ex.Message;
            }
        }
        /// <summary>
        /// Replaces the whole set of locations of one employee in one transaction. It first deletes
        /// through Eliminar(true) with only company and employee set, then inserts each record of
        /// pEmpleadosUbi. For a list of two records that is one delete and two inserts; if the
        /// second insert fails, the rollback also undoes the delete and the first insert. An empty
        /// list leaves the employee with no locations after the commit.
        /// </summary>
        public string EmpleadosUbicacion_GuardaElimina(string pConexion, int pEmpresa, int pEmpleado, string pUsuario, 
                                                       List<TRegEmpleadosUbicacion> pEmpleadosUbi)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string msg = "";
                if (this.ValidarConexion(pConexion))
                {
                    _EmpleadosUbicacion = new TEmpleadosUbicacion(_Transaccion.Conexion);
                    this._EmpleadosUbicacion.Cols.Empresa = pEmpresa;
                    this._EmpleadosUbicacion.Cols.Empleado = pEmpleado;
                    // If this delete fails, nothing has been inserted yet, so the rollback in the
                    // else branch only has to undo the delete.
                    if (_EmpleadosUbicacion.Eliminar(true))
                    {
                        foreach (TRegEmpleadosUbicacion regEmpleadosUbi in pEmpleadosUbi)
                        {
                            // Each incoming record is stamped with the method's company, employee
                            // and user, so any values the caller put in those fields are
                            // overwritten.
                            regEmpleadosUbi.Empresa = pEmpresa;
                            regEmpleadosUbi.Empleado = pEmpleado;
                            regEmpleadosUbi.Usuario_Modifica = pUsuario;
                            // The same table object is reused for every insert; only its Cols is
                            // swapped for each record.
                            _EmpleadosUbicacion.Cols = regEmpleadosUbi;
                            if (!_EmpleadosUbicacion.Guardar())
                            {
                                _Transaccion.RollBack();
                                return msg = _EmpleadosUbicacion.MsgError;
                            }
                        }
                    }
                    else
                    {
                        _Transaccion.RollBack();
                        return msg = _EmpleadosUbicacion.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return msg = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return msg;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "Empleados_Guardar ");
                return ex.Message;
            }
        }



        #endregion

        #endregion

        #region Empresas
         /// <summary>
         /// Returns the first company that TEmpresas.Listar matches for pEmpresas, or
         /// FirstOrDefault's default value when nothing matches. It works on _Transaccion.Conexion
         /// as it stands, with no transaction and no connection close.
         /// </summary>
         public TRegEmpresas Empresas_Consulta(string pConexion, TRegEmpresas pEmpresas)
        {
            _Empresas = new TEmpresas(_Transaccion.Conexion);
            List<TRegEmpresas> Listado = _Empresas.Listar(pEmpresas).ToList<TRegEmpresas>();
            return Listado.FirstOrDefault<TRegEmpresas>();
        }
        /// <summary>
        /// Loads one company by its key through ListKey. On an invalid connection or an exception
        /// it returns a fresh record with only MsgError set.
        /// </summary>
        public TRegEmpresas Empresa_ListKey(string pConexion, int pEmpresa)
        {
            TRegEmpresas regEmpresa = new TRegEmpresas();
            try
            {
                if (this.ValidarConexion(pConexion))
                {
                    _Empresas = new TEmpresas(_Transaccion.Conexion);
                    regEmpresa = _Empresas.ListKey(pEmpresa);
                }
                else
                {
                    regEmpresa = new TRegEmpresas() { MsgError = "Conexión inválida" };
                }
                _Transaccion.Conexion.Close(); 
                return regEmpresa;
            }
            catch (Exception ex)
            {
                regEmpresa = new TRegEmpresas() { MsgError = ex.Message };
                return regEmpresa;
            }
        }
        /// <summary>
        /// Lists the companies that match pEmpresas. An invalid connection is raised as an
        /// exception, so the catch below turns it, like any other failure, into a one-record list
        /// carrying MsgError.
        /// </summary>
        public List<TRegEmpresas> Empresas_Listar(string pConexion, TRegEmpresas pEmpresas)
        {
            List<TRegEmpresas> regListaGeneral = new List<TRegEmpresas>();
            try
            {
                if (this.ValidarConexion(pConexion))
                {
                    _Empresas = new TEmpresas(_Transaccion.Conexion);
                    regListaGeneral = _Empresas.Listar(pEmpresas);
                }
                else
                    throw new Exception("Conexión inválida");
            }
            catch (Exception ex)
            {
                // Any exception happens before regListaGeneral is reassigned from Listar, so the
                // error record is added to the empty list created at the start.
                regListaGeneral.Add(new TRegEmpresas() { MsgError = ex.Message });
            }
            // Placed after the try/catch so that the connection is closed on both the success path
            // and the error path.
            _Transaccion.Conexion.Close();
            return regListaGeneral;
        }
        /// <summary>
        /// Creates a company and, in the same transaction, its default cost centre and its
        /// parameter row built from pParamCadenas. Success returns an empty string. The order
        /// matters: the company must be saved and read back first, because both later inserts need
        /// its ID.
        /// </summary>
        public string Empresas_Guardar(string pConexion, TRegEmpresas pEmpresas, TRegParametroCadenaDatos pParamCadenas)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string msg = "";
                if (this.ValidarConexion(pConexion))
                {
                    _Empresas = new TEmpresas(_Transaccion.Conexion);
                    if (!_Empresas.Guardar(pEmpresas))
                    {
                        _Transaccion.RollBack();
                        return msg = _Empresas.MsgError;
                    }

                    TRegEmpresas regEmpresa = new TRegEmpresas();
                    // ListKeyCreada looks up the company just inserted, using the data in
                    // pEmpresas, and returns the record whose ID the next steps use.
                    regEmpresa = _Empresas.ListKeyCreada(pEmpresas);

                    _CentroCosto = new TCentroCosto(_Transaccion.Conexion);
                    // Seeds a root cost centre for the new company: code "0", named "Centro
                    // General", level 1, status 1, an empty Padres value, and stamped with the
                    // creating user.
                    _CentroCosto.Cols.Empresa = regEmpresa.ID;
                    _CentroCosto.Cols.Centro_Costo = "0";
                    _CentroCosto.Cols.Nombre = "Centro General";
                    _CentroCosto.Cols.Padres = "";
                    _CentroCosto.Cols.Nivel = 1;
                    _CentroCosto.Cols.Estado = 1;
                    _CentroCosto.Cols.Usuario_Modifica = pEmpresas.Usuario_Modifica;
                    _CentroCosto.Guardar();

                    TRegSegUsuario regUsua = new TRegSegUsuario();
                    _ParametroCadenaDatos = new TParametroCadenaDatos(_Transaccion.Conexion);
                    _ParametroCadenaDatos.Cols = pParamCadenas;
                    // The company ID is narrowed to short for both Emp_Id and Cadena_Id. Under
                    // C#'s default unchecked context an ID above 32767 wraps; for example, 40000
                    // becomes -25536.
                    _ParametroCadenaDatos.Cols.Emp_Id = (short)regEmpresa.ID;
                    _ParametroCadenaDatos.Cols.Cadena_Id = (short)regEmpresa.ID;
                    // SAPPassword is replaced by the value EncriptarGen returns for the caller's
                    // value before the row is saved. The TRegSegUsuario instance exists here only
                    // to call that method.
                    _ParametroCadenaDatos.Cols.SAPPassword = regUsua.EncriptarGen(pParamCadenas.SAPPassword);

                    if (!_ParametroCadenaDatos.Guardar())
                    {
                        _Transaccion.RollBack();
                        return msg = _ParametroCadenaDatos.MsgError;
                    }

                }
                else
                {
                    _Transaccion.RollBack();
                    msg = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return msg;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                return ex.Message;
            }
        }
        /// <summary>
        /// Updates a company and rebuilds its parameter data in one transaction. The company row is
        /// modified, the TParametroCadena rows for the company are deleted, and a new
        /// TParametroCadenaDatos row is saved from pParamCadenas. Success returns an empty string.
        /// </summary>
        public string Empresas_Modificar(string pConexion, TRegEmpresas pEmpresas, TRegParametroCadenaDatos pParamCadenas)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string msg = "";
                if (this.ValidarConexion(pConexion))
                {
                    _Empresas = new TEmpresas(_Transaccion.Conexion);
                    if (!_Empresas.Modificar(pEmpresas))
                    {
                        _Transaccion.RollBack();
                        return msg = _Empresas.MsgError;
                    }

                    _ParametroCadena = new TParametroCadena(_Transaccion.Conexion);
                    // Convert.ToInt16 throws OverflowException for an ID above 32767 or below
                    // -32768; the catch then rolls back and returns that exception's message.
                    _ParametroCadena.Cols.Emp_Id = Convert.ToInt16(pEmpresas.ID);
                    if (!_ParametroCadena.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return msg = _ParametroCadena.MsgError;
                    }

                    _ParametroCadenaDatos = new TParametroCadenaDatos(_Transaccion.Conexion);
                    TRegSegUsuario regUsua = new TRegSegUsuario();
                    // Unlike Empresas_Guardar, this method does not set Emp_Id or Cadena_Id, so
                    // the values supplied in pParamCadenas are saved as they are.
                    _ParametroCadenaDatos.Cols = pParamCadenas;
                    _ParametroCadenaDatos.Cols.SAPPassword = regUsua.EncriptarGen(pParamCadenas.SAPPassword);

                    if (!_ParametroCadenaDatos.Guardar())
                    {
                        _Transaccion.RollBack();
                        return msg = _ParametroCadenaDatos.MsgError;
                    }

                }
                else
                {
                    _Transaccion.RollBack();
                    msg = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return msg;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                return ex.Message;
            }
        }
        /// <summary>
        /// Updates only the company image through ModificarImagen. The result is an empty string or
        /// the error text.
        /// </summary>
        public string Empresas_ModificarImagen(string pConexion, TRegEmpresas pEmpresas )       {
            try
            {
                _Transaccion.BeginTransaction();
                string msg = "";
                if (this.ValidarConexion(pConexion))
                {
                    _Empresas = new TEmpresas(_Transaccion.Conexion);
                    if (!_Empresas.ModificarImagen(pEmpresas))
                    {
                        _Transaccion.RollBack();
                        msg = _Empresas.MsgError;
                    }                  }
                else
                {
                    _Transaccion.RollBack();
                    msg = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return msg;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                return ex.Message;
            }
        }

        /// <summary>
        /// Deletes a company in one transaction, in this order: refuse if Empresa_ValidadDato
        /// reports dependent data, call ModificarUsuario for the company, delete its cost centres,
        /// delete the company row, then delete its TParametroCadena rows. A failing step rolls back
        /// the earlier ones and returns its message; success returns an empty string.
        /// </summary>
        public string Empresas_Eliminar(string pConexion, TRegEmpresas pEmpresas )
    {
            try
            {
                _Transaccion.BeginTransaction();
                string msg = "";
                if (this.ValidarConexion(pConexion))
                {
                    string smsg = string.Empty;
                    // The check runs on the same connection as the deletes. Its result is one or
                    // more messages, each ending in "<br>", or an empty string when nothing blocks
                    // the deletion.
                    smsg = Empresa_ValidadDato(_Transaccion.Conexion, pEmpresas.ID);
                    // Any non-blank text means at least one blocking condition was found. Nothing
                    // has been written yet at this point, so the rollback leaves the data
                    // unchanged.
                    if (smsg.Trim().Length > 0)
                    {
                        _Transaccion.RollBack();
                        return smsg;
                    }

                    _Empresas = new TEmpresas(_Transaccion.Conexion);
                    if (!_Empresas.ModificarUsuario(pEmpresas))
                    {
                        _Transaccion.RollBack();
                        return _Empresas.MsgError;
                    }

                    // EliminarEmpresa runs with only the company ID set, before the company row
                    // itself is deleted.
                    _CentroCosto = new TCentroCosto(_Transaccion.Conexion);
                    _CentroCosto.Cols.Empresa = pEmpresas.ID;
                    if (!_CentroCosto.EliminarEmpresa())
                    {
                        _Transaccion.RollBack();
                        return _CentroCosto.MsgError;
                    }

                    if (!_Empresas.Eliminar(pEmpresas))
                    {
                        _Transaccion.RollBack();
                        return _Empresas.MsgError;
                    }

                    _ParametroCadena = new TParametroCadena(_Transaccion.Conexion);
                    _ParametroCadena.Cols.Emp_Id = Convert.ToInt16(pEmpresas.ID);
                    if (!_ParametroCadena.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return msg = _ParametroCadena.MsgError;
                    }

                }
                else
                {
                    _Transaccion.RollBack();
                    return "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return msg;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                return ex.Message;
            }
    }

        /// <summary>
        /// Builds the text that explains why a company cannot be deleted; an empty string means no
        /// check found data. It runs in two stages: journal-entry headers and historical catalogue
        /// data are checked first, and if either is found those messages are returned at once,
        /// skipping the remaining checks. Example: a company with only catalogue accounts and
        /// templates gets two messages, while one with journal entries and templates gets only the
        /// journal-entry message.
        /// </summary>
        public string Empresa_ValidadDato(Acceso_Generico pConexion, int pEmpresa)
    {
            string smsg = string.Empty;
            // Only Empresa is set on the filter, so each Listar call is scoped to the company
            // alone. A true return from a Listar call appends that check's message.
            ParamFilter _paramFilter = new ParamFilter();

            _paramFilter.Empresa = pEmpresa;
            _EncabezadoAsiento = new TEncabezadoAsiento(_Transaccion.Conexion);
            if (_EncabezadoAsiento.Listar(_paramFilter))
                smsg += "La empresa seleccionada tiene asientos referenciados, por tanto no se puede borrar. <br>";

            _CatalogoHist = new TCatalogoHist(_Transaccion.Conexion);
            if (_CatalogoHist.Listar(_paramFilter))
                smsg += "La empresa seleccionada tiene referencia a datos de años pasados. <br>";
                                                                         
            // The early return is what keeps the second group of checks from running once a
            // first-stage message exists.
            if (smsg.Trim().Length > 0)
                return smsg;

            _Catalogo = new TCatalogo(_Transaccion.Conexion);
            if (_Catalogo.Listar(_paramFilter))
                smsg += "Antes de borrar una empresa, se debe borrar el catálogo de cuentas de la misma. <br>";

            _Asientos = new TTipoAsientos(_Transaccion.Conexion);
            if (_Asientos.Listar(_paramFilter))
                smsg += "La empresa seleccionada tiene tipos de asientos referenciados, borrelos antes de borrar la empresa. <br>";

            _SubTiposCuentas = new TSubTiposCuentas(_Transaccion.Conexion);
            if (_SubTiposCuentas.Listar(_paramFilter))
                smsg += "La empresa seleccionada tiene tipos de cuentas, borrelas antes de borrar la empresa. <br>";

            _EncaPlantillas = new TEncaPlantillas(_Transaccion.Conexion);
            if (_EncaPlantillas.EncaPlantillas_Listar(_paramFilter))
                smsg += "La empresa seleccionada tiene plantillas asociadas, borrelas antes de borrar la empresa. <br>";

            return smsg;

    }
        
        #endregion

        #region EncabezadoAdelantoCesantia      
        /// <summary>
        /// Looks up the advance header for one company, payroll type and execution date through
        /// LisKeyFecha. When LisKeyFecha returns false, the blank record created at the start comes
        /// back without MsgError, so an empty record is not the same as an error.
        /// </summary>
        public TRegEncabezadoAdelantoCesantia EncabezadoAdelantoCesantia_ConsultaFecha(string pConexion, int pEmpresa, int pTipoPlanilla, DateTime pFecha)      {
            TRegEncabezadoAdelantoCesantia regEncaAdel = new TRegEncabezadoAdelantoCesantia();
            try
            {
                _EncaAdelCes = new TEncabezadoAdelantoCesantia(_Transaccion.Conexion);
                if (this.ValidarConexion(pConexion))
                {
                    _EncaAdelCes = new TEncabezadoAdelantoCesantia(_Transaccion.Conexion);
                    _EncaAdelCes.Cols.Empresa = pEmpresa;
                    _EncaAdelCes.Cols.TipoPlanilla = pTipoPlanilla;
                    _EncaAdelCes.Cols.Fecha_Ejecucion = pFecha;
                    if (_EncaAdelCes.LisKeyFecha())
                        regEncaAdel = _EncaAdelCes.Cols;
                }
                else
                    regEncaAdel = new TRegEncabezadoAdelantoCesantia() { MsgError = "Conexión inválida" };
                _Transaccion.Conexion.Close();
                return regEncaAdel;
            }
            catch (Exception ex)
            {
                regEncaAdel = new TRegEncabezadoAdelantoCesantia() { MsgError = ex.Message };
                Metodos.Save_Msg(this, ex.Message, "EmbargosPensiones_Consulta ");
                return regEncaAdel;
            }
        }
        /// <summary>
        /// Saves changes to an advance header through ModificarporFecha, working from the record
        /// passed in. An empty string means success.
        /// </summary>
        public string EncabezadoAdelantoCesantia_Modificar(string pConexion, TRegEncabezadoAdelantoCesantia pRegistro)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string msg = "";
                if (this.ValidarConexion(pConexion))
                {
                    _EncaAdelCes = new TEncabezadoAdelantoCesantia(_Transaccion.Conexion);
                    this._EncaAdelCes.Cols = pRegistro;
                    if (!_EncaAdelCes.ModificarporFecha())
                    {
                        _Transaccion.RollBack();
                        return msg = _EncaAdelCes.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return msg = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return msg;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "EncabezadoAdelantoCesantia_Modificar ");
                return ex.Message;
            }
        }
        #endregion              
      
        #region EncabezadoFormatoReporte   
        /// <summary>
        /// Reads one report-format header by company and Id through ListKey. A false result returns
        /// the blank record without MsgError.
        /// </summary>
        public TRegEncabezadoFormatoReporte EncabezadoFormatoReporte_Consulta(string pConexion, int pEmpresa, int pId)
        {
            TRegEncabezadoFormatoReporte regEncaFormReporte = new TRegEncabezadoFormatoReporte();
            try
            {
                _EncabezadoFormatoReporte = new TEncabezadoFormatoReporte(_Transaccion.Conexion);
                if (this.ValidarConexion(pConexion))
                {
                    _EncabezadoFormatoReporte = new TEncabezadoFormatoReporte(_Transaccion.Conexion);
                    _EncabezadoFormatoReporte.Cols.Empresa = pEmpresa;
                    _EncabezadoFormatoReporte.Cols.Id = pId;
                    if (_EncabezadoFormatoReporte.ListKey())
                        regEncaFormReporte = _EncabezadoFormatoReporte.Cols;
                }
                else
                    regEncaFormReporte = new TRegEncabezadoFormatoReporte() { MsgError = "Conexión inválida" };
                _Transaccion.Conexion.Close();
                return regEncaFormReporte;
            }
            catch (Exception ex)
            {
                regEncaFormReporte = new TRegEncabezadoFormatoReporte() { MsgError = ex.Message };
                Metodos.Save_Msg(this, ex.Message, "EncabezadoFormatoReporte_Consulta ");
                return regEncaFormReporte;
            }
        }
        /// <summary>
        /// Same list convention as EmpleadosUbicacion_Listar, here for report-format headers.
        /// </summary>
        public List<TRegEncabezadoFormatoReporte> EncabezadoFormatoReporte_Listar(string pConexion, ParamFilter pParam)
        {
            List<TRegEncabezadoFormatoReporte> regListaGeneral = new List<TRegEncabezadoFormatoReporte>();
            try
            {
                if (this.ValidarConexion(pConexion))
                {
                    _EncabezadoFormatoReporte = new TEncabezadoFormatoReporte(_Transaccion.Conexion);
                    if (_EncabezadoFormatoReporte.Listar(pParam))
                        regListaGeneral = _EncabezadoFormatoReporte.ColsList;
                    else
                        regListaGeneral.Add(new TRegEncabezadoFormatoReporte() { MsgError = _EncabezadoFormatoReporte.MsgError });
                }
                else
                    regListaGeneral.Add(new TRegEncabezadoFormatoReporte() { MsgError = "Conexión inválida" });
                _Transaccion.Conexion.Close();
                return regListaGeneral;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                regListaGeneral.Add(new TRegEncabezadoFormatoReporte() { MsgError = ex.Message });
                Metodos.Save_Msg(this, ex.Message, "EncabezadoFormatoReporte_Listar ");
                return regListaGeneral;
            }
        }
        /// <summary>
        /// Inserts a report-format header and its detail lines in one transaction. On success it
        /// returns the header's Id as text.
        /// </summary>
        public string EncabezadoFormatoReporte_Guardar(string pConexion, 
                                TRegEncabezadoFormatoReporte pEncabezadoFormatoReporte,
                                List<TRegDetalleFormatoReporte> pDetalleFormatoReporte)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string msg = "";
                if (this.ValidarConexion(pConexion))
                {
                    _EncabezadoFormatoReporte = new TEncabezadoFormatoReporte(_Transaccion.Conexion);
                    this._EncabezadoFormatoReporte.Cols = pEncabezadoFormatoReporte;
                    if (!_EncabezadoFormatoReporte.Guardar())
                    {
                        _Transaccion.RollBack();
                        return msg = _EncabezadoFormatoReporte.MsgError;
                    }
                    // The Id is read after Guardar, so the string reflects the value Guardar
                    // leaves in Cols. The same value is copied into each detail line below.
                    msg = _EncabezadoFormatoReporte.Cols.Id.ToString();
                     
                    _DetalleFormatoReporte = new TDetalleFormatoReporte(_Transaccion.Conexion);
                    // Details are written after the header because each one needs the header's Id.
                    // With an empty list only the header is saved, and a failing detail also rolls
                    // back the header.
                    foreach (TRegDetalleFormatoReporte regDetalleReporte in pDetalleFormatoReporte)
                    {
                        regDetalleReporte.Id = _EncabezadoFormatoReporte.Cols.Id;

                        _DetalleFormatoReporte.Cols = regDetalleReporte;
                        if (!_DetalleFormatoReporte.Guardar())                        {
                            _Transaccion.RollBack();
                            return msg = _DetalleFormatoReporte.MsgError;
                        }
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return msg = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return msg;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "EncabezadoFormatoReporte_Guardar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Rewrites a report format. All stored detail lines for the header's company and Id are
        /// deleted, the lines in pDetalleFormatoReporte are inserted, and the header itself is
        /// modified last. A failure at any step rolls back the whole transaction, so the previous
        /// lines are kept.
        /// </summary>
        public string EncabezadoFormatoReporte_Modificar(string pConexion,
                                TRegEncabezadoFormatoReporte pEncabezadoFormatoReporte,
                                List<TRegDetalleFormatoReporte> pDetalleFormatoReporte)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string msg = "";
                if (this.ValidarConexion(pConexion))
                {
                    _EncabezadoFormatoReporte = new TEncabezadoFormatoReporte(_Transaccion.Conexion);
                    this._EncabezadoFormatoReporte.Cols = pEncabezadoFormatoReporte;

                    _DetalleFormatoReporte = new TDetalleFormatoReporte(_Transaccion.Conexion);
                    _DetalleFormatoReporte.Cols.Empresa = pEncabezadoFormatoReporte.Empresa;
                    _DetalleFormatoReporte.Cols.Id = pEncabezadoFormatoReporte.Id;
                    if (!_DetalleFormatoReporte.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return msg = _DetalleFormatoReporte.MsgError;
                    }

                    _DetalleFormatoReporte = new TDetalleFormatoReporte(_Transaccion.Conexion);
                    foreach (TRegDetalleFormatoReporte regDetalleReporte in pDetalleFormatoReporte)
                    {
                        // Only Id is forced onto each line; its Empresa comes from the caller's
                        // record as supplied.
                        regDetalleReporte.Id = _EncabezadoFormatoReporte.Cols.Id;

                        _DetalleFormatoReporte.Cols = regDetalleReporte;
                        if (!_DetalleFormatoReporte.Guardar())
                        {
                            _Transaccion.RollBack();
                            return msg = _DetalleFormatoReporte.MsgError;
                        }
                    }
                    // The header update runs after the details, so a failure here also rolls back
                    // the deleted and reinserted lines.
                    if (!_EncabezadoFormatoReporte.Modificar())
                    {
                        _Transaccion.RollBack();
                        return msg = _EncabezadoFormatoReporte.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return msg = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return msg;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "EncabezadoFormatoReporte_Modificar ");
                return ex.Message;
            }
        }
        #endregion

        #endregion
    }
}
