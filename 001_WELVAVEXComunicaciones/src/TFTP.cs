/*
 * Creates folders on an FTP server and uploads, downloads and deletes files there with
 * FtpWebRequest. Every call builds a fresh request from the base URL plus "/" plus the name and
 * the credentials it is given, and nothing is kept between calls. Upload and folder creation first
 * ask the server whether the target exists through the private checks, and they skip the work and
 * return a marker constant when it does. The public methods report the outcome as a string from
 * ServicioArchivosRespuesta or as the exception message instead of throwing. Download returns the
 * file bytes.
 */
using System;
using System.Net;
using System.IO;

namespace WELVAVEX.Comunicaciones
{
    public class TFTP
    {
        #region PROCEDIMIENTOS PÚBLICOS
        public string CrearCarpeta(string pUrl, string pUsuario, string pContrasena, string pNombreCarpeta)
        {
            string pMensaje = "";
            try
            {
                // ExisteDirectorio can throw a WebException for statuses other than "file
                // unavailable". The catch below turns that into its message, so no folder is
                // created.
                if (!ExisteDirectorio(pUrl, pUsuario, pContrasena, pNombreCarpeta))
                {
                    FtpWebRequest peticionFTP = (FtpWebRequest)WebRequest.Create(pUrl + "/" + pNombreCarpeta);
                    peticionFTP.Credentials = new NetworkCredential(pUsuario, pContrasena);
                    peticionFTP.Method = WebRequestMethods.Ftp.MakeDirectory;
                    // The request uses passive mode and binary transfer. KeepAlive false closes
                    // the control connection after the response, so no connection is shared
                    // between calls.
                    peticionFTP.UsePassive = true;
                    peticionFTP.UseBinary = true;
                    peticionFTP.KeepAlive = false;

                    // GetResponse sends the MKD command. A refusal, for example a 530 login
                    // failure, raises WebException, whose message becomes the result.
                    using (var resp = (FtpWebResponse)peticionFTP.GetResponse())
                    {
                        pMensaje = ServicioArchivosRespuesta.Correcto;
                    }
                }
                else
                {
                    pMensaje = ServicioArchivosRespuesta.CarpetaYaExisteFTP;
                }
            }
            catch (Exception ex)
            {
                pMensaje = ex.Message;
            }

            return pMensaje;
        }

        public string CargarArchivoFTP(string pNombreArchivo, string pUrl, string pUsuario, string pContrasena, Stream pArchivo)
        {
            string pMensaje;
            try
            {
                // The existence probe runs before any data is sent. A status other than "file
                // unavailable" from the probe ends up in the catch below.
                bool existeArchivo = ExisteArchivo(pNombreArchivo, pUrl, pUsuario, pContrasena);

                if (!existeArchivo)
                {
                    FtpWebRequest peticionFTP = (FtpWebRequest)WebRequest.Create(pUrl + "/" + pNombreArchivo);
                    peticionFTP.Credentials = new NetworkCredential(pUsuario, pContrasena);
                    peticionFTP.Method = WebRequestMethods.Ftp.UploadFile;
                    peticionFTP.UsePassive = true;
                    peticionFTP.UseBinary = true;
                    peticionFTP.KeepAlive = false;

                    using (Stream rs = peticionFTP.GetRequestStream())
                    {
                        // The buffer is as large as the whole stream, so the loop normally writes
                        // everything in one pass and stops when the next Read returns 0. For
                        // example, a 1,000-byte stream gives a 1,000-byte buffer. Reading starts
                        // at the stream's current position. Length needs a stream that reports its
                        // size; otherwise the exception lands in the catch.
                        int tamanoRespuesta = (int)pArchivo.Length;
                        byte[] buffer = new byte[tamanoRespuesta];
                        int conteoLectura;

                        //---- Se lee el archivo y se vacía en el stream. 
                        while ((conteoLectura = pArchivo.Read(buffer, 0, tamanoRespuesta)) != 0)
                            rs.Write(buffer, 0, conteoLectura); //---- Siendo el conteo 0, quiere decir que se llegó al fin del archivo. 

                        rs.Close(); //---- Se libera el Stream de Subida. 
                    }

                    // The caller's stream is closed only on this upload path. When the file
                    // already exists, the stream is left open for the caller.
                    pArchivo.Close(); //---- Se Cierra el lector del archivo 
                    pMensaje = ServicioArchivosRespuesta.Correcto;
                }
                else
                {
                    pMensaje = ServicioArchivosRespuesta.ArchivoYaExisteFTP;
                }
            }
            catch (Exception ex)
            {
                pMensaje = ex.Message;
            }

            return pMensaje;
        }

        /// <summary>
        /// Reads the download in 16 KB chunks into memory and returns the whole file. On any
        /// exception it returns a one-element zero array instead of throwing or returning null.
        /// </summary>
        public byte[] DescargarArchivoFTP(string pNombreArchivo, string pUrl, string pUsuario, string pContrasena)
        {
            try
            {
                FtpWebRequest peticionFTP = (FtpWebRequest)WebRequest.Create(pUrl + "/" + pNombreArchivo);
                peticionFTP.Credentials = new NetworkCredential(pUsuario, pContrasena);
                peticionFTP.Method = WebRequestMethods.Ftp.DownloadFile;
                peticionFTP.UsePassive = true;
                peticionFTP.UseBinary = true;
                peticionFTP.KeepAlive = false;

                using (Stream rs = ((FtpWebResponse)peticionFTP.GetResponse()).GetResponseStream())
                {
                    byte[] buffer = new byte[16384];
                    int lectura;
                    using (MemoryStream ms = new MemoryStream())
                    {
                        while ((lectura = rs.Read(buffer, 0, buffer.Length)) > 0)
                        {
                            ms.Write(buffer, 0, lectura);
                        }
                        return ms.ToArray();
                    }
                } //---- Se libera el Stream de Bajada 

            }
            catch (Exception)
            {
                //---- El archivo no se pudo descargar. 
                return new byte[1];
            }
        }

        public string EliminaArchivoFTP(string pNombreArchivo, string pUrl, string pUsuario, string pContrasena)
        {
            string pMensaje;
            try
            {
                FtpWebRequest peticionFTP = (FtpWebRequest)WebRequest.Create(pUrl + "/" + pNombreArchivo);
                peticionFTP.Credentials = new NetworkCredential(pUsuario, pContrasena);
                peticionFTP.Method = WebRequestMethods.Ftp.DeleteFile;
                peticionFTP.UsePassive = true;
                peticionFTP.UseBinary = true;
                peticionFTP.KeepAlive = false;

                using (FtpWebResponse response = (FtpWebResponse)peticionFTP.GetResponse())
                {
                    // The method returns from inside the using block, so the response is disposed
                    // before the caller gets Correcto.
                    return ServicioArchivosRespuesta.Correcto;
                }
            }
            catch (Exception ex)
            {
                pMensaje = ex.Message;
            }

            return pMensaje;
        }
        #endregion

        #region PROCEDIMIENTOS PRIVADOS
        /// <summary>
        /// Probes with the SIZE command and starts by assuming the file exists. Status 550 ("file
        /// unavailable") gives false, and any other FTP status is rethrown to the caller. A
        /// WebException without a response, such as a connection failure, is swallowed and leaves
        /// the result true.
        /// </summary>
        private bool ExisteArchivo(string pNombreArchivo, string pUrl, string pUsuario, string pContrasena)
        {
            var existe = true;
            try
            {
                FtpWebRequest request = (FtpWebRequest)WebRequest.Create(pUrl + "/" + pNombreArchivo);
                request.Credentials = new NetworkCredential(pUsuario, pContrasena);
                request.Method = WebRequestMethods.Ftp.GetFileSize;
                using (FtpWebResponse response = (FtpWebResponse)request.GetResponse())
                {
                }
            }
            catch (WebException ex)
            {
                if (ex.Response != null)
                {
                    FtpWebResponse response = (FtpWebResponse)ex.Response;
                    if (response.StatusCode == FtpStatusCode.ActionNotTakenFileUnavailable)
                    {
                        //---- No se encontró el archivo indicado. 
                        existe = false;
                    }
                    else
                    {
                        throw ex;
                    }
                }
            }

            return existe;
        }

        /// <summary>
        /// Works like ExisteArchivo but lists the folder path instead. A 550 status means the
        /// folder is missing, other statuses are rethrown, and a WebException without a response
        /// keeps the result true.
        /// </summary>
        private bool ExisteDirectorio(string pUrl, string pUsuario, string pContrasena, string pNombreCarpeta)
        {
            var existe = true;
            try
            {
                FtpWebRequest request = (FtpWebRequest)WebRequest.Create(pUrl + "/" + pNombreCarpeta);
                request.Credentials = new NetworkCredential(pUsuario, pContrasena);
                request.Method = WebRequestMethods.Ftp.ListDirectory;
                using (FtpWebResponse response = (FtpWebResponse)request.GetResponse())
                {
                }
            }
            catch (WebException ex)
            {
                if (ex.Response != null)
                {
                    FtpWebResponse response = (FtpWebResponse)ex.Response;
                    if (response.StatusCode == FtpStatusCode.ActionNotTakenFileUnavailable)
                    {
                        //---- No se encontró el archivo indicado. 
                        existe = false;
                    }
                    else
                    {
                        throw ex;
                    }
                }
            }

            return existe;
        }
        #endregion
    }
}
