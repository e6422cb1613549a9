/*
 * Wraps a single container client, built once in the constructor and shared by every method, so
 * callers can store, remove and read files by name; exceptions from the storage calls are turned
 * into plain results.
 */
using System;
using System.IO;
using Azure.Storage.Blobs;

namespace WELVAVEX.ActivosFijos
{
    /// <summary>
    /// One container of an Azure storage account (connection string and container name). Each
    /// method answers true or false (GetBlob: null) and leaves the reason of a failure in
    /// MessageError.
    /// </summary>
    public class AzureStorageBLOB
    {
        private readonly BlobContainerClient _Contenedor;

        public string MessageError { get; set; }

        public AzureStorageBLOB(string pConnectionString, string pContainer)
        {
            // MessageError is only ever overwritten by a later failure; a successful call leaves
            // the previous message in place.
            MessageError = "";
            _Contenedor = new BlobContainerClient(pConnectionString, pContainer);
        }

        public bool UploadBlob(string pFileName, Stream pStream)
        {
            try
            {
                // Creating the container on upload means a new account needs no setup; the true
                // argument overwrites any blob of the same name.
                _Contenedor.CreateIfNotExists();
                _Contenedor.GetBlobClient(pFileName).Upload(pStream, true);
                return true;
            }
            catch (Exception ex)
            {
                MessageError = ex.Message;
                return false;
            }
        }

        public bool DeleteBlob(string pFileName)
        {
            try
            {
                // A blob that does not exist is not a failure, so deleting twice still returns
                // true.
                _Contenedor.DeleteBlobIfExists(pFileName);
                return true;
            }
            catch (Exception ex)
            {
                MessageError = ex.Message;
                return false;
            }
        }

        public byte[] GetBlob(string pFileName)
        {
            try
            {
                // The whole blob is read into memory; a missing name throws and so yields null.
                return _Contenedor.GetBlobClient(pFileName).DownloadContent().Value.Content.ToArray();
            }
            catch (Exception ex)
            {
                MessageError = ex.Message;
                return null;
            }
        }
    }
}
