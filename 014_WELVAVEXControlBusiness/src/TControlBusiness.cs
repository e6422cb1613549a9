/*
 * Base for the business façades: holds the main transaction, a security transaction for checking
 * caller keys, and a helper that wraps an error message in a DataSet.
 */
using Welvavex.Parametros;
using WELVAVEX.Seguridad;

using System.Data;

namespace WELVAVEX.ControlBusiness
{
    public class TControlBusiness
    {
        protected TTransaction _Transaccion;
        protected TTransaction _TransaccionSEG;
        protected string _MsgError = "";

        /// <summary>
        /// With one system, security checks share the main TTransaction and its connection.
        /// </summary>
        public TControlBusiness(GalvoVel Sistema)
        {
            _MsgError = "";
            _Transaccion = new TTransaction(Sistema.ToString());
            _TransaccionSEG = _Transaccion;
        }

        /// <summary>
        /// Separate systems give the security checks their own TTransaction.
        /// </summary>
        public TControlBusiness(GalvoVel Sistema, GalvoVel SistemaSEG)
        {
            _MsgError = "";
            _Transaccion = new TTransaction(Sistema.ToString());
            _TransaccionSEG = new TTransaction(SistemaSEG.ToString());
        }

        public TControlBusiness(Acceso_Generico acceso)
        {
            _MsgError = "";
            _Transaccion = new TTransaction(acceso);
            _TransaccionSEG = _Transaccion;
        }

        /// <summary>
        /// Returns TSegUsuario.ValidarLlave's verdict for pConexion, checked over the security
        /// connection.
        /// </summary>
        protected bool ValidarConexion(string pConexion)
        {
            TSegUsuario lUsuarios = new TSegUsuario(_TransaccionSEG.Conexion);
            bool valida = lUsuarios.ValidarLlave(pConexion);
            // The façades close only _Transaccion's connection: a security connection of its own
            // is closed here, or each call would keep one open.
            if (_TransaccionSEG != _Transaccion) _TransaccionSEG.Conexion.Close();
            return valida;
        }
        /// <summary>
        /// Builds a DataSet "Errores" with one table and one row; for example, pMsg "Conexión
        /// inválida" yields a single MensajeError cell with that text.
        /// </summary>
        protected DataSet GenereDSError(string pMsg)
        {
            DataSet ds = new DataSet("Errores");
            ds.Tables.Add("Errores");
            ds.Tables[0].Columns.Add("MensajeError");
            DataRow dr = ds.Tables[0].NewRow();
            dr["MensajeError"] = pMsg;
            ds.Tables[0].Rows.Add(dr);

            return ds;
        }
    }
}
