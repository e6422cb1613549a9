-- Create invoice (WCFFacturacion.Factura_Insert -> 015 TFacturacion.Factura_Insert -> 020 TFactura.Insert).
-- 021 creates Ticket_Encabezado, Ticket_Detalle and Ticket_Forma_Pago with the columns e-invoicing reads;
-- here they get the rest of the columns TFactura.Insertar_Encabezado, Insertar_Detalle and Insertar_FormaPago
-- write (the stock queue that 025 TColaInventario.Insert writes for each sold line stands in 025).
-- Named 899 (not 015) so it runs after 021 and 025, which create the tables it alters: the scripts run in name order.

ALTER TABLE Ticket_Encabezado ADD Tipo_Id int NULL
GO
ALTER TABLE Ticket_Encabezado ADD SubDoc_id int NULL
GO
ALTER TABLE Ticket_Encabezado ADD Bodega_Id int NULL
GO
ALTER TABLE Ticket_Encabezado ADD Factura_Cliente_Telefono varchar(50) NULL
GO
ALTER TABLE Ticket_Encabezado ADD Factura_Cliente_Direccion varchar(500) NULL
GO
ALTER TABLE Ticket_Encabezado ADD Factura_Cliente_Cedula varchar(50) NULL
GO
ALTER TABLE Ticket_Encabezado ADD Factura_Cliente_Plazo int NULL
GO
ALTER TABLE Ticket_Encabezado ADD Factura_Cliente_Precio int NULL
GO
ALTER TABLE Ticket_Encabezado ADD Factura_Cliente_DUI varchar(50) NULL
GO
ALTER TABLE Ticket_Encabezado ADD Afiliado_Id int NULL
GO
ALTER TABLE Ticket_Encabezado ADD Factura_Afiliado varchar(255) NULL
GO
ALTER TABLE Ticket_Encabezado ADD Factura_Afiliado_CodigoInterno varchar(50) NULL
GO
ALTER TABLE Ticket_Encabezado ADD Factura_Afiliado_Parentesco varchar(50) NULL
GO
ALTER TABLE Ticket_Encabezado ADD Operacion_id int NULL
GO
ALTER TABLE Ticket_Encabezado ADD Cierre_id int NULL
GO
ALTER TABLE Ticket_Encabezado ADD Usuario_Id int NULL
GO
ALTER TABLE Ticket_Encabezado ADD Factura_Usuario varchar(255) NULL
GO
ALTER TABLE Ticket_Encabezado ADD Vendedor_Id bigint NULL
GO
ALTER TABLE Ticket_Encabezado ADD Factura_Vendedor varchar(255) NULL
GO
ALTER TABLE Ticket_Encabezado ADD Factura_Articulos float NULL
GO
ALTER TABLE Ticket_Encabezado ADD Factura_Puntos decimal(18,4) NULL
GO
ALTER TABLE Ticket_Encabezado ADD Factura_Costo float NULL
GO
ALTER TABLE Ticket_Encabezado ADD Factura_Costo_Dolar float NULL
GO
ALTER TABLE Ticket_Encabezado ADD Factura_Exento float NULL
GO
ALTER TABLE Ticket_Encabezado ADD Factura_Exento_Bruto float NULL
GO
ALTER TABLE Ticket_Encabezado ADD Factura_Gravado float NULL
GO
ALTER TABLE Ticket_Encabezado ADD Factura_Gravado_Bruto float NULL
GO
ALTER TABLE Ticket_Encabezado ADD Factura_Subtotal float NULL
GO
ALTER TABLE Ticket_Encabezado ADD Factura_Nota_Pie varchar(max) NULL
GO
ALTER TABLE Ticket_Encabezado ADD Factura_Nota_Encabezado varchar(max) NULL
GO
ALTER TABLE Ticket_Encabezado ADD Factura_Servicios float NULL
GO
ALTER TABLE Ticket_Encabezado ADD Cliente_Telefono varchar(50) NULL
GO
ALTER TABLE Ticket_Encabezado ADD Cliente_Registro varchar(50) NULL
GO
ALTER TABLE Ticket_Encabezado ADD Factura_Costo_Bonificacion float NULL
GO
ALTER TABLE Ticket_Encabezado ADD Factura_Descuento float NULL
GO
ALTER TABLE Ticket_Encabezado ADD Factura_Descuento_Gravado float NULL
GO
ALTER TABLE Ticket_Encabezado ADD Factura_Descuento_Exento float NULL
GO
ALTER TABLE Ticket_Encabezado ADD Factura_Impuesto float NULL
GO
ALTER TABLE Ticket_Encabezado ADD Factura_Redondeo float NULL
GO
ALTER TABLE Ticket_Encabezado ADD Factura_Gasto float NULL
GO
ALTER TABLE Ticket_Encabezado ADD Factura_Total_Sin_Redondeo float NULL
GO
ALTER TABLE Ticket_Encabezado ADD Factura_Total float NULL
GO
ALTER TABLE Ticket_Encabezado ADD Factura_Saldo float NULL
GO
ALTER TABLE Ticket_Encabezado ADD Factura_Porc_Desc_Global float NULL
GO
ALTER TABLE Ticket_Encabezado ADD MonederoTarj_id varchar(50) NULL
GO
ALTER TABLE Ticket_Encabezado ADD Factura_OnLine bit NULL
GO
ALTER TABLE Ticket_Encabezado ADD Factura_FP_Efectivo float NULL
GO
ALTER TABLE Ticket_Encabezado ADD Factura_FP_Tarjeta float NULL
GO
ALTER TABLE Ticket_Encabezado ADD Factura_FP_Cheque float NULL
GO
ALTER TABLE Ticket_Encabezado ADD Factura_FP_Monedero float NULL
GO
ALTER TABLE Ticket_Encabezado ADD Factura_FP_NotaCredito float NULL
GO
ALTER TABLE Ticket_Encabezado ADD Factura_FP_Cupon float NULL
GO
ALTER TABLE Ticket_Encabezado ADD Factura_FP_Puntos float NULL
GO
ALTER TABLE Ticket_Encabezado ADD Factura_FP_CoPago float NULL
GO
ALTER TABLE Ticket_Encabezado ADD Factura_Cedi bit NULL
GO
ALTER TABLE Ticket_Encabezado ADD PreFactura_id int NULL
GO
ALTER TABLE Ticket_Encabezado ADD CF_Tarjeta_Id varchar(50) NULL
GO
ALTER TABLE Ticket_Encabezado ADD Factura_Cambio_Efectivo float NULL
GO
ALTER TABLE Ticket_Encabezado ADD Factura_FP_Apartado float NULL
GO
ALTER TABLE Ticket_Encabezado ADD Factura_AcumMonedero float NULL
GO
ALTER TABLE Ticket_Encabezado ADD Factura_Origen varchar(10) NULL
GO
ALTER TABLE Ticket_Encabezado ADD Factura_Unidad_Simbolo varchar(20) NULL
GO
ALTER TABLE Ticket_Encabezado ADD Factura_Servicio_Externo float NULL
GO
ALTER TABLE Ticket_Encabezado ADD Factura_Numero int NULL
GO
ALTER TABLE Ticket_Encabezado ADD Serie_id varchar(50) NULL
GO
ALTER TABLE Ticket_Encabezado ADD Resolucion_id varchar(50) NULL
GO
ALTER TABLE Ticket_Encabezado ADD Resolucion_Fecha datetime NULL
GO
ALTER TABLE Ticket_Encabezado ADD Resolucion_Doc_Inicio int NULL
GO
ALTER TABLE Ticket_Encabezado ADD Resolucion_Doc_Final int NULL
GO
ALTER TABLE Ticket_Encabezado ADD Resolucion_Tipo_Comprobante_FE varchar(10) NULL
GO
ALTER TABLE Ticket_Encabezado ADD Identificacion_Nombre varchar(255) NULL
GO
ALTER TABLE Ticket_Encabezado ADD Identificacion_Direccion varchar(500) NULL
GO
ALTER TABLE Ticket_Encabezado ADD Identificacion_Correo varchar(255) NULL
GO
ALTER TABLE Ticket_Encabezado ADD Factura_Estado varchar(10) NULL
GO
ALTER TABLE Ticket_Encabezado ADD Factura_Descuento_FP int NULL
GO
ALTER TABLE Ticket_Encabezado ADD Factura_Descuento_Tarjeta_FP int NULL
GO
ALTER TABLE Ticket_Encabezado ADD Factura_Numero_CAI varchar(100) NULL
GO
ALTER TABLE Ticket_Encabezado ADD Resolucion_Fec_Vencimiento datetime NULL
GO
ALTER TABLE Ticket_Encabezado ADD Marca_Comercial_Id int NULL
GO
ALTER TABLE Ticket_Encabezado ADD Factura_Exonera_Porcentaje float NULL
GO
ALTER TABLE Ticket_Encabezado ADD Factura_Exonera_Registro_Doc varchar(100) NULL
GO
ALTER TABLE Ticket_Encabezado ADD Guid varchar(50) NULL
GO
ALTER TABLE Ticket_Encabezado ADD Factura_Formato_Extranjero int NULL
GO
ALTER TABLE Ticket_Encabezado ADD Factura_Numero_Acceso varchar(100) NULL
GO
ALTER TABLE Ticket_Encabezado ADD Factura_Autorizacion_DTE varchar(100) NULL
GO
ALTER TABLE Ticket_Encabezado ADD Factura_Porc_Retencion float NULL
GO
ALTER TABLE Ticket_Encabezado ADD Factura_Monto_Retencion float NULL
GO
ALTER TABLE Ticket_Encabezado ADD Factura_Porc_Percepcion float NULL
GO
ALTER TABLE Ticket_Encabezado ADD Factura_Monto_Percepcion float NULL
GO
ALTER TABLE Ticket_Encabezado ADD Nivel1_Id int NULL
GO
ALTER TABLE Ticket_Encabezado ADD Nivel2_Id int NULL
GO
ALTER TABLE Ticket_Encabezado ADD Identificacion_Correo_CC varchar(255) NULL
GO
ALTER TABLE Ticket_Encabezado ADD Actividad_Economica varchar(50) NULL
GO
ALTER TABLE Ticket_Detalle ADD Bodega_Id int NULL
GO
ALTER TABLE Ticket_Detalle ADD Detalle_Fecha datetime NULL
GO
ALTER TABLE Ticket_Detalle ADD Detalle_Articulo_Nombre varchar(255) NULL
GO
ALTER TABLE Ticket_Detalle ADD Detalle_Saldo float NULL
GO
ALTER TABLE Ticket_Detalle ADD Detalle_Costo_Unitario float NULL
GO
ALTER TABLE Ticket_Detalle ADD Detalle_Descuento_Porc float NULL
GO
ALTER TABLE Ticket_Detalle ADD Detalle_Gasto_Monto float NULL
GO
ALTER TABLE Ticket_Detalle ADD Detalle_Puntaje decimal(18,4) NULL
GO
ALTER TABLE Ticket_Detalle ADD Detalle_Total float NULL
GO
ALTER TABLE Ticket_Detalle ADD Detalle_Regalo bit NULL
GO
ALTER TABLE Ticket_Detalle ADD Detalle_Costo_Unitario_Dolar float NULL
GO
ALTER TABLE Ticket_Detalle ADD Detalle_Tipo_Cambio float NULL
GO
ALTER TABLE Ticket_Detalle ADD Detalle_Porc_Precio_Sug float NULL
GO
ALTER TABLE Ticket_Detalle ADD Detalle_Factor_Unidades int NULL
GO
ALTER TABLE Ticket_Detalle ADD Detalle_Tiene_Serie bit NULL
GO
ALTER TABLE Ticket_Detalle ADD Detalle_Manejo_Costo varchar(10) NULL
GO
ALTER TABLE Ticket_Detalle ADD Detalle_AcumMonedero float NULL
GO
ALTER TABLE Ticket_Detalle ADD Detalle_PorcMonedero float NULL
GO
ALTER TABLE Ticket_Detalle ADD Detalle_Unidad_Simbolo varchar(20) NULL
GO
ALTER TABLE Ticket_Detalle ADD Detalle_Peso_Total float NULL
GO
ALTER TABLE Ticket_Detalle ADD Detalle_Costo_Fact float NULL
GO
ALTER TABLE Ticket_Detalle ADD Detalle_Precio_Original float NULL
GO
ALTER TABLE Ticket_Detalle ADD Detalle_Desc_Financiero_Porc float NULL
GO
ALTER TABLE Ticket_Detalle ADD Detalle_Desc_Financiero_Monto float NULL
GO
ALTER TABLE Ticket_Detalle ADD PV_Alerta_Id bigint NULL
GO
ALTER TABLE Ticket_Detalle ADD Detalle_Comision_Adm_Seguro float NULL
GO
ALTER TABLE Ticket_Detalle ADD Detalle_Venta_Extraordinaria bit NULL
GO
ALTER TABLE Ticket_Forma_Pago ADD Pago_Fecha datetime NULL
GO
ALTER TABLE Ticket_Forma_Pago ADD Pago_Numero varchar(50) NULL
GO
ALTER TABLE Ticket_Forma_Pago ADD Pago_Descripcion varchar(255) NULL
GO
ALTER TABLE Ticket_Forma_Pago ADD Pago_Aprovacion varchar(50) NULL
GO
ALTER TABLE Ticket_Forma_Pago ADD Moneda_Id int NULL
GO
ALTER TABLE Ticket_Forma_Pago ADD Banco_Id int NULL
GO
ALTER TABLE Ticket_Forma_Pago ADD MonederoTarj_Id varchar(50) NULL
GO
ALTER TABLE Ticket_Forma_Pago ADD Tarjeta_id int NULL
GO
ALTER TABLE Ticket_Forma_Pago ADD Pago_Total float NULL
GO
ALTER TABLE Ticket_Forma_Pago ADD Pago_Total_Moneda float NULL
GO
ALTER TABLE Ticket_Forma_Pago ADD Pago_Total_Tipo_Cambio float NULL
GO
ALTER TABLE Ticket_Forma_Pago ADD Pago_Suc_Ref int NULL
GO
ALTER TABLE Ticket_Forma_Pago ADD Pago_Caj_Ref int NULL
GO
ALTER TABLE Ticket_Forma_Pago ADD Pago_Fac_Ref bigint NULL
GO
ALTER TABLE Ticket_Forma_Pago ADD Pago_Cupon_Automatico bit NULL
GO
ALTER TABLE Ticket_Forma_Pago ADD Cierre_Id int NULL
GO
ALTER TABLE Ticket_Forma_Pago ADD Pago_Fecha_Vencimiento varchar(50) NULL
GO
ALTER TABLE Ticket_Forma_Pago ADD Autorizador_Id int NULL
GO
ALTER TABLE Ticket_Forma_Pago ADD Tarjeta_Impuesto float NULL
GO
