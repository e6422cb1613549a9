using WELVAVEX.AccesoTablas;
using WELVAVEX.Mensajes;
using WELVAVEX.Reportes;
using System.Data;

namespace WELVAVEX.ControlBusiness
{
    /// <summary>
    /// Report generation, report descriptions and execution-log lookups, each checked against a
    /// connection key.
    /// </summary>
    public class TReport : TControlBusiness
    {
        public string MsgErrores { get; set; }

        /// <summary>
        /// MsgErrores starts empty so readers never see null.
        /// </summary>
        public TReport() : base(GalvoVel.Planilla, GalvoVel.Oficina) { MsgErrores = ""; }


        public DataSet Generar_Reporte(string pLlave, TParamRep pParametros)
        {
            DataSet vRegistro = null;

            if (ValidarConexion(pLlave))
            {
                TReporteBase vRepo = null;

                #region "GENERADOR CONEXIONES EJECUTEDREADER"

                if (vRepo == null)
                {

                    if (vRepo.Generar())
                    {
                        vRegistro = vRepo.Datos;
                    }
                    else
                    {
                        DataSet dsError = new DataSet("Errores");
                        dsError.Tables.Add("Errores");

                        dsError.Tables[0].Columns.Add("Reporte");
                        dsError.Tables[0].Columns.Add("MensajeError");
                        dsError.Tables[0].Columns.Add("Consulta");
                        DataRow row = dsError.Tables[0].NewRow();

                        row["Reporte"] = pParametros.Tipo.ToString();
                        row["MensajeError"] = vRepo.Msg_error;
                        row["Consulta"] = vRepo.Sql;

                        dsError.Tables[0].Rows.Add(row);

                        vRegistro = dsError;

                    }
                }


                #endregion
                vRepo.Transaccion.Conexion.Close();
            }
            _Transaccion.Conexion.Close();

            return vRegistro;

        }



        #region DESCRIPCION_DEL_REPORTE


        /// <summary>
        /// Returns "" on success, the table's MsgError on failure, or a fixed text when the key is
        /// rejected. No explicit transaction is opened.
        /// </summary>
        public string Report_Descripciones_Insert(string pConexion, TRegDescripciones pDatos)
        {
            string vMsg = "";

            if (ValidarConexion(pConexion))
            {
                TDescripciones vDescrip = new TDescripciones(_Transaccion.Conexion);

                vDescrip.Col = pDatos;

                if (!vDescrip.Insert()) { vMsg = vDescrip.MsgError; }


            }
            else
            {
                vMsg = "Conexion invalid!";

            }
            _Transaccion.Conexion.Close();

            return vMsg;
        }

        public string Report_Descripciones_Update(string pConexion, TRegDescripciones pDatos)
        {
            string vMsg = "";

            if (ValidarConexion(pConexion))
            {
                TDescripciones vDescrip = new TDescripciones(_Transaccion.Conexion);

                vDescrip.Col = pDatos;

                if (!vDescrip.Modify()) { vMsg = vDescrip.MsgError; }


            }
            else
            {
                vMsg = "Conexion invalid!";

            }
            _Transaccion.Conexion.Close();

            return vMsg;
        }


        /// <summary>
        /// Only Report_ID is set before Eliminar, so the delete is driven by that key alone.
        /// </summary>
        public string Report_Descripciones_Delete(string pConexion, long pReport_ID)
        {
            string vMsg = "";

            if (ValidarConexion(pConexion))
            {
                TDescripciones vDescrip = new TDescripciones(_Transaccion.Conexion);

                vDescrip.Col.Report_ID = pReport_ID;

                if (!vDescrip.Remove()) { vMsg = vDescrip.MsgError; }


            }
            else
            {
                vMsg = "Conexion invalid!";

            }
            _Transaccion.Conexion.Close();

            return vMsg;
        }

        /// <summary>
        /// Returns null both for a rejected key and when ListKey finds nothing, so the two cases
        /// cannot be told apart.
        /// </summary>
        public TRegDescripciones Report_Descripciones_ListKey(string pConexion, long pReport_ID)
        {
            TRegDescripciones vDescripcion = null;

            if (ValidarConexion(pConexion))
            {
                TDescripciones vDescrip = new TDescripciones(_Transaccion.Conexion);

                vDescrip.Col.Report_ID = pReport_ID;

                if (vDescrip.ListKey()) { vDescripcion = vDescrip.Col; }


            }


            _Transaccion.Conexion.Close();

            return vDescripcion;
        }


        /// <summary>
        /// Failures come back as a DataSet built by GenereDSError instead of null, so callers
        /// always receive a data set.
        /// </summary>
        public DataSet Report_Descripciones_List(string pConexion, ParamFilter pParam)
        {
            DataSet vDataSet = null;

            if (ValidarConexion(pConexion))
            {
                TDescripciones vDescrip = new TDescripciones(_Transaccion.Conexion);

                vDescrip.Col.Report_ID = pParam.Id;
                if (vDescrip.List(pParam)) { vDataSet = vDescrip.Data; } else { vDataSet = GenereDSError(vDescrip.MsgError); }


            }
            else
            {
                vDataSet = GenereDSError("Conexion invalid!");
            }


            _Transaccion.Conexion.Close();

            return vDataSet;
        }

        #endregion


        /// <summary>
        /// Returns null when the key is rejected or the log query fails; otherwise it returns the
        /// log's Data set.
        /// </summary>
        public DataSet Bitacora_Obtener_Registro_X_Fecha(string pConexion, TParamRep pParametros)
        {



            DataSet vResult = null;

            if (ValidarConexion(pConexion))
            {
                WELVAVEX.Reportes.TBitacoraEjecucion vBitacora = new WELVAVEX.Reportes.TBitacoraEjecucion(_Transaccion.Conexion);


                if (vBitacora.Obtener_Registro_X_Fecha(pParametros))
                {
                    vResult = vBitacora.Data; 
                }

            }


            // The connection is closed on every path, including when the key was rejected.
            _Transaccion.Conexion.Close();

            return vResult;
        }
    }
}
