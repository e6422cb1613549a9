/*
 * Holds one named parameter value for an Emp_Id and Cadena_Id pair, with an update date and a
 * Consecutivo number. Strings start empty, numbers at zero and the date at 1 January 1900.
 */
using System;

namespace WELVAVEX.AccesoTablas
{
    public class TRegParametroCadena
    {
        /// <summary>
        /// Emp_Id and Cadena_Id are short, so they hold at most 32767, unlike the int company
        /// fields in the other records.
        /// </summary>
        public short Emp_Id { get; set; }
        public short Cadena_Id { get; set; }
        public string Parametro_Nombre { get; set; }
        public string Parametro_Valor { get; set; }
        public DateTime Parametro_Fec_Actualizacion { get; set; }
        public int Consecutivo { get; set; }
        public string MsgError { get; set; }

        public TRegParametroCadena()
        {
            Emp_Id = 0;
            Cadena_Id = 0;
            Parametro_Nombre = "";
            Parametro_Valor = "";
            Parametro_Fec_Actualizacion = new DateTime(1900, 1, 1);
            Consecutivo = 0;
            MsgError = "";
        }

    }
}
