/*
 * Exposes payroll operations on TPlanilla: salary-book rows, employee login and password handling,
 * payroll notes, offices and an organization chart. Most methods check pConexion with
 * ValidarConexion, build a fresh table object over the connection held by the shared _Transaccion,
 * call one operation on it, and close that connection. List and lookup methods report a problem by
 * returning a result whose MsgError carries the message. Write methods open a transaction first,
 * roll back on any failure and return the error text, with an empty string meaning success. Caught
 * exceptions are mostly logged through Save_Msg under a method tag and turned into these same
 * shapes.
 */
using System;
using System.Collections.Generic;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Planillas;
 
namespace WELVAVEX.ControlBusiness
{
    public partial class TPlanilla : TControlBusiness
    {
        #region Libro de Salarios
        ////              1. Método para listar todos los datos de la tabla   ///
        public List<WELVAVEX.AccesoTablas.TRegLibroSalario> LibroSalarios_Listar(string pConexion, WELVAVEX.AccesoTablas.ParamFilter pParam)
        {
            // Starts empty, so each path below either replaces it with the table object's rows or
            // appends a single error record. The caller always gets a list back and reads MsgError
            // on its first item to tell an error from data.
            List<WELVAVEX.AccesoTablas.TRegLibroSalario> Resultado = new List<TRegLibroSalario>();
            try
            {
                // ValidarConexion gates all work on pConexion. When it returns false, no table
                // object is built and the caller receives the one-record connection error instead.
                if (this.ValidarConexion(pConexion))
                {
                    // A new TLibroSalarios is created on every call over the _Transaccion
                    // connection and stored in the shared _LibroSalarios field, so nothing from an
                    // earlier call carries over into this one.
                    _LibroSalarios = new WELVAVEX.Planillas.TLibroSalarios(this._Transaccion.Conexion);
                  
                    // Listar applies pParam as the filter. On true the local list is swapped for
                    // ColsList, so a successful query with no matches returns whatever ColsList
                    // holds rather than an error record.
                    if (_LibroSalarios.Listar(pParam))
                        Resultado = _LibroSalarios.ColsList;
                    else
                    {
                        // On failure the list carries one record whose only meaningful field is
                        // MsgError. The other list methods in this file use the same shape to
                        // report a problem.
                        WELVAVEX.AccesoTablas.TRegLibroSalario reg = new TRegLibroSalario();
                        reg.MsgError = _LibroSalarios.MsgError;
                        Resultado.Add(reg);    // Para visualizar el mensaje de error en el <Div_Error>
                    }
                }
                else
                {
                    WELVAVEX.AccesoTablas.TRegLibroSalario reg = new TRegLibroSalario();
                    reg.MsgError = "Conexión inválida";
                    Resultado.Add(reg);    // Para visualizar el mensaje de error en el <Div_Error>
                }
                // Closing happens on both the data path and the handled-failure paths. The catch
                // block below returns without reaching this line.
                this._Transaccion.Conexion.Close();
                return Resultado;
            }
            catch (Exception ex)
            {
                // Any exception rolls back the shared transaction, goes back to the caller as an
                // error record appended to whatever the list held, and is logged through Save_Msg
                // with the method name as tag.
                this._Transaccion.RollBack();
                WELVAVEX.AccesoTablas.TRegLibroSalario reg = new TRegLibroSalario();
                reg.MsgError = ex.Message;
                Resultado.Add(reg);
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "LibroSalarios_Listar ");
                return Resultado;
            }
        }
        /// <summary>
        /// Lists salary-book rows for one employee of one company. ListarEmpleado takes no
        /// arguments, so the company and employee keys must be written into cols first.
        /// </summary>
        public List<WELVAVEX.AccesoTablas.TRegLibroSalario> LibroSalarios_ListarEmpleado(string pConexion, int pEmpresa, int pEmpleado)
        {
            List<WELVAVEX.AccesoTablas.TRegLibroSalario> Resultado = new List<TRegLibroSalario>();
            try
            {
                if (this.ValidarConexion(pConexion))
                {
                    _LibroSalarios = new WELVAVEX.Planillas.TLibroSalarios(this._Transaccion.Conexion);
                    // These assignments target the object created on the line above. Setting them
                    // before that constructor would fill the previous instance, which
                    // ListarEmpleado would never read.
                    this._LibroSalarios.cols.Empresa = pEmpresa; 
                    this._LibroSalarios.cols.Empleado = pEmpleado;

                    if (_LibroSalarios.ListarEmpleado())
                        Resultado = _LibroSalarios.ColsList;
                    else
                    {
                        WELVAVEX.AccesoTablas.TRegLibroSalario reg = new TRegLibroSalario();
                        reg.MsgError = _LibroSalarios.MsgError;
                        Resultado.Add(reg);    // Para visualizar el mensaje de error en el <Div_Error>
                    }
                }
                else
                {
                    WELVAVEX.AccesoTablas.TRegLibroSalario reg = new TRegLibroSalario();
                    reg.MsgError = "Conexión inválida";
                    Resultado.Add(reg);    // Para visualizar el mensaje de error en el <Div_Error>
                }
                this._Transaccion.Conexion.Close();
                return Resultado;
            }
            catch (Exception ex)
            {
                this._Transaccion.RollBack();
                WELVAVEX.AccesoTablas.TRegLibroSalario reg = new TRegLibroSalario();
                reg.MsgError = ex.Message;
                Resultado.Add(reg);
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "LibroSalarios_ListarEmpleado ");
                return Resultado;
            }
        }
        /// <summary>
        /// Lists rows for a company's year and month. Empresa, Anno and Mes go into cols for
        /// ListarEmpleadoMensual to read, and no employee number is set here.
        /// </summary>
        public List<WELVAVEX.AccesoTablas.TRegLibroSalario> LibroSalarios_ListarEmpleadoMensual(string pConexion, int pEmpresa, int pAnio, int pMes)
        {
            List<WELVAVEX.AccesoTablas.TRegLibroSalario> Resultado = new List<TRegLibroSalario>();
            try
            {
                if (this.ValidarConexion(pConexion))
                {
                    _LibroSalarios = new WELVAVEX.Planillas.TLibroSalarios(this._Transaccion.Conexion);
                    this._LibroSalarios.cols.Empresa = pEmpresa;
                    this._LibroSalarios.cols.Anno = pAnio;
                    this._LibroSalarios.cols.Mes = pMes;

                    // The success and failure handling mirrors LibroSalarios_Listar: either
                    // ColsList is returned, or one record carrying MsgError is returned.
                    if (_LibroSalarios.ListarEmpleadoMensual())
                        Resultado = _LibroSalarios.ColsList;
                    else
                    {
                        WELVAVEX.AccesoTablas.TRegLibroSalario reg = new TRegLibroSalario();
                        reg.MsgError = _LibroSalarios.MsgError;
                        Resultado.Add(reg);    // Para visualizar el mensaje de error en el <Div_Error>
                    }
                }
                else
                {
                    WELVAVEX.AccesoTablas.TRegLibroSalario reg = new TRegLibroSalario();
                    reg.MsgError = "Conexión inválida";
                    Resultado.Add(reg);    // Para visualizar el mensaje de error en el <Div_Error>
                }
                this._Transaccion.Conexion.Close();
                return Resultado;
            }
            catch (Exception ex)
            {
                this._Transaccion.RollBack();
                WELVAVEX.AccesoTablas.TRegLibroSalario reg = new TRegLibroSalario();
                reg.MsgError = ex.Message;
                Resultado.Add(reg);
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "LibroSalarios_ListarEmpleado ");
                return Resultado;
            }
        }

        /// <summary>
        /// Same pattern as the monthly list, with EstadoEmp added to cols before ListarPeriodos.
        /// The value is passed through exactly as the caller gave it.
        /// </summary>
        public List<WELVAVEX.AccesoTablas.TRegLibroSalario> LibroSalarios_ListarPeriodo(string pConexion, 
                                        int pEmpresa, int pAnno, int pMes, string EstadoEmp)
        {
            List<WELVAVEX.AccesoTablas.TRegLibroSalario> Resultado = new List<TRegLibroSalario>();
            try
            {
                if (this.ValidarConexion(pConexion))
                {
                    _LibroSalarios = new WELVAVEX.Planillas.TLibroSalarios(this._Transaccion.Conexion);
                    this._LibroSalarios.cols.Empresa = pEmpresa;
                    this._LibroSalarios.cols.Anno = pAnno;
                    this._LibroSalarios.cols.Mes = pMes;
                    this._LibroSalarios.cols.EstadoEmp = EstadoEmp;
                    if (_LibroSalarios.ListarPeriodos())
                        Resultado = _LibroSalarios.ColsList;
                    else
                    {
                        WELVAVEX.AccesoTablas.TRegLibroSalario reg = new TRegLibroSalario();
                        reg.MsgError = _LibroSalarios.MsgError;
                        Resultado.Add(reg);    // Para visualizar el mensaje de error en el <Div_Error>
                    }
                }
                else
                {
                    WELVAVEX.AccesoTablas.TRegLibroSalario reg = new TRegLibroSalario();
                    reg.MsgError = "Conexión inválida";
                    Resultado.Add(reg);    // Para visualizar el mensaje de error en el <Div_Error>
                }
                this._Transaccion.Conexion.Close();
                return Resultado;
            }
            catch (Exception ex)
            {
                this._Transaccion.RollBack();
                WELVAVEX.AccesoTablas.TRegLibroSalario reg = new TRegLibroSalario();
                reg.MsgError = ex.Message;
                Resultado.Add(reg);
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "LibroSalarios_ListarPeriodo ");
                return Resultado;
            }
        }
        ////              2. Método para grabar todos los datos de la tabla   ///
        public string LibroSalarios_Guardar(string pConexion, WELVAVEX.AccesoTablas.TRegLibroSalario pLibroSalarios)
        {
            // Saves one salary-book record inside a transaction. The transaction is opened before
            // the connection check, which is why the invalid-connection branch also has to roll
            // back.
            try
            {
                this._Transaccion.BeginTransaction();
                string Resultado = "";
                if (this.ValidarConexion(pConexion))
                {
                    _LibroSalarios = new WELVAVEX.Planillas.TLibroSalarios(this._Transaccion.Conexion);
                  
                     // The caller's record replaces cols wholesale, so every field Guardar needs
                     // must already be filled in pLibroSalarios.
                     this._LibroSalarios.cols = pLibroSalarios;
                     // A false result rolls back and returns MsgError at once. Commit is only
                     // reached when Guardar succeeds.
                     if (!_LibroSalarios.Guardar())
                     {
                         this._Transaccion.RollBack();
                         return Resultado = _LibroSalarios.MsgError;           // Retornar el mensaje de error
                     }
                    // An empty string is the success signal for this method and for the other
                    // write methods in this file, except Oficinas_Guardar, which returns an id.
                    Resultado = "";
                }
                else
                {
                    this._Transaccion.RollBack();
                    return Resultado = "Conexión inválida";
                }
                // Only the success path reaches Commit, and it closes the connection after
                // committing.
                this._Transaccion.Commit();
                this._Transaccion.Conexion.Close();
                return Resultado;
            }
            catch (Exception ex)
            {
                // Exceptions from Guardar or from the transaction calls are rolled back, logged,
                // and returned as plain exception text. That text has the same form as a MsgError,
                // so the caller handles both alike.
                this._Transaccion.RollBack();
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "LibroSalarios_Guardar ");
                return ex.Message;
            }
        }

        ////              3. Método para modificar todos los datos de la tabla   ///
        public string LibroSalarios_Modificar(string pConexion, WELVAVEX.AccesoTablas.TRegLibroSalario pLibroSalarios)
        {
            // Updates a salary-book record the same way Guardar saves one: the caller's record
            // replaces cols, and the transaction is committed only when Modificar returns true.
            try
            {
                this._Transaccion.BeginTransaction();
                string Resultado = "";
                if (this.ValidarConexion(pConexion))
                {
                    _LibroSalarios = new WELVAVEX.Planillas.TLibroSalarios(this._Transaccion.Conexion);

                     this._LibroSalarios.cols = pLibroSalarios;
                     // On false, the rollback happens before the message is returned, so nothing
                     // from a partial update stays in the transaction.
                     if (!_LibroSalarios.Modificar())
                     {
                         this._Transaccion.RollBack();
                         return Resultado = _LibroSalarios.MsgError;           // Retornar el mensaje de error
                     }
                }
                else
                {
                    this._Transaccion.RollBack();
                    return Resultado = "Conexión inválida";
                }
                this._Transaccion.Commit();
                this._Transaccion.Conexion.Close();
                return Resultado;
            }
            catch (Exception ex)
            {
                this._Transaccion.RollBack();
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "LibroSalarios_Modificar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Deletes the record identified by company, employee, year and month. Only these four key
        /// fields are set on the fresh cols before Eliminar runs.
        /// </summary>
        public string LibroSalarios_Eliminar(string pConexion, int pEmpresa, int pEmpleado, int pAno, int pMes)
        {
            try
            {
                this._Transaccion.BeginTransaction();
                string Resultado = "";
                if (this.ValidarConexion(pConexion))
                {
                    _LibroSalarios = new WELVAVEX.Planillas.TLibroSalarios(this._Transaccion.Conexion);
                    this._LibroSalarios.cols.Empresa = pEmpresa;
                    this._LibroSalarios.cols.Empleado = pEmpleado;
                    this._LibroSalarios.cols.Anno = pAno;
                    this._LibroSalarios.cols.Mes = pMes;
                    // The success path commits and returns an empty string, matching the other
                    // write methods.
                    if (!_LibroSalarios.Eliminar())
                    {
                        this._Transaccion.RollBack();
                        return Resultado = _LibroSalarios.MsgError;           // Retornar el mensaje de error
                    }
                }
                else
                {
                    this._Transaccion.RollBack();
                    return Resultado = "Conexión inválida";
                }
                this._Transaccion.Commit();
                this._Transaccion.Conexion.Close();
                return Resultado;
            }
            catch (Exception ex)
            {
                this._Transaccion.RollBack();
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "LibroSalarios_Eliminar ");
                return ex.Message;
            }
        }
        #endregion
        #region Empleados Planilla
        /// <summary>
        /// Looks up an employee by email and checks the password, returning the employee record.
        /// MsgError is set when the password is wrong, the user is blocked or no token could be
        /// made. It uses the shared connection without calling ValidarConexion, and has no
        /// try/catch, so exceptions from lookups or file copies reach the caller.
        /// </summary>
        public WELVAVEX.AccesoTablas.TRegEmpleado Login_ConsultaEmpleadoConexion(string pEmail, string pPassword, string pUbicacion)
        {
            WELVAVEX.Planillas.TEmpleado _Empleado = new WELVAVEX.Planillas.TEmpleado(this._Transaccion.Conexion);
            WELVAVEX.AccesoTablas.TRegSegUsuario _RegSegUsuario = new TRegSegUsuario();
            // Becomes true only when the encrypted password passes VerificaClave. The blocked-user
            // and token checks below depend on it.
            bool claveverificada = false;
            // The fixed account opens only where the host's config gives its password (appSettings ClaveAdminMarcas).
            if(pEmail == "AdminMarcas" && !string.IsNullOrEmpty(pPassword) && pPassword == System.Configuration.ConfigurationManager.AppSettings["ClaveAdminMarcas"])
            {
                // The fixed account gets Empresa 1 and Empleado -1 without a database lookup. This
                // path sets no MsgError itself and does not test the result of
                // ObtenerTokenPlanilla.
                _Empleado.cols.Empresa = 1;
                _Empleado.cols.Empleado = -1;
                _Empleado.cols.email = pEmail;
                _Empleado.cols.Nombre = "Administrador";
                _Empleado.ObtenerTokenPlanilla();
            }
            else if (_Empleado.ConsultaEmpleado(pEmail, 0, 0))
            {
                // Reached only when ConsultaEmpleado found the email, with company and employee
                // passed as 0. Otherwise the record is returned as that lookup left it. Passwords
                // are compared in the form produced by Encriptar with true as its second argument.
                string pClave = _RegSegUsuario.Encriptar(pPassword, true);
                // On a match, the encrypted value is written back through ActualizaClave before
                // the password is marked verified.
                if (_Empleado.VerificaClave(pClave))
                {
                    pClave = _RegSegUsuario.Encriptar(pPassword, true);
                    _Empleado.ActualizaClave(pClave);
                    claveverificada = true;
                }
                else
                {
                    pClave = _RegSegUsuario.Encriptar(pPassword, true);
                    if (_Empleado.VerificaClave(pClave))
                        claveverificada = true;
                }
                if (claveverificada)
                {
                    // The blocked check runs only after the password passed. A wrong password on a
                    // blocked account is therefore reported as an invalid password, not as a
                    // blocked user.
                    if (!_Empleado.cols.UsuarioBloqueado)
                    {
                        // Photo handling runs only when a token was obtained and pUbicacion is
                        // given. With an empty pUbicacion the login still returns the record
                        // without touching any files.
                        if (_Empleado.ObtenerTokenPlanilla())
                        {
                            if (!string.IsNullOrEmpty(pUbicacion))
                            {
                                //pUbicacion: Ruta donde se depositan todos los registros de los Clientes.
                                
                                //Adicionalmente valido si tiene foto asignada
                                WELVAVEX.Planillas.TParamAutogestion prm = new WELVAVEX.Planillas.TParamAutogestion(this._Transaccion.Conexion);
                                // ListKey loads the self-service parameters for the employee's
                                // company. An empty UbicacionImagen skips the company-image block
                                // entirely.
                                prm.ListKey(_Empleado.cols.Empresa);
                                if (prm.cols.UbicacionImagen != "")
                                {
                                    WELVAVEX.Planillas.TParametrosGenerales tp = new WELVAVEX.Planillas.TParametrosGenerales(this._Transaccion.Conexion);
                                    // The value DesCargarArchivo returns for ImagenParam, given
                                    // the company, the employee and prm's image location, is
                                    // stored in RHUbicacionFotosEmpresa of the record being
                                    // returned.
                                    _Empleado.cols.RHUbicacionFotosEmpresa = tp.DesCargarArchivo(WELVAVEX.Planillas.TipoCargaArchivo.ImagenParam
                                                                                                    , _Empleado.cols.Empresa
                                                                                                    , _Empleado.cols.Empleado
                                                                                                    , prm.cols.UbicacionImagen, 0);
                                    // A second TEmpleado keyed by the company with Empleado -1
                                    // holds the company-level photo entry. FechaFoto is set before
                                    // RHFoto is read, and UbicacionImagen is saved through
                                    // RHFoto_Actualiza only when RHFoto returns an empty path.
                                    WELVAVEX.Planillas.TEmpleado eg = new WELVAVEX.Planillas.TEmpleado(this._Transaccion.Conexion);
                                    eg.cols.Empresa = _Empleado.cols.Empresa;
                                    eg.cols.Empleado = -1;
                                    eg.cols.FechaFoto = prm.cols.FechaActualizacion;
                                    eg.cols.RHUbicacionFotos = eg.RHFoto();
                                    if (eg.cols.RHUbicacionFotos == "")
                                    {
                                        eg.cols.RHUbicacionFotos = prm.cols.UbicacionImagen;
                                        eg.RHFoto_Actualiza();
                                    }
                                }
                                //Si *el empleado* tiene asociada una foto, la copia a la carpeta de fotos de la empresa
                                if (_Empleado.cols.UbicacionFotos != "")
                                {
                                    //Obtenemos el nombre de la foto del Empleado a ver si está actualizado la foto respecto a MarcasWeb
                                    _Empleado.cols.RHUbicacionFotos = _Empleado.RHFoto();
                                    // The copy happens only when RHFoto returns an empty path for
                                    // this employee. An existing entry leaves both the files and
                                    // the stored path unchanged.
                                    if (_Empleado.cols.RHUbicacionFotos == "")
                                    {
                                        // Builds pUbicacion\Fotos\<Empresa>, creating each folder
                                        // level that does not exist yet.
                                        string RutaGeneral = pUbicacion;
                                        RutaGeneral = System.IO.Path.Combine(RutaGeneral, "Fotos");
                                        if (!System.IO.Directory.Exists(RutaGeneral))
                                        {
                                            System.IO.Directory.CreateDirectory(RutaGeneral);
                                        }
                                        RutaGeneral = System.IO.Path.Combine(RutaGeneral, _Empleado.cols.Empresa.ToString());
                                        if (!System.IO.Directory.Exists(RutaGeneral))
                                        {
                                            System.IO.Directory.CreateDirectory(RutaGeneral);
                                        }
                                        //Copiamos sólo el archivo
                                        RutaGeneral = System.IO.Path.Combine(RutaGeneral, System.IO.Path.GetFileName(_Empleado.cols.UbicacionFotos));
                                        // The file keeps its own name and overwrites any file of
                                        // the same name. Example: pUbicacion C:\Site, Empresa 3
                                        // and UbicacionFotos D:\img\p1.jpg give the target
                                        // C:\Site\Fotos\3\p1.jpg.
                                        System.IO.File.Copy(_Empleado.cols.UbicacionFotos, RutaGeneral, true);
                                        // The stored path is made relative to pUbicacion with
                                        // forward slashes. Removing C:\Site from
                                        // C:\Site\Fotos\3\p1.jpg and swapping the slashes gives
                                        // /Fotos/3/p1.jpg, which RHFoto_Actualiza then saves.
                                        _Empleado.cols.RHUbicacionFotos = RutaGeneral.Replace(pUbicacion, "").Replace("\\", "/");
                                        _Empleado.RHFoto_Actualiza();
                                    }
                                }
                            }
                        }
                        else
                        {
                            _Empleado.cols.MsgError = "Error al generar token";
                        }
                    }
                    else
                    {
                        _Empleado.cols.MsgError = "Usuario Bloqueado";
                    }
                }
                else
                {
                    _Empleado.cols.MsgError = "La contraseña es inválida";
                }
            }
            // Reached on every path that does not throw, including the fixed account. The record
            // is returned whether or not MsgError was set, so callers must check it.
            this._Transaccion.Conexion.Close();
            return _Empleado.cols;
        }
   
        /// <summary>
        /// Resets an employee's password by email and mails the temporary one. Returns an empty
        /// string when mailed, the generator's text when it is not numeric, or a note with the mail
        /// error when sending fails.
        /// </summary>
        public string Login_ReiniciarPassword(string pConexion, string pEmail, string pRutaAplicacion)
        {
            string Resultado = "";
            WELVAVEX.Planillas.TEmpleado _Empleado = new WELVAVEX.Planillas.TEmpleado(this._Transaccion.Conexion);
            WELVAVEX.AccesoTablas.TRegSegUsuario _RegSegUsuario = new TRegSegUsuario();
            _Empleado.ConsultaEmpleado(pEmail, 0, 0);
            // An empty MsgError after ConsultaEmpleado is taken as a found employee. Trim makes a
            // whitespace-only message count as empty too.
            if (_Empleado.cols.MsgError.Trim() == string.Empty)
            {
                string pPasswordGenerado = _Empleado.GeneraClave(_RegSegUsuario);
                // GeneraClave's result is treated as the new password only when it is numeric. Any
                // other text is returned to the caller as is, and no mail is sent.
                if (TUtilidades.IsNumeric(pPasswordGenerado))
                {
                    // The image path and the employee's full name are HTML-encoded before they go
                    // into the body, while the generated password is inserted as is.
                    TEmail _Email = new TEmail();
                    _Email.Subject = "WELVAVEX Autogestión: Solicitud de Acceso";
                    _Email.Cuerpo = "<img src='" + System.Net.WebUtility.HtmlEncode(pRutaAplicacion + "/Shared/images/MIDEMEX-logocorreos.png") + "' alt='WELVAVEX Autogestión'>" +
                        "<div>Estimado (a): <b>" + System.Net.WebUtility.HtmlEncode(_Empleado.cols.NombreCompleto) + "</b> </div>" +
                        "<div>&nbsp</div>" +
                        "<div> La siguiente es la clave temporal que podrá utilizar para ingresar al módulo de Autogestión RH: " +
                        "<b>" + pPasswordGenerado + "</b></div> <div>&nbsp</div>Se le solicitá cambiarla al ingresar al módulo.";
                    // A failed send does not undo the reset. The result therefore tells the caller
                    // that the password already changed and appends MensajeError.
                    if (!_Email.Send(_Empleado.cols.Empresa, pEmail))
                        Resultado = "El Password se cambio, pero existen errores al enviar correo. " + _Email.MensajeError;
                }
                else
                    Resultado = pPasswordGenerado;
            }
            this._Transaccion.Conexion.Close();
            return Resultado;
        }

        /// <summary>
        /// Changes the password only after the previous one, encrypted the same way, passes
        /// VerificaClave. The employee is found by company and employee number, with an empty
        /// email.
        /// </summary>
        public string Login_CambiaPassword(string pConexion, int pEmpresa, int pEmpleado, string pPasswordNuevo, string pPasswordAnterior)
        {
            string Resultado = "";
            if (this.ValidarConexion(pConexion))
            {
                WELVAVEX.Planillas.TEmpleado _Empleado = new WELVAVEX.Planillas.TEmpleado(this._Transaccion.Conexion);
                WELVAVEX.AccesoTablas.TRegSegUsuario _RegSegUsuario = new TRegSegUsuario();
                _Empleado.ConsultaEmpleado("", pEmpresa, pEmpleado);
                if (_Empleado.cols.MsgError.Trim() == string.Empty)
                {
                    if (_Empleado.VerificaClave(_RegSegUsuario.Encriptar(pPasswordAnterior, true)))
                    {
                        // A false result from ActualizaClave produces a fixed message. A true
                        // result leaves Resultado empty, which the caller reads as success.
                        if (!_Empleado.ActualizaClave(_RegSegUsuario.Encriptar(pPasswordNuevo, true)))
                            Resultado = "Se presentarón problemas al actualizar la información del empleado";
                    }
                    else
                        Resultado = "La contraseña anterior es inválida";
                }
            }
            else
                Resultado = "Conexión inválida";
            // Closes the connection whether or not the connection check passed, then returns the
            // message, or the empty string on success.
            this._Transaccion.Conexion.Close();
            return Resultado;
        }

        /// <summary>
        /// Copies only Empresa, Empleado, SalDia, SalHora, Usuario_Modifica, TipoJornada and Estado
        /// from pEmpleado into a fresh TEmpleado. Other fields of the argument never reach
        /// Modificar_TipoJornadaMontos.
        /// </summary>
        public string Empleado_Modificar_TipoJornadaMontos(string pConexion, WELVAVEX.AccesoTablas.TRegEmpleado pEmpleado)
        {
            try
            {
                this._Transaccion.BeginTransaction();
                string Resultado = "";
                if (this.ValidarConexion(pConexion))
                {
                    _Empleado = new WELVAVEX.Planillas.TEmpleado(this._Transaccion.Conexion);
                    this._Empleado.cols.Empresa = pEmpleado.Empresa;
                    this._Empleado.cols.Empleado = pEmpleado.Empleado;
                    this._Empleado.cols.SalDia = pEmpleado.SalDia;
                    this._Empleado.cols.SalHora = pEmpleado.SalHora;
                    this._Empleado.cols.Usuario_Modifica = pEmpleado.Usuario_Modifica;
                    this._Empleado.cols.TipoJornada = pEmpleado.TipoJornada;
                    this._Empleado.cols.Estado = pEmpleado.Estado;

                    // Failure rolls back and returns the table object's MsgError. Success commits
                    // and returns an empty string.
                    if (!_Empleado.Modificar_TipoJornadaMontos())
                    {
                        this._Transaccion.RollBack();
                        return Resultado = _Empleado.MsgError;           // Retornar el mensaje de error
                    }
                }
                else
                {
                    this._Transaccion.RollBack();
                    return Resultado = "Conexión inválida";
                }
                this._Transaccion.Commit();
                this._Transaccion.Conexion.Close();
                return Resultado;
            }
            catch (Exception ex)
            {
                // This catch rolls back and returns the exception text without logging it through
                // Save_Msg.
                this._Transaccion.RollBack();
                return ex.Message;
            }
        }
        #endregion
        #region NotasPlanilla
        //              1. Método para listar todos los datos de la tabla   ///
        public List<WELVAVEX.AccesoTablas.TRegPLNotasGen> NotasPlanilla_Listar(string pConexion, WELVAVEX.AccesoTablas.ParamFilter pParam)
        {
            // Follows the same list-or-error-record pattern as LibroSalarios_Listar, applied to
            // TPLNotasGen with pParam as the filter.
            List<WELVAVEX.AccesoTablas.TRegPLNotasGen> Resultado = new List<TRegPLNotasGen>();
            try
            {
                if (this.ValidarConexion(pConexion))
                {
                    _PLNotasGen = new WELVAVEX.Planillas.TPLNotasGen(this._Transaccion.Conexion);
                    if (_PLNotasGen.Listar(pParam))
                        Resultado = _PLNotasGen.ColsList;
                    else
                    {
                        WELVAVEX.AccesoTablas.TRegPLNotasGen reg = new TRegPLNotasGen();
                        reg.MsgError = _PLNotasGen.MsgError;
                        Resultado.Add(reg);    // Para visualizar el mensaje de error en el <Div_Error>
                    }
                }
                else
                {
                    WELVAVEX.AccesoTablas.TRegPLNotasGen reg = new TRegPLNotasGen();
                    reg.MsgError = "Conexión inválida";
                    Resultado.Add(reg);    // Para visualizar el mensaje de error en el <Div_Error>
                }
                this._Transaccion.Conexion.Close();
                return Resultado;
            }
            catch (Exception ex)
            {
                // Exceptions become one error record and are logged under the NotasPlanilla_Listar
                // tag.
                this._Transaccion.RollBack();
                WELVAVEX.AccesoTablas.TRegPLNotasGen reg = new TRegPLNotasGen();
                reg.MsgError = ex.Message;
                Resultado.Add(reg);
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "NotasPlanilla_Listar ");
                return Resultado;
            }
        }
        #endregion
        #region Oficinas
        /// <summary>
        /// Returns free places for one office: the office's Cantidad_Plazas, raised to 0 if
        /// negative, minus the employees assigned to it. Example: 5 places and 3 employees give 2,
        /// while -1 places and 2 employees give 0 - 2 = -2, so the result can be negative.
        /// </summary>
        public int Oficinas_PlzasDisponibles(string pConexion, int pEmpresa, int pArea, int pDepto, int pSeccion, int pid)
        {
            int Resultado = 0;
            int EmpleadosAsignados = 0;
            try
            {
                _Oficinas = new WELVAVEX.Planillas.TOficinas(this._Transaccion.Conexion);
                if (this.ValidarConexion(pConexion))
                {
                    _Oficinas = new WELVAVEX.Planillas.TOficinas(this._Transaccion.Conexion);
                    _Oficinas.Cols.Empresa = pEmpresa;
                    _Oficinas.Cols.Area = pArea;
                    _Oficinas.Cols.Depto = pDepto;
                    _Oficinas.Cols.Seccion = pSeccion;
                    _Oficinas.Cols.id = pid;
                    // An office that ListKey does not find, an invalid connection and an exception
                    // all return 0. A result of 0 therefore cannot be told apart from a full
                    // office.
                    if (_Oficinas.ListKey())
                    {
                        Resultado = _Oficinas.Cols.Cantidad_Plazas;

                        //Se consultan los empleados asignados a esta Plaza
                        _Empleado = new WELVAVEX.Planillas.TEmpleado(this._Transaccion.Conexion);
                        // The employee count uses the same company, area, department and section
                        // keys, with Oficina set to pid. CantidadPlazas gives the number that is
                        // subtracted.
                        _Empleado.cols.Empresa = pEmpresa;
                        _Empleado.cols.Area = pArea;
                        _Empleado.cols.Depto = pDepto;
                        _Empleado.cols.Seccion = pSeccion;
                        _Empleado.cols.Oficina = pid;
                        EmpleadosAsignados = _Empleado.CantidadPlazas();
                        // The clamp applies only to the configured places, before the subtraction.
                        Resultado = Resultado > 0 ? Resultado : 0;
                        Resultado -= EmpleadosAsignados;
                    }
                    else
                    {
                        Resultado = 0;
                    }
                }
                else
                {
                    WELVAVEX.AccesoTablas.TRegOficinas reg = new TRegOficinas();
                    reg.MsgError = "Conexión inválida";
                    Resultado = 0;
                }
                this._Transaccion.Conexion.Close();
                return Resultado;
            }
            catch (Exception ex)
            {
                Resultado = 0;
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "Oficinas_Consulta ");
                return Resultado;
            }
        }
        /// <summary>
        /// Loads one office by its five-part key and returns its record. When ListKey fails, the
        /// connection is invalid or an exception occurs, it returns a new record carrying MsgError
        /// instead.
        /// </summary>
        public WELVAVEX.AccesoTablas.TRegOficinas Oficinas_Consulta(string pConexion, int pEmpresa, int pArea, int pDepto, int pSeccion, int pid)
        {
            WELVAVEX.AccesoTablas.TRegOficinas Resultado = new TRegOficinas();
            try
            {
                _Oficinas = new WELVAVEX.Planillas.TOficinas(this._Transaccion.Conexion);
                if (this.ValidarConexion(pConexion))
                {
                    _Oficinas = new WELVAVEX.Planillas.TOficinas(this._Transaccion.Conexion);
                    _Oficinas.Cols.Empresa = pEmpresa;
                    _Oficinas.Cols.Area = pArea;
                    _Oficinas.Cols.Depto = pDepto;
                    _Oficinas.Cols.Seccion = pSeccion;
                    _Oficinas.Cols.id = pid;
                    // On success the returned object is the table object's own Cols, not a copy
                    // made here.
                    if (_Oficinas.ListKey())
                        Resultado = _Oficinas.Cols;
                    else
                        Resultado.MsgError = _Oficinas.MsgError;
                }
                else
                {
                    WELVAVEX.AccesoTablas.TRegOficinas reg = new TRegOficinas();
                    reg.MsgError = "Conexión inválida";
                    Resultado = reg;
                }
                this._Transaccion.Conexion.Close();
                return Resultado;
            }
            catch (Exception ex)
            {
                WELVAVEX.AccesoTablas.TRegOficinas reg = new TRegOficinas();
                reg.MsgError = ex.Message;
                Resultado = reg;
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "Oficinas_Consulta ");
                return Resultado;
            }
        }
        //              1. Método para listar todos los datos de la tabla   ///
        public List<WELVAVEX.AccesoTablas.TRegOficinas> Oficinas_Listar(string pConexion, WELVAVEX.AccesoTablas.ParamFilter pParam)
        {
            List<WELVAVEX.AccesoTablas.TRegOficinas> Resultado = new List<TRegOficinas>();
            try
            {
                // Lists offices filtered by pParam and reports failures as a one-record list, like
                // the other list methods.
                if (this.ValidarConexion(pConexion))
                {
                    _Oficinas = new WELVAVEX.Planillas.TOficinas(this._Transaccion.Conexion);
                    if (_Oficinas.Listar(pParam))
                        Resultado = _Oficinas.ColsList;
                    else
                    {
                        WELVAVEX.AccesoTablas.TRegOficinas reg = new TRegOficinas();
                        reg.MsgError = _Oficinas.MsgError;
                        Resultado.Add(reg);    // Para visualizar el mensaje de error en el <Div_Error>
                    }
                }
                else
                {
                    WELVAVEX.AccesoTablas.TRegOficinas reg = new TRegOficinas();
                    reg.MsgError = "Conexión inválida";
                    Resultado.Add(reg);    // Para visualizar el mensaje de error en el <Div_Error>
                }
                this._Transaccion.Conexion.Close();
                return Resultado;
            }
            catch (Exception ex)
            {
                this._Transaccion.RollBack();
                WELVAVEX.AccesoTablas.TRegOficinas reg = new TRegOficinas();
                reg.MsgError = ex.Message;
                Resultado.Add(reg);
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "Oficinas_Listar ");
                return Resultado;
            }
        }
        ////              2. Método para grabar todos los datos de la tabla   ///
        public string Oficinas_Guardar(string pConexion, WELVAVEX.AccesoTablas.TRegOficinas pOficinas)
        {
            try
            {
                this._Transaccion.BeginTransaction();
                string Resultado = "";
                if (this.ValidarConexion(pConexion))
                {
                    _Oficinas = new WELVAVEX.Planillas.TOficinas(this._Transaccion.Conexion);
                    // The caller's record replaces Cols wholesale before Guardar runs.
                    this._Oficinas.Cols = pOficinas;
                    if (!_Oficinas.Guardar())
                    {
                        this._Transaccion.RollBack();
                        return Resultado = _Oficinas.MsgError;           // Retornar el mensaje de error
                    }
                    // On success the result is the id found in Cols after Guardar, not an empty
                    // string. Callers must tell an id such as "12" from an error message by its
                    // content.
                    Resultado = _Oficinas.Cols.id.ToString();
                }
                else
                {
                    this._Transaccion.RollBack();
                    return Resultado = "Conexión inválida";
                }
                this._Transaccion.Commit();
                this._Transaccion.Conexion.Close();
                return Resultado;
            }
            catch (Exception ex)
            {
                this._Transaccion.RollBack();
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "Oficinas_Guardar ");
                return ex.Message;
            }
        }
        ////              3. Método para modificar todos los datos de la tabla   ///
        public string Oficinas_Modificar(string pConexion, WELVAVEX.AccesoTablas.TRegOficinas pOficinas)
        {
            try
            {
                this._Transaccion.BeginTransaction();
                string Resultado = "";
                if (this.ValidarConexion(pConexion))
                {
                    _Oficinas = new WELVAVEX.Planillas.TOficinas(this._Transaccion.Conexion);
                    // Replaces Cols with the caller's record before Modificar, as
                    // LibroSalarios_Modificar does.
                    this._Oficinas.Cols = pOficinas;
                    if (!_Oficinas.Modificar())
                    {
                        this._Transaccion.RollBack();
                        return Resultado = _Oficinas.MsgError;           // Retornar el mensaje de error
                    }
                }
                else
                {
                    this._Transaccion.RollBack();
                    return Resultado = "Conexión inválida";
                }
                this._Transaccion.Commit();
                this._Transaccion.Conexion.Close();
                return Resultado;
            }
            catch (Exception ex)
            {
                this._Transaccion.RollBack();
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "Oficinas_Modificar ");
                return ex.Message;
            }
        }
        /// <summary>
        /// Deletes the office given by company, area, department, section and id, inside a
        /// transaction that is committed only when Eliminar succeeds.
        /// </summary>
        public string Oficinas_Eliminar(string pConexion, int pEmpresa, int pArea, int pDepto, int pSeccion, int pid)
        {
            try
            {
                this._Transaccion.BeginTransaction();
                string Resultado = "";
                if (this.ValidarConexion(pConexion))
                {
                    _Oficinas = new WELVAVEX.Planillas.TOficinas(this._Transaccion.Conexion);
                    _Oficinas.Cols.Empresa = pEmpresa;
                    _Oficinas.Cols.Area = pArea;
                    _Oficinas.Cols.Depto = pDepto;
                    _Oficinas.Cols.Seccion = pSeccion;
                    _Oficinas.Cols.id = pid;
                    if (!_Oficinas.Eliminar())
                    {
                        this._Transaccion.RollBack();
                        return Resultado = _Oficinas.MsgError;           // Retornar el mensaje de error
                    }
                }
                else
                {
                    this._Transaccion.RollBack();
                    return Resultado = "Conexión inválida";
                }
                this._Transaccion.Commit();
                this._Transaccion.Conexion.Close();
                return Resultado;
            }
            catch (Exception ex)
            {
                this._Transaccion.RollBack();
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "Oficinas_Eliminar ");
                return ex.Message;
            }
        }

        #endregion
        #region Generacion de Organigrama
        /// <summary>
        /// Builds a flat list of organization-chart nodes for a company, each linked to its parent
        /// through PadreID. All levels are loaded first, then walked from the company down.
        /// </summary>
        public List<WELVAVEX.AccesoTablas.TRegOrganigrama> Organigrama_Listar(string pConexion, int pEmpresa)
        {
            WELVAVEX.AccesoTablas.TRegEmpresas _RegEmpresa = new TRegEmpresas();
            WELVAVEX.AccesoTablas.ParamFilter _Param = new ParamFilter();
            // Running node counter, passed by reference to Organigrama_Area so node IDs keep
            // increasing across companies and their subtrees.
            int ContNodo = 0;
            List<WELVAVEX.AccesoTablas.TRegOrganigrama> _Resultado = new List<TRegOrganigrama>();
            List<WELVAVEX.AccesoTablas.TRegEmpresas> _LEmpresas = new List<TRegEmpresas>();
            List<WELVAVEX.AccesoTablas.TRegAreas> _LAreas = new List<TRegAreas>();
            List<WELVAVEX.AccesoTablas.TRegDepartamentos> _Ldepartamentos = new List<TRegDepartamentos>();
            List<WELVAVEX.AccesoTablas.TRegSecciones> _Lsecciones = new List<TRegSecciones>();
            List<WELVAVEX.AccesoTablas.TRegOficinas> _Loficinas = new List<TRegOficinas>();
            try
            {
                if (this.ValidarConexion(pConexion))
                {
                    _Empresas = new WELVAVEX.Planillas.TEmpresas(_Transaccion.Conexion); 
                    _Areas = new WELVAVEX.Planillas.TAreas(_Transaccion.Conexion);     
                    _Departamentos = new WELVAVEX.Planillas.TDepartamentos(_Transaccion.Conexion);
                    _Secciones = new WELVAVEX.Planillas.TSecciones(_Transaccion.Conexion);    
                    _Oficinas = new WELVAVEX.Planillas.TOficinas(_Transaccion.Conexion);
                    // The company query is filtered through _RegEmpresa.ID, and the other levels
                    // through _Param.Empresa.
                    _RegEmpresa.ID = pEmpresa;
                    _Param.Empresa = pEmpresa;
                    _LEmpresas = _Empresas.Listar(_RegEmpresa);    //Consultamos la o las empresas
                    // Each level's ColsList is read after its listing call, whatever that call
                    // returns.
                    _Areas.ListarEmpresa(_Param);
                    _LAreas = _Areas.ColsList;
                    _Departamentos.Listar(_Param);
                    _Ldepartamentos = _Departamentos.ColsList;
                    _Secciones.Listar(_Param);
                    _Lsecciones = _Secciones.ColsList;
                    _Oficinas.Listar(_Param);
                    _Loficinas = _Oficinas.ColsList;
                    string ComposicionReg = string.Empty;
                    // Each company becomes a root node with its ID taken from the counter, PadreID
                    // 0, and Composicion built as E, then the company ID, then A0D0S0O0. Example:
                    // a first company with ID 5 gets node ID 1 and Composicion E5A0D0S0O0.
                    foreach (WELVAVEX.AccesoTablas.TRegEmpresas _RegM in _LEmpresas)
                    {
                        ContNodo++;
                        ComposicionReg = string.Empty;
                        WELVAVEX.AccesoTablas.TRegOrganigrama _RegOrg = new TRegOrganigrama();
                        _RegOrg.ID = ContNodo;
                        _RegOrg.Nombre = _RegM.Nombre;
                        _RegOrg.PadreID = 0;
                        _RegOrg.Composicion = "E" + _RegM.ID.ToString() + "A0D0S0O0";
                        _Resultado.Add(_RegOrg);
                        // ComposicionReg is reset to empty before each call. _Resultado and
                        // ContNodo are passed by ref so child nodes land in the same list and take
                        // the next IDs under parent _RegOrg.ID.
                        Organigrama_Area(ref _Resultado, _LAreas, _Ldepartamentos, _Lsecciones, _Loficinas, _RegOrg.ID, ComposicionReg, _RegM.ID, ref ContNodo);
                    }
                }
                else
                {
                    // An invalid connection returns a single node that carries only MsgError.
                    WELVAVEX.AccesoTablas.TRegOrganigrama reg = new TRegOrganigrama();
                    reg.MsgError = "Conexión inválida";
                    _Resultado.Add(reg);
                }
                this._Transaccion.Conexion.Close();
                return _Resultado;
            }
            catch (Exception ex)
            {
                // Exceptions roll back, append an error node after any nodes already built, and
                // are logged under the Organigrama_Listar tag.
                this._Transaccion.RollBack();
                WELVAVEX.AccesoTablas.TRegOrganigrama reg = new TRegOrganigrama();
                reg.MsgError = ex.Message;
                _Resultado.Add(reg);
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "Organigrama_Listar ");
                return _Resultado;
            }
        }
        #endregion
    }
}
