/*
 * Stores a company's outgoing mail settings: server, port, credentials, sender addresses and
 * subjects for general, payables and receivables mailings, an extra folder, an Exchange flag, a
 * wait time and a copy address. The constructor sets strings to empty, numbers to zero and
 * Exchange to false.
 */
using System;

namespace WELVAVEX.AccesoTablas
{
    public class TRegParamCorreo
    {
        public int Empresa { get; set; }
        public string Servidor { get; set; }
        public int Puerto { get; set; }
        public string Usuario { get; set; }
        public string Clave { get; set; }
        public string CorreoSalida { get; set; }
        public string Asunto { get; set; }
        public string CorreoSalida_CxP { get; set; }
        public string Asunto_CxP_Pagos { get; set; }
        public string Asunto_CxP_Notas { get; set; }
        public string Carpeta_Adic { get; set; }
        public string CorreoSalida_CxC { get; set; }
        public string Asunto_CxC { get; set; }
        public bool Exchange { get; set; }
        public int Tiempo_Espera { get; set; }
        public string CorreoCopia { get; set; }
        public string Usuario_Modifica { get; set; }
        public DateTime Usuario_Fecha_Actualiza { get; set; }
        public string MsgError { get; set; }
    

      /// <summary>
      /// Usuario_Fecha_Actualiza is not assigned here, so it keeps DateTime's default of 1 January
      /// of year 1 instead of the 1900 default the other records use; Puerto and Tiempo_Espera
      /// start at zero.
      /// </summary>
      public TRegParamCorreo()
        {
            Empresa = 0;
            Servidor = "";
            Puerto = 0;
            Usuario = "";
            Clave = "";
            CorreoSalida = "";
            Asunto = "";
            CorreoSalida_CxP = "";
            Asunto_CxP_Pagos = "";
            Asunto_CxP_Notas = "";
            Carpeta_Adic = "";
            CorreoSalida_CxC = "";
            Asunto_CxC = "";
            Exchange = false;
            Tiempo_Espera = 0;
            CorreoCopia = "";
            Usuario_Modifica = "";
            MsgError = "";
        }
    }
}
