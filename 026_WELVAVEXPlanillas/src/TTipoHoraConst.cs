/*
 * Supplies a fixed in-memory list of four hour types, each a text code with a Descripcion, with no
 * database use. Listar appends them to ColsList, and ListKey looks up the one whose code equals
 * Cols.Valor.
 */
using WELVAVEX.AccesoTablas;
using System;
using System.Collections.Generic;
using System.Linq;

namespace WELVAVEX.Planillas
{
    public class TTipoHoraConst
    {
        public TRegTipoHoraConst Cols { get; set; }
        public List<TRegTipoHoraConst> ColsList { get; set; }
        public string MsgError { get; set; }
        public TTipoHoraConst()
        {
            Cols = new TRegTipoHoraConst();
            ColsList = new List<TRegTipoHoraConst>();
            MsgError = "";
        }

        public bool ListKey()
        {
            try
            {
                Record_Load(Cols.Valor);
                return true;
            }
            catch (Exception ex)
            {
                MsgError = ex.Message;
                return false;
            }
        }

        public bool Listar()
        {
            try
            {
                Record_Load_List();
                return true;
            }
            catch (Exception ex)
            {
                MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Each Record_Col call also assigns Cols, so after this runs Cols is the same object as
        /// the last entry added, LIBRE.
        /// </summary>
        private void Record_Load_List()
        {
            TRegTipoHoraConst Rec = new TRegTipoHoraConst();
Rec.Valor = "NORMAL";
Rec.Descripcion = "Normal";
ColsList.Add(Record_Col(Rec));
Rec.Valor = "UNOYME";
Rec.Descripcion = "Tiempo y Medio";
ColsList.Add(Record_Col(Rec));
Rec.Valor = "DOBLE";
Rec.Descripcion = "Doble";
ColsList.Add(Record_Col(Rec));
Rec.Valor = "LIBRE";
Rec.Descripcion = "Libre";
ColsList.Add(Record_Col(Rec));


        }

        /// <summary>
        /// The comparison is exact and case-sensitive, so "DOBLE" matches and "Doble" does not;
        /// with no match Cols becomes null. On a match Cols refers to the list entry itself, so
        /// changes made through Cols show in ColsList.
        /// </summary>
        private void Record_Load(string pValor)
        {
            Record_Load_List();
            Cols = new TRegTipoHoraConst();
            Cols = ColsList.Where(a => a.Valor == pValor).FirstOrDefault();
        }

        private TRegTipoHoraConst Record_Col(TRegTipoHoraConst pItem)
        {
            Cols = new TRegTipoHoraConst();
            Cols.Valor = pItem.Valor;
            Cols.Descripcion = pItem.Descripcion;
            return Cols;
        }
    }
}
