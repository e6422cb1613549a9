using Azure;
using Azure.Storage.Blobs;
using Azure.Storage.Blobs.Models;
using System;
using System.IO;

namespace WELVAVEX.Comunicaciones
{
    /// <summary>
    /// Works on a single container addressed by a shared access link. Each call creates a new
    /// container client, and every method reports its outcome as a string instead of throwing.
    /// </summary>
    public class TAzureBlobStorage
    {
        #region MIEMBROS DE LA CLASE

        private Uri ConnectionString;
        private AzureSasCredential Credenciales;

        /// <summary>
        /// Expects "containerUrl?sasToken". The part before '?' becomes the container address and
        /// the part after it becomes the SAS credential. A string without '?' throws
        /// IndexOutOfRangeException here, outside any catch. Anything after a second '?' is
        /// dropped.
        /// </summary>
        public TAzureBlobStorage(string pConnectionString)
        {
            string[] cadena = pConnectionString.Split('?');

            ConnectionString = new Uri(cadena[0]);
            Credenciales = new AzureSasCredential(cadena[1]);
        }

        #endregion

        #region PROCEDIMIENTOS PÚBLICOS
        public string CargaArchivoBlobStorage(string pFileName, Stream pStream)
        {
            string pMensaje;

            try
            {
                // UploadBlob without an overwrite option fails if the name is taken. The service
                // error is translated to "El archivo específico ya existe." through the
                // BlobAlreadyExists case.
                var objContainer = new BlobContainerClient(ConnectionString, Credenciales);

                // Subir el archivo 
                Response<BlobContentInfo> resp = objContainer.UploadBlob(pFileName, pStream);

                // The caller's stream is disposed only when the upload succeeds. If UploadBlob
                // throws, the stream stays open and remains the caller's to close.
                pStream.Dispose();

                // A second request confirms that the blob is present before Correcto is reported.
                BlobClient blobClient = objContainer.GetBlobClient(pFileName);

                // Si el archivo existe, quiere decir que la carga fue exitosa
                if (blobClient.Exists())
                {
                    pMensaje = ServicioArchivosRespuesta.Correcto;
                }
                else
                {
                    pMensaje = ServicioArchivosRespuesta.ArchivoFalloCarga;
                }
            }
            catch (RequestFailedException ex)
            {
                //El error devuelto por Azure se debe procesar
                pMensaje = ServicioArchivosRespuesta.ObtenerMensajeDeRespuestaDeAzure(ex.ErrorCode.ToString());
            }
            catch (Exception ex)
            {
                // El error devuelto no proviene de Azure si no del proceso de esta DLL
                pMensaje = ex.Message;
            }

            return pMensaje;
        }

        /// <summary>
        /// Correcto is returned whether or not a blob was actually deleted, because the bool in the
        /// response is not examined.
        /// </summary>
        public string EliminaArchivoBlobStorage(string pFileName)
        {
            string pMensaje;

            try
            {
                var objContainer = new BlobContainerClient(ConnectionString, Credenciales);

                Response<bool> response = objContainer.DeleteBlobIfExists(pFileName);

                pMensaje = ServicioArchivosRespuesta.Correcto;
            }
            catch (RequestFailedException ex)
            {
                //El error devuelto por Azure se debe procesar
                pMensaje = ServicioArchivosRespuesta.ObtenerMensajeDeRespuestaDeAzure(ex.ErrorCode.ToString());
            }
            catch (Exception ex)
            {
                // El error devuelto no proviene de Azure si no del proceso de esta DLL
                pMensaje = ex.Message;
            }

            return pMensaje;
        }

        /// <summary>
        /// The same string carries either the Base64 content or a message. Base64 grows the size by
        /// 4/3, so a 300 KB blob becomes a 400 KB string, and the whole blob is held in memory
        /// first.
        /// </summary>
        public string ObtieneArchivoBlobStorage(string pFileName)
        {
            string pMensaje = ServicioArchivosRespuesta.Vacio;
            try
            {
                var objContainer = new BlobContainerClient(ConnectionString, Credenciales);
                BlobClient blobClient = objContainer.GetBlobClient(pFileName);
                bool BlobExists = blobClient.Exists();

                if(BlobExists)
                {
                    BlobDownloadResult content = blobClient.DownloadContent();

                    byte[] parsedContent = content.Content.ToArray();
                    pMensaje = Convert.ToBase64String(parsedContent);
                }
                else
                {
                    // The storage path reuses the FTP "does not exist" message.
                    pMensaje = ServicioArchivosRespuesta.ArchivoNoExisteFTP;
                }
            }
            catch (RequestFailedException ex)
            {
                //El error devuelto por Azure se debe procesar
                pMensaje = ServicioArchivosRespuesta.ObtenerMensajeDeRespuestaDeAzure(ex.ErrorCode.ToString());
            }
            catch (Exception ex)
            {
                // El error devuelto no proviene de Azure si no del proceso de esta DLL
                pMensaje = ex.Message;
            }

            return pMensaje;
        }


        #endregion
    }
}
