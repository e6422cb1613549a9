/*
 * A mutable record holding a year, a month and a line number, with change and schedule codes, a
 * date range, an identification and a salary. Every property starts at zero, empty text or 1
 * January 1900, MsgError and NomCompleto included.
 */
namespace WELVAVEX.AccesoTablas
{
    public class TRegSicere 
    {
        public int Empresa { get; set; }
        public int Empleado { get; set; }
        public int Ano { get; set; }
        public int Mes { get; set; }
        public int Linea { get; set; }
        public int OrdenCambio { get; set; }
        /// <summary>
        /// TipoCambio here is a string code, unlike the decimal TipoCambio in the advance record,
        /// so the two do not convert into each other.
        /// </summary>
        public string TipoCambio { get; set; }
        public string NumJornada { get; set; }
        public string ClaseJornada { get; set; }
        public string CodigoCambio { get; set; }
        public System.DateTime Desde { get; set; }
        public System.DateTime Hasta { get; set; }
        public string TipoSeguro { get; set; }
        /// <summary>
        /// TipoIdentificacion is an int starting at 0, while Identificacion holds the text. Nothing
        /// here validates one against the other.
        /// </summary>
        public int TipoIdentificacion { get; set; }
        public string Identificacion { get; set; }
        public decimal Salario { get; set; }
        public string MsgError { get; set; }

        public string NomCompleto { get; set; }

        public TRegSicere()
        {
            Empresa = 0;
            Empleado = 0;
            Ano = 0;
            Mes = 0;
            Linea = 0;
            OrdenCambio = 0;
            TipoCambio = "";
            NumJornada = "";
            ClaseJornada = "";
            CodigoCambio = "";
            Desde = new System.DateTime(1900, 1, 1);
            Hasta = new System.DateTime(1900, 1, 1);
            TipoSeguro = "";
            TipoIdentificacion = 0;
            Identificacion = "";
            Salario = 0.0M;
            MsgError = "";
            NomCompleto = "";
        }
    }
}
