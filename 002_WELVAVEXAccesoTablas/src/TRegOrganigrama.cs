/*
 * Models one node that points to a parent through PadreID, with a name and a Composicion text;
 * both IDs start at zero and every string at String.Empty.
 */
using System;

namespace WELVAVEX.AccesoTablas
{
    public class TRegOrganigrama
    {
        public int ID { get; set; }
        public int PadreID { get; set; }
        public string Nombre { get; set; }
        public string Composicion { get; set; }
        public string MsgError { get; set; }

        public TRegOrganigrama()
        {
            ID = 0;
            PadreID = 0;
            Nombre = String.Empty;
            Composicion = String.Empty;
            MsgError = String.Empty;
        }

    }
}
