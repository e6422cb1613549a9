/*
 * Carries one company's configuration as a flat set of auto-properties: identity and contact data,
 * period dates, percentages, account numbers, document consecutives, footer and comment texts,
 * exchange rates and audit fields. No member validates or derives anything, so values are only
 * stored and read back. The parameterless constructor gives every member a defined starting value.
 * A new instance can therefore be filled field by field, and any field left alone keeps a known
 * default instead of null. Errors travel as text in MsgError rather than as exceptions thrown by
 * this type.
 */
using System;
using Microsoft.VisualBasic;
using WELVAVEX.AccesoDatos;
using WELVAVEX.AccesoTablas.Constantes;

namespace WELVAVEX.AccesoTablas
{
    public class TRegEmpresas
    {
        /// <summary>
        /// ID is an Int32 and stays 0 until a caller assigns it. Code that looks for a loaded
        /// company can only tell the two apart by that value.
        /// </summary>
        public int ID { get; set; }
        public String Nombre { get; set; }
        public String Cedula_Juridica { get; set; }
        public String Telefono { get; set; }
        public String Fax { get; set; }
        public String Direccion { get; set; }
        public String EMail { get; set; }
        public String Comentario { get; set; }
        /// <summary>
        /// Periodo, InicioPeriodo and FinPeriodo are independent DateTime values. Nothing here
        /// checks that InicioPeriodo comes before FinPeriodo.
        /// </summary>
        public DateTime Periodo { get; set; }
        public Int32 PerdGanan { get; set; }
        public DateTime InicioPeriodo { get; set; }
        public Byte[] Logo { get; set; }
        /// <summary>
        /// The Porc_* members are Double, so they are binary floating point. Sums such as 0.1 + 0.2
        /// give 0.30000000000000004, and whether 13 or 0.13 means thirteen percent is not fixed by
        /// this type.
        /// </summary>
        public Double Porc_Iv { get; set; }
        public Double Porc_Apartado { get; set; }
        public Double Porc_Max_Desc { get; set; }
        public Int32 Cuenta_IV { get; set; }
        /// <summary>
        /// Int16 holds only -32768 to 32767. Assigning a larger int needs a cast, and in an
        /// unchecked context it wraps: (short)40000 becomes -25536. The same limit applies to
        /// Suc_id, Bod_id, Movimiento_apartado, Sucursal_Origen, Lineas_Proforma,
        /// Proforma_Vigencia, Emp_Art_Libre, Emp_Art_Controlado and Corporacion_id.
        /// </summary>
        public Int16 Plazo_Apartado { get; set; }
        public Int32 Orden_Compra { get; set; }
        public DateTime Apartado_Fecha1 { get; set; }
        public DateTime Apartado_Fecha2 { get; set; }
        public DateTime Apartado_Fecha3 { get; set; }
        public Int32 Apartado_Redondeo { get; set; }
        public Int16 Suc_id { get; set; }
        public Int16 Bod_id { get; set; }
        public Int32 Nota_Credito { get; set; }
        public Int32 Nota_Debito { get; set; }
        /// <summary>
        /// These members are String rather than Boolean and start empty. A comparison against any
        /// particular value is therefore false on a fresh record until the caller loads one.
        /// </summary>
        public String Interfaz_Compras_CxP { get; set; }
        public String Interfaz_Pv_CxC { get; set; }
        public String Activa_IN_Cxp { get; set; }
        public String Cuenta_X_Pagar_Proveedor { get; set; }
        public String Cuenta_x_Diferencial_Cambiario { get; set; }
        /// <summary>
        /// Tipo_Cambio, Emp_TC_Venta and Emp_TC_Compra are separate Double values. This type keeps
        /// no relation between them.
        /// </summary>
        public Double Tipo_Cambio { get; set; }
        public Double Porc_mano_obra { get; set; }
        public String Factura_Pie { get; set; }
        public Double Emp_TC_Venta { get; set; }
        public Double Emp_TC_Compra { get; set; }
        public String Cuenta_Bancaria { get; set; }
        public Double Monto_Minimo_Cheque { get; set; }
        /// <summary>
        /// The five footer lines are separate properties rather than an array. Code that reads or
        /// writes them must name each one, Pie_Factura1 through Pie_Factura5.
        /// </summary>
        public String Pie_Factura1 { get; set; }
        public String Pie_Factura2 { get; set; }
        public String Pie_Factura3 { get; set; }
        public String Pie_Factura4 { get; set; }
        public String Pie_Factura5 { get; set; }
        public Int16 Movimiento_apartado { get; set; }
        public String Prefijo_Cliente { get; set; }
        public Double Compra_Minima { get; set; }
        public Int32 Acciones_x_Monto { get; set; }
        public String Leyenda { get; set; }
        public Int32 Factura_Mayoreo { get; set; }
        public DateTime UpdateCtl { get; set; }
        public DateTime Fecha_Diferencial { get; set; }
        public Int32 Consecutivo_Proforma { get; set; }
        public String Prefijo_Articulo { get; set; }
        public String Cuenta_x_Pagar { get; set; }
        public String Cuenta_Impuesto_Venta { get; set; }
        public String Valida_Clientes { get; set; }
        public String Url_Servicios_Publicos { get; set; }
        public Int32 Cons_FactCredito_Mayoreo { get; set; }
        public Int32 Cons_DevCredito_Mayoreo { get; set; }
        public Int32 Cons_Contado_Mayoreo { get; set; }
        public Int32 Cons_DevContado_Mayoreo { get; set; }
        public String Imprime_Formulario { get; set; }
        public Int16 Sucursal_Origen { get; set; }
        public String Comentario_Factura_Proforma { get; set; }
        public String Comentario_Consignacion { get; set; }
        public String Comentario_Factura_Nacional { get; set; }
        public String Comentario_Factura_Exterior { get; set; }
        /// <summary>
        /// Redondeo_Factor is an Int32 while Redondeo_Apartir_de is a Double, so the two are kept
        /// in different numeric types.
        /// </summary>
        public Int32 Redondeo_Factor { get; set; }
        public Double Redondeo_Apartir_de { get; set; }
        public String Titulo_Etiqueta { get; set; }
        public String Servicio_Subsidiado { get; set; }
        public String Servicio_No_Subsidiado { get; set; }
        public String Nombre_Archivo { get; set; }
        public String Comentario_Orden_Compra { get; set; }
        public String Teclas_Cierre_Kiosko { get; set; }
        public String Tipo_FormularioFact { get; set; }
        public Double Porc_Retencion { get; set; }
        public DateTime Fec_Actualizacion { get; set; }
        public String Catalogo_Unificado { get; set; }
        public String Empresas_Conjuntas { get; set; }
        public Boolean Actualizar_Registros { get; set; }
        /// <summary>
        /// cant_copias, Copias_Contado and Copias_Credito are three unrelated Int32 counts. Setting
        /// one does not change the others.
        /// </summary>
        public Int32 cant_copias { get; set; }
        public Boolean Transmitido_Remoto { get; set; }
        public String Empresa_Tipo_Formulario_Credito { get; set; }
        public String Empresa_Nomenclatura { get; set; }
        public String Tipo_FormularioFact_PV { get; set; }
        public Int16 Lineas_Proforma { get; set; }
        public Int16 Proforma_Vigencia { get; set; }
        public Double Variacion_Facturas { get; set; }
        public Int16 Emp_Art_Libre { get; set; }
        public Int16 Emp_Art_Controlado { get; set; }
        public String Emp_IV_Nombre { get; set; }
        public String Autorizado{ get; set; }
        public Int32 Copias_Contado { get; set; }
        public Int32 Copias_Credito { get; set; }
        public Int32 cuenta_ajuste { get; set; }
        public Double monto_ajuste { get; set; }
        public String Usa_Interfaz_Contable { get; set; }
        public String Costo_Ultima_Compra { get; set; }
        public DateTime Fecha_Actualizacion { get; set; }
        public Int16 Corporacion_id { get; set; }
        public Int32 PerdGananCC { get; set; }
        public Boolean UtilizaCentroCosto { get; set; }
        /// <summary>
        /// Usuario_Modifica and Usuario_Fecha_Actualiza form the audit pair. Here they start as
        /// empty and 1 January 1900, and this type never fills them itself.
        /// </summary>
        public String Usuario_Modifica { get; set; }
        public DateTime Usuario_Fecha_Actualiza { get; set; }
        public String Nombre_Comercial { get; set; }
        public String UbicacionImagen { get; set; }
        public DateTime FinPeriodo { get; set; }
        public String MsgError { get; set; }

        /// <summary>
        /// Every property is assigned explicitly, including those whose type default would already
        /// match, such as 0 and false. Strings, the byte array and dates are the ones that would
        /// otherwise start as null or DateTime.MinValue. A property added to the class without a
        /// line here would start with its type default.
        /// </summary>
        public TRegEmpresas()
        {
            this.ID = 0;
            this.Nombre = "";
            this.Cedula_Juridica = "";
            this.Telefono = "";
            this.Fax = "";
            this.Direccion = "";
            this.EMail = "";
            this.Comentario = "";
            // Every DateTime default in this class is 1 January 1900, not DateTime.MinValue (year
            // 1). Code that checks for an empty date must compare against that value.
            this.Periodo = new DateTime(1900, 1, 1);
            this.PerdGanan = 0;
            this.InicioPeriodo = new DateTime(1900, 1, 1);
            // Logo gets a zero-length array rather than null. Logo.Length reads 0 on a fresh
            // record without a null check.
            this.Logo = new Byte[] { };
            this.Porc_Iv = 0;
            this.Porc_Apartado = 0;
            this.Porc_Max_Desc = 0;
            this.Cuenta_IV = 0;
            this.Plazo_Apartado = 0;
            this.Orden_Compra = 0;
            this.Apartado_Fecha1 = new DateTime(1900, 1, 1);
            this.Apartado_Fecha2 = new DateTime(1900, 1, 1);
            this.Apartado_Fecha3 = new DateTime(1900, 1, 1);
            this.Apartado_Redondeo = 0;
            this.Suc_id = 0;
            this.Bod_id = 0;
            this.Nota_Credito = 0;
            this.Nota_Debito = 0;
            this.Interfaz_Compras_CxP = "";
            this.Interfaz_Pv_CxC = "";
            this.Activa_IN_Cxp = "";
            this.Cuenta_X_Pagar_Proveedor = "";
            this.Cuenta_x_Diferencial_Cambiario = "";
            this.Tipo_Cambio = 0;
            this.Porc_mano_obra = 0;
            this.Factura_Pie = "";
            this.Emp_TC_Venta = 0;
            this.Emp_TC_Compra = 0;
            this.Cuenta_Bancaria = "";
            this.Monto_Minimo_Cheque = 0;
            this.Pie_Factura1 = "";
            this.Pie_Factura2 = "";
            this.Pie_Factura3 = "";
            this.Pie_Factura4 = "";
            this.Pie_Factura5 = "";
            // Movimiento_apartado is the only member set to -1 instead of 0. A fresh record can
            // therefore be told apart from one where 0 was loaded.
            this.Movimiento_apartado = -1;
            this.Prefijo_Cliente = "";
            this.Compra_Minima = 0;
            this.Acciones_x_Monto = 0;
            this.Leyenda = "";
            this.Factura_Mayoreo = 0;
            this.UpdateCtl = new DateTime(1900, 1, 1);
            this.Fecha_Diferencial = new DateTime(1900, 1, 1);
            this.Consecutivo_Proforma = 0;
            this.Prefijo_Articulo = "";
            this.Cuenta_x_Pagar = "";
            this.Cuenta_Impuesto_Venta = "";
            this.Valida_Clientes = "";
            this.Url_Servicios_Publicos = "";
            this.Cons_FactCredito_Mayoreo = 0;
            this.Cons_DevCredito_Mayoreo = 0;
            this.Cons_Contado_Mayoreo = 0;
            this.Cons_DevContado_Mayoreo = 0;
            this.Imprime_Formulario = "";
            this.Sucursal_Origen = 0;
            this.Comentario_Factura_Proforma = "";
            this.Comentario_Consignacion = "";
            this.Comentario_Factura_Nacional = "";
            this.Comentario_Factura_Exterior = "";
            this.Redondeo_Factor = 0;
            this.Redondeo_Apartir_de = 0;
            this.Titulo_Etiqueta = "";
            this.Servicio_Subsidiado = "";
            this.Servicio_No_Subsidiado = "";
            this.Nombre_Archivo = "";
            this.Comentario_Orden_Compra = "";
            this.Teclas_Cierre_Kiosko = "";
            this.Tipo_FormularioFact = "";
            this.Porc_Retencion = 0;
            this.Fec_Actualizacion = new DateTime(1900, 1, 1);
            this.Catalogo_Unificado = "";
            this.Empresas_Conjuntas = "";
            this.Actualizar_Registros = false;
            this.cant_copias = 0;
            this.Transmitido_Remoto = false;
            this.Empresa_Tipo_Formulario_Credito = "";
            this.Empresa_Nomenclatura  = "";
            this.Tipo_FormularioFact_PV = "";
            this.Lineas_Proforma = 0;
            this.Proforma_Vigencia = 0;
            this.Variacion_Facturas = 0;
            this.Emp_Art_Libre = 0;
            this.Emp_Art_Controlado = 0;
            this.Emp_IV_Nombre = "";
            this.Autorizado = "";
            this.Copias_Contado = 0;
            this.Copias_Credito = 0;
            this.cuenta_ajuste = 0;
            this.monto_ajuste = 0;
            this.Usa_Interfaz_Contable = "";
            this.Costo_Ultima_Compra = "";
            this.Fecha_Actualizacion = new DateTime(1900,1,1);
            this.Corporacion_id = 0;
            this.PerdGananCC=0;
            this.UtilizaCentroCosto = false;
            this.Usuario_Modifica = "";
            this.Usuario_Fecha_Actualiza = new DateTime(1900, 1, 1);
            this.Nombre_Comercial = "";
            // string.Empty and "" are the same value, so UbicacionImagen starts empty like the
            // other strings.
            this.UbicacionImagen = string.Empty ;
            this.FinPeriodo = new DateTime(1900, 1, 1);
            this.MsgError = "";
        }
    }
}
