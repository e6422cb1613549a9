/*
 * Holds one CABYS type entry: its id, name, linked tax id, the user who last changed it and when,
 * and a MsgError text.
 */
namespace WELVAVEX.AccesoTablas
{
    public class TRegCXCTipoCabys
    {
        public int Cabys_id { get; set; } = 0;
        public string Cabys_Nombre { get; set; } = "";
        public int Cabys_Impuesto_id { get; set; } = 0;
        public string Usuario_Modifica { get; set; } = "";
        /// <summary>
        /// Same 1900-01-01 midnight default that the three-argument form yields elsewhere.
        /// </summary>
        public System.DateTime Usuario_Fecha_Actualiza { get; set; } = new System.DateTime(1900, 1, 1, 0, 0, 0, 0);
        public string MsgError { get; set; } = "";
    }
}
