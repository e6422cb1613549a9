/*
 * Holds one customer record as a flat set of properties with no behaviour of its own. Every string
 * starts empty, every number at zero, every flag false and every date at 1900-01-01, so a fresh
 * instance holds no null until a caller assigns one. The three int? members also start at zero,
 * not null. MsgError carries an error text alongside the data.
 */
using System;

namespace WELVAVEX.AccesoTablas
{
    public class TRegCXCClientes
    {
        public int ID { get; set; } = 0;
        public int Empresa { get; set; } = 0;
        public string Numero { get; set; } = "";
        public string Nombre { get; set; } = "";
        public string Cedula { get; set; } = "";
        public DateTime Fecha_Ingreso { get; set; } = new DateTime(1900, 1, 1);
        public string Contacto { get; set; } = "";
        public bool Juridico { get; set; } = false;
        /// <summary>
        /// Juridico and Nacional are independent flags; setting one does not affect the other.
        /// </summary>
        public bool Nacional { get; set; } = false;
        public string Telefono1 { get; set; } = "";
        public string Fax { get; set; } = "";
        public string Direccion { get; set; } = "";
        public string Pais { get; set; } = "";
        public string DirEstado { get; set; } = "";
        public string Ciudad { get; set; } = "";
        public string Apartado { get; set; } = "";
        public int Zona { get; set; } = 0;
        public int Categoria { get; set; } = 0;
        public int Vendedor { get; set; } = 0;
        public int Cobrador { get; set; } = 0;
        public bool SoloEfectivo { get; set; } = false;
        /// <summary>
        /// Nullable, unlike Dia_Cobro below. It starts at 0, so null appears only if a caller sets
        /// it, and reading it as a plain int needs a null check or GetValueOrDefault.
        /// </summary>
        public int? Dia_Tramite { get; set; } = 0;
        public int Dia_Cobro { get; set; } = 0;
        /// <summary>
        /// A short, not an int; assigning an int value to it needs an explicit cast.
        /// </summary>
        public short TipoPlazo { get; set; } = 0;
        public int Plazo { get; set; } = 0;
        public decimal Interes_Mora { get; set; } = 0m;
        public int Dias_Gracia { get; set; } = 0;
        public decimal Limite_Credito { get; set; } = 0m;
        public DateTime Fecha_UltMovi { get; set; } = new DateTime(1900, 1, 1);
        public DateTime Fecha_UltPago { get; set; } = new DateTime(1900, 1, 1);
        /// <summary>
        /// Saldo_Acreedor, Porc_capital and Porc_Dsc are double while the other amounts here are
        /// decimal. Mixing them in arithmetic needs an explicit cast, and double cannot hold every
        /// decimal fraction exactly, so 0.1 stored here is not exactly 0.1.
        /// </summary>
        public double Saldo_Acreedor { get; set; } = 0;
        public double Porc_capital { get; set; } = 0;
        public int Cuenta_Capital { get; set; } = 0;
        public int Cuenta_Credito { get; set; } = 0;
        public int Cuenta_Dsc { get; set; } = 0;
        public double Porc_Dsc { get; set; } = 0;
        public int Cadena { get; set; } = 0;
        public int Tipo_Precio { get; set; } = 0;
        public decimal Descuento_Ventas { get; set; } = 0m;
        public bool Exento { get; set; } = false;
        public int Moneda { get; set; } = 0;
        public string Telefono2 { get; set; } = "";
        public string TelCelular { get; set; } = "";
        public string Beeper { get; set; } = "";
        public string Email { get; set; } = "";
        public string Rep_Legal { get; set; } = "";
        /// <summary>
        /// The Letra_ members group a date, due date, amount, note and tomo/folio/asiento text. The
        /// dates default to 1900-01-01 like the rest, so an unset letra cannot be told by its dates
        /// alone from one dated that day.
        /// </summary>
        public DateTime Letra_Fecha { get; set; } = new DateTime(1900, 1, 1);
        public DateTime Letra_Fecha_Venc { get; set; } = new DateTime(1900, 1, 1);
        public decimal Letra_Monto { get; set; } = 0m;
        public string Letra_Observacion { get; set; } = "";
        public string TelResidencia { get; set; } = "";
        public string Letra_Tomo { get; set; } = "";
        public string Letra_Folio { get; set; } = "";
        public string Letra_Asiento { get; set; } = "";
        public int Estado_Civil { get; set; } = 0;
        public string Profesion { get; set; } = "";
        public string Nombre_Comercial { get; set; } = "";
        public string Cedula_RepLegal { get; set; } = "";
        public int Tipo_Cobro { get; set; } = 0;
        public int Estado { get; set; } = 0;
        public bool AplicaDiaPrimero { get; set; } = false;
        public int Proveedor { get; set; } = 0;
        public string Telefono { get; set; } = "";
        /// <summary>
        /// Nullable like Dia_Tramite and Cancela_EnOficinas, and likewise starting at 0.
        /// </summary>
        public int? Cuenta_Contado { get; set; } = 0;
        public bool empleado { get; set; } = false;
        public string Nombre_Corto { get; set; } = "";
        /// <summary>
        /// solo_contado is an int while SoloEfectivo above is a bool; they are separate members
        /// with no link in this class.
        /// </summary>
        public int solo_contado { get; set; } = 0;
        public string Provincia { get; set; } = "";
        public string Canton { get; set; } = "";
        public string Distrito { get; set; } = "";
        public int Dias_registro { get; set; } = 0;
        public bool Cliente_registro { get; set; } = false;
        public string Tipo_Cliente { get; set; } = "";
        /// <summary>
        /// InicioDiaPrimero is an int kept apart from the AplicaDiaPrimero flag; nothing here sets
        /// one from the other.
        /// </summary>
        public int InicioDiaPrimero { get; set; } = 0;
        public bool Vencidas { get; set; } = false;
        public int SubCliente { get; set; } = 0;
        public string Suplencia_Univa { get; set; } = "";
        public string Suplencia_Unica { get; set; } = "";
        /// <summary>
        /// Fecha_Actualizacion and Usuario_Fecha_Actualiza are two independent dates; setting one
        /// leaves the other unchanged.
        /// </summary>
        public DateTime Fecha_Actualizacion { get; set; } = new DateTime(1900, 1, 1);
        public int? Cancela_EnOficinas { get; set; } = 0;
        public short Dias_ProntoPago { get; set; } = 0;
        public int NumEmpleado { get; set; } = 0;
        /// <summary>
        /// Each RebajoPlanilla pair holds a short type and a decimal amount, with a second pair for
        /// the ND variant; nothing here ties a type to its amount.
        /// </summary>
        public short TipoRebajoPlanilla { get; set; } = 0;
        public decimal MontoRebajoPlanilla { get; set; } = 0m;
        public short TipoRebajoPlanillaND { get; set; } = 0;
        public decimal MontoRebajoPlanillaND { get; set; } = 0m;
        public int DiasGraciaMora { get; set; } = 0;
        /// <summary>
        /// Cuenta_Credito, Cuenta_Dsc and Cuenta_Mora each have a Centro_Costo_ member with the
        /// matching suffix; each is set on its own, so changing an account does not update its cost
        /// center.
        /// </summary>
        public int Cuenta_Mora { get; set; } = 0;
        public int Centro_Costo_Credito { get; set; } = 0;
        public int Centro_Costo_Dsc { get; set; } = 0;
        public int Centro_Costo_Mora { get; set; } = 0;
        public int Tipo_Precio_Credito { get; set; } = 0;
        public string Codigo_Interfaz { get; set; } = "";
        public bool espera_pago { get; set; } = false;
        public bool CobroEmpleado_XPlanilla { get; set; } = false;
        public string Tipo_Pago { get; set; } = "";
        public string Usuario_Modifica { get; set; } = "";
        public DateTime Usuario_Fecha_Actualiza { get; set; } = new DateTime(1900, 1, 1);
        public string Tipo_Identificacion { get; set; } = "";
        public string Email_Tributacion { get; set; } = "";
        /// <summary>
        /// The gravado and exento discount accounts each pair with their own Centro_ value, again
        /// set independently.
        /// </summary>
        public int Cuenta_Dsc_Ventas_Gravado { get; set; } = 0;
        public int Centro_Dsc_Ventas_Gravado { get; set; } = 0;
        public int Cuenta_Dsc_Ventas_Exento { get; set; } = 0;
        public int Centro_Dsc_Ventas_Exento { get; set; } = 0;
        public DateTime Fecha_Nacimiento { get; set; } = new DateTime(1900, 1, 1);
        public string MsgError { get; set; } = "";
    }
}
