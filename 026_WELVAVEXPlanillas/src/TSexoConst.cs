using System;
using System.Collections.Generic;
using System.Linq;
using WELVAVEX.AccesoTablas;

namespace WELVAVEX.Planillas
{
    /// <summary>
    /// Fixed catalogue of sex codes held in memory, with no table behind it; "M" and "F" are the
    /// only values it knows.
    /// </summary>
    public class TSexoConst
    {
        public TRegSexoConst Cols { get; set; }
        public List<TRegSexoConst> ColsList { get; set; }

        public String MsgError { get; set; }

        public TSexoConst()
        {
            this.Cols = new TRegSexoConst();
            this.ColsList = new List<TRegSexoConst>();
            this.MsgError = "";
        }

        /// <summary>
        /// Looks up the code held in Cols.Valor. Cols is an empty record afterwards when the code is
        /// neither "M" nor "F", and the method still returns true.
        /// </summary>
        public Boolean ListKey()
        {
            try 
            {
                this.Record_Load(this.Cols.Valor);    
                return true;
            }
            catch (Exception Ex)
            {
                this.MsgError = Ex.Message;
                return false;
            }
        }

        public Boolean Listar()
        {
            try
            {
                this.Record_Load_List();               
                return true;
            }
            catch (Exception Ex)
            {
                this.MsgError = Ex.Message;
                return false;
            }
        }


        /// <summary>
        /// Record_Col builds a fresh object on every call, so the two list entries stay separate
        /// even though mItem is reused.
        /// </summary>
        private void Record_Load_List()
        {
            TRegSexoConst mItem = new TRegSexoConst();
            ColsList.Clear();
            
            mItem.Valor = "M";
            mItem.Descripcion = "Masculino";
            ColsList.Add(this.Record_Col(mItem));

            mItem.Valor = "F";
            mItem.Descripcion = "Femenino";
            ColsList.Add(this.Record_Col(mItem));
        }

        private void Record_Load(String pValor)
        {
            // The lookup runs against the list, so the list is filled first, and it is rebuilt on
            // each call.
            this.Record_Load_List();
            this.Cols = new TRegSexoConst();
            // FirstOrDefault gives null when nothing matches, so an empty record is kept instead.
            this.Cols = ColsList.Where(a => a.Valor == pValor).FirstOrDefault() ?? new TRegSexoConst();
        }

        /// <summary>
        /// Leaves Cols pointing at the copy it returns, so Cols always ends up as the last item
        /// added.
        /// </summary>
        private TRegSexoConst Record_Col(TRegSexoConst pItem)
        {
            this.Cols = new TRegSexoConst();

            this.Cols.Valor = pItem.Valor;
            this.Cols.Descripcion = pItem.Descripcion;

            return this.Cols;
        }


    }
}
