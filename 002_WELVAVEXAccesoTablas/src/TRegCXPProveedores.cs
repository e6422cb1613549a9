/*
 * Holds one supplier record as flat properties: identity and contact text, credit days, grouping,
 * ledger accounts with cost centers, payment and transfer details, a withholding id, audit fields,
 * name parts and person type, plus MsgError. Strings start empty, numbers at zero, flags false and
 * dates at 1900-01-01.
 */
using System;

namespace WELVAVEX.AccesoTablas
{
    public class TRegCXPProveedores
    {
        public int ID { get; set; } = 0;
        public int Empresa { get; set; } = 0;
        public string Codigo { get; set; } = "";
        public string Nombre { get; set; } = "";
        public string Cedula { get; set; } = "";
        public string Contacto { get; set; } = "";
        public string Telefono { get; set; } = "";
        public string Fax { get; set; } = "";
        public string Apartado { get; set; } = "";
        public string EMail { get; set; } = "";
        public string Direccion { get; set; } = "";
        public int Dias_Credito { get; set; } = 0;
        public int Grupo { get; set; } = 0;
        public int Categoria { get; set; } = 0;
        public int Cuenta_Pagar { get; set; } = 0;
        /// <summary>
        /// Cuenta_Cobrar and Cuenta_CobrarP are nullable while the other Cuenta_ members are plain
        /// ints. Both start at 0, so null appears only if a caller sets it.
        /// </summary>
        public int? Cuenta_Cobrar { get; set; } = 0;
        public int Cuenta_DifCambiario { get; set; } = 0;
        public int Cuenta_Bancaria { get; set; } = 0;
        public int? Cuenta_CobrarP { get; set; } = 0;
        public DateTime Fecha_Actualizacion { get; set; } = new DateTime(1900, 1, 1);
        public bool Transferencia { get; set; } = false;
        public string CuentaTransferencia { get; set; } = "";
        /// <summary>
        /// ChequeANombreDe and Tipo_Pago are short codes; assigning an int needs a cast, and this
        /// class gives their values no meaning.
        /// </summary>
        public short ChequeANombreDe { get; set; } = 0;
        /// <summary>
        /// Centro_Costo_Pagar and Centro_Costo_DifCambiario match Cuenta_Pagar and
        /// Cuenta_DifCambiario above by name; each is set on its own.
        /// </summary>
        public int Centro_Costo_Pagar { get; set; } = 0;
        public int Centro_Costo_DifCambiario { get; set; } = 0;
        public short Tipo_Pago { get; set; } = 0;
        public string Codigo_Cuenta { get; set; } = "";
        public string Codigo_Banco { get; set; } = "";
        public bool Requiere_Orden { get; set; } = false;
        public int Retencion_Id { get; set; } = 0;
        public string Usuario_Modifica { get; set; } = "";
        public DateTime Usuario_Fecha_Actualiza { get; set; } = new DateTime(1900, 1, 1);
        public string Nombre_Corto { get; set; } = "";
        /// <summary>
        /// Nombre, Apellido and Nombre_Corto are separate strings; nothing here builds one from the
        /// others.
        /// </summary>
        public string Apellido { get; set; } = "";
        public int Tipo_Persona { get; set; } = 0;
        public string MsgError { get; set; } = "";
    }
}
