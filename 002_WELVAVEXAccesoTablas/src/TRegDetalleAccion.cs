/*
 * Holds one detail line of an employee action, keyed by company, employee and Numero. It carries
 * text dates, day counts (total, to apply, applied), motive, status, type and description, payroll
 * and pending counts, a value, and before/after pairs for category, balance and position with a
 * variation. The constructor fills most fields, but Desde, Detalle1 and Detalle2 are not assigned
 * and stay null on a new record.
 */
using System;

namespace WELVAVEX.AccesoTablas
{
    public class TRegDetalleAccion
    {
        // Campos Llave
        public int Empresa { get; set; }                    // Empresa (Int32)                 
        public int Empleado { get; set; }                   // Empleado (Int32)                
        public int Numero { get; set; }                     // Numero (Int32)                  

        // Campos
        public string Fecha { get; set; }                   // Fecha (String)                
        public string Desde { get; set; }                   // Desde (String)                
        public string Hasta { get; set; }                   // Hasta (String)                
        /// <summary>
        /// Dias, DiasAplicar and DiasAplicados are decimal, so fractional days such as 0.5 are kept
        /// exactly rather than rounded.
        /// </summary>
        public decimal Dias { get; set; }                   // Dias (Decimal)                  
        public decimal DiasAplicar { get; set; }            // DiasAplicar (Decimal)           
        public decimal DiasAplicados { get; set; }          // DiasAplicados (Decimal)         
        public string Motivo { get; set; }                  // Motivo (String)                 
        public string Estado { get; set; }                  // Estado (String)                 
        public string Tipo { get; set; }                    // Tipo (String)                   
        public int TipoAccionInformativa { get; set; }      // Tipo de Accion Informativa que requiere la accion
        public string Descripcion { get; set; }             // Descripcion (String)            
        public string Comentario { get; set; }              // Comentario (String)             
        public int Planillas { get; set; }                  // Planillas (Int32)               
        public decimal Valor { get; set; }                  // Valor (Decimal)                 
        public int Pendientes { get; set; }                 // Pendientes (Int32)              
        /// <summary>
        /// The Anterior/Nuevo pairs for category, balance and position are independent properties.
        /// Nothing here derives Variacion from Saldo_Anterior and Saldo_Nuevo, so callers set it
        /// themselves.
        /// </summary>
        public string Categoria_Anterior { get; set; }      // Categoria_Anterior (String)     
        public string Categoria_Nueva { get; set; }         // Categoria_Nueva (String)        
        public decimal Saldo_Anterior { get; set; }         // Saldo_Anterior (Decimal)        
        public decimal Saldo_Nuevo { get; set; }            // Saldo_Nuevo (Decimal)           
        public string Puesto_Anterior { get; set; }         // Puesto_Anterior (String)        
        public string Puesto_Nuevo { get; set; }            // Puesto_Nuevo (String)           
        public decimal Variacion { get; set; }              // Variacion (Decimal)             
        /// <summary>
        /// Detalle1 and Detalle2 are null until assigned, so calling string methods on them before
        /// then throws NullReferenceException.
        /// </summary>
        public string Detalle1 { get; set; }                // Detalle1 (String)               
        public string Detalle2 { get; set; }                // Detalle2 (String)               
        public string UsuarioModifica { get; set; }         // UsuarioModifica
        public string MsgError { get; set; }                // Mensaje de error                

        public TRegDetalleAccion()
        {
            Empresa = 0;
            Empleado = 0;
            Numero = 0;
            Fecha = "";
            Hasta = "";
            Dias = 0.0M;
            Tipo = "";
            Descripcion = "";
            Comentario = "";
            Planillas = 0;
            Valor = 0.0M;
            Pendientes = 0;
            Categoria_Anterior = "";
            Categoria_Nueva = "";
            Saldo_Anterior = 0.0M;
            Saldo_Nuevo = 0.0M;
            Variacion = 0.0M;
            Puesto_Anterior = "";
            Puesto_Nuevo = "";
            DiasAplicar = 0M;
            DiasAplicados = 0M;
            Motivo = "";
            Estado = "";
            MsgError = "";
            UsuarioModifica = "";
            TipoAccionInformativa = 0;
        }
    }
}
