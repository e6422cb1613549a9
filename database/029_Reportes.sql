-- Report tables (029_WELVAVEXReportes): the print log TBitacoraEjecucion writes and reads (original
-- or copy), the report access log TReportBitacoraAccesos writes, and the daily branch sales summary
-- the branch sales reports (TRepFact_VentasXSucursalResDia, ...) read.
-- Inv_Cola_Transito_Histo / Inv_Cola_Comprometido_Histo: the history of the in-transit and committed stock
-- queues, each movement with the quantity before and after it (TRepInv_MovTransitos, TRepInv_MovComprometidos).
CREATE TABLE Inv_Cola_Transito_Histo (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Bodega_Id int NULL,
    Articulo_Id varchar(50) NULL,
    Documento_Tipo varchar(10) NULL,
    Documento_Id bigint NULL,
    Cola_Inicial float NULL,
    Cola_Cantidad float NULL,
    Cola_Final float NULL,
    Cola_Fecha datetime NULL
)
GO
CREATE TABLE Inv_Cola_Comprometido_Histo (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Bodega_Id int NULL,
    Articulo_Id varchar(50) NULL,
    Documento_Tipo varchar(10) NULL,
    Documento_Id bigint NULL,
    Cola_Inicial float NULL,
    Cola_Cantidad float NULL,
    Cola_Final float NULL,
    Cola_Fecha datetime NULL
)
GO
-- Comision_Bitacora: the commission earned per seller, item and day (TRegFact_ComisionXVendedor).
CREATE TABLE Comision_Bitacora (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Comision_Fecha datetime NULL,
    Vendedor_Id int NULL,
    Articulo_Id varchar(50) NULL,
    Comision_CantArticulo float NULL,
    Comision_Monto float NULL
)
GO
-- Aseguradora_Poliza_Afiliado (TRegFact_Aseguradora.vb:158).
CREATE TABLE Aseguradora_Poliza_Afiliado (
    Afiliado_Nombre varchar(200) NULL,
    Aseguradora_Poliza_Id int NULL,
    Afiliado_Numero_Certificado varchar(200) NULL,
    Parentesco_Id int NULL,
    Afiliado_Activo int NULL,
    Afiliado_Identificacion varchar(200) NULL,
    Usuario_Id int NULL,
    AfiliadoPol_Fec_Actualizacion datetime NULL,
    Aseguradora_Poliza_Afiliado_Id int NULL
)
GO
-- Cliente_Frecuente_Sorteo (TRepFact_CF_Acciones_Otorgadas.Designer.vb:23).
CREATE TABLE Cliente_Frecuente_Sorteo (
    Sorteo_Id bigint NULL,
    Emp_Id int NULL,
    CF_Id bigint NULL,
    Sorteo_Nombre varchar(200) NULL,
    Sorteo_Valor_Accion bigint NULL,
    Sorteo_Inicializa_Puntos bit NULL,
    Sorteo_Fecha datetime NULL,
    Sorteo_Ult_Fecha_Actualizacion datetime NULL,
    Usuario_Id int NULL
)
GO
-- Cliente_Frecuente_Sorteo_Detalle (TRepFact_CF_Acciones_Otorgadas.Designer.vb:27).
CREATE TABLE Cliente_Frecuente_Sorteo_Detalle (
    Detalle_Accion varchar(200) NULL,
    Emp_Id int NULL,
    CF_Id int NULL,
    Sorteo_Id bigint NULL,
    CF_Tarjeta_Id varchar(200) NULL
)
GO
-- COMI_Comision_Pago (TRepFact_ComisionPago.vb:27).
CREATE TABLE COMI_Comision_Pago (
    Emp_Id int NULL,
    Comision_Id int NULL,
    ComPago_Vend_Principal varchar(200) NULL,
    ComPago_Monto_Vendido_Tot float NULL,
    ComPago_Porc_Sucursal float NULL,
    ComPago_Monto_Vendido float NULL,
    ComPago_Monto_Comisionable float NULL,
    ComPago_Porc_Comision float NULL,
    ComPago_Monto_Comision float NULL,
    Usuario_Id int NULL,
    ComPago_Fecha_Crea datetime NULL,
    ComPago_Ano int NULL,
    ComPago_Mes int NULL,
    Suc_Id int NULL,
    Vendedor_Id int NULL
)
GO
-- Estadistica_Vta_Dia_Categoria (TRepFact_VentasXCategoriaEst.vb:41).
CREATE TABLE Estadistica_Vta_Dia_Categoria (
    Estadistica_Precio_Exento float NULL,
    Estadistica_Precio_Gravado float NULL,
    Estadistica_Descuento float NULL,
    Estadistica_Impuesto float NULL,
    Estadistica_Gasto float NULL,
    Fecha_ID datetime NULL,
    Emp_Id int NULL,
    Suc_id int NULL,
    Categoria_Id int NULL
)
GO
-- Estadistica_Vta_Dia_Depto (TRepFact_VentasXDepartamentoGraf.vb:28).
CREATE TABLE Estadistica_Vta_Dia_Depto (
    Estadistica_Precio_Exento float NULL,
    Estadistica_Precio_Gravado float NULL,
    Estadistica_Impuesto float NULL,
    Estadistica_Descuento float NULL,
    Estadistica_Gasto float NULL,
    Fecha_Id datetime NULL,
    Emp_Id int NULL,
    Suc_Id int NULL,
    Depto_Id int NULL,
    Estadistica_Cantidad_Lineas float NULL,
    Estadistica_Precio float NULL,
    Estadistica_Costo float NULL
)
GO
-- Estadistica_Vta_Dia_Impuesto (TRepFact_VentasxImpuesto.vb:68).
CREATE TABLE Estadistica_Vta_Dia_Impuesto (
    Emp_id int NULL,
    Suc_Id int NULL,
    Estadistica_Precio_Exento float NULL,
    Estadistica_Precio_Gravado float NULL,
    Estadistica_Precio float NULL,
    Estadistica_Descuento float NULL,
    Estadistica_Impuesto float NULL,
    Fecha_Id datetime NULL,
    Impuesto_id int NULL
)
GO
-- Estadistica_Vta_Dia_Marca (TRepFact_VentasXMarca.vb:32).
CREATE TABLE Estadistica_Vta_Dia_Marca (
    Fecha_Id datetime NULL,
    Estadistica_Precio_Exento float NULL,
    Estadistica_Precio_Gravado float NULL,
    Estadistica_Descuento float NULL,
    Estadistica_Impuesto float NULL,
    Estadistica_Gasto float NULL,
    Estadistica_Cantidad_Lineas float NULL,
    Emp_id int NULL,
    Suc_Id int NULL,
    Marca_id int NULL
)
GO
-- Estadistica_Vta_Dia_Proveedor (TRepFact_VentasXProveedor.vb:30).
CREATE TABLE Estadistica_Vta_Dia_Proveedor (
    Emp_ID int NULL,
    Estadistica_Precio_Exento float NULL,
    Estadistica_Precio_Gravado float NULL,
    Estadistica_Descuento float NULL,
    Estadistica_Impuesto float NULL,
    Estadistica_Gasto float NULL,
    Estadistica_Cantidad_Lineas float NULL,
    Fecha_ID datetime NULL,
    Suc_ID int NULL,
    Prov_ID int NULL
)
GO
-- Estadistica_Vta_Dia_Subcat (TRepFact_VentasXSubcategoria.vb:32).
CREATE TABLE Estadistica_Vta_Dia_Subcat (
    Estadistica_Precio_Exento float NULL,
    Estadistica_Precio_Gravado float NULL,
    Estadistica_Descuento float NULL,
    Estadistica_Impuesto float NULL,
    Estadistica_Gasto float NULL,
    Estadistica_Costo float NULL,
    Fecha_Id datetime NULL,
    Emp_ID int NULL,
    Suc_ID int NULL,
    Categoria_ID int NULL,
    SubCategoria_ID int NULL
)
GO
-- Estadistica_Vta_Dia_Tarjeta (TrepFAct_CobroTarjetas.vb:17).
CREATE TABLE Estadistica_Vta_Dia_Tarjeta (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Tarjeta_Id int NULL,
    Estadistica_Fecha datetime NULL,
    Estadistica_Venta float NULL,
    Estadistica_Porcentaje float NULL,
    Estadistica_Comision float NULL,
    Estadistica_Monto float NULL,
    Estadistica_Gasto float NULL
)
GO
-- Exp_Cliente (TRepExp_ClienteFrecuente.vb:22).
CREATE TABLE Exp_Cliente (
    Cliente_Ultima_Orden varchar(200) NULL,
    Emp_Id int NULL,
    Cliente_Id int NULL
)
GO
-- Exp_Orden_Detalle_Descuento_Par (TRepCotizacionesPendientes.vb:56).
CREATE TABLE Exp_Orden_Detalle_Descuento_Par (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Orden_Id int NULL,
    CC_Id int NULL,
    Articulo_Id varchar(200) NULL,
    Detalle_Id int NULL,
    Descuento_Id int NULL,
    Descuento_Nombre varchar(200) NULL,
    Descuento_Monto float NULL,
    Descuento_Porcentaje float NULL,
    Tipo_Id int NULL,
    Descuento_Origen int NULL
)
GO
-- Exp_Reclamo_Detalle (TRepExp_Observacion.vb:28).
CREATE TABLE Exp_Reclamo_Detalle (
    Emp_Id int NULL,
    Reclamo_Id int NULL,
    CC_Id int NULL,
    Tipo_Id int NULL
)
GO
-- Exp_Reclamo_Encabezado (TRepExp_Observacion.vb:28).
CREATE TABLE Exp_Reclamo_Encabezado (
    Emp_Id int NULL,
    Reclamo_Id int NULL,
    CC_Id int NULL,
    Orden_Id int NULL
)
GO
-- Exp_Repartidor_Entrega (TRepExp_Orden_Repartidor.vb:95).
CREATE TABLE Exp_Repartidor_Entrega (
    Repartidor_Consecutivo bigint NULL,
    Entrega_Monto float NULL,
    Entrega_Fec_Monto datetime NULL,
    Entrega_Fec_Actualizacion datetime NULL,
    Emp_Id int NULL,
    CC_id int NULL,
    Repartidor_id int NULL
)
GO
-- Exp_SubOrden_Detalle_Impuesto_Par (TRepCotizacionesPendientes.vb:48).
CREATE TABLE Exp_SubOrden_Detalle_Impuesto_Par (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Orden_Id int NULL,
    CC_Id int NULL,
    Articulo_Id varchar(200) NULL,
    Impuesto_Id int NULL,
    Impuesto_Porc float NULL,
    Impuesto_Cantidad money NULL,
    Impuesto_Precio money NULL,
    Impuesto_Porc_Original float NULL,
    Impuesto_Porc_Exoneracion float NULL
)
GO
-- Factura_Detalle_Alerta (TRegFact_VentasXAlerta.vb:238).
CREATE TABLE Factura_Detalle_Alerta (
    Articulo_Id varchar(200) NULL,
    Emp_Id int NULL,
    TipoDoc_id int NULL,
    Suc_Id int NULL,
    Caja_Id int NULL,
    Factura_Id bigint NULL,
    Tipo_Alerta_Id int NULL
)
GO
-- Factura_Detalle_Aseguradora (TRegFact_Aseguradora.vb:104).
CREATE TABLE Factura_Detalle_Aseguradora (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Caja_Id int NULL,
    Aseguradora_Id int NULL,
    Poliza_Numero varchar(200) NULL,
    Poliza_Nombre varchar(200) NULL,
    Afiliado_Numero_Certificado varchar(200) NULL,
    Afiliado_Nombre varchar(200) NULL,
    Aseguradora_Poliza_Id int NULL,
    Poliza_Monto_Cliente float NULL,
    Poliza_Monto_CoPago float NULL,
    Codigo_Solicitud varchar(200) NULL,
    Copago_Cliente float NULL,
    Aseguradora_Monto_Descuento float NULL,
    Deducible float NULL,
    Aseguradora_Descuento_Nota bit NULL,
    Poliza_Tipo_Copago smallint NULL,
    TipoDoc_Id int NULL,
    Factura_Id bigint NULL
)
GO
-- Factura_Detalle_Convenio (TRegFact_Convenio.vb:139).
CREATE TABLE Factura_Detalle_Convenio (
    Convenio_Id int NULL,
    Afiliado_Numero_Carne varchar(200) NULL,
    Afiliado_Nombre varchar(200) NULL,
    Convenio_Monto_Cliente float NULL,
    Convenio_Monto_CoPago float NULL,
    Emp_Id int NULL,
    TipoDoc_Id int NULL,
    Suc_Id int NULL,
    Caja_Id int NULL,
    Factura_Id bigint NULL
)
GO
-- Factura_Detalle_Cupon (TRepFact_VentasXArticuloCuponAutomatico.vb:40).
CREATE TABLE Factura_Detalle_Cupon (
    Articulo_Id varchar(200) NULL,
    Emp_Id int NULL,
    TipoDoc_id int NULL,
    Suc_Id int NULL,
    Caja_Id int NULL,
    Factura_Id bigint NULL,
    Detalle_Id int NULL
)
GO
-- Inv_Bitacora_Ent_Cambio_Costo (TRep_Inv_VariacionCostos.vb:40).
CREATE TABLE Inv_Bitacora_Ent_Cambio_Costo (
    Articulo_Id varchar(200) NULL,
    Bit_Fecha datetime NULL,
    Bit_Costo_Actual float NULL,
    Bit_Nuevo_Costo float NULL,
    Bit_Porc_Variacion float NULL,
    Emp_Id int NULL,
    Suc_Id int NULL
)
GO
-- Inv_Bitacora_Ent_Cambio_Precio (TRepBitacora_Precios.vb:131).
CREATE TABLE Inv_Bitacora_Ent_Cambio_Precio (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Documento_Id int NULL,
    Articulo_Id varchar(200) NULL,
    Documento_Tipo varchar(200) NULL,
    Bit_Precio1 float NULL,
    Bit_Precio1_Ant float NULL,
    Bit_Precio2 float NULL,
    Bit_Precio2_Ant float NULL,
    Bit_Precio3 float NULL,
    Bit_Precio3_Ant float NULL,
    Bit_Precio4 float NULL,
    Bit_Precio4_Ant float NULL,
    Bit_Precio5 float NULL,
    Bit_Precio5_Ant float NULL,
    Bit_Precio6 float NULL,
    Bit_Precio6_Ant float NULL,
    Bitacora_Fecha datetime NULL,
    Usuario_Id int NULL,
    Bitacora_Precio_Fijo float NULL,
    Bit_Costo_Bruto_Ant float NULL,
    Bit_Costo_Bruto float NULL,
    Bit_Margen1 float NULL,
    Bit_Margen2 float NULL,
    Bit_Margen3 float NULL,
    Bit_Margen4 float NULL,
    Bit_Margen5 float NULL,
    Bit_Margen6 float NULL,
    Bit_Precio_x_Empresa float NULL,
    Bit_Costo_x_Empresa float NULL,
    Bit_Ultimo_Costo float NULL,
    Bitacora_id bigint NULL
)
GO
-- INV_Demanda_Histo (TRepCom_Demanda.vb:25).
CREATE TABLE INV_Demanda_Histo (
    Demanda_Fecha datetime NULL,
    Demanda_Cantidad float NULL,
    Emp_Id int NULL,
    Suc_Id int NULL,
    Articulo_Id varchar(200) NULL
)
GO
-- Marca_Comercial (TRepCotizacionesPendientes.vb:88).
CREATE TABLE Marca_Comercial (
    Marca_Nombre varchar(200) NULL,
    Emp_Id int NULL,
    Marca_Comercial_Id bigint NULL,
    Marca_Razon_Social varchar(200) NULL,
    Marca_Identificacion varchar(200) NULL,
    Marca_Direccion varchar(200) NULL,
    Marca_Telefono varchar(200) NULL,
    Marca_Email varchar(200) NULL,
    Marca_Fec_Actualizacion datetime NULL,
    Marca_Permiso_DGI varchar(200) NULL,
    Marca_Logo_Path varchar(200) NULL,
    Marca_Logo_Pie_Path varchar(200) NULL
)
GO
-- Monedero_Cobro_Administrativo (TRepFact_CobrosAdministrativos.vb:48).
CREATE TABLE Monedero_Cobro_Administrativo (
    Cobro_Id int NULL,
    Emp_Id int NULL,
    Cobro_Nombre varchar(200) NULL,
    Cobro_Monto float NULL,
    Cobro_Periodicidad int NULL,
    Cobro_Activo bit NULL,
    Cobro_Fecha_Ult_Ejecucion datetime NULL
)
GO
-- Monedero_Tarjetas_Bitacora_Administrativo (TRepFact_CobrosAdministrativos.vb:64).
CREATE TABLE Monedero_Tarjetas_Bitacora_Administrativo (
    Bitacora_Id bigint NULL,
    Emp_Id int NULL,
    Cobro_id int NULL,
    Bitacora_Fecha_Ejecucion datetime NULL,
    Usuario_id int NULL,
    Bitacora_cobro_Total float NULL,
    Bitacora_Comentario varchar(200) NULL
)
GO
-- Monedero_Tarjetas_Bitacora_Administrativo_Detalle (TRepFact_CobrosAdministrativos.vb:78).
CREATE TABLE Monedero_Tarjetas_Bitacora_Administrativo_Detalle (
    MonederoTarj_Id varchar(200) NULL,
    MonederoTarj_Saldo float NULL,
    Cobro_Monto_Aplicado float NULL,
    Emp_id int NULL,
    Bitacora_id bigint NULL,
    Monedero_Id int NULL,
    Detalle_id int NULL,
    Cobro_Monto float NULL
)
GO
-- Monedero_Tarjetas_Mov_Histo (TRepFact_SaldosMonedero.vb:77).
CREATE TABLE Monedero_Tarjetas_Mov_Histo (
    Emp_Id int NULL,
    monederotarj_id varchar(200) NULL,
    mov_Fecha datetime NULL,
    consecutivo int NULL,
    mov_inicial float NULL,
    mov_origen varchar(10) NULL,
    mov_acumula float NULL,
    mov_cancela float NULL,
    mov_final float NULL
)
GO
-- Pais (TRepInv_OrdenExteriorDetalle.vb:32).
CREATE TABLE Pais (
    Pais_Nombre varchar(200) NULL,
    Emp_Id int NULL,
    Pais_id int NULL,
    Pais_Fec_Actualizacion datetime NULL
)
GO
-- SubCategoria2_Articulo (TRepFact_VentasXCategoriaVendedor.vb:222).
CREATE TABLE SubCategoria2_Articulo (
    SubCategoria2_Nombre varchar(200) NULL,
    Emp_Id int NULL,
    Categoria_Id int NULL,
    SubCategoria_Id int NULL,
    SubCategoria2_Id int NULL,
    Consecutivo int NULL,
    Usuario_Id int NULL,
    SubCategoria2_Fec_Actualizacion datetime NULL
)
GO
-- SubCategoria3_Articulo (TRepFact_VentasXCategoriaVendedor.vb:224).
CREATE TABLE SubCategoria3_Articulo (
    SubCategoria3_Nombre varchar(200) NULL,
    Emp_Id int NULL,
    Categoria_Id int NULL,
    SubCategoria_Id int NULL,
    SubCategoria2_Id int NULL,
    SubCategoria3_Id int NULL,
    Consecutivo int NULL,
    Usuario_Id int NULL,
    SubCategoria3_Fec_Actualizacion datetime NULL
)
GO
-- SubCategoria4_Articulo (TRepFact_VentasXCategoriaVendedor.vb:226).
CREATE TABLE SubCategoria4_Articulo (
    SubCategoria4_Nombre varchar(200) NULL,
    Emp_Id int NULL,
    Categoria_Id int NULL,
    SubCategoria_Id int NULL,
    SubCategoria2_Id int NULL,
    SubCategoria3_Id int NULL,
    SubCategoria4_Id int NULL,
    Consecutivo int NULL
)
GO
-- Taller_Cliente (TRepTallerInventario.vb:39).
CREATE TABLE Taller_Cliente (
    Cliente_Telefono_Casa varchar(200) NULL,
    Cliente_Telefono_Celular varchar(200) NULL,
    Emp_Id int NULL,
    Cliente_Id bigint NULL,
    Cliente_Id_Ldcom bigint NULL,
    Cliente_Nombre varchar(200) NULL,
    Cliente_Telefono_Fax varchar(200) NULL,
    Cliente_Telefono_Oficina varchar(200) NULL,
    Cliente_Email varchar(200) NULL,
    Cliente_Fec_Actualizacion datetime NULL,
    Cliente_Direccion varchar(200) NULL,
    Cliente_Ruta int NULL
)
GO
-- Tipo_Articulo (TRepFact_VentasXCategoriaVendedor.vb:228).
CREATE TABLE Tipo_Articulo (
    Tipo_Articulo_Nombre varchar(200) NULL,
    Emp_id int NULL,
    Tipo_Articulo_Id int NULL,
    Tipo_Articulo_Fec_Actualizacion datetime NULL
)
GO
-- Tipo_Documento (TRepFact_VentasXVendedorClienteFact.vb:54).
CREATE TABLE Tipo_Documento (
    Tipo_Nombre varchar(200) NULL,
    Tipo_Id int NULL,
    Emp_Id int NULL,
    Tipo_Nota varchar(200) NULL,
    Tipo_Cliente_Frecuente bit NULL,
    Tipo_Default bit NULL,
    Tipo_Permiso bit NULL,
    Tipo_Fec_Actualizacion datetime NULL
)
GO
-- Transporte (TRepInv_OrdenExteriorDetalle.vb:35).
CREATE TABLE Transporte (
    Transporte_Nombre varchar(200) NULL,
    Emp_Id int NULL,
    Transporte_Id int NULL,
    Transporte_Fec_Actualizacion datetime NULL
)
GO
-- Usuario (TRepFact_VentasXCajaFormas.vb:42).
CREATE TABLE Usuario (
    Usuario_Id int NULL,
    Usuario_Nombre varchar(200) NULL
)
GO
CREATE TABLE Bitacora_Ejecucion_Reporte (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Report_ID bigint NULL,
    Usuario_Id int NULL,
    Fec_Consulta datetime NULL,
    Bitacora_Fecha datetime NULL,
    Bodega_Id int NULL,
    Documento_Id bigint NULL,
    Documento_Tipo varchar(20) NULL
)
GO
CREATE TABLE Report_Bitacora_Accesos (
    Reporte_Id bigint NULL,
    Reporte_Nombre varchar(255) NULL,
    Usuario_Id int NULL,
    Modulo_Id int NULL,
    Menu_Id int NULL,
    Fecha datetime NULL
)
GO
CREATE TABLE Estadistica_Vta_Dia_Sucursal (
    Emp_Id int NOT NULL,
    Suc_Id int NOT NULL,
    Fecha_Id datetime NOT NULL,
    Estadistica_Clientes float NULL,
    Estadistica_Articulos float NULL,
    Estadistica_Precio_Gravado float NULL,
    Estadistica_Precio_Exento float NULL,
    Estadistica_Descuento float NULL,
    Estadistica_Impuesto float NULL,
    Estadistica_Gasto float NULL,
    Estadistica_Servicio float NULL,
    Estadistica_Costo float NULL,
    Estadistica_Descuento_Exento float NULL,
    Estadistica_Descuento_Gravado float NULL,
    Estadistica_Devoluciones float NULL,
    Estadistica_FP_Cheque float NULL,
    Estadistica_FP_Cupon float NULL,
    Estadistica_FP_Efectivo float NULL,
    Estadistica_FP_Monedero float NULL,
    Estadistica_FP_NotaCredito float NULL,
    Estadistica_FP_Tarjeta float NULL,
    Estadistica_Precio float NULL,
    Estadistica_Redondeo float NULL,
    Estadistica_Tipo_Cambio float NULL,
    PRIMARY KEY (Emp_Id, Suc_Id, Fecha_Id)
)
GO
