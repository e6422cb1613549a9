/*
 * Serves a fixed, in-memory list of payroll bank codes, each with a description and the country
 * CR, without touching any database. Listar fills ColsList with the eight entries. ListKey looks
 * one entry up by the code already placed in Cols.Valor and replaces Cols with the match. Both
 * methods report failure by returning false and putting the exception text in MsgError.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using WELVAVEX.AccesoTablas;

namespace WELVAVEX.Planillas
{
    public class TBancosPlanillaConst
    {

        /// <summary>
        /// Holds the lookup key before ListKey runs and the found entry, or null, after it; the
        /// private loaders also overwrite it while they build the list.
        /// </summary>
        public TRegBancosPlanillaConst Cols { get; set; }
        public List<TRegBancosPlanillaConst> ColsList { get; set; }
        public string MsgError { get; set; }

        //Constructor 

        public TBancosPlanillaConst()
        {
            this.Cols = new TRegBancosPlanillaConst();
            this.ColsList = new List<TRegBancosPlanillaConst>();
            this.MsgError = "";
        }


        //Metodos
        public bool ListKey()
        {
            try
            {
                // Cols.Valor is read here, before Record_Load_List overwrites Cols, so the key
                // survives the reload. For example, Cols.Valor "POP" leaves Cols as the entry
                // described "POP - Banco Popular"; an unknown code leaves Cols null and still
                // returns true.
                this.Record_Load(this.Cols.Valor);
                return true;
            }
            catch (Exception er)
            {
                this.MsgError = er.Message;
                return false;
            }
        }


        public bool Listar()
        {
            try
            {
                this.Record_Load_List();
                return true;
            }
            catch (Exception er)
            {
                this.MsgError = er.Message;
                return false;
            }
        }




        //Funciones y Procedimientos Privados

        private void Record_Load_List()
        {
            // One Linea object is reused for every entry; this works only because Record_Col
            // copies its three values into a new object before that object is added.
            TRegBancosPlanillaConst Linea = new TRegBancosPlanillaConst();

            Linea.Valor = "BCR"; Linea.Descripcion = "BCR - Banco de CR"; Linea.pais = "CR";
            this.ColsList.Add(this.Record_Col(Linea));
            //-----------------------------------------------
            Linea.Valor = "BNCRE"; Linea.Descripcion = "BNCRE - Banco Nacional de CR Electrónica"; Linea.pais = "CR";
            this.ColsList.Add(this.Record_Col(Linea));
            //-----------------------------------------------
            Linea.Valor = "BNCR"; Linea.Descripcion = "BNCR - Banco Nacional de CR"; Linea.pais = "CR";
            this.ColsList.Add(this.Record_Col(Linea));
            //-----------------------------------------------
            Linea.Valor = "BNCRPA"; Linea.Descripcion = "BNCRPA - Banco Nacional de CR PAS"; Linea.pais = "CR";
            this.ColsList.Add(this.Record_Col(Linea));
            //-----------------------------------------------
            Linea.Valor = "BSJ"; Linea.Descripcion = "BSJ - Banco de San José"; Linea.pais = "CR";
            this.ColsList.Add(this.Record_Col(Linea));
            //-----------------------------------------------
            Linea.Valor = "POP"; Linea.Descripcion = "POP - Banco Popular"; Linea.pais = "CR";
            this.ColsList.Add(this.Record_Col(Linea));
            //-----------------------------------------------
            Linea.Valor = "HSBC"; Linea.Descripcion = "HSBC - Banco HSBC"; Linea.pais = "CR";
            this.ColsList.Add(this.Record_Col(Linea));
            //-----------------------------------------------
            Linea.Valor = "SCOTIA"; Linea.Descripcion = "SCOTIA - Banco Scotiabank"; Linea.pais = "CR";
            this.ColsList.Add(this.Record_Col(Linea));
        }

        private void Record_Load(string pValor)
        {
            // The list is rebuilt and appended to ColsList on each lookup; FirstOrDefault returns
            // the earliest match, so entries left from earlier calls give the same result.
            Record_Load_List();
            this.Cols = new TRegBancosPlanillaConst();
            this.Cols = this.ColsList.Where(a => a.Valor == pValor).FirstOrDefault();
        }

        /// <summary>
        /// Returns a fresh copy of pItem and also leaves it in Cols, so after Listar, Cols holds
        /// the last entry added.
        /// </summary>
        private TRegBancosPlanillaConst Record_Col(TRegBancosPlanillaConst pItem)
        {
            this.Cols = new TRegBancosPlanillaConst();

            this.Cols.Valor = pItem.Valor;
            this.Cols.Descripcion = pItem.Descripcion;
            this.Cols.pais = pItem.pais;

            return this.Cols;
        }

        //Fin funciones y procedimientos privados
    }
}
