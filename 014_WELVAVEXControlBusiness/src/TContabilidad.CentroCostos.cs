/*
 * Runs chart-of-accounts and cost-center operations for a company over the shared _Transaccion
 * connection. Creating an account is a chain: Catalogo_NuevaCuenta refuses an account already used
 * in an entry and then saves it. It may then call Catalogo_GenereAsiento to post a balanced
 * two-line entry between the new account and the account found under its parent code, and calls
 * Catalogo_AsociarCuenta_CentroCostoAut when the company does not use cost centers. The public
 * write methods open a transaction, validate the connection string, run their data-layer calls,
 * and either commit and close or roll back, returning an empty string or an error text. The query
 * methods report failures in MsgError of a returned record or of a one-item list instead of
 * throwing. Methods rebuild the shared data-layer fields such as _Catalogo and _CentroCosto from
 * _Transaccion.Conexion before use, so a helper can overwrite a field its caller was using.
 */
using WELVAVEX.AccesoTablas;
using System.Collections.Generic;
using System.Linq;


namespace WELVAVEX.ControlBusiness
{
    public partial class TContabilidad : TControlBusiness
    {
        /// <summary>
        /// Saves one new account for pEmpresa and then runs its follow-up steps. It returns true
        /// when all of them succeed; otherwise it returns false after appending one TRegMsjError
        /// with Campo1 = company name, Campo2 = account code and Campo3 = the reason. It opens no
        /// transaction itself, so the caller owns commit or rollback for every write done here and
        /// in the helpers. The order is fixed: the in-use check first, then the save, and only
        /// after a successful save the entry generation and the cost-center link.
        /// </summary>
        private bool Catalogo_NuevaCuenta(int pEmpresa, TRegCatalogo pCatalogo, ref List<WELVAVEX.AccesoTablas.TRegMsjError> pErrores)
        {
            // This _EncabezadoAsiento exists only to run the in-use query below;
            // Catalogo_GenereAsiento creates its own before posting.
            _EncabezadoAsiento = new WELVAVEX.Contabilidad.TEncabezadoAsiento(_Transaccion.Conexion);
            ParamFilter _Param = new ParamFilter();
            _Param.Empresa = pEmpresa;
            // Entries are matched on the account's ID in CtaContable, within the given company.
            _Param.CtaContable = pCatalogo.ID;

            _Catalogo = new WELVAVEX.Contabilidad.TCatalogo(_Transaccion.Conexion);
            _Empresas = new WELVAVEX.Planillas.TEmpresas(_Transaccion.Conexion);
            TRegEmpresas Emp = new TRegEmpresas();
            // The company record supplies the name written into every error and the
            // UtilizaCentroCosto flag tested after the save.
            Emp = _Empresas.ListKey(pEmpresa);

            // A true result from Listar_Cuenta counts as the account being in use, and the method
            // stops here before writing anything.
            if (_EncabezadoAsiento.Listar_Cuenta(_Param))
            {
                pErrores.Add(new TRegMsjError { Campo1 = Emp.Nombre, Campo2 = pCatalogo.Cuenta, Campo3 = "Cuenta es utilizada en un Asiento" });
                return false;
            }
            else
            {
                // Tipo 0 is refused in the else branch below; any other value, negatives included,
                // goes on to the save.
                if (pCatalogo.Tipo != 0)
                {
                    // Estado is set on the caller's own record, so pCatalogo leaves this method
                    // with Estado 1 even when the save later fails.
                    pCatalogo.Estado = 1;
                    _Catalogo.Cols.Empresa = pEmpresa;
                    _Catalogo.Cols.Cuenta = pCatalogo.Cuenta;
                    _Catalogo.Cols.Nombre = pCatalogo.Nombre;
                    _Catalogo.Cols.Padres = pCatalogo.Padres;
                    _Catalogo.Cols.Tipo = pCatalogo.Tipo;
                    _Catalogo.Cols.Nivel = pCatalogo.Nivel;
                    _Catalogo.Cols.Estado = pCatalogo.Estado;
                    _Catalogo.Cols.CuentaSAP = pCatalogo.CuentaSAP;
                    _Catalogo.Cols.Usuario_Modifica = pCatalogo.Usuario_Modifica;
                    // Nine fields are copied onto the fresh _Catalogo record; ID is not among
                    // them, so the key is whatever the new record holds or Guardar assigns.
                    if (!_Catalogo.Guardar()) // Grava en la Tabla
                    {
                        pErrores.Add(new TRegMsjError { Campo1 = Emp.Nombre, Campo2 = pCatalogo.Cuenta, Campo3 = _Catalogo.MsgError });
                        return false;
                    }
                    else
                    {
                        // After the save a new data-layer object is built and given the caller's
                        // pCatalogo, not the record that was just saved.
                        _Catalogo = new WELVAVEX.Contabilidad.TCatalogo(_Transaccion.Conexion);
                        _Catalogo.Cols = pCatalogo;
                        // TieneHijosCuenta is asked about the Padres value; its answer and the
                        // lookup below decide together whether an entry is generated.
                        bool Existe = _Catalogo.TieneHijosCuenta(pEmpresa, pCatalogo.Padres);

                        _Catalogo.Cols = pCatalogo;
                        _Catalogo.Cols.Empresa = pEmpresa;
                        // ListKeyCuenta looks the account up by company and code after the save; a
                        // false result only skips entry generation and reports no error.
                        bool Existe2 = _Catalogo.ListKeyCuenta();

                        // An entry is generated only when TieneHijosCuenta returned false and the
                        // lookup found the account; for example Existe = true skips it although
                        // the save succeeded. Both calls have already run, so the
                        // non-short-circuit & changes nothing.
                        if ((!Existe) & (Existe2))
                        {
                            TRegMsjError Err = new TRegMsjError();
                            // On failure the helper fills only Campo3; company name and account
                            // code are added here before the error is queued.
                            if (!Catalogo_GenereAsiento(pEmpresa, _Catalogo.Cols, ref Err))
                            {
                                Err.Campo1 = Emp.Nombre;
                                Err.Campo2 = pCatalogo.Cuenta;
                                pErrores.Add(Err);
                                return false;
                            }
                        }

                        // Only companies with UtilizaCentroCosto false get the automatic link;
                        // companies that use cost centers skip it.
                        if (!Emp.UtilizaCentroCosto)
                        {
                            TRegMsjError Err = new TRegMsjError();
                            // pCatalogo.ID is the key used to find the matching cost center, so it
                            // must hold the new account's ID at this point.
                            if (!Catalogo_AsociarCuenta_CentroCostoAut(pEmpresa, pCatalogo.ID, ref Err))
                            {
                                Err.Campo1 = Emp.Nombre;
                                Err.Campo2 = pCatalogo.Cuenta;
                                pErrores.Add(Err);
                                return false;
                            }
                        }
                    }
                }
                else
                {
                    // Reached when Tipo is 0: nothing has been written for this account.
                    pErrores.Add(new TRegMsjError {Campo1 = Emp.Nombre, Campo2 = pCatalogo.Cuenta, Campo3 = "No se puede determinar tipo de la cuenta superior"});
                    return false;
                }
                // Reached after a successful save whether or not an entry was posted or a link
                // made.
                return true;
            }
        }

        /// <summary>
        /// Posts a two-line entry that debits pCuentaHija and credits the account found under its
        /// parent code, both for the absolute value of that account's period balance, then updates
        /// the child's monthly amount. It returns true also when nothing is posted, that is when no
        /// account exists under the parent code or its balance is zero. Failures are thrown inside
        /// the try and become false, with the message logged and written to pError.Campo3. Rows
        /// saved before the failure stay within the caller's transaction.
        /// </summary>
        private bool Catalogo_GenereAsiento(int pEmpresa, TRegCatalogo pCuentaHija, ref TRegMsjError pError)
        {
        
            try
            {
                TRegCatalogo regCatalogoHija = new TRegCatalogo();
                TRegSubTiposCuentas regSubTiposCuentasSuperior = new TRegSubTiposCuentas();

                _SubTiposCuentas = new WELVAVEX.Contabilidad.TSubTiposCuentas(_Transaccion.Conexion);

                string _Cuenta = string.Empty;
                decimal _Saldo = 0;
                bool _GenerarAsiento = false;
                System.DateTime _Fecha = System.DateTime.MinValue;
                string _Descripcion = string.Empty;
                decimal _Monto = 0;
                _Empresas = new WELVAVEX.Planillas.TEmpresas(_Transaccion.Conexion);
                TRegEmpresas regEmpresa = new TRegEmpresas();
                // The company record gives the period used both for the balance query and as the
                // entry date.
                regEmpresa = _Empresas.ListKey(pEmpresa);
                // ObtenerCuentaPadre derives the parent's account code from the child's code; the
                // lookup below uses that code, not the Padres field.
                _Cuenta = TUtilidades.ObtenerCuentaPadre(pCuentaHija.Cuenta);
                _Catalogo = new WELVAVEX.Contabilidad.TCatalogo(_Transaccion.Conexion);
                _Catalogo.Cols = new TRegCatalogo();
                _Catalogo.Cols.Empresa = pEmpresa;
                _Catalogo.Cols.Cuenta = _Cuenta;
                // The lookup uses its own record, so pCuentaHija keeps the child's values
                // for the rest of this method and for the caller.
                bool existeCatalogoHija = _Catalogo.ListKeyCuenta();
            
                // When no account exists under the parent code the method returns true without
                // posting anything.
                if (existeCatalogoHija)
                {
                    regCatalogoHija = _Catalogo.Cols;
                    // The balance is taken for the company's current Periodo; a zero balance also
                    // skips posting and returns true.
                    _Saldo = TUtilidades.ObtenerSaldoPeriodo(regCatalogoHija, regEmpresa.Periodo);
                    if (_Saldo != 0)
                    {
                        _SubTiposCuentas.Cols.ID = pCuentaHija.Tipo;
                        _SubTiposCuentas.ListKey();
                        regSubTiposCuentasSuperior = _SubTiposCuentas.Cols;

                        _GenerarAsiento = (regSubTiposCuentasSuperior.Tipo == 0 || regSubTiposCuentasSuperior.Tipo == 4 || regSubTiposCuentasSuperior.Tipo == 5 || regSubTiposCuentasSuperior.Tipo == 6 || regSubTiposCuentasSuperior.Tipo == 8);

                        // The entry and both detail lines are dated at the company period, not
                        // today; only the description carries today's date.
                        _Fecha = regEmpresa.Periodo;
                        _Monto = _Saldo;

                        // ToShortDateString follows the current culture, so the date part of the
                        // description depends on the server's regional settings.
                        _Descripcion = "Creacion de la Subcuenta: " + pCuentaHija.Nombre + " " + System.DateTime.Now.ToShortDateString();

                        _EncabezadoAsiento = new WELVAVEX.Contabilidad.TEncabezadoAsiento(_Transaccion.Conexion);

                        _Parametros = new WELVAVEX.Contabilidad.TParametros(_Transaccion.Conexion);

                        _Parametros.Cols.Empresa = pEmpresa;
                        _Parametros.Cols.TipoAsiento = -1;   // asiento de apertura - periodos
                        // A parameters row for TipoAsiento -1 must exist for this company; when
                        // ListKey fails the method throws and returns false through the catch.
                        if (!_Parametros.ListKey())
                        {
                             throw new System.Exception(_EncabezadoAsiento.MsgError);
                        }
                        
                        // OBTENER NUMERO DE ASIENTO :
                        _EncabezadoAsiento.ObtenerNumero();

                        // OBTENER NOMBRE DE CONTABILIDAD : Asientos
                        // Se coloca por defecto
                        _Contabilidad.Cols.Nombre = "ASIENTOS";
                        _EncabezadoAsiento.Cols.empresa = pEmpresa;
                        // The header type is taken from the loaded parameters record.
                        _EncabezadoAsiento.Cols.Tipo = _Parametros.Cols.TipoAsiento;
                                               
                        long idAsiento = _EncabezadoAsiento.ObtenerNumero();
                        
                        _EncabezadoAsiento.Cols.Fecha = _Fecha;
                        _EncabezadoAsiento.Cols.Tipo = _Parametros.Cols.TipoAsiento;
                        _EncabezadoAsiento.Cols.Estado = 3; // 1 manual, 3 generado por creacion de cuenta en el catalogo de cuenta
                        // Credits and debits are both Math.Abs of the balance, so the header
                        // balances whatever the sign: a balance of -1,500.00 gives 1,500.00 on
                        // each side.
                        _EncabezadoAsiento.Cols.Creditos = System.Math.Abs(_Monto);
                        _EncabezadoAsiento.Cols.Debitos = System.Math.Abs(_Monto);
                        _EncabezadoAsiento.Cols.Descripcion = _Descripcion;
                        _EncabezadoAsiento.Cols.Usuario_Modifica = pCuentaHija.Usuario_Modifica;


                        // The header must be saved before the details, because both lines take its
                        // id after this save; a failure here throws before any detail line exists.
                        if (!_EncabezadoAsiento.Guardar())
                        {
                            throw new System.Exception(_EncabezadoAsiento.MsgError);
                        }

                        // Ingreso de DÉBITO
                        _DetalleAsiento = new WELVAVEX.Contabilidad.TDetalleAsiento(_Transaccion.Conexion);
                        _DetalleAsiento.Cols.Asiento = _EncabezadoAsiento.Cols.id;
                        _DetalleAsiento.Cols.Linea = 1;
                        _DetalleAsiento.Cols.Cuenta = pCuentaHija.ID;
                        _DetalleAsiento.Cols.Fecha = _Fecha;
                        _DetalleAsiento.Cols.Documento = "";
                        _DetalleAsiento.Cols.Referencia = pCuentaHija.Nombre;
                        _DetalleAsiento.Cols.Debe = System.Math.Abs(_Monto);
                        _DetalleAsiento.Cols.Haber = 0;

                        if (!_DetalleAsiento.Guardar())
                        {
                            throw new System.Exception(_DetalleAsiento.MsgError);
                        }

                        // Ingreso del CREDITO
                        _DetalleAsiento = new WELVAVEX.Contabilidad.TDetalleAsiento(_Transaccion.Conexion);
                        _DetalleAsiento.Cols.Asiento = _EncabezadoAsiento.Cols.id;
                        _DetalleAsiento.Cols.Linea = 2;
                        _DetalleAsiento.Cols.Cuenta = regCatalogoHija.ID;
                        _DetalleAsiento.Cols.Fecha = _Fecha;
                        _DetalleAsiento.Cols.Documento = "";
                        _DetalleAsiento.Cols.Referencia = pCuentaHija.Nombre;
                        _DetalleAsiento.Cols.Debe = 0;
                        _DetalleAsiento.Cols.Haber = System.Math.Abs(_Monto);

                        // A failing detail save throws, leaving the header and any earlier line
                        // already written inside the caller's transaction.
                        if (!_DetalleAsiento.Guardar())
                        {
                            throw new System.Exception(_DetalleAsiento.MsgError);
                        }

                        // A separate TCatalogo is built over the child record, so the shared
                        // _Catalogo, which still holds the parent-code record, is left as it is.
                        WELVAVEX.Contabilidad.TCatalogo catalogo = new WELVAVEX.Contabilidad.TCatalogo(_Transaccion.Conexion);
                        catalogo.Cols = pCuentaHija;
                        // Unlike the detail lines, the amount keeps its sign here: a period in
                        // March with a balance of -1,500.00 passes month 3 and -1,500.00.
                        catalogo.ModificarMontoCuenta(_Fecha.Month, _Monto);
                    }
                }
                return true;
            }
            catch (System.Exception ex)
            {
                // Both the log entry and the returned text carry the method name, so the failure
                // can be traced back to this step.
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "Catalogo_GenereAsiento ");
                // Only Campo3 is filled here; Catalogo_NuevaCuenta adds the company name and
                // account code.
                pError.Campo3 = "Catalogo_GenereAsiento : " + ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Links the new account to the cost center whose ID equals the account ID written as text,
        /// saving the pair through GuardarSP. It returns false, with a method-and-step prefix in
        /// pError.Campo3, when the cost center is not found or the save fails. It has no catch, so
        /// exceptions go on to the caller.
        /// </summary>
        private bool Catalogo_AsociarCuenta_CentroCostoAut(int pEmpresa, int pCuentaHijo, ref TRegMsjError pError)
        {
            _CentroCosto = new WELVAVEX.Contabilidad.TCentroCosto(_Transaccion.Conexion);
            _CatalogoXCentroCosto = new WELVAVEX.Contabilidad.TCatalogoXCentroCosto(_Transaccion.Conexion);

            _CentroCosto.Cols.Empresa = pEmpresa;
            // The lookup key is the account ID as a string: account ID 57 looks for cost center
            // "57" in the same company.
            _CentroCosto.Cols.ID = pCuentaHijo.ToString();
            if (_CentroCosto.ListKey())
            {
                _CatalogoXCentroCosto.Cols.Empresa = pEmpresa;
                _CatalogoXCentroCosto.Cols.ID = pCuentaHijo;
                // The loaded cost-center ID is turned back into an int; Convert.ToInt32 throws
                // FormatException on non-numeric text and gives 0 for null.
                _CatalogoXCentroCosto.Cols.Centro_Costo = System.Convert.ToInt32(_CentroCosto.Cols.ID);
                if (!_CatalogoXCentroCosto.GuardarSP())
                {
                    pError.Campo3 = "Catalogo_AsociarCuenta_CentroCostoAut GuardarSP: " + _CatalogoXCentroCosto.MsgError;
                    return false;
                }
            }
            else
            {
                // A missing cost center counts as an error, and it makes the whole new-account
                // call fail.
                pError.Campo3 = "Catalogo_AsociarCuenta_CentroCostoAut CentroCosto ListKey: " + _CentroCosto.MsgError;
                return false;
            }
            return true;
        }




        /// <summary>
        /// metodo para actualizar datos de la tabla catalgo
        /// </summary>
        /// <param name="pConexion"></param>
        /// <param name="pCatalogo"></param>
        /// <returns>Devuelve vacio si no hay error, de lo contrario el mensaje de error</returns>
        public string Catalogo_Modificar(string pConexion, TRegCatalogo pCatalogo)
        {
            // Follows the write pattern of the public methods here: the transaction opens before
            // the connection string is validated, and every failure path rolls back before
            // returning its message. Only the success path commits and then closes the connection.
            try
            {
                _Transaccion.BeginTransaction();
                string s_Mensaje = "";

                if (ValidarConexion(pConexion))
                {
                    _Catalogo = new WELVAVEX.Contabilidad.TCatalogo(_Transaccion.Conexion);
                    // The caller's record is handed to the data layer as it is; Modificar decides
                    // which fields are written.
                    _Catalogo.Cols = pCatalogo;
                    if (!_Catalogo.Modificar())
                    {
                        _Transaccion.RollBack();
                        return s_Mensaje = _Catalogo.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return s_Mensaje = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return s_Mensaje;
            }
            catch (System.Exception ex)
            {
                // Any exception from the try, including one raised by BeginTransaction or
                // ValidarConexion, ends here; its message is logged and returned as the result.
                _Transaccion.RollBack();
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "Catalogo_Modificar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// metodo para Modificar el tipo Catalogo que no esten si 0 en la tabla catalgo
        /// </summary>
        /// <param name="pConexion"></param>
        /// <param name="pCatalogo"></param>
        /// <returns>Devuelve vacio si no hay error, de lo contrario el mensaje de error</returns>
        public string Catalogo_ModificarCatTipo(string pConexion, TRegCatalogo pCatalogo)
        {
            // Same flow as Catalogo_Modificar, with ModificarCatTipo as the single write.
            try
            {
                _Transaccion.BeginTransaction();
                string s_Mensaje = "";

                if (ValidarConexion(pConexion))
                {
                    _Catalogo = new WELVAVEX.Contabilidad.TCatalogo(_Transaccion.Conexion);
                    _Catalogo.Cols = pCatalogo;
                    if (!_Catalogo.ModificarCatTipo())
                    {
                        _Transaccion.RollBack();
                        return s_Mensaje = _Catalogo.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return s_Mensaje = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return s_Mensaje;
            }
            catch (System.Exception ex)
            {
                _Transaccion.RollBack();
                // The log tag is ModificarCatTipo, without the Catalogo_ prefix used by the method
                // name.
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "ModificarCatTipo ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Deletes one account inside a single transaction, in a fixed order. It removes the
        /// account's cost-center links, loads the account, and sets EsHijo on the parent's link
        /// when TieneHijosCuenta reports none. It then stamps the deleting user and finally deletes
        /// the account. A failing step rolls back all earlier steps and returns that step's
        /// MsgError; an empty string means success.
        /// </summary>
        public string Catalogo_Eliminar(string pConexion, int pEmpresa, int pID, string pUsuario)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string s_Mensaje = "";

                if (ValidarConexion(pConexion))
                {
                    /*Se elimina todo dependiente, en caso contrario se retorna el error de una vez*/
                    _CatalogoXCentroCosto = new WELVAVEX.Contabilidad.TCatalogoXCentroCosto(_Transaccion.Conexion);
                    /*Se elimina si aplica, si hay error retorna con el error, de lo contrario continua*/
                    _CatalogoXCentroCosto.Cols.Empresa = pEmpresa;
                    // Links are keyed by company and account ID; a false result from
                    // EliminarXCuenta aborts the delete before the account itself is touched.
                    _CatalogoXCentroCosto.Cols.ID = pID;
                    if (!_CatalogoXCentroCosto.EliminarXCuenta())
                    {
                        _Transaccion.RollBack();
                        return s_Mensaje = _CatalogoXCentroCosto.MsgError;
                    }
                    /*Busqueda de que esta cuenta sea de Movimiento y obtenar  las caracteristicas para Buscar su padre, porque ya se va eliminar y necesita ser actualizada*/
                    _Catalogo = new WELVAVEX.Contabilidad.TCatalogo(_Transaccion.Conexion);
                    _Catalogo.Cols.ID = pID;
                    _Catalogo.Cols.Empresa = pEmpresa;

                    // The account must load so that its Padres and Cuenta are known for the parent
                    // step; an unknown ID ends the call with a rollback.
                    if (!_Catalogo.ListKey())
                    {
                        _Transaccion.RollBack();
                        return s_Mensaje = _Catalogo.MsgError;
                    }
                    /*Busca si tiene hijos, si ya no tiene hijos entonces actualiza con es_hijo = true en el centro de costo*/
                    bool Hijos = _Catalogo.TieneHijosCuenta(pEmpresa, _Catalogo.Cols.Padres);
                    if (!Hijos)
                    {
                        string strCuentaPadre = string.Empty;
                        // The parent is found through the code derived from the account's own
                        // code, not through Padres.
                        strCuentaPadre = TUtilidades.ObtenerCuentaPadre(_Catalogo.Cols.Cuenta);
                        WELVAVEX.Contabilidad.TCatalogo _CatPadre = new WELVAVEX.Contabilidad.TCatalogo(_Transaccion.Conexion);
                        _CatPadre.Cols.Cuenta = strCuentaPadre;
                        _CatPadre.Cols.Empresa = pEmpresa;

                        // If nothing exists under the parent code the whole delete is rolled back,
                        // link removal included.
                        if (!_CatPadre.ListKeyCuenta())
                        {
                            _Transaccion.RollBack();
                            return s_Mensaje = _CatPadre.MsgError;
                        }
                        /*Modifica el campo EsHijo a "True"*/
                        _CatalogoXCentroCosto.Cols.Empresa = _CatPadre.Cols.Empresa;
                        // The same _CatalogoXCentroCosto used for the link delete is reused, now
                        // keyed by the parent's company and ID.
                        _CatalogoXCentroCosto.Cols.ID = _CatPadre.Cols.ID;
                        _CatalogoXCentroCosto.Cols.EsHijo = true;
                        _CatalogoXCentroCosto.ModificarEsHijo();
                    }
                    /*Eliminar Catalogo "Update" para auditoria*/
                    _Catalogo = new WELVAVEX.Contabilidad.TCatalogo(_Transaccion.Conexion);
                    _Catalogo.Cols.ID = pID;
                    _Catalogo.Cols.Empresa = pEmpresa;
                    _Catalogo.Cols.Usuario_Modifica = pUsuario;
                    // This fresh _Catalogo holds only ID, company and user, so the user is written
                    // before Eliminar runs on the same keys.
                    if (!_Catalogo.ModificarUsuario())
                    {
                        _Transaccion.RollBack();
                        return s_Mensaje = _Catalogo.MsgError;
                    }
                    /*Eliminar Catalogo - Controlador*/
                    if (!_Catalogo.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return s_Mensaje = _Catalogo.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return s_Mensaje = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return s_Mensaje;
            }
            catch (System.Exception ex)
            {
                _Transaccion.RollBack();
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "Catalogo_Eliminar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// metodo para obtener un registro (centro de costos )
        /// </summary>
        /// <param name="pConexion"></param>
        /// <param name="pEmpresa"></param>
        /// <param name="pId"></param>
        /// <returns>Devuelve un registro (uno)</returns>
        public TRegCentroCosto CentroCostos_Consulta(string pConexion, int pEmpresa, int pId)
        {
            // Reads one cost center by company and numeric ID without opening a transaction. It
            // returns either the loaded Cols or a new record whose MsgError holds the data layer's
            // message, "Conexión inválida" or an exception message. Callers should therefore test
            // MsgError rather than rely on a null result.
            TRegCentroCosto regCentroCosto = new TRegCentroCosto();
            try
            {
                _CentroCosto = new WELVAVEX.Contabilidad.TCentroCosto(_Transaccion.Conexion);

                if (ValidarConexion(pConexion))
                {
                    _CentroCosto = new WELVAVEX.Contabilidad.TCentroCosto(_Transaccion.Conexion);
                    _CentroCosto.Cols.Empresa = pEmpresa;
                    // The numeric ID is stored as text in the key: 12 becomes "12".
                    _CentroCosto.Cols.ID = pId.ToString();
                    if (_CentroCosto.ListKey())
                    {
                        regCentroCosto = _CentroCosto.Cols;
                    }
                    else
                    {
                        regCentroCosto.MsgError = _CentroCosto.MsgError;
                    }
                }
                else
                {
                    TRegCentroCosto nRegistro = new TRegCentroCosto();
                    nRegistro.MsgError = "Conexión inválida";
                    regCentroCosto = nRegistro;
                }

                // The connection is closed on the normal path, also when the lookup failed or the
                // connection string was rejected.
                _Transaccion.Conexion.Close();
                return regCentroCosto;
            }
            catch (System.Exception ex)
            {
                TRegCentroCosto e_reg = new TRegCentroCosto();
                e_reg.MsgError = ex.Message;
                regCentroCosto = e_reg;
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "CentroCostos_Consulta ");
                return regCentroCosto;
            }
        }

        /// <summary>
        /// metodo para obtener un registro (centro de costos )
        /// </summary>
        /// <param name="pConexion"></param>
        /// <param name="pEmpresa"></param>
        /// <param name="pCCosto"></param>
        /// <returns>Devuelve un registro (uno)</returns>
        public TRegCentroCosto CentroCostos_ConsultaCentroCosto(string pConexion, int pEmpresa, string pCCosto)
        {
            // Same flow as CentroCostos_Consulta, but keyed by the cost-center code pCCosto
            // through ListKeyCentroCosto.
            TRegCentroCosto regCentroCosto = new TRegCentroCosto();
            try
            {
                _CentroCosto = new WELVAVEX.Contabilidad.TCentroCosto(_Transaccion.Conexion);

                if (ValidarConexion(pConexion))
                {
                    _CentroCosto = new WELVAVEX.Contabilidad.TCentroCosto(_Transaccion.Conexion);
                    _CentroCosto.Cols.Empresa = pEmpresa;
                    _CentroCosto.Cols.Centro_Costo = pCCosto;
                    if (_CentroCosto.ListKeyCentroCosto())
                    {
                        regCentroCosto = _CentroCosto.Cols;
                    }
                    else
                    {
                        regCentroCosto.MsgError = _CentroCosto.MsgError;
                    }
                }
                else
                {
                    TRegCentroCosto nRegistro = new TRegCentroCosto();
                    nRegistro.MsgError = "Conexión inválida";
                    regCentroCosto = nRegistro;
                }

                _Transaccion.Conexion.Close();
                return regCentroCosto;
            }
            catch (System.Exception ex)
            {
                TRegCentroCosto e_reg = new TRegCentroCosto();
                e_reg.MsgError = ex.Message;
                regCentroCosto = e_reg;
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "CentroCostos_ConsultaCentroCosto ");
                return regCentroCosto;
            }
        }

        /// <summary>
        /// metodo para obtener una lista (centro de costos )
        /// </summary>
        /// <param name="pConexion"></param>
        /// <param name="pParam"></param>
        /// <returns>Devuelve una lista de registros</returns>
        public List<TRegCentroCosto> CentroCostos_Listar(string pConexion, WELVAVEX.AccesoTablas.ParamFilter pParam)
        {
            // Lists cost centers matching pParam through Listar_CXCC. A failure comes back as a
            // one-element list whose only record carries MsgError, so a non-empty list alone does
            // not mean success.
            List<TRegCentroCosto> regLista = new List<TRegCentroCosto>();
            try
            {
                if (ValidarConexion(pConexion))
                {
                    _CentroCosto = new WELVAVEX.Contabilidad.TCentroCosto(_Transaccion.Conexion);
                    if (_CentroCosto.Listar_CXCC(pParam))
                    {
                        // On success the data layer's ColsList is returned as it is; this method
                        // makes no copy.
                        regLista = _CentroCosto.ColsList;
                    }
                    else
                    {
                        TRegCentroCosto nRegistro = new TRegCentroCosto();
                        nRegistro.MsgError = _CentroCosto.MsgError;
                        regLista.Add(nRegistro);
                    }
                }
                else
                {
                    TRegCentroCosto nRegistro = new TRegCentroCosto();
                    nRegistro.MsgError = "Conexión inválida";
                    regLista.Add(nRegistro);
                }

                _Transaccion.Conexion.Close();
                return regLista;
            }
            catch (System.Exception ex)
            {
                _Transaccion.RollBack();
                TRegCentroCosto e_reg = new TRegCentroCosto();
                e_reg.MsgError = ex.Message;
                regLista.Add(e_reg);
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "CentroCostos_Listar");
                return regLista;
            }
        }

        /// <summary>
        /// metodo para obtener una lista (centro de costos )
        /// </summary>
        /// <param name="pConexion"></param>
        /// <param name="pParam"></param>
        /// <returns>Devuelve una lista de registros</returns>
        public List<TRegCentroCosto> CentroCostos_ListarCCC(string pConexion, WELVAVEX.AccesoTablas.ParamFilter pParam)
        {
            // Same flow as CentroCostos_Listar except that the query is Listar; the log tag is
            // also CentroCostos_Listar.
            List<TRegCentroCosto> regLista = new List<TRegCentroCosto>();
            try
            {
                if (ValidarConexion(pConexion))
                {
                    _CentroCosto = new WELVAVEX.Contabilidad.TCentroCosto(_Transaccion.Conexion);
                    if (_CentroCosto.Listar(pParam))
                    {
                        regLista = _CentroCosto.ColsList;
                    }
                    else
                    {
                        TRegCentroCosto nRegistro = new TRegCentroCosto();
                        nRegistro.MsgError = _CentroCosto.MsgError;
                        regLista.Add(nRegistro);
                    }
                }
                else
                {
                    TRegCentroCosto nRegistro = new TRegCentroCosto();
                    nRegistro.MsgError = "Conexión inválida";
                    regLista.Add(nRegistro);
                }

                _Transaccion.Conexion.Close();
                return regLista;
            }
            catch (System.Exception ex)
            {
                _Transaccion.RollBack();
                TRegCentroCosto e_reg = new TRegCentroCosto();
                e_reg.MsgError = ex.Message;
                regLista.Add(e_reg);
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "CentroCostos_Listar");
                return regLista;
            }
        }
        /// <summary>
        /// Same list flow with Listar_CXCCXE as the query; failures come back as a one-element list
        /// carrying MsgError.
        /// </summary>
        public List<TRegCentroCosto> CentroCostos_ListarCXCCEmpresa(string pConexion, WELVAVEX.AccesoTablas.ParamFilter pParam)
        {
            List<TRegCentroCosto> regLista = new List<TRegCentroCosto>();
            try
            {
                if (ValidarConexion(pConexion))
                {
                    _CentroCosto = new WELVAVEX.Contabilidad.TCentroCosto(_Transaccion.Conexion);
                    if (_CentroCosto.Listar_CXCCXE(pParam))
                    {
                        regLista = _CentroCosto.ColsList;
                    }
                    else
                    {
                        TRegCentroCosto nRegistro = new TRegCentroCosto();
                        nRegistro.MsgError = _CentroCosto.MsgError;
                        regLista.Add(nRegistro);
                    }
                }
                else
                {
                    TRegCentroCosto nRegistro = new TRegCentroCosto();
                    nRegistro.MsgError = "Conexión inválida";
                    regLista.Add(nRegistro);
                }

                _Transaccion.Conexion.Close();
                return regLista;
            }
            catch (System.Exception ex)
            {
                _Transaccion.RollBack();
                TRegCentroCosto e_reg = new TRegCentroCosto();
                e_reg.MsgError = ex.Message;
                regLista.Add(e_reg);
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "CentroCostos_ListarEmpresa");
                return regLista;
            }
        }

        /// <summary>
        /// metodo para obtener un registro (centro de costos )
        /// </summary>
        /// <param name="pConexion"></param>
        /// <param name="pEmpresa"></param>
        /// <param name="pCuenta"></param>
        /// <param name="pCentroC"></param>
        /// <returns>Devuelve un registro (uno)</returns>
        public TRegCentroCosto CentroCostos_Consulta_CXCC(string pConexion, int pEmpresa, int pCuenta, int pCentroC)
        {
            // Reads one account-to-cost-center record keyed by company, cost center as text and
            // account ID through ListKey_CXCC; failures come back in the record's MsgError.
            TRegCentroCosto regCentroCosto = new TRegCentroCosto();
            try
            {
                _CentroCosto = new WELVAVEX.Contabilidad.TCentroCosto(_Transaccion.Conexion);

                if (ValidarConexion(pConexion))
                {
                    _CentroCosto = new WELVAVEX.Contabilidad.TCentroCosto(_Transaccion.Conexion);
                    _CentroCosto.Cols.Empresa = pEmpresa;
                    // pCentroC fills ID and pCuenta fills Cuenta, so the two int arguments must
                    // not be swapped by callers.
                    _CentroCosto.Cols.ID = pCentroC.ToString();
                    _CentroCosto.Cols.Cuenta = pCuenta;
                    if (_CentroCosto.ListKey_CXCC())
                    {
                        regCentroCosto = _CentroCosto.Cols;
                    }
                    else
                    {
                        regCentroCosto.MsgError = _CentroCosto.MsgError;
                    }
                }
                else
                {
                    TRegCentroCosto nRegistro = new TRegCentroCosto();
                    nRegistro.MsgError = "Conexión inválida";
                    regCentroCosto = nRegistro;
                }

                _Transaccion.Conexion.Close();
                return regCentroCosto;
            }
            catch (System.Exception ex)
            {
                TRegCentroCosto e_reg = new TRegCentroCosto();
                e_reg.MsgError = ex.Message;
                regCentroCosto = e_reg;
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "CentroCostos_Consulta_CXCC ");
                return regCentroCosto;
            }
        }

        /// <summary>
        /// metodo para obtener una lista (centro de costos )
        /// </summary>
        /// <param name="pConexion"></param>
        /// <param name="pParam"></param>
        /// <returns>Devuelve una lista de registros</returns>
        public List<TRegCentroCosto> CentroCostos_Listar_CXCC(string pConexion, WELVAVEX.AccesoTablas.ParamFilter pParam)
        {
            // Same flow as CentroCostos_Listar, with its own log tag.
            List<TRegCentroCosto> regLista = new List<TRegCentroCosto>();
            try
            {
                if (ValidarConexion(pConexion))
                {
                    _CentroCosto = new WELVAVEX.Contabilidad.TCentroCosto(_Transaccion.Conexion);
                    if (_CentroCosto.Listar_CXCC(pParam))
                    {
                        regLista = _CentroCosto.ColsList;
                    }
                    else
                    {
                        TRegCentroCosto nRegistro = new TRegCentroCosto();
                        nRegistro.MsgError = _CentroCosto.MsgError;
                        regLista.Add(nRegistro);
                    }
                }
                else
                {
                    TRegCentroCosto nRegistro = new TRegCentroCosto();
                    nRegistro.MsgError = "Conexión inválida";
                    regLista.Add(nRegistro);
                }

                _Transaccion.Conexion.Close();
                return regLista;
            }
            catch (System.Exception ex)
            {
                _Transaccion.RollBack();
                TRegCentroCosto e_reg = new TRegCentroCosto();
                e_reg.MsgError = ex.Message;
                regLista.Add(e_reg);
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "CentroCostos_Listar_CXCC");
                return regLista;
            }
        }

        /// <summary>
        /// metodo para obtener un registro (centro de costos )
        /// </summary>
        /// <param name="pConexion"></param>
        /// <param name="pParam"></param>
        /// <returns>Devuelve un registro (uno)</returns>
        public TRegCentroCosto CentroCostos_CentroDefault(string pConexion, WELVAVEX.AccesoTablas.ParamFilter pParam)
        {
            // Chooses a default cost center in two steps: Listar_CXCC with pParam, then
            // BuscarXCentroCostoStr on the first listed row's company and cost-center code. The
            // result is the record loaded by that second search. Errors from either step, a
            // rejected connection or an exception come back in MsgError.
            TRegCentroCosto regCentroCosto = new TRegCentroCosto();
            try
            {
                _CentroCosto = new WELVAVEX.Contabilidad.TCentroCosto(_Transaccion.Conexion);
                TRegCentroCosto _Reg = new TRegCentroCosto();

                if (ValidarConexion(pConexion))
                {
                    if (_CentroCosto.Listar_CXCC(pParam))
                    {
                        // On an empty list FirstOrDefault gives null, reading _Reg.Empresa then
                        // throws NullReferenceException, and the catch returns a record carrying
                        // that message.
                        _Reg = _CentroCosto.ColsList.FirstOrDefault();
                        if (_CentroCosto.BuscarXCentroCostoStr(_Reg.Empresa, _Reg.Centro_Costo))
                        {
                            regCentroCosto = _CentroCosto.Cols;
                        }
                        else
                        {
                            regCentroCosto.MsgError = _CentroCosto.MsgError;
                        }
                    }
                    else
                    {
                        regCentroCosto.MsgError = _CentroCosto.MsgError;
                    }
                }
                else
                {
                    TRegCentroCosto nRegistro = new TRegCentroCosto();
                    nRegistro.MsgError = "Conexión inválida";
                    regCentroCosto = nRegistro;
                }

                _Transaccion.Conexion.Close();
                return regCentroCosto;
            }
            catch (System.Exception ex)
            {
                TRegCentroCosto e_reg = new TRegCentroCosto();
                e_reg.MsgError = ex.Message;
                regCentroCosto = e_reg;
                // The log tag here is CentroCostos_Consulta_CXCC, so entries from this method
                // appear under that name.
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "CentroCostos_Consulta_CXCC ");
                return regCentroCosto;
            }
        }

        /// <summary>
        /// metodo para guardar un nuevo registro (centro de costos )
        /// </summary>
        /// <param name="pConexion"></param>
        /// <param name="pCatalogoCentroCosto"></param>
        /// <returns>Devuelve el ID del registro guardado, de lo contrario el mensaje de error</returns>
        public string CatalogoCentroCosto_Guardar(string pConexion, TRegCentroCosto pCatalogoCentroCosto)
        {
            // Inserts a cost center using the same transaction pattern as Catalogo_Modificar, with
            // Guardar as the write.
            try
            {
                _Transaccion.BeginTransaction();
                string s_Mensaje = "";

                if (ValidarConexion(pConexion))
                {
                    _CentroCosto = new WELVAVEX.Contabilidad.TCentroCosto(_Transaccion.Conexion);
                    _CentroCosto.Cols = pCatalogoCentroCosto;
                    if (!_CentroCosto.Guardar())
                    {
                        _Transaccion.RollBack();
                        return s_Mensaje = _CentroCosto.MsgError;
                    }
                    // The ID is read from Cols after Guardar succeeds, so it is the key as the
                    // data layer leaves it after the insert.
                    s_Mensaje = _CentroCosto.Cols.ID.ToString();

                }
                else
                {
                    _Transaccion.RollBack();
                    return s_Mensaje = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return s_Mensaje;
            }
            catch (System.Exception ex)
            {
                _Transaccion.RollBack();
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "CatalogoCentroCosto_Guardar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// metodo para actualizar datos de la tabla centrocosto
        /// </summary>
        /// <param name="pConexion"></param>
        /// <param name="pCatalogoCentroCosto"></param>
        /// <returns>Devuelve vacio si no hay error, de lo contrario el mensaje de error</returns>
        public string CatalogoCentroCosto_Modificar(string pConexion, TRegCentroCosto pCatalogoCentroCosto)
        {
            // Updates a cost center from the caller's record in one transaction; an empty string
            // means success and any other text is the error.
            try
            {
                _Transaccion.BeginTransaction();
                string s_Mensaje = "";

                if (ValidarConexion(pConexion))
                {
                    _CentroCosto = new WELVAVEX.Contabilidad.TCentroCosto(_Transaccion.Conexion);
                    _CentroCosto.Cols = pCatalogoCentroCosto;
                    if (!_CentroCosto.Modificar())
                    {
                        _Transaccion.RollBack();
                        return s_Mensaje = _CentroCosto.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return s_Mensaje = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return s_Mensaje;
            }
            catch (System.Exception ex)
            {
                _Transaccion.RollBack();
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "CatalogoCentroCosto_Modificar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// metodo para eliminar  datos de la tabla centrocosto
        /// </summary>
        /// <param name="pConexion"></param>
        /// <param name="pEmpresa"></param>
        /// <param name="pID"></param>
        /// <returns>Devuelve vacio si no hay error, de lo contrario el mensaje de error</returns>
        public string CatalogoCentroCosto_Eliminar(string pConexion, int pEmpresa, int pID)
        {
            // Deletes a cost center by company and ID in one transaction; the numeric ID becomes
            // the text key, for example 7 becomes "7". Unlike Catalogo_Eliminar, it removes no
            // links first.
            try
            {
                _Transaccion.BeginTransaction();
                string s_Mensaje = "";

                if (ValidarConexion(pConexion))
                {
                    _CentroCosto = new WELVAVEX.Contabilidad.TCentroCosto(_Transaccion.Conexion);
                    _CentroCosto.Cols.ID = pID.ToString();
                    _CentroCosto.Cols.Empresa = pEmpresa;
                    if (!_CentroCosto.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return s_Mensaje = _CentroCosto.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return s_Mensaje = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return s_Mensaje;
            }
            catch (System.Exception ex)
            {
                _Transaccion.RollBack();
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "CatalogoCentroCosto_Eliminar ");
                return ex.Message;
            }
        }
    }
}
