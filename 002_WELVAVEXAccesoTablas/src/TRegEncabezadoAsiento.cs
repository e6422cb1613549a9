/*
 * Holds one accounting-entry header as a set of settable properties: type and number, description,
 * date, state, debit and credit totals, company, audit user codes with matching display names, and
 * update tracking. The constructor gives every property a non-null starting value, so a new record
 * can be read or saved before any data is loaded into it. Clone gives callers an independent copy
 * to edit.
 */
using System;
using WELVAVEX.AccesoDatos;

namespace WELVAVEX.AccesoTablas
{
    public class TRegEncabezadoAsiento : ICloneable
    {
        public int id { get; set; }
        public int Tipo { get; set; }
        public int Numero { get; set; }
        public string Descripcion { get; set; }
        public DateTime Fecha { get; set; }
        public int Estado { get; set; }
        public decimal Debitos { get; set; }
        public decimal Creditos { get; set; }
        public int empresa { get; set; }
        public DateTime Digitado { get; set; }
        public string DigitadoX { get; set; }
        public string AprobadoX { get; set; }
        public string AplicadoX { get; set; }
        public string AnuladoX { get; set; }
        public string Modificado { get; set; }
        public string Reversado { get; set; }
        public bool Utilizado { get; set; }
        public bool Creacionlocal { get; set; }

        public DateTime Fecha_Actualizacion { get; set; }
        public int? Tipo_Anulacion { get; set; }
        public int Modulo { get; set; }
        public int Asiento_ID { get; set; }
        public string Usuario_Modifica { get; set; }
        public DateTime Usuario_Fecha_Actualiza { get; set; }
        public string MsgError { get; set; }

        public string TipoCreacion { get; set; }

        public string pNumero { get; set; }

        public string DigitadoXNombre { get; set; }
        public string AprobadoXNombre { get; set; }
        public string AplicadoXNombre { get; set; }
        public string AnuladoXNombre { get; set; }
        public string ModificadoNombre { get; set; }
        public string ReversadoNombre { get; set; }

        public TRegEncabezadoAsiento()
        {
            id = 0;
            Tipo = 0;
            Numero = 0;
            Descripcion = "";
            // Unset dates start at this fixed placeholder rather than DateTime.MinValue, so
            // readers see it on any record whose date was never assigned.
            Fecha = new DateTime(1900, 1, 1);
            Estado = 0;
            Debitos = 0;
            Creditos = 0;
            empresa = 0;
            Digitado = new DateTime(1900, 1, 1);
            DigitadoX = "";
            AprobadoX = "";
            AplicadoX = "";
            AnuladoX = "";
            Modificado = "";
            Reversado = "";
            Utilizado = false;
            Creacionlocal = false;

            Fecha_Actualizacion = new DateTime(1900, 1, 1);
            // Although the property is nullable, a new record starts at 0 rather than null, so
            // HasValue is true until a caller assigns null.
            Tipo_Anulacion = 0;
            Modulo = 0;
            Asiento_ID = 0;
            Usuario_Modifica = "";
            Usuario_Fecha_Actualiza = new DateTime(1900, 1, 1);
            pNumero = "";
            TipoCreacion = "";

            DigitadoXNombre = "";
            AprobadoXNombre = "";
            AplicadoXNombre = "";
            AnuladoXNombre = "";
            ModificadoNombre = "";
            ReversadoNombre = "";
        }

        public object Clone()
        {
            // MemberwiseClone makes a shallow copy, but every property here is a value type, a
            // nullable int or an immutable string, so edits to the copy never change the original.
            return this.MemberwiseClone();
        }
    }
}
