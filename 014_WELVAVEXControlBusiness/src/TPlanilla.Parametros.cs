#region Using

using System;
using System.Linq;
using System.ServiceModel;
using System.Collections.Generic;
using WELVAVEX.Mensajes;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;
using WELVAVEX.Planillas;
using WELVAVEX.RH;

#endregion

namespace WELVAVEX.ControlBusiness
{
    public partial class TPlanilla : TControlBusiness
    {
        #region Methods

        /// <summary>
        /// Armar organigrama
        /// </summary>
        /// <param name="pResultado">Devuelve: lista de regOrganigrama</param>
        /// <param name="pListArea">Parámetro: Lista de áreas</param>
        /// <param name="pListDeptos">Parámetro: Lista de departamentos</param>
        /// <param name="pListSecciones">Parámetro: Lista de secciones</param>
        /// <param name="pListOficinas">Parámetro: Lista de oficinas</param>
        /// <param name="pPadre">Parámetro que nos indica el ID del organigrama padre</param>
        /// <param name="pComposicion">Parámetro que nos indica la composición del padre</param>
        /// <param name="pEmp">Parámetro que indica la empresa</param>
        private void Organigrama_Area(ref List<TRegOrganigrama> pResultado, List<TRegAreas> pListArea,List<TRegDepartamentos> pListDeptos, List<TRegSecciones> pListSecciones, List<TRegOficinas> pListOficinas, int pPadre, string pComposicion, int pEmp, ref int pcont)
        {
            // pcont is shared by reference through all four levels. IDs therefore run in
            // depth-first order: an area gets the next number, then each of its departments,
            // sections and offices follow before the next area. Each child is added to pResultado
            // right after its parent.
            string xComp = string.Empty;

            foreach (TRegAreas item in pListArea)
            {
                // The counter is increased before it is assigned, so when the caller starts pcont
                // at 0 the first node gets ID 1.
                pcont = pcont + 1;
                xComp = string.Empty;
                TRegOrganigrama obj = new TRegOrganigrama();
                obj.ID = pcont;
                obj.Nombre = item.Descripcion;
                obj.PadreID = pPadre;
                xComp = "A" + item.Id.ToString();
                // The composition code pads the levels below this one with zeros, so every node
                // has all four levels. Area 3 under an empty prefix gives "A3D0S0O0".
                obj.Composicion = pComposicion + xComp + "D0S0O0";
                pResultado.Add(obj);

                //El item que se agregó es el padre para el nuevo item
                Organigrama_Depto(ref pResultado, pListDeptos.Where(a=> a.Empresa == pEmp && a.Area == item.Id).ToList<TRegDepartamentos>(), pListSecciones, pListOficinas, obj.ID,xComp, pEmp, item.Id, ref pcont );
            }
        }

        /// <summary>
        /// Armar organigrama
        /// </summary>
        /// <param name="pResultado">Devuelve: lista de regOrganigrama</param>
        /// <param name="pListDeptos">Parámetro: Lista de departamentos</param>
        /// <param name="pListSecciones">Parámetro: Lista de secciones</param>
        /// <param name="pListOficinas">Parámetro: Lista de oficinas</param>
        /// <param name="pPadre">Parámetro que nos indica el ID del organigrama padre</param>
        /// <param name="pComposicion">Parámetro que nos indica la composición del padre</param>
        /// <param name="pEmp">Parámetro que indica la empresa</param>
        private void Organigrama_Depto(ref List<TRegOrganigrama> pResultado, List<TRegDepartamentos> pListDeptos, List<TRegSecciones> pListSecciones, List<TRegOficinas> pListOficinas, int pPadre, string pComposicion, int pEmp, int pArea, ref int pcont)
        {
            string xComp = string.Empty;

            foreach (TRegDepartamentos item in pListDeptos)
            {
                pcont = pcont + 1;
                xComp = string.Empty;
                TRegOrganigrama obj = new TRegOrganigrama();
                obj.ID = pcont;
                obj.Nombre = item.Descripcion;
                obj.PadreID = pPadre;
                // Area 3, department 5 gives the prefix "A3D5". The stored composition is
                // "A3D5S0O0" and the prefix without padding goes to the sections.
                xComp = pComposicion + "D" + item.Id.ToString();
                obj.Composicion = xComp + "S0O0";
                pResultado.Add(obj);
                // Sections are filtered by company, area and department together, so the same
                // section ID under another department is not mixed in.
                Organigrama_Seccion(ref pResultado, pListSecciones.Where(a => a.Empresa == pEmp && a.Area == pArea && a.Depto == item.Id).ToList<TRegSecciones>(), pListOficinas, obj.ID, xComp, pEmp, pArea, item.Id, ref pcont);
            }
        }

        /// <summary>
        /// Armar organigrama
        /// </summary>
        /// <param name="pResultado">Devuelve: lista de regOrganigrama</param>
        /// <param name="pListSecciones">Parámetro: Lista de secciones</param>
        /// <param name="pListOficinas">Parámetro: Lista de oficinas</param>
        /// <param name="pPadre">Parámetro que nos indica el ID del organigrama padre</param>
        /// <param name="pComposicion">Parámetro que nos indica la composición del padre</param>
        /// <param name="pEmp">Parámetro que indica la empresa</param>
        /// <param name="pArea">Parámetro que indica el área</param>
        /// <param name="pDepto">Parámetro que indica el depto</param>
        private void Organigrama_Seccion(ref List<TRegOrganigrama> pResultado, List<TRegSecciones> pListSecciones, List<TRegOficinas> pListOficinas, int pPadre, string pComposicion, int pEmp, int pArea, int pDepto, ref int pcont)
        {
            string xComp = string.Empty;

            foreach (TRegSecciones item in pListSecciones)
            {
                pcont = pcont + 1;
                xComp = string.Empty;
                TRegOrganigrama obj = new TRegOrganigrama();
                obj.ID = pcont;
                obj.Nombre = item.Descripcion;
                obj.PadreID = pPadre;
                // Continuing the example, section 2 gives the prefix "A3D5S2" and the stored
                // composition "A3D5S2O0".
                xComp = pComposicion + "S" + item.id.ToString();
                obj.Composicion = xComp + "O0";
                pResultado.Add(obj);
                // Offices must match all four keys (company, area, department, section). obj.ID
                // becomes the PadreID of every office added.
                Organigrama_Oficina(ref pResultado, pListOficinas.Where(a => a.Empresa == pEmp && a.Area == pArea && a.Depto == pDepto && a.Seccion == item.id).ToList<TRegOficinas>(), obj.ID, xComp, ref pcont);
            }
        }

        /// <summary>
        /// Armar organigrama
        /// </summary>
        /// <param name="pResultado">Devuelve: lista de regOrganigrama</param>
        /// <param name="pListOficinas">Parámetro: Lista de oficinas</param>
        /// <param name="pPadre">Parámetro que nos indica el ID del organigrama padre</param>
        /// <param name="pComposicion">Parámetro que nos indica la composición del padre</param>
        private void Organigrama_Oficina(ref List<TRegOrganigrama> pResultado, List<TRegOficinas> pListOficinas, int pPadre, string pComposicion, ref int pcont)
        {
            // An empty office list adds nothing and leaves pcont unchanged.
            foreach (TRegOficinas item in pListOficinas)
            {
                pcont = pcont + 1;
                TRegOrganigrama obj = new TRegOrganigrama();
                obj.ID = pcont;
                obj.Nombre = item.Descripcion;
                obj.PadreID = pPadre;
                // Offices are the leaf level and no padding is added. Office 7 completes the
                // example as "A3D5S2O7".
                obj.Composicion = pComposicion + "O" + item.id.ToString();
                pResultado.Add(obj);
            }
        }

        /// <summary>
        /// Método que devuelve resumen de empleados
        /// </summary>
        /// <param name="pConexion">Parámetro que contiene la cadena de conexión SQL</param>
        /// <param name="pEmpresa">Parametro Empresa</param>
        /// <param name="pTipoPlanilla">Parametro Tipo Planilla</param>
        /// <param name="pTipoBanco">Parametro Tipo Banco</param>
        /// <returns>Retorna Lista empleados</returns>
        public List<TRegEmpleado> Empleados_Consulta_Pago(string pConexion, int pEmpresa, int pTipoPlanilla, string pTipoBanco, int pTipoArchivo, int pAno)
        {
            // On failure the caller still gets a list, holding one element that carries only
            // MsgError. Callers must check MsgError before treating the items as employees.
            List<TRegEmpleado> list = new List<TRegEmpleado>();

            try
            {
                if (ValidarConexion(pConexion))
                {
                    // A new data object is built on the current connection for each call, so
                    // filters from an earlier query do not carry over.
                    _Empleado = new TEmpleado(_Transaccion.Conexion);
                    _Empleado.cols.Empresa = pEmpresa;
                    _Empleado.cols.TipoPlanilla = pTipoPlanilla;
                    _Empleado.cols.TipoBanco = pTipoBanco;
                    // The file type and year go only to the query method, not into cols.
                    if (_Empleado.ConsultaEmpleadoPorTipoBancoYTipoPlanilla(pEmpresa, pTipoPlanilla, pTipoBanco, pTipoArchivo, pAno))
                    {
                        list = _Empleado.ColsList;
                    }
                    else
                    {
                        TRegEmpleado obj = new TRegEmpleado();
                        obj.MsgError = _Empleado.MsgError;
                        list.Add(obj);
                    }
                }
                else
                {
                    TRegEmpleado obj = new TRegEmpleado();
                    obj.MsgError = "Conexión inválida";
                    list.Add(obj);
                }

                // The connection is closed on both the success path and the error path inside the
                // try. The catch block does not close it.
                _Transaccion.Conexion.Close();
                return list;
            }
            catch (Exception e)
            {
                // The failure is saved through Metodos.Save_Msg and also returned to the caller
                // inside the list.
                _Transaccion.RollBack();

                TRegEmpleado obj = new TRegEmpleado();
                obj.MsgError = e.Message;
                list.Add(obj);
                //Agregar el mensaje a la tabla
                Metodos.Save_Msg(this, e.Message, "Empleados_Consulta_PagoNomina ");
                return list;
            }
        }

        /// <summary>
        /// Método que devuelve el salario bruto para ingresar a la cuenta contable
        /// </summary>
        /// <param name="pConexion">Parámetro que contiene la cadena de conexión SQL</param>
        /// <param name="pEmpresa">Parametro Empresa</param>
        /// <param name="pEmpleado">Parametro Empleado value</param>
        /// <param name="pTipoSalario">Parametro para el tipo de Salario</param>
        /// <returns>Retorna Salario Indicado</returns>
        public decimal Empleado_Consultar_Salario(string pConexion, int pEmpresa, int pEmpleado, string pTipoSalario)
        {
            try
            {
                // The salary read runs inside a transaction that is committed even on the
                // invalid-connection branch, after the rollback there.
                _Transaccion.BeginTransaction();
                decimal pSalario;

                if (ValidarConexion(pConexion))
                {
                    // The salary comes from the existing _Empleado instance. This method does not
                    // create a new one for the connection.
                    pSalario = _Empleado.SalarioBruto(pEmpresa, pEmpleado, pTipoSalario);
                }
                else
                {
                    _Transaccion.RollBack();
                    // An invalid connection returns 0. This cannot be told apart from a real zero
                    // salary or from the 0 returned by the catch block.
                    pSalario = 0;
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return pSalario;
            }
            catch (Exception e)
            {
                _Transaccion.RollBack();
                // Exceptions are logged here, as in the other methods. The caller only sees
                // decimal.Zero.
                //Agregar el mensaje a la tabla
                Metodos.Save_Msg(this, e.Message, "Empleado_Consultar_Salario ");
                return decimal.Zero;
            }
        }
        #endregion

        #region Tabla País

        // Métodos sobre la tabla: Pais

        /// <summary>
        /// Método que devuelve país
        /// </summary>
        /// <param name="pConexion">Parámetro que contiene la cadena de conexión SQL</param>
        /// <param name="pcodigo">Parametro de código</param>
        /// <returns>Retorna país</returns>
        public TRegPais Pais_Consulta(string pConexion, string pcodigo)
        {
            TRegPais regPais = new TRegPais();

            try
            {
                _Pais = new TPais(_Transaccion.Conexion);
                //se abre la conexion o transaccion
                if (ValidarConexion(pConexion))
                {
                    // The object is built again once the connection has been validated, so the
                    // lookup runs on the validated connection.
                    _Pais = new TPais(_Transaccion.Conexion);
                    _Pais.Cols.codigo = pcodigo;
                    // A missing country is reported through MsgError on an otherwise empty record,
                    // not through null.
                    if (_Pais.ListKey())
                    {
                        regPais = _Pais.Cols;
                    }
                    else
                    {
                        regPais.MsgError = _Pais.MsgError;
                    }
                }
                else
                {
                    TRegPais objTMP = new TRegPais();
                    objTMP.MsgError = "Conexión inválida";
                    regPais = objTMP;
                }

                _Transaccion.Conexion.Close();

                return regPais;
            }
            catch (Exception ex)
            {
                // No rollback happens here because this read opens no transaction. The error is
                // logged and returned in the record.
                TRegPais obj = new TRegPais();
                obj.MsgError = ex.Message;
                regPais = obj;
                //Agregar el mensaje a la tabla
                Metodos.Save_Msg(this, ex.Message, "Pais_Consulta ");
                return regPais;
            }
        }

        /// <summary>
        /// Método que devuelve lista de país
        /// </summary>
        /// <param name="pConexion">Parámetro que contiene la cadena de conexión SQL</param>
        /// <param name="pParam">Parámetro de filtro</param>
        /// <returns>Retorna lista de país</returns>
        public List<TRegPais> Pais_Listar(string pConexion, ParamFilter pParam)
        {
            List<TRegPais> pResultado = new List<TRegPais>();
            try
            {
                if (ValidarConexion(pConexion))
                {
                    _Pais = new TPais(_Transaccion.Conexion);

                    if (_Pais.Listar(pParam))
                    {
                        // On success the data object's own list is returned. A failed listing
                        // instead returns one element that carries only MsgError.
                        pResultado = _Pais.ColsList;
                    }
                    else
                    {
                        TRegPais reg = new TRegPais();
                        reg.MsgError = _Pais.MsgError;
                        pResultado.Add(reg);
                    }
                }
                else
                {
                    TRegPais reg = new TRegPais();
                    reg.MsgError = "Conexión inválida";
                    pResultado.Add(reg);
                }

                _Transaccion.Conexion.Close();

                return pResultado;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                TRegPais obj = new TRegPais();
                obj.MsgError = ex.Message;
                pResultado.Add(obj);
                //Agregar el mensaje a la tabla
                Metodos.Save_Msg(this, ex.Message, "Pais_Listar ");
                return pResultado;
            }
        }

        /// <summary>
        /// Método que guarda país
        /// </summary>
        /// <param name="pConexion">Conexión</param>
        /// <param name="pPais">País a guardar</param>
        /// <returns>Returna Mensaje</returns>
        public string Pais_Guardar(string pConexion, TRegPais pPais)
        {
            try
            {
                // The transaction starts before the connection check, so every early return must
                // roll back first. This is why each error branch calls RollBack.
                _Transaccion.BeginTransaction();
                string pMensaje = "";

                if (ValidarConexion(pConexion))
                {
                    _Pais = new TPais(_Transaccion.Conexion);
                    _Pais.Cols = pPais;

                    // The code is looked up first and saved only if it does not exist. Inserting a
                    // duplicate code returns the message below instead of saving.
                    if (!(_Pais.ListKey()))
                    {
                        if (!(_Pais.Guardar()))
                        {
                            _Transaccion.RollBack();
                            // An empty string means success. Any other returned text is an error
                            // message.
                            return pMensaje = _Pais.MsgError;
                        }
                    }
                    else
                    {
                        _Transaccion.RollBack();
                        _Pais.MsgError = "Ya existe un país con ese código";
                        return pMensaje = _Pais.MsgError;
                    }

                }
                else
                {
                    _Transaccion.RollBack();
                    return pMensaje = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                // pMensaje is still empty here, which tells the caller the save succeeded.
                return pMensaje;
            }
            catch (Exception e)
            {
                _Transaccion.RollBack();
                //Agregar el mensaje a la tabla
                Metodos.Save_Msg(this, e.Message, "Pais_Guardar ");
                return e.Message;
            }
        }

        /// <summary>
        /// Método que modifica país
        /// </summary>
        /// <param name="pConexion">Conexión</param>
        /// <param name="pPais">País a modificar</param>
        /// <returns>Returna Mensaje</returns>
        public string Pais_Modificar(string pConexion, TRegPais pPais)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string pMensaje = "";

                if (ValidarConexion(pConexion))
                {
                    _Pais = new TPais(_Transaccion.Conexion);
                    // The whole incoming record replaces Cols, so every field of pPais is sent to
                    // Modificar, not just the changed ones.
                    _Pais.Cols = pPais;

                    if (!(_Pais.Modificar()))
                    {
                        _Transaccion.RollBack();
                        return pMensaje = _Pais.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return pMensaje = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return pMensaje;
            }
            catch (Exception e)
            {
                _Transaccion.RollBack();
                //Agregar el mensaje a la tabla
                Metodos.Save_Msg(this, e.Message, "Pais_Modificar ");
                return e.Message;
            }
        }

        /// <summary>
        /// Método que elimina país
        /// </summary>
        /// <param name="pConexion">Conexión</param>
        /// <param name="pcodigo">Código del país</param>
        /// <returns>Returna Mensaje</returns>
        public string Pais_Eliminar(string pConexion, string pcodigo)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string pMensaje = "";

                if (ValidarConexion(pConexion))
                {
                    _Pais = new TPais(_Transaccion.Conexion);
                    // Only the code is set, so the delete uses the code as its key.
                    _Pais.Cols.codigo = pcodigo;

                    if (!(_Pais.Eliminar()))
                    {
                        _Transaccion.RollBack();
                        return pMensaje = _Pais.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return pMensaje = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return pMensaje;
            }
            catch (Exception e)
            {
                _Transaccion.RollBack();
                //Agregar el mensaje a la tabla
                Metodos.Save_Msg(this, e.Message, "Pais_Eliminar ");
                return e.Message;
            }
        }
        #endregion

        #region Tabla Autogestión

        // Métodos sobre la tabla: Params_Autogestion y su tabla hija: Params_Autogestion_Buzon

        /// <summary>
        /// Método que devuelve parámetro autogestion
        /// </summary>
        /// <param name="pConexion">Parámetro que contiene la cadena de conexión SQL</param>
        /// <param name="pEmpresa">Parametro de empresa</param>
        /// <returns>Retorna parámetro autogestion</returns>
        public TRegParamAutogestion Parametro_Autogestion_Consultar(string pConexion, int pEmpresa)
        {
            // This read has no try/catch. Exceptions reach the caller and nothing is logged.
            TRegParamAutogestion regParamAutogestion = new TRegParamAutogestion();

            if (ValidarConexion(pConexion))
            {
                TParamAutogestion oParamAutogestion = new TParamAutogestion(_Transaccion.Conexion);
                // The result of ListKey is ignored. If no row exists, the default cols are
                // returned without MsgError.
                oParamAutogestion.ListKey(pEmpresa);
                regParamAutogestion = oParamAutogestion.cols;
            }
            else
            {
                regParamAutogestion.MsgError = "Conexión inválida";
            }

            _Transaccion.Conexion.Close();

            return regParamAutogestion;
        }

        /// <summary>
        /// Método que modifica parámetro autogestion
        /// </summary>
        /// <param name="pConexion">Parámetro que contiene la cadena de conexión SQL</param>
        /// <param name="pParamAutogestion">Parametro</param>
        /// <returns>Retorna mensaje</returns>
        public string Parametro_Autogestion_Modificar(string pConexion, TRegParamAutogestion pParamAutogestion)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string pMensaje = "";

                if (ValidarConexion(pConexion))
                {
                    TParamAutogestion oParamAutogestion = new TParamAutogestion(_Transaccion.Conexion);
                    // cols (lower case) holds the main self-service record. Cols (upper case)
                    // holds one mailbox row, as used in the mailbox methods below.
                    oParamAutogestion.cols = pParamAutogestion;

                    if (!(oParamAutogestion.Modificar()))
                    {
                        _Transaccion.RollBack();
                        return pMensaje = oParamAutogestion.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return pMensaje = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return pMensaje;
            }
            catch (Exception e)
            {
                _Transaccion.RollBack();
                //Agregar el mensaje a la tabla
                Metodos.Save_Msg(this, e.Message, "ParametrosAutogestion_Modificar ");
                return e.Message;
            }
        }

        /// <summary>
        /// Método que guarda parámetro autogestion
        /// </summary>
        /// <param name="pConexion">Parámetro que contiene la cadena de conexión SQL</param>
        /// <param name="pParamAutogestion">Parametro</param>
        /// <returns>Retorna mensaje</returns>
        public string Parametro_Autogestion_Insertar(string pConexion, TRegParamAutogestion pParamAutogestion)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string pMensaje = "";

                if (ValidarConexion(pConexion))
                {
                    TParamAutogestion oParamAutogestion = new TParamAutogestion(_Transaccion.Conexion);
                    oParamAutogestion.cols = pParamAutogestion;

                    if (!oParamAutogestion.Guardar())
                    {
                        _Transaccion.RollBack();
                        return pMensaje = oParamAutogestion.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return pMensaje = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return pMensaje;
            }
            catch (Exception e)
            {
                _Transaccion.RollBack();
                //Agregar el mensaje a la tabla
                Metodos.Save_Msg(this, e.Message, "ParametrosAutogestion_Insertar");
                return e.Message;
            }
        }

        /// <summary>
        /// Método que guarda parámetro autogestion buzon
        /// </summary>
        /// <param name="pConexion">Parámetro que contiene la cadena de conexión SQL</param>
        /// <param name="pParamAutogestionBuzon">Parametro</param>
        /// <returns>Retorna mensaje</returns>
        public string Parametro_Autogestion_Buzon_Insertar(string pConexion, TRegParamAutogestion_Buzon pParamAutogestionBuzon)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string pMensaje = "";

                if (ValidarConexion(pConexion))
                {
                    TParamAutogestion oParamAutogestion = new TParamAutogestion(_Transaccion.Conexion);
                    // The mailbox row is placed in Cols, the member that Guardar_Buzon and
                    // Eliminar_Buzon use.
                    oParamAutogestion.Cols = pParamAutogestionBuzon;

                    if (!oParamAutogestion.Guardar_Buzon())
                    {
                        _Transaccion.RollBack();
                        return pMensaje = oParamAutogestion.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return pMensaje = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return pMensaje;
            }
            catch (Exception e)
            {
                _Transaccion.RollBack();
                //Agregar el mensaje a la tabla
                Metodos.Save_Msg(this, e.Message, "ParametrosAutogestion_Buzon_Insertar");
                return e.Message;
            }
        }

        /// <summary>
        /// Método que elimina parámetro autogestion buzon
        /// </summary>
        /// <param name="pConexion">Parámetro que contiene la cadena de conexión SQL</param>
        /// <param name="pParamAutogestionBuzon">Parametro</param>
        /// <returns>Retorna mensaje</returns>
        public string Parametro_Autogestion_Buzon_Eliminar(string pConexion, TRegParamAutogestion_Buzon pParamAutogestionBuzon)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string pMensaje = "";

                if (ValidarConexion(pConexion))
                {
                    TParamAutogestion oParamAutogestion = new TParamAutogestion(_Transaccion.Conexion);
                    // The delete is driven by whatever key fields are in the given mailbox record.
                    oParamAutogestion.Cols = pParamAutogestionBuzon;

                    if (!oParamAutogestion.Eliminar_Buzon())
                    {
                        _Transaccion.RollBack();
                        return pMensaje = oParamAutogestion.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return pMensaje = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return pMensaje;
            }
            catch (Exception e)
            {
                _Transaccion.RollBack();
                //Agregar el mensaje a la tabla
                Metodos.Save_Msg(this, e.Message, "ParametrosAutogestion_Buzon_Eliminar");
                return e.Message;
            }
        }

        /// <summary>
        /// Método que modifica params autogestion con director y envío de buzon
        /// </summary>
        /// <param name="pConexion">Parámetro que contiene la cadena de conexión SQL</param>
        /// <param name="pParamAutogestion">Parametro</param>
        /// <returns>Retorna mensaje</returns>
        public string Parametro_Autogestion_ModificarED(string pConexion, TRegParamAutogestion pParamAutogestion)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string pMensaje = "";

                if (ValidarConexion(pConexion))
                {
                    TParamAutogestion oParamAutogestion = new TParamAutogestion(_Transaccion.Conexion);
                    oParamAutogestion.cols = pParamAutogestion;

                    // The main record is updated first. The mailboxes are then deleted and
                    // inserted again, all in one transaction, so any failure rolls back the update
                    // as well.
                    if (!oParamAutogestion.Modificar())
                    {
                        _Transaccion.RollBack();
                        return pMensaje = oParamAutogestion.MsgError;
                    }

                    // All existing mailboxes are removed before the incoming list is written, so
                    // the stored set ends up exactly equal to pParamAutogestion.Buzones.
                    // Eliminar_Buzon runs while Cols still holds whatever the object was built
                    // with, not a row from the list.
                    if (!oParamAutogestion.Eliminar_Buzon())
                    {
                        _Transaccion.RollBack();
                        return pMensaje = oParamAutogestion.MsgError;
                    }

                    // An empty Buzones list leaves the company with no mailboxes after the delete
                    // above.
                    if (pParamAutogestion.Buzones.Count > 0)
                    {
                        foreach (TRegParamAutogestion_Buzon regB in pParamAutogestion.Buzones)
                        {
                            // The same data object is reused for each mailbox, with only Cols
                            // swapped between inserts.
                            oParamAutogestion.Cols = regB;

                            if (!oParamAutogestion.Guardar_Buzon())
                            {
                                _Transaccion.RollBack();
                                return pMensaje = oParamAutogestion.MsgError;
                            }
                        }
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return pMensaje = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return pMensaje;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                //Agregar el mensaje a la tabla
                Metodos.Save_Msg(this, ex.Message, "ParametrosAutogestion_Modificar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Método que guarda params autogestion con director y envío de buzon
        /// </summary>
        /// <param name="pConexion">Parámetro que contiene la cadena de conexión SQL</param>
        /// <param name="pParamAutogestion">Parametro</param>
        /// <returns>Retorna mensaje</returns>
        public string Parametro_Autogestion_InsertarED(string pConexion, TRegParamAutogestion pParamAutogestion)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string pMensaje = "";

                if (ValidarConexion(pConexion))
                {
                    TParamAutogestion oParamAutogestion = new TParamAutogestion(_Transaccion.Conexion);
                    // ListKey is used as an existence test. A stored row shows up as cols.Empresa
                    // greater than 0, so company IDs of 0 or less are always treated as new and
                    // inserted.
                    oParamAutogestion.ListKey(pParamAutogestion.Empresa);

                    if (oParamAutogestion.cols.Empresa > 0)
                    {
                        // Incoming values overwrite what ListKey loaded before the update, so
                        // nothing from the stored row is kept.
                        oParamAutogestion.cols = pParamAutogestion;

                        if (!(oParamAutogestion.Modificar()))
                        {
                            _Transaccion.RollBack();
                            return pMensaje = oParamAutogestion.MsgError;
                        }
                    }
                    else
                    {
                        oParamAutogestion.cols = pParamAutogestion;

                        if (!oParamAutogestion.Guardar())
                        {
                            _Transaccion.RollBack();
                            return pMensaje = oParamAutogestion.MsgError;
                        }
                    }

                    // As in the modify variant, the mailboxes are fully replaced after the main
                    // record is inserted or updated. All steps share one transaction.
                    if (!oParamAutogestion.Eliminar_Buzon())
                    {
                        _Transaccion.RollBack();
                        return pMensaje = oParamAutogestion.MsgError;
                    }

                    if (pParamAutogestion.Buzones.Count > 0)
                    {
                        foreach (TRegParamAutogestion_Buzon regB in pParamAutogestion.Buzones)
                        {
                            oParamAutogestion.Cols = regB;

                            if (!oParamAutogestion.Guardar_Buzon())
                            {
                                _Transaccion.RollBack();
                                return pMensaje = oParamAutogestion.MsgError;
                            }
                        }
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return pMensaje = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return pMensaje;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                //Agregar el mensaje a la tabla
                Metodos.Save_Msg(this, ex.Message, "ParametrosAutogestion_Insertar");
                return ex.Message;
            }
        }


        #endregion

        #region Tabla Parametro por cadena

        // Métodos sobre la tabla: ParametroCadena - Parámetros por cadena

        /// <summary>
        /// Método que consulta Params_cadena
        /// </summary>
        /// <param name="pConexion">Parámetro que contiene la cadena de conexión SQL</param>
        /// <param name="pEmp_Id">Parametro</param>
        /// <param name="pCadena_Id">Parametro</param>
        /// <param name="pNombre">Parametro</param>
        /// <returns>Retorna Consulta Param</returns>
        public TRegParametroCadena ParametroCadena_Consulta(string pConexion, short pEmp_Id, short pCadena_Id, string pNombre)
        {
            TRegParametroCadena regParametroCadena = new TRegParametroCadena();

            try
            {
                _ParametroCadena = new TParametroCadena(_Transaccion.Conexion);
                //se abre la conexion o transaccion
                if (ValidarConexion(pConexion))
                {
                    _ParametroCadena = new TParametroCadena(_Transaccion.Conexion);

                    // The lookup key is company, chain and parameter name together.
                    _ParametroCadena.Cols.Emp_Id = pEmp_Id;
                    _ParametroCadena.Cols.Cadena_Id = pCadena_Id;
                    _ParametroCadena.Cols.Parametro_Nombre = pNombre;
                    // A missing row returns an empty record with no MsgError, unlike
                    // Pais_Consulta. Callers cannot tell "not found" from a blank record by
                    // MsgError.
                    if (_ParametroCadena.ListKey())
                    {
                        regParametroCadena = _ParametroCadena.Cols;
                    }
                }
                else
                {
                    TRegParametroCadena objTMP = new TRegParametroCadena();
                    objTMP.MsgError = "Conexión inválida";
                    regParametroCadena = objTMP;
                }
                _Transaccion.Conexion.Close();
                return regParametroCadena;
            }
            catch (Exception ex)
            {
                TRegParametroCadena obj = new TRegParametroCadena();
                obj.MsgError = ex.Message;
                regParametroCadena = obj;
                //Agregar el mensaje a la tabla
                Metodos.Save_Msg(this, ex.Message, "ParametroCadena_Consulta ");
                return regParametroCadena;
            }
        }       

        /// <summary>
        /// Método que lista los parametros_cadena
        /// </summary>
        /// <param name="pConexion">Parámetro que contiene la cadena de conexión SQL</param>
        /// <param name="pParam">Parametro del Filtro</param>
        /// <returns>Retorna Lista de params por cadena</returns>
        public TRegParametroCadenaDatos ParametroCadena_Listar(string pConexion, ParamFilter pParam)
        {
            TRegParametroCadenaDatos xRetorno = new TRegParametroCadenaDatos();

            try
            {
                if (ValidarConexion(pConexion))
                {
                    _ParametroCadenaDatos = new TParametroCadenaDatos(_Transaccion.Conexion);

                    // This listing returns a single record, not a list, because it goes through
                    // ListKey with the filter.
                    if (_ParametroCadenaDatos.ListKey(pParam))
                    {
                        TRegSegUsuario _reg = new TRegSegUsuario();
                        xRetorno = _ParametroCadenaDatos.Cols;
                        // The stored password is passed through DesencriptarGen before it is
                        // returned, so the caller gets the decrypted value. TRegSegUsuario is
                        // created only to reach that method.
                        xRetorno.SAPPassword = _reg.DesencriptarGen(_ParametroCadenaDatos.Cols.SAPPassword);
                    }
                    else
                    {
                        TRegParametroCadenaDatos reg = new TRegParametroCadenaDatos();
                        reg.MsgError = _ParametroCadenaDatos.MsgError;
                        xRetorno = reg;
                    }
                }
                else
                {
                    TRegParametroCadenaDatos reg = new TRegParametroCadenaDatos();
                    reg.MsgError = "Conexión inválida";
                    xRetorno = reg;
                }

                _Transaccion.Conexion.Close();
                return xRetorno;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                TRegParametroCadenaDatos obj = new TRegParametroCadenaDatos();
                obj.MsgError = ex.Message;
                xRetorno = obj;
                //Agregar el mensaje a la tabla
                Metodos.Save_Msg(this, ex.Message, "ParametroCadena_Listar ");
                return xRetorno;
            }
        }

        /// <summary>
        /// Método que lista los parametros_cadena
        /// </summary>
        /// <param name="pConexion">Parámetro que contiene la cadena de conexión SQL</param>
        /// <param name="pParam">Parametro del Filtro</param>
        /// <returns>Retorna Lista de params por cadena</returns>
        public List<TRegParametroCadena> ParametroCadena_ListarNormal(string pConexion, ParamFilter pParam)
        {
            List<TRegParametroCadena> pResultado = new List<TRegParametroCadena>();
            try
            {
                if (ValidarConexion(pConexion))
                {
                    _ParametroCadena = new TParametroCadena(_Transaccion.Conexion);

                    if (_ParametroCadena.Listar(pParam))
                    {
                        // This is the plain list variant. Errors come back as one element carrying
                        // MsgError.
                        pResultado = _ParametroCadena.ColsList;
                    }
                    else
                    {
                        TRegParametroCadena reg = new TRegParametroCadena();
                        reg.MsgError = _ParametroCadena.MsgError;
                        pResultado.Add(reg);
                    }
                }
                else
                {
                    TRegParametroCadena reg = new TRegParametroCadena();
                    reg.MsgError = "Conexión inválida";
                    pResultado.Add(reg);
                }

                _Transaccion.Conexion.Close();

                return pResultado;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                TRegParametroCadena obj = new TRegParametroCadena();
                obj.MsgError = ex.Message;
                pResultado.Add(obj);
                //Agregar el mensaje a la tabla
                Metodos.Save_Msg(this, ex.Message, "ParametroCadena_Listar ");
                return pResultado;
            }
        }

        /// <summary>
        /// Método que guarda params por cadena
        /// </summary>
        /// <param name="pConexion">Parámetro que contiene la cadena de conexión SQL</param>
        /// <param name="pParametroCadena">Parametro Params Cadena</param>
        /// <returns>Retorna Mensaje</returns>
        public string ParametroCadena_Guardar(string pConexion, TRegParametroCadena pParametroCadena)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string pMensaje = "";

                if (ValidarConexion(pConexion))
                {
                    _ParametroCadena = new TParametroCadena(_Transaccion.Conexion);
                    _ParametroCadena.Cols = pParametroCadena;

                    if (!_ParametroCadena.Guardar())
                    {
                        _Transaccion.RollBack();
                        return pMensaje = _ParametroCadena.MsgError;
                    }

                    // On success this method returns the Consecutivo set during Guardar, not an
                    // empty string. Callers must parse the text to tell a consecutive number from
                    // an error message.
                    pMensaje = _ParametroCadena.Cols.Consecutivo.ToString();
                }
                else
                {
                    _Transaccion.RollBack();
                    return pMensaje = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return pMensaje;
            }
            catch (Exception e)
            {
                _Transaccion.RollBack();
                //Agregar el mensaje a la tabla
                Metodos.Save_Msg(this, e.Message, "ParametroCadena_Guardar ");
                return e.Message;
            }
        }

        /// <summary>
        /// Método que modifica params por cadena
        /// </summary>
        /// <param name="pConexion">Parámetro que contiene la cadena de conexión SQL</param>
        /// <param name="pParametroCadena">Parametro Params Cadena</param>
        /// <returns>Retorna mensaje</returns>
        public string ParametroCadena_Modificar(string pConexion, TRegParametroCadena pParametroCadena)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string pMensaje = "";

                if (ValidarConexion(pConexion))
                {
                    _ParametroCadena = new TParametroCadena(_Transaccion.Conexion);
                    _ParametroCadena.Cols = pParametroCadena;

                    if (!_ParametroCadena.Modificar())
                    {
                        _Transaccion.RollBack();
                        return pMensaje = _ParametroCadena.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return pMensaje = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return pMensaje;
            }
            catch (Exception e)
            {
                _Transaccion.RollBack();
                //Agregar el mensaje a la tabla
                Metodos.Save_Msg(this, e.Message, "ParametroCadena_Modificar ");
                return e.Message;
            }
        }

        /// <summary>
        /// Método que elimina params por cadena
        /// </summary>
        /// <param name="pConexion">Parámetro que contiene la cadena de conexión SQL</param>
        /// <param name="pEmp_Id">Parametro</param>
        /// <param name="pCadena_Id">Parametro</param>
        /// <param name="pNombre">Parametro</param>
        /// <returns>Retorna mensaje</returns>
        public string ParametroCadena_Eliminar(string pConexion, short pEmp_Id, short pCadena_Id, string pNombre)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string pMensaje = "";

                if (ValidarConexion(pConexion))
                {
                    _ParametroCadena = new TParametroCadena(_Transaccion.Conexion);
                    // The delete key is the same three fields used by ParametroCadena_Consulta.
                    _ParametroCadena.Cols.Emp_Id = pEmp_Id;
                    _ParametroCadena.Cols.Cadena_Id = pCadena_Id;
                    _ParametroCadena.Cols.Parametro_Nombre = pNombre;

                    if (!_ParametroCadena.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return pMensaje = _ParametroCadena.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return pMensaje = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return pMensaje;
            }
            catch (Exception e)
            {
                _Transaccion.RollBack();
                //Agregar el mensaje a la tabla
                Metodos.Save_Msg(this, e.Message, "ParametroCadena_Eliminar ");
                return e.Message;
            }
        }

        /// <summary>
        /// Método que consulta parámetros generales
        /// </summary>
        /// <param name="pConexion">Parámetro que contiene la cadena de conexión SQL</param>
        /// <param name="pID">Parametro</param>
        /// <returns>Retorna Consulta Param</returns>
        public TRegParametrosGenerales ParametrosGenerales_Consulta(string pConexion, int pID)
        {
            TRegParametrosGenerales regParametrosGenerales = new TRegParametrosGenerales();

            try
            {
                _ParametrosGenerales = new TParametrosGenerales(_Transaccion.Conexion);
                //se abre la conexion o transaccion
                if (ValidarConexion(pConexion))
                {
                    _ParametrosGenerales = new TParametrosGenerales(_Transaccion.Conexion);

                    _ParametrosGenerales.Cols.ID = pID;
                    // As with the chain parameters, an ID that is not found gives a default record
                    // with no MsgError.
                    if (_ParametrosGenerales.ListKey())
                    {
                        regParametrosGenerales = _ParametrosGenerales.Cols;
                    }
                }
                else
                {
                    TRegParametrosGenerales objTMP = new TRegParametrosGenerales();
                    objTMP.MsgError = "Conexión inválida";
                    regParametrosGenerales = objTMP;
                }
                _Transaccion.Conexion.Close();
                return regParametrosGenerales;
            }
            catch (Exception ex)
            {
                // No rollback is needed in this catch because no transaction is started for this
                // read.
                TRegParametrosGenerales obj = new TRegParametrosGenerales();
                obj.MsgError = ex.Message;
                regParametrosGenerales = obj;
                //Agregar el mensaje a la tabla
                Metodos.Save_Msg(this, ex.Message, "ParametrosGenerales_Consulta ");
                return regParametrosGenerales;
            }
        }
        #endregion
    }
}
