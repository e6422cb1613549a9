/*
 * Tops up a gift card through the loyalty service and maps the reply into a TarjetaActivaModel
 * with the authorization code, plan, card, holder name and new balance, putting failures in
 * Msg_Error. The card number and document id are encrypted by EncriptarAES before going into a
 * hand-built JSON body. That private helper, at the end of the file, is called by every request
 * method of this class.
 */
using System;
using System.Linq;
using System.Text;
using System.Net;
using System.IO;
using Newtonsoft.Json;
using System.Data;
using System.Security.Cryptography;

namespace WELVAVEX.PlanLealtad
{
    public partial class TLealtad
    {
        public TarjetaActivaModel GiftCard_Recarga(string pUrl_Lealtad, string pToken, int pEmp_Id, int pSuc_Id,
            int pCaja_Id, int pFactura, string pTerminal, string pUsuario, string pTarjeta, bool pEnviar_Correo,
            string pDF_Id, double pMonto_Recarga)
        {
            TarjetaActivaModel Registro = new TarjetaActivaModel();
            string resultado = "";

            string pTarjeta_Enc = "";
            string pDF_Id_Enc = "";

            // An empty card or document id is sent as an empty string instead of being encrypted.
            // Encryption runs before the try, so an exception there, such as from a null value,
            // reaches the caller instead of Msg_Error.
            if (pTarjeta != "")
                pTarjeta_Enc = EncriptarAES(pTarjeta, Valor_Llave_AES);

            if (pDF_Id != "")
                pDF_Id_Enc = EncriptarAES(pDF_Id, Valor_Llave_AES);

            try
            {
                // Numbers and the bool are sent as JSON strings, and pEnviar_Correo becomes "True"
                // or "False". The token, terminal and user are escaped, and pNombre is always
                // empty.
                string pJson = "{" +
                    "\"pConexion\":" + JsonConvert.ToString(pToken ?? "") + "," +
                    "\"pEmp_Id\":\"" + pEmp_Id + "\"," +
                    "\"pTarjeta\":\"" + pTarjeta_Enc + "\"," +
                    "\"pFactura\":\"" + pFactura + "\"," +
                    "\"pTerminal_Id\":" + JsonConvert.ToString(pTerminal ?? "") + "," +
                    "\"pUsuario\":" + JsonConvert.ToString(pUsuario ?? "") + "," +
                    "\"pNombre\":\"" + "" + "\"," +
                    "\"pMonto_Recarga\":\"" + pMonto_Recarga + "\"," +
                    "\"pSuc_Id\":\"" + pSuc_Id + "\"," +
                    "\"pCaja_Id\":\"" + pCaja_Id + "\"," +
                    "\"pEnviar_Correo\":\"" + pEnviar_Correo.ToString() + "\"," +
                    "\"pDF_Id\":\"" + pDF_Id_Enc + "\"" +
                    "}";

                //Se define la URL donde sera consumida
                var request = WebRequest.Create(pUrl_Lealtad);

                //El metodo que sera utilizado
                request.Method = "POST";
                //Como el json que le vamos a mandar
                request.ContentType = "application/json";

                // Writes JSON to the web API using HttpWebRequest
                using (StreamWriter writer = new StreamWriter(request.GetRequestStream()))
                {
                    writer.Write(pJson);
                    writer.Flush();
                    writer.Close();
                }

                // Gets the response from the web API using HttpWebResponse
                using (HttpWebResponse responses = (HttpWebResponse)request.GetResponse())
                {
                    //Se lee la salida del API
                    using (Stream strReader = responses.GetResponseStream())
                    {
                        // A null stream means no body could be read, and it is reported as a
                        // failed recharge.
                        if (strReader != null)
                        {
                            using (StreamReader objReader = new StreamReader(strReader))
                            {
                                resultado = objReader.ReadToEnd();
                                dynamic data = JsonConvert.DeserializeObject(resultado);

                                // Datos fields are read only on success. A missing or null one
                                // throws and ends in the catch.
                                if ((bool)data["Exitoso"])
                                {
                                    Registro.Auth_Code = (string)data["Datos"]["Auth_Code"];
                                    Registro.Plan_Id = (int)data["Datos"]["Plan_Id"];
                                    Registro.Tipo_Tarjeta = (int)data["Datos"]["Tipo_Tarjeta"];
                                    Registro.Tarjeta_Id = (string)data["Datos"]["Tarjeta_Id"];
                                    Registro.Nombre = (string)data["Datos"]["Nombre"];
                                    Registro.Saldo = (double)data["Datos"]["Saldo"];
                                    Registro.Msg_Error = "";
                                }
                                else
                                {
                                    // The failure text is taken from the lowercase mensaje field.
                                    Registro.Msg_Error = data.mensaje;
                                }
                            }
                        }
                        else
                        {
                            Registro.Msg_Error = "Se presento un error al intentar recargar la tarjeta.";
                        }
                    }
                }
            }
            catch (Exception oEx)
            {
                Registro.Msg_Error = oEx.Message;
            }

            return Registro;
        }

        /// <summary>
        /// Encrypts an ASCII value with AES in ECB mode and returns it as Base64, so equal inputs
        /// under the same key always give equal output. For example, a 10-character card pads to
        /// one 16-byte block and yields 24 Base64 characters.
        /// </summary>
        private string EncriptarAES(string pValor, string pLlave)
        {
            RijndaelManaged myRijndael = new RijndaelManaged();
            MD5CryptoServiceProvider md5 = new MD5CryptoServiceProvider();

            byte[] aesKey;
            byte[] md5Key = md5.ComputeHash(Encoding.ASCII.GetBytes(pLlave));
            aesKey = new byte[32];

            // The 16-byte MD5 of the passphrase is copied twice into the 32-byte key. Bytes 0 to
            // 14 take md5Key[0..14], the second copy writes md5Key[0..15] into bytes 15 to 30, and
            // byte 31 stays zero.
            Array.Copy(md5Key, 0, aesKey, 0, 16);
            Array.Copy(md5Key, 0, aesKey, 15, 16);
            myRijndael.Key = aesKey;

            // ECB uses no IV, so each 16-byte block is encrypted independently of the others.
            myRijndael.Mode = CipherMode.ECB;
            ICryptoTransform encryptor = myRijndael.CreateEncryptor();

            // Encoding.ASCII turns any character outside ASCII into a question mark before
            // encryption.
            byte[] inVal = Encoding.ASCII.GetBytes(pValor);

            return Convert.ToBase64String(encryptor.TransformFinalBlock(inVal, 0, inVal.Length));
        }
    }
}
