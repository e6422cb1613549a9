/*
 * Supplies a fixed in-memory list of four workday types, each a two-digit text code with an
 * upper-case Descripcion, without touching the database. Listar adds them to ColsList, and ListKey
 * finds the entry whose code equals Cols.Valor.
 */
using WELVAVEX.AccesoTablas;
using System;
using System.Collections.Generic;
using System.Linq;

namespace WELVAVEX.Planillas
{
    public class TTipoJornadaConst
    {
        public TRegTipoJornadaConst Cols { get; set; }
        public List<TRegTipoJornadaConst> ColsList { get; set; }
        public string MsgError { get; set; }
        public TTipoJornadaConst()
        {
            Cols = new TRegTipoJornadaConst();
            ColsList = new List<TRegTipoJornadaConst>();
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

        private void Record_Load_List()
        {
            TRegTipoJornadaConst Rec = new TRegTipoJornadaConst();
Rec.Valor = "01";
Rec.Descripcion = "TIEMPO COMPLETO";
ColsList.Add(Record_Col(Rec));
Rec.Valor = "02";
Rec.Descripcion = "MEDIO TIEMPO";
ColsList.Add(Record_Col(Rec));
Rec.Valor = "03";
Rec.Descripcion = "OCASIONAL";
ColsList.Add(Record_Col(Rec));
Rec.Valor = "04";
Rec.Descripcion = "POR JORNALES";
ColsList.Add(Record_Col(Rec));


        }

        /// <summary>
        /// Matching is exact string equality, so "01" finds TIEMPO COMPLETO, but "1" finds nothing
        /// and leaves Cols null while ListKey still returns true. On a match Cols is the list entry
        /// itself rather than a copy.
        /// </summary>
        private void Record_Load(string pValor)
        {
            Record_Load_List();
            Cols = new TRegTipoJornadaConst();
            Cols = ColsList.Where(a => a.Valor == pValor).FirstOrDefault();
        }

        /// <summary>
        /// Also assigns Cols each time, so during a list build Cols ends as the last entry created,
        /// POR JORNALES.
        /// </summary>
        private TRegTipoJornadaConst Record_Col(TRegTipoJornadaConst pItem)
        {
            Cols = new TRegTipoJornadaConst();
            Cols.Valor = pItem.Valor;
            Cols.Descripcion = pItem.Descripcion;
            return Cols;
        }
    }
}
