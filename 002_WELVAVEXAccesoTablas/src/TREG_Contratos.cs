/*
 * Carries a contract header (TREG_Contratos) and the asset rows under it (TREG_Contratos_Detalle).
 * The header owns a list of detail rows that starts empty. Neither class has logic beyond its
 * constructor, which fills every member with a neutral value. Some dates default to the current
 * time and others to 1900-01-01, so a caller must check which convention a field uses before
 * treating it as unset.
 */
namespace WELVAVEX.AccesoTablas
{
    using System;
    using System.Collections.Generic;
    using System.Data.SqlClient;
    using WELVAVEX.AccesoDatos;
    
    /// <summary>
    /// Contract header; the owning code reads Detalle for its asset rows and MsgError for any error
    /// text it stores.
    /// </summary>
    public class TREG_Contratos
    {
        /// <summary>
        /// Company key; together with Contrato_id it matches the Contrato_id carried by each detail
        /// row.
        /// </summary>
        public int Empresa { get; set; }
        public int Contrato_id { get; set; }
        public string Numero_Contrato { get; set; }
        public string Tipo { get; set; }
        public string Estado_Contrato { get; set; }
        public DateTime Fecha_contrato { get; set; }
        public DateTime Fecha_vencimiento { get; set; }
        /// <summary>
        /// Contract amounts are decimal, while the detail rows hold their money values as double,
        /// so moving values between them needs a conversion.
        /// </summary>
        public decimal Monto_Contrato { get; set; }
        public decimal Valor_residual { get; set; }
        public string Observacion { get; set; }
        public string Descripcion { get; set; }
        public string Ubicacion { get; set; }
        public string Usuario_crea { get; set; }
        public string Usuario_modifica { get; set; }
        public int Responsable_empleado { get; set; }
        public string Responsable_Nombre { get; set; }
        public string Arrendante_Nombre { get; set; }
        public int Arrendante_ID { get; set; }
        public int Moneda { get; set; }
        public string MonedaSimbolo { get; set; }
        /// <summary>
        /// Starts as an empty list, so rows can be added without a null check; it is not filled
        /// from anywhere in this class.
        /// </summary>
        public List<TREG_Contratos_Detalle> Detalle { get; set; }
        public string MsgError { get; set; }

        public TREG_Contratos()
        {
            Empresa = 0;
            Contrato_id = 0;
            Numero_Contrato = "";
            Tipo = "";
            // A new contract starts with state "A" rather than an empty string.
            Estado_Contrato = "A";
            // Both contract dates start at the local time of construction, so an unfilled record
            // shows today and not a sentinel date.
            Fecha_contrato = DateTime.Now;
            Fecha_vencimiento = DateTime.Now;
            Monto_Contrato = 0;
            Valor_residual = 0;
            Observacion = "";
            Descripcion = "";
            Ubicacion = "";
            Usuario_crea = "";
            Usuario_modifica = "";
            Responsable_empleado = 0;
            Responsable_Nombre = "";
            Arrendante_ID = 0;
            Arrendante_Nombre = "";
            Moneda = 0;
            MsgError = "";
            MonedaSimbolo = "";
            Detalle = new List<TREG_Contratos_Detalle>();
        }
    }

    /// <summary>
    /// One asset row of a contract; it pairs each id (class, type, subtype, department, area,
    /// supplier, responsible) with a description string next to it.
    /// </summary>
    public class TREG_Contratos_Detalle
    {
        public int Num_Activo { get; set; }
        public string Num_Anterior { get; set; }
        public int id_empresa { get; set; }
        public int id_clase { get; set; }
        public string Descripcion_clase { get; set; }
        public int id_tipo { get; set; }
        public string Descripcion_tipo { get; set; }
        public int id_sub_tipo { get; set; }
        public string Descripcion_subtipo { get; set; }
        public string Descripcion { get; set; }
        public int id_departamento { get; set; }
        public string Descripcion_departamento { get; set; }
        public bool Deprecia { get; set; }
        public int Tipo_Deprecia { get; set; }
        public int Tiempo_Deprecia { get; set; }
        public int Tiempo_Restante { get; set; }
        public double Valor_Rescate { get; set; }
        public string Marca { get; set; }
        public string Modelo { get; set; }
        public string Serie { get; set; }
        public int icono { get; set; }
        public string Num_Factura { get; set; }
        public int tipo_pago { get; set; }
        /// <summary>
        /// fecha_compra is not set in the constructor, so it starts at DateTime.MinValue, unlike
        /// the other purchase and depreciation dates, which start at 1900-01-01.
        /// </summary>
        public DateTime fecha_compra { get; set; }
        public DateTime Fecha_Venc_Pago { get; set; }
        public DateTime fecha_ini_dep { get; set; }
        public DateTime fecha_ult_dep { get; set; }
        public DateTime fecha_ult_reva { get; set; }
        public DateTime Fecha_Vent_Liq { get; set; }
        public int moneda { get; set; }
        public double val_compra_moneda { get; set; }
        public double valor_compra { get; set; }
        public double valor_actual { get; set; }
        public double Valor_Vent_Liq { get; set; }
        public double Dep_Acumulada { get; set; }
        public double Dep_Mensual { get; set; }
        public string estado { get; set; }
        public string observacion { get; set; }
        public int Id_prov_ctaBanc { get; set; }
        public int id_proveedor { get; set; }
        public string proveedor { get; set; }
        public int id_responsable { get; set; }
        public string responsable { get; set; }
        public string Responsable_ant { get; set; }
        /// <summary>
        /// Starts false in the constructor.
        /// </summary>
        public bool Enviado_Interfaz { get; set; }
        public string Quien_Creo { get; set; }
        public DateTime Fecha_Creo { get; set; }
        public string Quien_Modifico { get; set; }
        public DateTime Fecha_Modifico { get; set; }
        public DateTime FechaCierre { get; set; }
        public int AsientoConta { get; set; }
        public string Usuario_Modifica { get; set; }
        public DateTime Usuario_Fecha_Actualiza { get; set; }
        public int Orden_id { get; set; }
        /// <summary>
        /// Starts at 0 and is not copied from an owning TREG_Contratos, so code adding a row to
        /// Detalle must set it itself.
        /// </summary>
        public int Contrato_id { get; set; }
        public string Contrato_tipo { get; set; }
        public int id_area { get; set; }
        public string Descripcion_area { get; set; }
        public int Detalle_id { get; set; }
        public string MsgError { get; set; }

        /// <summary>
        /// Every member except fecha_compra and FechaCierre gets an explicit start value; those two
        /// keep DateTime.MinValue.
        /// </summary>
        public TREG_Contratos_Detalle()
        {
            Num_Activo = 0; Num_Anterior = "";
            id_empresa = 0;
            id_clase = 0;
            id_tipo = 0;
            id_sub_tipo = 0;
            Descripcion = "";
            id_departamento = 0;
            Deprecia = false;
            Tipo_Deprecia = 0; Tiempo_Deprecia = 0; Tiempo_Restante = 0;
            Valor_Rescate = 0;
            Marca = "";
            Modelo = "";
            Serie = "";
            icono = 0;
            Num_Factura = "";
            tipo_pago = 0;
            // 1900-01-01 is the "no date" value for the payment and depreciation dates; code that
            // tests for an unset date here must compare against it, not DateTime.MinValue.
            Fecha_Venc_Pago = new DateTime(1900, 1, 1);
            fecha_ini_dep = new DateTime(1900, 1, 1); fecha_ult_dep = new DateTime(1900, 1, 1); fecha_ult_reva = new DateTime(1900, 1, 1); Fecha_Vent_Liq = new DateTime(1900, 1, 1);
            moneda = 0; val_compra_moneda = 0; valor_compra = 0; valor_actual = 0; Valor_Vent_Liq = 0; Dep_Acumulada = 0; Dep_Mensual = 0;
            estado = "";
            observacion = "";
            Id_prov_ctaBanc = 0;
            proveedor = "";
            responsable = "";
            Responsable_ant = "";
            Enviado_Interfaz = false;
            Quien_Creo = "";
            // Creation and modification times start at the local time of construction, so they
            // hold the moment the object was built until overwritten.
            Fecha_Creo = DateTime.Now;
            Quien_Modifico = "";
            Fecha_Modifico = DateTime.Now;
            AsientoConta = 0;
            Usuario_Modifica = "";
            // Unlike Fecha_Modifico, this update stamp starts at the 1900-01-01 sentinel.
            Usuario_Fecha_Actualiza = new DateTime(1900, 1, 1);
            Orden_id = 0;
            Contrato_id = 0;
            id_area = 0;
            // A new row starts with contract type "N", not an empty string.
            Contrato_tipo = "N";
            id_proveedor = 0; id_responsable = 0;
            Descripcion_clase = ""; Descripcion_subtipo = "";
            Descripcion_departamento = ""; Descripcion_tipo = "";
            Descripcion_area = "";
            Detalle_id = 0;
            MsgError = "";
        }
    }
}
