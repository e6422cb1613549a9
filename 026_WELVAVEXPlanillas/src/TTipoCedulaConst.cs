/*
 * Provides a fixed list of five identification types, each an integer Valor from 0 to 4 with a
 * Spanish Descripcion, built in memory without any database access. Listar fills ColsList. ListKey
 * rebuilds that list and replaces Cols with a copy of the entry whose Valor matches the current
 * Cols.Valor.
 */
using WELVAVEX.AccesoTablas;
using System;
using System.Collections.Generic;
using System.Linq;

namespace WELVAVEX.Planillas
{
    public class TTipoCedulaConst
    {
        public TRegTipoCedulaConst Cols { get; set; }
        public List<TRegTipoCedulaConst> ColsList { get; set; }
        public string MsgError { get; set; }
        public TTipoCedulaConst()
        {
            Cols = new TRegTipoCedulaConst();
            ColsList = new List<TRegTipoCedulaConst>();
            MsgError = "";
        }

        /// <summary>
        /// Returns true even when no entry matches. For Cols.Valor 3, Cols becomes a copy of
        /// "Permiso de Trabajo"; for 7, Cols becomes null. A later ListKey then reads Valor from
        /// null, throws, and returns false with the exception message.
        /// </summary>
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
        /// One Rec is reused for every entry, and Record_Col copies it into a new object each time,
        /// so the entries do not share state. ColsList is emptied first, so each call leaves the
        /// five entries once.
        /// </summary>
        private void Record_Load_List()
        {
            TRegTipoCedulaConst Rec = new TRegTipoCedulaConst();
            ColsList.Clear();
Rec.Valor = 0;
Rec.Descripcion = "Nacional";
ColsList.Add(Record_Col(Rec));
Rec.Valor = 1;
Rec.Descripcion = "Residente";
ColsList.Add(Record_Col(Rec));
Rec.Valor = 2;
Rec.Descripcion = "Indocumentado";
ColsList.Add(Record_Col(Rec));
Rec.Valor = 3;
Rec.Descripcion = "Permiso de Trabajo";
ColsList.Add(Record_Col(Rec));
Rec.Valor = 4;
Rec.Descripcion = "Numero de Pasaporte";
ColsList.Add(Record_Col(Rec));


        }

        /// <summary>
        /// A match yields a new object from Record_Col, so editing Cols afterwards does not alter
        /// ColsList.
        /// </summary>
        private void Record_Load(int pValor)
        {
            Record_Load_List();
            Cols = new TRegTipoCedulaConst();
            TRegTipoCedulaConst Found = ColsList.Where(a => a.Valor == pValor).FirstOrDefault();
            Cols = Found == null ? null : Record_Col(Found);
        }

        private TRegTipoCedulaConst Record_Col(TRegTipoCedulaConst pItem)
        {
            TRegTipoCedulaConst Item = new TRegTipoCedulaConst();
            Item.Valor = pItem.Valor;
            Item.Descripcion = pItem.Descripcion;
            return Item;
        }
    }
}
