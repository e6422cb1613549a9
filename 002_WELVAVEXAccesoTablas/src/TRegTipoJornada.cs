/*
 * A mutable record with an Id, text fields and the float counts HorasPeriodo and DiasPeriodo. The
 * constructor zeroes the numbers, empties the strings and uses 1 January 1900 for the date.
 */
namespace WELVAVEX.AccesoTablas
{
    public class TRegTipoJornada
    {
        
        public int Id { get; set; }
        public string Descripcion { get; set; }
        public string Jornada { get; set; }
        /// <summary>
        /// A float keeps about seven significant digits, so exact fractional hours or days can
        /// drift in arithmetic.
        /// </summary>
        public float HorasPeriodo { get; set; }
        public float DiasPeriodo { get; set; }
        /// <summary>
        /// tipoJornada and Jornada are separate strings, and nothing here keeps them consistent.
        /// </summary>
        public string tipoJornada { get; set; }
        public string Usuario_Modifica { get; set; }
        public System.DateTime Usuario_Fecha_Actualiza { get; set; }     
        public string MsgError { get; set; }

        public TRegTipoJornada()
        {
            Id = 0;
            Descripcion = "";
            Jornada = "";
            HorasPeriodo = 0;
            DiasPeriodo = 0;
            tipoJornada = "";
            Usuario_Modifica = "";
            Usuario_Fecha_Actualiza = new System.DateTime(1900,1, 1);
            MsgError="";
        }

    }
}
