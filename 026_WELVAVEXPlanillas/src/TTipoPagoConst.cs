/*
 * Supplies a fixed, in-memory catalogue of three payment types (0 cheque, 1 cash, 2 bank account),
 * letting a caller fill the whole list or look one entry up by its Valor. Both public calls build
 * the list through Record_Load_List, and Record_Col copies each entry while also leaving Cols
 * pointing at the newest copy. An exception is caught, its message is kept in MsgError, and the
 * call returns false.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using WELVAVEX.AccesoDatos;
using WELVAVEX.AccesoTablas;

using WELVAVEX.Comunicaciones;

namespace WELVAVEX.Planillas
{
    internal class TTipoPagoConst
    {

        #region PROPIEDAD - Col

        /// <summary>
        /// Serves as both lookup key and result: set Valor before calling ListKey, then read the
        /// matched entry here afterwards.
        /// </summary>
        public TRegTipoPagoConst Cols { get; set; }

        /// <summary>
        /// Lista Colecciones
        /// </summary>
        public List<TRegTipoPagoConst> ColsList { get; set; }

        public string MsgError { get; set; }

        #endregion


        #region CONSTRUCTOR

        /// <summary>
        /// Constructor clase
        /// </summary>
        public TTipoPagoConst()
        {
            Cols = new TRegTipoPagoConst();
            ColsList = new List<TRegTipoPagoConst>();


            this.MsgError = "";
        }

        #endregion

        /// <summary>
        /// Solicita registro 
        /// </summary>
        public bool ListKey()
        {

            try
            {
                // The key is read here, before the list rebuild overwrites Cols; for example,
                // Valor 1 yields the "Pago en Efectivo" entry.
                this.Record_Load(this.Cols.Valor);

            }
            catch (Exception Ex)
            {
                MsgError = Ex.Message;
                return false;
            }

            return true;
        }


        public bool Listar()
        {

            try
            {
                this.Record_Load_List();
            }
            catch (Exception Ex)
            {
                MsgError = Ex.Message;
                return false;
            }

            return true;
        }

        /// <summary>
        /// Array para LFormas de Pago
        /// </summary>
        private void Record_Load_List()
        {
            TRegTipoPagoConst TRegTipoPagoConst = new TRegTipoPagoConst();

            TRegTipoPagoConst.Valor = 0;
            TRegTipoPagoConst.Descripcion = "Pago en Cheque";
            // Record_Col copies the values into a new record, so reusing one temporary record for
            // all three entries keeps them distinct.
            this.ColsList.Add(this.Record_Col(TRegTipoPagoConst));

            TRegTipoPagoConst.Valor = 1;
            TRegTipoPagoConst.Descripcion = "Pago en Efectivo";
            this.ColsList.Add(this.Record_Col(TRegTipoPagoConst));

            TRegTipoPagoConst.Valor = 2;
            TRegTipoPagoConst.Descripcion = "Cuenta Bancaria";
            this.ColsList.Add(this.Record_Col(TRegTipoPagoConst));

        }

        #region DEFINICIONES


        /// <summary>
        /// Datos Col
        /// </summary>
        private void Record_Load(int pValor)
        {
            // Each call appends three more entries to ColsList; FirstOrDefault takes the first
            // match, so repeated entries do not change the lookup result.
            this.Record_Load_List();

            this.Cols = new TRegTipoPagoConst();
            this.Cols = this.ColsList.Where(a => (a.Valor == pValor)).FirstOrDefault();
        }


        /// <summary>
        /// Asigna valores a col
        /// </summary>
        private TRegTipoPagoConst Record_Col(TRegTipoPagoConst pItem)
        {
            // Side effect: Cols ends up as the last record copied, which Record_Load then replaces
            // with the matched entry.
            this.Cols = new TRegTipoPagoConst();
            this.Cols.Valor = pItem.Valor;
            this.Cols.Descripcion = pItem.Descripcion;
            return this.Cols;
        }



        #endregion

    }
}
