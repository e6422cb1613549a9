/*
 * Business layer over two tables, modules and general parameters, plus a helper that rewrites the
 * password value inside a connection string. Each data method follows one pattern: it calls
 * ValidarConexion with the caller's connection name, builds a fresh table object on the inherited
 * _Transaccion.Conexion, makes one table call and closes that connection. Reads report failure
 * inside the returned record or list through MsgError instead of throwing. Writes return a string
 * that is a result value, an empty string or an error message, and they run the table call between
 * BeginTransaction and either RollBack on any failure or Commit before closing.
 */
using System;
using System.Collections.Generic;
using WELVAVEX.Generales;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Mensajes;

namespace WELVAVEX.ControlBusiness
{
    /// <summary>
    /// Each call replaces _Modulos or _ParamGrals and reuses the single inherited _Transaccion, so
    /// state left by one call is overwritten by the next.
    /// </summary>
    public class TGenerales : TControlBusiness
    {


        #region Declaracion

        private TParamGenerales _ParamGrals;
        private TModulos _Modulos;

        #endregion Fin Declaracion

        #region Contructor y Propiedades

        public string MsgErrores { get; set; }

        public TGenerales()
            : base(GalvoVel.LDGenerales, GalvoVel.LDSeguridad)
        {
            MsgErrores = "";
        }


        /// <summary>
        /// Finds the text between "password=" and the next ';' (or the end of the string) and
        /// replaces it with its decoded form. Any other input comes back unchanged, including a key
        /// at index 0, because the test is inicio &gt; 0. The encoded value is a run of groups,
        /// each a leading digit d followed by d/2 characters that hold a decimal character code.
        /// Each decoded character is prepended, so groups come out in reverse order: for "465466",
        /// d=4 takes "65" to 'A', then "466" gives 'B', and the result is "BA".
        /// </summary>
        public string Desencriptar(string Clave)
        {
            string pClaveDesencriptada = "";
            string aClave = "";
            int inicio = Clave.IndexOf("password=");
            int fin = inicio >= 0 ? Clave.IndexOf(";", inicio) : -1;
            if (inicio > 0)
            {
                // No ';' after the key means the password is the last pair, so its value runs to
                // the end of the string.
                if (fin < 0)
                {
                    fin = Clave.Length;
                }
                string aPass = "";
                // Length is fin minus the start of the value; for "x;password=465;y", inicio=2,
                // the value starts at 11, fin=14, so the length is 3 and aClave is "465".
                aClave = Clave.Substring(inicio + ("password=").Length, (fin - (inicio + ("password=").Length)));
                aPass = aClave;
                // Stops once only whitespace remains. A leading non-digit makes ToInt32 throw, and
                // so does d of 0 or 1, since d/2 is 0 and ToInt32 gets an empty string. A group
                // shorter than d/2 makes Substring throw, and none of these are caught here.
                while (!String.IsNullOrEmpty(aClave.Trim()))
                {
                    pClaveDesencriptada = System.Convert.ToChar(System.Convert.ToInt32(aClave.Substring(1, (
                      System.Convert.ToInt32(
                        aClave.Substring(0, 1)) / 2)))) + pClaveDesencriptada;
                    // Drops the digit and its d/2 code characters, d/2 + 1 characters in total.
                    aClave = aClave.Substring(System.Convert.ToInt32(aClave.Substring(0, 1)) / 2 + 1);
                }
                // Replace swaps every occurrence of the encoded text anywhere in the string, not
                // only the one after the key.
                return Clave.Replace(aPass, pClaveDesencriptada);
            }
            else
            {
                return Clave;
            }
        }
        #endregion Fin  Contructor


        #region Modulos

        /// <summary>
        /// Reads one module by ID. When ListKey finds nothing, the result is a fresh record with no
        /// MsgError, so "not found" looks like an empty success. An invalid connection or an
        /// exception yields a record whose MsgError carries the reason.
        /// </summary>
        public TRegModulos Modulos_Consulta(string pConexion, int pID)
        {
            TRegModulos lcol = new TRegModulos();
            try
            {
                // This instance is replaced right after validation, so only the second one is used
                // for the lookup.
                _Modulos = new TModulos(_Transaccion.Conexion);

                if (base.ValidarConexion(pConexion))
                {
                    _Modulos = new TModulos(_Transaccion.Conexion);
                    _Modulos.Cols.ID = pID;


                    if (_Modulos.ListKey())
                    {
                        lcol = _Modulos.Cols;
                    }
                }
                else
                {
                    TRegModulos pCol = new TRegModulos();
                    pCol.MsgError = "Conexión inválida";
                    lcol = pCol;
                }

                // The catch block below returns without reaching this call.
                _Transaccion.Conexion.Close();

                return lcol;
            }
            catch (Exception ex)
            {
                TRegModulos pCol = new TRegModulos();
                pCol.MsgError = ex.Message;
                lcol = pCol;

                Metodos.Save_Msg(this, ex.Message, "Modulos_Consulta ");

                return lcol;
            }
        }

        /// <summary>
        /// On success it returns the table's ColsList, which may be empty. Any failure comes back
        /// as a one-element list whose record carries MsgError, so callers must check that field
        /// before treating entries as data.
        /// </summary>
        public List<TRegModulos> Modulos_Listar(string pConexion, ParamFilter pParam)
        {
            List<TRegModulos> lcol = new List<TRegModulos>();
            try
            {
                if (base.ValidarConexion(pConexion))
                {
                    _Modulos = new TModulos(_Transaccion.Conexion);
                    if (_Modulos.Listar(pParam))
                    {
                        lcol = _Modulos.ColsList;
                    }
                    else
                    {
                        TRegModulos pCol = new TRegModulos();
                        pCol.MsgError = _Modulos.MsgError;
                        lcol.Add(pCol);

                    }
                }
                else
                {
                    TRegModulos pCol = new TRegModulos();
                    pCol.MsgError = "Conexión inválida";
                    lcol.Add(pCol);
                }

                _Transaccion.Conexion.Close();
                return lcol;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();

                TRegModulos pCol = new TRegModulos();
                pCol.MsgError = ex.Message;
                lcol.Add(pCol);

                Metodos.Save_Msg(this, ex.Message, "Modulos_Listar ");

                return lcol;

            }
        }

        /// <summary>
        /// Inserts a module and returns the ID read from Cols after Guardar as text, e.g. "12". On
        /// failure it returns the table's MsgError, "Conexión inválida" or the exception message,
        /// so the same string is either an ID or an error text.
        /// </summary>
        public string Modulos_Guardar(string pConexion, TRegModulos pModulos)
        {
            try
            {
                // The transaction starts before validation, which is why the invalid-connection
                // branch has to roll back as well.
                _Transaccion.BeginTransaction();
                string pRetorno = "";
                if (base.ValidarConexion(pConexion))
                {
                    _Modulos = new TModulos(_Transaccion.Conexion);
                    _Modulos.Cols = pModulos;
                    if (!_Modulos.Guardar())
                    {
                        _Transaccion.RollBack();
                        return pRetorno = _Modulos.MsgError;
                    }

                    pRetorno = _Modulos.Cols.ID.ToString();
                }
                else
                {
                    _Transaccion.RollBack();
                    return pRetorno = "Conexión inválida";
                }

                // Commit comes before Close, so the work is finished while the connection is still
                // open.
                _Transaccion.Commit();

                _Transaccion.Conexion.Close();

                return pRetorno;
            }

            catch (Exception ex)
            {
                _Transaccion.RollBack();

                Metodos.Save_Msg(this, ex.Message, "Modulos_Guardar ");

                return ex.Message;
            }
        }

        /// <summary>
        /// Same transaction flow as Modulos_Guardar, but success returns an empty string, so any
        /// non-empty result is an error message.
        /// </summary>
        public string Modulos_Modificar(string pConexion, TRegModulos pModulos)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string pRetorno = "";
                if (base.ValidarConexion(pConexion))
                {
                    _Modulos = new TModulos(_Transaccion.Conexion);
                    _Modulos.Cols = pModulos;

                    if (!_Modulos.Modificar())
                    {
                        _Transaccion.RollBack();
                        return pRetorno = _Modulos.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return pRetorno = "Conexión inválida";
                }

                _Transaccion.Commit();

                _Transaccion.Conexion.Close();

                return pRetorno;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();

                Metodos.Save_Msg(this, ex.Message, "Modulos_Modificar ");

                return ex.Message;
            }
        }

        /// <summary>
        /// Deletes by ID alone, setting only Cols.ID on the fresh table object; success again
        /// returns an empty string.
        /// </summary>
        public string Modulos_Eliminar(string pConexion, int pID)
        {
            try
            {
                _Transaccion.BeginTransaction();

                string pRetorno = "";
                if (base.ValidarConexion(pConexion))
                {
                    _Modulos = new TModulos(_Transaccion.Conexion);
                    _Modulos.Cols.ID = pID;

                    if (!_Modulos.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return pRetorno = _Modulos.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return pRetorno = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return pRetorno;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();

                Metodos.Save_Msg(this, ex.Message, "Modulos_Eliminar ");

                return ex.Message;
            }
        }

        #endregion Fin Modulos

        #region ParamGenerales

        /// <summary>
        /// Looks a parameter up by Parametro_Nombre, with the same flow and result rules as
        /// Modulos_Consulta.
        /// </summary>
        public TRegParamGenerales ParamGrals_Consulta(string pConexion, string pNombre)
        {
            TRegParamGenerales lcol = new TRegParamGenerales();
            try
            {
                _ParamGrals = new TParamGenerales(_Transaccion.Conexion);

                if (base.ValidarConexion(pConexion))
                {
                    _ParamGrals = new TParamGenerales(_Transaccion.Conexion);
                    _ParamGrals.Cols.Parametro_Nombre = pNombre;


                    if (_ParamGrals.ListKey())
                    {
                        lcol = _ParamGrals.Cols;
                    }
                }
                else
                {
                    TRegParamGenerales pCol = new TRegParamGenerales();
                    pCol.MsgError = "Conexión inválida";
                    lcol = pCol;
                }

                _Transaccion.Conexion.Close();

                return lcol;
            }
            catch (Exception ex)
            {
                TRegParamGenerales pCol = new TRegParamGenerales();
                pCol.MsgError = ex.Message;
                lcol = pCol;

                // The log tag is "Generales_Consulta ", not the method name, which matters when
                // searching the message log.
                Metodos.Save_Msg(this, ex.Message, "Generales_Consulta ");

                return lcol;
            }
        }

        /// <summary>
        /// Same result rules as Modulos_Listar: failures come back as a single record carrying
        /// MsgError.
        /// </summary>
        public List<TRegParamGenerales> ParametroGenerales_Listar(string pConexion, ParamFilter pParam)
        {
            List<TRegParamGenerales> lcol = new List<TRegParamGenerales>();
            try
            {
                if (base.ValidarConexion(pConexion))
                {
                    _ParamGrals = new TParamGenerales(_Transaccion.Conexion);
                    if (_ParamGrals.Listar(pParam))
                    {
                        lcol = _ParamGrals.ColsList;
                    }
                    else
                    {
                        TRegParamGenerales pCol = new TRegParamGenerales();
                        pCol.MsgError = _ParamGrals.MsgError;
                        lcol.Add(pCol);

                    }
                }
                else
                {
                    TRegParamGenerales pCol = new TRegParamGenerales();
                    pCol.MsgError = "Conexión inválida";
                    lcol.Add(pCol);
                }

                _Transaccion.Conexion.Close();
                return lcol;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();

                TRegParamGenerales pCol = new TRegParamGenerales();
                pCol.MsgError = ex.Message;
                lcol.Add(pCol);

                Metodos.Save_Msg(this, ex.Message, "ParametroGenerales_Listar ");

                return lcol;

            }
        }

        /// <summary>
        /// Success returns Parametro_Valor as held in Cols after Guardar, not a key; failures
        /// return the same error texts as the module methods.
        /// </summary>
        public string ParametroGenerales_Guardar(string pConexion, TRegParamGenerales pParametroGenerales)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string pRetorno = "";
                if (base.ValidarConexion(pConexion))
                {
                    _ParamGrals = new TParamGenerales(_Transaccion.Conexion);
                    _ParamGrals.Cols = pParametroGenerales;
                    if (!_ParamGrals.Guardar())
                    {
                        _Transaccion.RollBack();
                        return pRetorno = _ParamGrals.MsgError;
                    }

                    pRetorno = _ParamGrals.Cols.Parametro_Valor;
                }
                else
                {
                    _Transaccion.RollBack();
                    return pRetorno = "Conexión inválida";
                }

                _Transaccion.Commit();

                _Transaccion.Conexion.Close();

                return pRetorno;
            }

            catch (Exception ex)
            {
                _Transaccion.RollBack();

                Metodos.Save_Msg(this, ex.Message, "ParametroGenerales_Guardar ");

                return ex.Message;
            }
        }

        /// <summary>
        /// Success returns an empty string, so any non-empty result is an error.
        /// </summary>
        public string ParametroGenerales_Modificar(string pConexion, TRegParamGenerales pParametroGenerales)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string pRetorno = "";
                if (base.ValidarConexion(pConexion))
                {
                    _ParamGrals = new TParamGenerales(_Transaccion.Conexion);
                    _ParamGrals.Cols = pParametroGenerales;

                    if (!_ParamGrals.Modificar())
                    {
                        _Transaccion.RollBack();
                        return pRetorno = _ParamGrals.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return pRetorno = "Conexión inválida";
                }

                _Transaccion.Commit();

                _Transaccion.Conexion.Close();

                return pRetorno;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();

                Metodos.Save_Msg(this, ex.Message, "ParametroGenerales_Modificar ");

                return ex.Message;
            }
        }

        /// <summary>
        /// Deletes by Parametro_Nombre only.
        /// </summary>
        public string ParametroGenerales_Eliminar(string pConexion, string pParametro_Nombre)
        {
            try
            {
                _Transaccion.BeginTransaction();

                string pRetorno = "";
                if (base.ValidarConexion(pConexion))
                {
                    _ParamGrals = new TParamGenerales(_Transaccion.Conexion);
                    _ParamGrals.Cols.Parametro_Nombre = pParametro_Nombre;

                    if (!_ParamGrals.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return pRetorno = _ParamGrals.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return pRetorno = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return pRetorno;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();

                Metodos.Save_Msg(this, ex.Message, "ParametroGenerales_Eliminar ");

                return ex.Message;
            }
        }

        #endregion Fin ParamGenerales

    }
}
