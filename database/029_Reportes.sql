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
    Aseguradora_Poliza_Afiliado_Id int IDENTITY(1,1) NOT NULL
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
    Detalle_Accion int NULL,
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
    Categoria_Id int NULL,
    Suc_Nombre varchar(200) NULL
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
    Tipo_Alerta_Id int NULL,
    Detalle_Alerta_Nombre varchar(200) NULL,
    Detalle_Tipo_Alerta_Nombre varchar(200) NULL,
    Detalle_Tipo_Alerta_Prioridad int NULL,
    Detalle_Alerta_Color varchar(200) NULL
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
    Bit_Precio_x_Empresa varchar(2) NULL,
    Bit_Costo_x_Empresa varchar(2) NULL,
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
    Consecutivo int IDENTITY(1,1) NOT NULL,
    Usuario_Id int NULL,
    SubCategoria4_Fec_Actualizacion datetime NULL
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
-- Counters and functions
-- The "Suc,Bod|Suc,Bod|" list of warehouses a report takes, as rows.
CREATE FUNCTION dbo.FN_Tabla_Bodega(@Lista varchar(max)) RETURNS TABLE AS RETURN (
    SELECT CAST(LEFT(value, CHARINDEX(',', value) - 1) AS int) AS Suc_Id,
           CAST(SUBSTRING(value, CHARINDEX(',', value) + 1, 20) AS int) AS Bod_Id
    FROM STRING_SPLIT(@Lista, '|') WHERE value <> ''
)
GO
-- Report procedures (029_WELVAVEXReportes; Rep_Ventas_x_Sucursal_Detallado_Tesoreria is 011's). Each
-- takes the parameters in the order its report class passes them. Lists (branches, warehouses,
-- articles...) come as one comma string; article codes may come quoted. Sales read the posted
-- invoices (Factura_*) and the tickets not yet posted (Ticket_*), as the query reports do.
CREATE PROCEDURE dbo.Rep_Ventas_x_Sucursal_Detallado @Emp_Id int, @Sucursales varchar(max), @Fecha_Inicio datetime, @Fecha_Fin datetime AS
BEGIN
    SET NOCOUNT ON;
    SELECT E.Emp_Id, E.Suc_Id, S.Suc_Nombre, CAST(E.Factura_Fecha AS date) AS Fecha, COUNT(*) AS Documentos,
        SUM(E.Factura_Articulos) AS Articulos, SUM(E.Factura_Exento) AS Exento, SUM(E.Factura_Gravado) AS Gravado,
        SUM(E.Factura_Descuento) AS Descuento, SUM(E.Factura_Impuesto) AS Impuesto, SUM(E.Factura_Costo) AS Costo,
        SUM(E.Factura_Total) AS Total
    FROM (SELECT Emp_Id, Suc_Id, Factura_Fecha, Factura_Articulos, Factura_Exento, Factura_Gravado, Factura_Descuento, Factura_Impuesto, Factura_Costo, Factura_Total FROM Factura_Encabezado
          UNION ALL SELECT Emp_Id, Suc_Id, Factura_Fecha, Factura_Articulos, Factura_Exento, Factura_Gravado, Factura_Descuento, Factura_Impuesto, Factura_Costo, Factura_Total FROM Ticket_Encabezado) E
    JOIN Sucursal S ON S.Emp_Id = E.Emp_Id AND S.Suc_Id = E.Suc_Id
    WHERE E.Emp_Id = @Emp_Id AND CAST(E.Suc_Id AS varchar(20)) IN (SELECT LTRIM(RTRIM(value)) FROM STRING_SPLIT(@Sucursales, ','))
      AND E.Factura_Fecha >= @Fecha_Inicio AND E.Factura_Fecha < DATEADD(day, 1, @Fecha_Fin)
    GROUP BY E.Emp_Id, E.Suc_Id, S.Suc_Nombre, CAST(E.Factura_Fecha AS date)
    ORDER BY E.Suc_Id, CAST(E.Factura_Fecha AS date)
END
GO
-- The branches the user may see (Seg_Sucursal_x_Usuario), their sales from @Fecha_Inicio to @Fecha_Fin
-- and the goal of the month (Sucursal_Meta), for the treasury projection (011 TSucursal.Tesoreria_Proyeccion_List).
CREATE PROCEDURE dbo.Rep_Ventas_x_Sucursal_Detallado_Tesoreria @Usuario_Id int, @Fecha_Inicio datetime, @Fecha_Fin datetime AS
BEGIN
    SET NOCOUNT ON;
    SELECT U.Emp_Id, U.Suc_Id, S.Suc_Nombre, ISNULL(M.Meta_Monto, 0) AS Meta_Monto, ISNULL(M.Meta_Dias_Habiles, 0) AS Meta_Dias_Habiles,
        ISNULL((SELECT SUM(E.Factura_Total) FROM (SELECT Emp_Id, Suc_Id, Factura_Fecha, Factura_Total FROM Factura_Encabezado
                  UNION ALL SELECT Emp_Id, Suc_Id, Factura_Fecha, Factura_Total FROM Ticket_Encabezado) E
                WHERE E.Emp_Id = U.Emp_Id AND E.Suc_Id = U.Suc_Id AND E.Factura_Fecha >= @Fecha_Inicio AND E.Factura_Fecha < DATEADD(day, 1, @Fecha_Fin)), 0) AS Venta
    FROM Seg_Sucursal_x_Usuario U
    JOIN Sucursal S ON S.Emp_Id = U.Emp_Id AND S.Suc_Id = U.Suc_Id
    LEFT JOIN Sucursal_Meta M ON M.Emp_Id = U.Emp_Id AND M.Suc_Id = U.Suc_Id
        AND CAST(M.Periodo AS varchar(10)) = CAST(YEAR(@Fecha_Inicio) * 100 + MONTH(@Fecha_Inicio) AS varchar(10))
    WHERE U.Usuario_Id = @Usuario_Id
    ORDER BY U.Emp_Id, U.Suc_Id
END
GO
-- Goals of the period per branch against its sales: R one row per branch, D one per branch and day.
CREATE PROCEDURE dbo.Rep_Fact_Metas_X_Sucursal @Emp_Id int, @Suc_Filtro varchar(max), @Periodo varchar(10), @TipoR varchar(1) AS
BEGIN
    SET NOCOUNT ON;
    IF @TipoR = 'D'
        SELECT M.Emp_Id, M.Suc_Id, S.Suc_Nombre, M.Periodo, CAST(E.Factura_Fecha AS date) AS Fecha, M.Meta_Monto,
            CASE WHEN ISNULL(M.Meta_Dias_Habiles, 0) = 0 THEN M.Meta_Monto ELSE M.Meta_Monto / M.Meta_Dias_Habiles END AS Meta_Diaria,
            SUM(E.Factura_Total) AS Venta
        FROM Sucursal_Meta M
        JOIN Sucursal S ON S.Emp_Id = M.Emp_Id AND S.Suc_Id = M.Suc_Id
        JOIN (SELECT Emp_Id, Suc_Id, Factura_Fecha, Factura_Total FROM Factura_Encabezado
              UNION ALL SELECT Emp_Id, Suc_Id, Factura_Fecha, Factura_Total FROM Ticket_Encabezado) E
            ON E.Emp_Id = M.Emp_Id AND E.Suc_Id = M.Suc_Id AND CAST(YEAR(E.Factura_Fecha) * 100 + MONTH(E.Factura_Fecha) AS varchar(10)) = CAST(M.Periodo AS varchar(10))
        WHERE M.Emp_Id = @Emp_Id AND CAST(M.Periodo AS varchar(10)) = @Periodo
          AND CAST(M.Suc_Id AS varchar(20)) IN (SELECT LTRIM(RTRIM(value)) FROM STRING_SPLIT(@Suc_Filtro, ','))
        GROUP BY M.Emp_Id, M.Suc_Id, S.Suc_Nombre, M.Periodo, CAST(E.Factura_Fecha AS date), M.Meta_Monto, M.Meta_Dias_Habiles
        ORDER BY M.Suc_Id, CAST(E.Factura_Fecha AS date)
    ELSE
        SELECT M.Emp_Id, M.Suc_Id, S.Suc_Nombre, M.Periodo, M.Meta_Monto, M.Meta_Dias_Habiles,
            ISNULL(SUM(E.Factura_Total), 0) AS Venta,
            CASE WHEN ISNULL(M.Meta_Monto, 0) = 0 THEN 0 ELSE ISNULL(SUM(E.Factura_Total), 0) * 100 / M.Meta_Monto END AS Porc_Cumplimiento
        FROM Sucursal_Meta M
        JOIN Sucursal S ON S.Emp_Id = M.Emp_Id AND S.Suc_Id = M.Suc_Id
        LEFT JOIN (SELECT Emp_Id, Suc_Id, Factura_Fecha, Factura_Total FROM Factura_Encabezado
              UNION ALL SELECT Emp_Id, Suc_Id, Factura_Fecha, Factura_Total FROM Ticket_Encabezado) E
            ON E.Emp_Id = M.Emp_Id AND E.Suc_Id = M.Suc_Id AND CAST(YEAR(E.Factura_Fecha) * 100 + MONTH(E.Factura_Fecha) AS varchar(10)) = CAST(M.Periodo AS varchar(10))
        WHERE M.Emp_Id = @Emp_Id AND CAST(M.Periodo AS varchar(10)) = @Periodo
          AND CAST(M.Suc_Id AS varchar(20)) IN (SELECT LTRIM(RTRIM(value)) FROM STRING_SPLIT(@Suc_Filtro, ','))
        GROUP BY M.Emp_Id, M.Suc_Id, S.Suc_Nombre, M.Periodo, M.Meta_Monto, M.Meta_Dias_Habiles
        ORDER BY M.Suc_Id
END
GO
-- Sales per seller with the commission the seller has at the branch (COMI_Comision_X_Vendedor.Porcentaje_Contado);
-- @Detallado 'True' lists each document, otherwise one row per seller.
CREATE PROCEDURE dbo.Rep_Fact_Comision_Vendedor @Emp_Id int, @Sucursales varchar(max), @Vendedores varchar(max), @Fecha_Inicio datetime, @Fecha_Fin datetime, @Detallado varchar(10) AS
BEGIN
    SET NOCOUNT ON;
    IF @Detallado = 'True'
        SELECT C.Emp_Id, C.Suc_Id, C.Vendedor_Id, C.Vendedor_Nombre, C.TipoDoc_Id, C.Caja_Id, C.Factura_Id, C.Factura_Fecha, C.Venta,
            C.Porcentaje, C.Venta * C.Porcentaje / 100 AS Comision
        FROM (SELECT E.Emp_Id, E.Suc_Id, E.Vendedor_Id, E.Factura_Vendedor AS Vendedor_Nombre, E.TipoDoc_Id, E.Caja_Id, E.Factura_Id, E.Factura_Fecha,
                     E.Factura_Total - E.Factura_Impuesto AS Venta,
                     ISNULL((SELECT MAX(V.Porcentaje_Contado) FROM COMI_Comision_X_Vendedor V
                             WHERE V.Emp_Id = E.Emp_Id AND V.Suc_Id = E.Suc_Id AND V.Vendedor_Id = E.Vendedor_Id), 0) AS Porcentaje
              FROM (SELECT Emp_Id, Suc_Id, Caja_Id, TipoDoc_Id, Factura_Id, Factura_Fecha, Vendedor_Id, Factura_Vendedor, Factura_Impuesto, Factura_Total FROM Factura_Encabezado
                    UNION ALL SELECT Emp_Id, Suc_Id, Caja_Id, TipoDoc_Id, Factura_Id, Factura_Fecha, Vendedor_Id, Factura_Vendedor, Factura_Impuesto, Factura_Total FROM Ticket_Encabezado) E
              WHERE E.Emp_Id = @Emp_Id AND CAST(E.Suc_Id AS varchar(20)) IN (SELECT LTRIM(RTRIM(value)) FROM STRING_SPLIT(@Sucursales, ','))
                AND CAST(E.Vendedor_Id AS varchar(20)) IN (SELECT LTRIM(RTRIM(value)) FROM STRING_SPLIT(@Vendedores, ','))
                AND E.Factura_Fecha >= @Fecha_Inicio AND E.Factura_Fecha < DATEADD(day, 1, @Fecha_Fin)) C
        ORDER BY C.Vendedor_Id, C.Factura_Fecha
    ELSE
        SELECT C.Emp_Id, C.Vendedor_Id, MAX(C.Vendedor_Nombre) AS Vendedor_Nombre, COUNT(*) AS Documentos, SUM(C.Venta) AS Venta,
            SUM(C.Venta * C.Porcentaje / 100) AS Comision
        FROM (SELECT E.Emp_Id, E.Vendedor_Id, E.Factura_Vendedor AS Vendedor_Nombre, E.Factura_Total - E.Factura_Impuesto AS Venta,
                     ISNULL((SELECT MAX(V.Porcentaje_Contado) FROM COMI_Comision_X_Vendedor V
                             WHERE V.Emp_Id = E.Emp_Id AND V.Suc_Id = E.Suc_Id AND V.Vendedor_Id = E.Vendedor_Id), 0) AS Porcentaje
              FROM (SELECT Emp_Id, Suc_Id, Factura_Fecha, Vendedor_Id, Factura_Vendedor, Factura_Impuesto, Factura_Total FROM Factura_Encabezado
                    UNION ALL SELECT Emp_Id, Suc_Id, Factura_Fecha, Vendedor_Id, Factura_Vendedor, Factura_Impuesto, Factura_Total FROM Ticket_Encabezado) E
              WHERE E.Emp_Id = @Emp_Id AND CAST(E.Suc_Id AS varchar(20)) IN (SELECT LTRIM(RTRIM(value)) FROM STRING_SPLIT(@Sucursales, ','))
                AND CAST(E.Vendedor_Id AS varchar(20)) IN (SELECT LTRIM(RTRIM(value)) FROM STRING_SPLIT(@Vendedores, ','))
                AND E.Factura_Fecha >= @Fecha_Inicio AND E.Factura_Fecha < DATEADD(day, 1, @Fecha_Fin)) C
        GROUP BY C.Emp_Id, C.Vendedor_Id
        ORDER BY C.Vendedor_Id
END
GO
-- Profit per route: the sales to the customers of each route (INV_Ruta_Cliente); @Ruta_Id 0 takes every route.
CREATE PROCEDURE dbo.Rep_Fact_Utilidad_x_Ruta @Emp_Id int, @Sucursales varchar(max), @Ruta_Id int, @Fecha_Inicio datetime, @Fecha_Fin datetime AS
BEGIN
    SET NOCOUNT ON;
    SELECT R.Emp_Id, R.Ruta_Id, E.Suc_Id, E.Cliente_Id, MAX(E.Factura_Cliente) AS Cliente_Nombre, COUNT(*) AS Documentos,
        SUM(E.Factura_Total - E.Factura_Impuesto) AS Venta, SUM(E.Factura_Costo) AS Costo,
        SUM(E.Factura_Total - E.Factura_Impuesto - E.Factura_Costo) AS Utilidad
    FROM INV_Ruta_Cliente R
    JOIN (SELECT Emp_Id, Suc_Id, Factura_Fecha, Cliente_Id, Factura_Cliente, Factura_Costo, Factura_Impuesto, Factura_Total FROM Factura_Encabezado
          UNION ALL SELECT Emp_Id, Suc_Id, Factura_Fecha, Cliente_Id, Factura_Cliente, Factura_Costo, Factura_Impuesto, Factura_Total FROM Ticket_Encabezado) E
        ON E.Emp_Id = R.Emp_Id AND E.Cliente_Id = R.Cliente_Id
    WHERE R.Emp_Id = @Emp_Id AND (@Ruta_Id = 0 OR R.Ruta_Id = @Ruta_Id)
      AND CAST(E.Suc_Id AS varchar(20)) IN (SELECT LTRIM(RTRIM(value)) FROM STRING_SPLIT(@Sucursales, ','))
      AND E.Factura_Fecha >= @Fecha_Inicio AND E.Factura_Fecha < @Fecha_Fin
    GROUP BY R.Emp_Id, R.Ruta_Id, E.Suc_Id, E.Cliente_Id
    ORDER BY R.Ruta_Id, E.Cliente_Id
END
GO
-- Sales per zone of the branch and article; @Articulos ' ' takes every article.
CREATE PROCEDURE dbo.Rep_Fact_Ventas_x_Zona @Emp_Id int, @Zonas varchar(max), @Articulos varchar(max), @Fecha_Inicio datetime, @Fecha_Fin datetime AS
BEGIN
    SET NOCOUNT ON;
    SELECT S.Emp_Id, S.Zona_Id, Z.Zona_Nombre, D.Articulo_Id, A.Articulo_Nombre, SUM(D.Detalle_Cantidad) AS Cantidad,
        SUM(D.Detalle_Total) AS Venta, SUM(D.Detalle_Cantidad * D.Detalle_Costo_Unitario) AS Costo
    FROM (SELECT Emp_Id, Suc_Id, Caja_Id, TipoDoc_Id, Factura_Id, Articulo_Id, Detalle_Cantidad, Detalle_Costo_Unitario, Detalle_Total FROM Factura_Detalle
          UNION ALL SELECT Emp_Id, Suc_Id, Caja_Id, TipoDoc_Id, Factura_Id, Articulo_Id, Detalle_Cantidad, Detalle_Costo_Unitario, Detalle_Total FROM Ticket_Detalle) D
    JOIN (SELECT Emp_Id, Suc_Id, Caja_Id, TipoDoc_Id, Factura_Id, Factura_Fecha FROM Factura_Encabezado
          UNION ALL SELECT Emp_Id, Suc_Id, Caja_Id, TipoDoc_Id, Factura_Id, Factura_Fecha FROM Ticket_Encabezado) E
        ON E.Emp_Id = D.Emp_Id AND E.Suc_Id = D.Suc_Id AND E.Caja_Id = D.Caja_Id AND E.TipoDoc_Id = D.TipoDoc_Id AND E.Factura_Id = D.Factura_Id
    JOIN Sucursal S ON S.Emp_Id = D.Emp_Id AND S.Suc_Id = D.Suc_Id
    LEFT JOIN Zona Z ON Z.Emp_Id = S.Emp_Id AND Z.Zona_Id = S.Zona_Id
    JOIN Articulo A ON A.Emp_Id = D.Emp_Id AND A.Articulo_Id = D.Articulo_Id
    WHERE D.Emp_Id = @Emp_Id AND CAST(S.Zona_Id AS varchar(20)) IN (SELECT LTRIM(RTRIM(value)) FROM STRING_SPLIT(@Zonas, ','))
      AND (LTRIM(RTRIM(@Articulos)) = '' OR D.Articulo_Id IN (SELECT LTRIM(RTRIM(REPLACE(value, '''', ''))) FROM STRING_SPLIT(@Articulos, ',')))
      AND E.Factura_Fecha >= @Fecha_Inicio AND E.Factura_Fecha < DATEADD(day, 1, @Fecha_Fin)
    GROUP BY S.Emp_Id, S.Zona_Id, Z.Zona_Nombre, D.Articulo_Id, A.Articulo_Nombre
    ORDER BY S.Zona_Id, D.Articulo_Id
END
GO
-- Sales per tax (the Impuesto whose rate the line carries); @Excentos 1 adds the untaxed lines. The
-- caller passes the day after the last one.
CREATE PROCEDURE dbo.Rep_VentasXTipoImpuesto @Emp_Id int, @Sucursales varchar(max), @Impuestos varchar(max), @Fecha_Inicio datetime, @Fecha_Fin datetime, @Excentos int AS
BEGIN
    SET NOCOUNT ON;
    SELECT D.Emp_Id, D.Suc_Id, S.Suc_Nombre, ISNULL(I.Impuesto_Id, 0) AS Impuesto_Id, ISNULL(I.Impuesto_Nombre, 'EXENTO') AS Impuesto_Nombre,
        D.Detalle_Impuesto_Porc AS Impuesto_Porcentaje, SUM(D.Detalle_Total - D.Detalle_Impuesto_Monto) AS Venta_Neta,
        SUM(D.Detalle_Impuesto_Monto) AS Impuesto, SUM(D.Detalle_Total) AS Venta_Total
    FROM (SELECT Emp_Id, Suc_Id, Caja_Id, TipoDoc_Id, Factura_Id, Detalle_Impuesto_Porc, Detalle_Impuesto_Monto, Detalle_Total FROM Factura_Detalle
          UNION ALL SELECT Emp_Id, Suc_Id, Caja_Id, TipoDoc_Id, Factura_Id, Detalle_Impuesto_Porc, Detalle_Impuesto_Monto, Detalle_Total FROM Ticket_Detalle) D
    JOIN (SELECT Emp_Id, Suc_Id, Caja_Id, TipoDoc_Id, Factura_Id, Factura_Fecha FROM Factura_Encabezado
          UNION ALL SELECT Emp_Id, Suc_Id, Caja_Id, TipoDoc_Id, Factura_Id, Factura_Fecha FROM Ticket_Encabezado) E
        ON E.Emp_Id = D.Emp_Id AND E.Suc_Id = D.Suc_Id AND E.Caja_Id = D.Caja_Id AND E.TipoDoc_Id = D.TipoDoc_Id AND E.Factura_Id = D.Factura_Id
    JOIN Sucursal S ON S.Emp_Id = D.Emp_Id AND S.Suc_Id = D.Suc_Id
    LEFT JOIN Impuesto I ON I.Emp_Id = D.Emp_Id AND I.Impuesto_Porcentaje = D.Detalle_Impuesto_Porc AND D.Detalle_Impuesto_Porc <> 0
    WHERE D.Emp_Id = @Emp_Id AND CAST(D.Suc_Id AS varchar(20)) IN (SELECT LTRIM(RTRIM(value)) FROM STRING_SPLIT(@Sucursales, ','))
      AND E.Factura_Fecha >= @Fecha_Inicio AND E.Factura_Fecha < @Fecha_Fin
      AND (CAST(I.Impuesto_Id AS varchar(20)) IN (SELECT LTRIM(RTRIM(value)) FROM STRING_SPLIT(@Impuestos, ','))
           OR (@Excentos = 1 AND ISNULL(D.Detalle_Impuesto_Porc, 0) = 0))
    GROUP BY D.Emp_Id, D.Suc_Id, S.Suc_Nombre, I.Impuesto_Id, I.Impuesto_Nombre, D.Detalle_Impuesto_Porc
    ORDER BY D.Suc_Id, D.Detalle_Impuesto_Porc
END
GO
-- Sales per seller and department of the article (the detail adds the article); an empty seller list takes all.
CREATE PROCEDURE dbo.Rep_VentasXVendedorDepa @Emp_Id int, @Sucursales varchar(max), @Fecha_Inicio datetime, @Fecha_Fin datetime, @Vendedores varchar(max) AS
BEGIN
    SET NOCOUNT ON;
    SELECT E.Emp_Id, E.Vendedor_Id, MAX(E.Factura_Vendedor) AS Vendedor_Nombre, A.Depto_Id, MAX(P.Depto_Nombre) AS Depto_Nombre,
        SUM(D.Detalle_Cantidad) AS Cantidad, SUM(D.Detalle_Total - D.Detalle_Impuesto_Monto) AS Venta, SUM(D.Detalle_Total) AS Venta_Total
    FROM (SELECT Emp_Id, Suc_Id, Caja_Id, TipoDoc_Id, Factura_Id, Articulo_Id, Detalle_Cantidad, Detalle_Impuesto_Monto, Detalle_Total FROM Factura_Detalle
          UNION ALL SELECT Emp_Id, Suc_Id, Caja_Id, TipoDoc_Id, Factura_Id, Articulo_Id, Detalle_Cantidad, Detalle_Impuesto_Monto, Detalle_Total FROM Ticket_Detalle) D
    JOIN (SELECT Emp_Id, Suc_Id, Caja_Id, TipoDoc_Id, Factura_Id, Factura_Fecha, Vendedor_Id, Factura_Vendedor FROM Factura_Encabezado
          UNION ALL SELECT Emp_Id, Suc_Id, Caja_Id, TipoDoc_Id, Factura_Id, Factura_Fecha, Vendedor_Id, Factura_Vendedor FROM Ticket_Encabezado) E
        ON E.Emp_Id = D.Emp_Id AND E.Suc_Id = D.Suc_Id AND E.Caja_Id = D.Caja_Id AND E.TipoDoc_Id = D.TipoDoc_Id AND E.Factura_Id = D.Factura_Id
    JOIN Articulo A ON A.Emp_Id = D.Emp_Id AND A.Articulo_Id = D.Articulo_Id
    LEFT JOIN Departamento P ON P.Emp_Id = A.Emp_Id AND P.Depto_Id = A.Depto_Id
    WHERE D.Emp_Id = @Emp_Id AND CAST(D.Suc_Id AS varchar(20)) IN (SELECT LTRIM(RTRIM(value)) FROM STRING_SPLIT(@Sucursales, ','))
      AND (LTRIM(RTRIM(@Vendedores)) = '' OR CAST(E.Vendedor_Id AS varchar(20)) IN (SELECT LTRIM(RTRIM(value)) FROM STRING_SPLIT(@Vendedores, ',')))
      AND E.Factura_Fecha >= @Fecha_Inicio AND E.Factura_Fecha < @Fecha_Fin
    GROUP BY E.Emp_Id, E.Vendedor_Id, A.Depto_Id
    ORDER BY E.Vendedor_Id, A.Depto_Id
END
GO
CREATE PROCEDURE dbo.Rep_VentasXVendedorDepa_Detalle @Emp_Id int, @Sucursales varchar(max), @Fecha_Inicio datetime, @Fecha_Fin datetime, @Vendedores varchar(max) AS
BEGIN
    SET NOCOUNT ON;
    SELECT E.Emp_Id, E.Vendedor_Id, MAX(E.Factura_Vendedor) AS Vendedor_Nombre, A.Depto_Id, MAX(P.Depto_Nombre) AS Depto_Nombre,
        D.Articulo_Id, MAX(A.Articulo_Nombre) AS Articulo_Nombre,
        SUM(D.Detalle_Cantidad) AS Cantidad, SUM(D.Detalle_Total - D.Detalle_Impuesto_Monto) AS Venta, SUM(D.Detalle_Total) AS Venta_Total
    FROM (SELECT Emp_Id, Suc_Id, Caja_Id, TipoDoc_Id, Factura_Id, Articulo_Id, Detalle_Cantidad, Detalle_Impuesto_Monto, Detalle_Total FROM Factura_Detalle
          UNION ALL SELECT Emp_Id, Suc_Id, Caja_Id, TipoDoc_Id, Factura_Id, Articulo_Id, Detalle_Cantidad, Detalle_Impuesto_Monto, Detalle_Total FROM Ticket_Detalle) D
    JOIN (SELECT Emp_Id, Suc_Id, Caja_Id, TipoDoc_Id, Factura_Id, Factura_Fecha, Vendedor_Id, Factura_Vendedor FROM Factura_Encabezado
          UNION ALL SELECT Emp_Id, Suc_Id, Caja_Id, TipoDoc_Id, Factura_Id, Factura_Fecha, Vendedor_Id, Factura_Vendedor FROM Ticket_Encabezado) E
        ON E.Emp_Id = D.Emp_Id AND E.Suc_Id = D.Suc_Id AND E.Caja_Id = D.Caja_Id AND E.TipoDoc_Id = D.TipoDoc_Id AND E.Factura_Id = D.Factura_Id
    JOIN Articulo A ON A.Emp_Id = D.Emp_Id AND A.Articulo_Id = D.Articulo_Id
    LEFT JOIN Departamento P ON P.Emp_Id = A.Emp_Id AND P.Depto_Id = A.Depto_Id
    WHERE D.Emp_Id = @Emp_Id AND CAST(D.Suc_Id AS varchar(20)) IN (SELECT LTRIM(RTRIM(value)) FROM STRING_SPLIT(@Sucursales, ','))
      AND (LTRIM(RTRIM(@Vendedores)) = '' OR CAST(E.Vendedor_Id AS varchar(20)) IN (SELECT LTRIM(RTRIM(value)) FROM STRING_SPLIT(@Vendedores, ',')))
      AND E.Factura_Fecha >= @Fecha_Inicio AND E.Factura_Fecha < @Fecha_Fin
    GROUP BY E.Emp_Id, E.Vendedor_Id, A.Depto_Id, D.Articulo_Id
    ORDER BY E.Vendedor_Id, A.Depto_Id, D.Articulo_Id
END
GO
-- Sales of the articles of each supplier (Articulo_x_Proveedor); empty article list takes every article.
CREATE PROCEDURE dbo.Rep_Ventas_x_Proveedor @Emp_Id int, @Proveedores varchar(max), @Articulos varchar(max), @Fecha_Inicio datetime, @Fecha_Fin datetime, @Sucursales varchar(max) AS
BEGIN
    SET NOCOUNT ON;
    SELECT X.Emp_Id, X.Prov_Id, MAX(P.Prov_Nombre) AS Prov_Nombre, D.Suc_Id, D.Articulo_Id, MAX(A.Articulo_Nombre) AS Articulo_Nombre,
        SUM(D.Detalle_Cantidad) AS Cantidad, SUM(D.Detalle_Cantidad * D.Detalle_Costo_Unitario) AS Costo,
        SUM(D.Detalle_Total - D.Detalle_Impuesto_Monto) AS Venta, SUM(D.Detalle_Total) AS Venta_Total
    FROM (SELECT Emp_Id, Suc_Id, Caja_Id, TipoDoc_Id, Factura_Id, Articulo_Id, Detalle_Cantidad, Detalle_Costo_Unitario, Detalle_Impuesto_Monto, Detalle_Total FROM Factura_Detalle
          UNION ALL SELECT Emp_Id, Suc_Id, Caja_Id, TipoDoc_Id, Factura_Id, Articulo_Id, Detalle_Cantidad, Detalle_Costo_Unitario, Detalle_Impuesto_Monto, Detalle_Total FROM Ticket_Detalle) D
    JOIN (SELECT Emp_Id, Suc_Id, Caja_Id, TipoDoc_Id, Factura_Id, Factura_Fecha FROM Factura_Encabezado
          UNION ALL SELECT Emp_Id, Suc_Id, Caja_Id, TipoDoc_Id, Factura_Id, Factura_Fecha FROM Ticket_Encabezado) E
        ON E.Emp_Id = D.Emp_Id AND E.Suc_Id = D.Suc_Id AND E.Caja_Id = D.Caja_Id AND E.TipoDoc_Id = D.TipoDoc_Id AND E.Factura_Id = D.Factura_Id
    JOIN Articulo_x_Proveedor X ON X.Emp_Id = D.Emp_Id AND X.Articulo_Id = D.Articulo_Id
    JOIN Articulo A ON A.Emp_Id = D.Emp_Id AND A.Articulo_Id = D.Articulo_Id
    LEFT JOIN Proveedor P ON P.Emp_Id = X.Emp_Id AND P.Prov_Id = X.Prov_Id
    WHERE D.Emp_Id = @Emp_Id AND CAST(X.Prov_Id AS varchar(20)) IN (SELECT LTRIM(RTRIM(REPLACE(value, '''', ''))) FROM STRING_SPLIT(@Proveedores, ','))
      AND (LTRIM(RTRIM(@Articulos)) = '' OR D.Articulo_Id IN (SELECT LTRIM(RTRIM(REPLACE(value, '''', ''))) FROM STRING_SPLIT(@Articulos, ',')))
      AND CAST(D.Suc_Id AS varchar(20)) IN (SELECT LTRIM(RTRIM(value)) FROM STRING_SPLIT(@Sucursales, ','))
      AND E.Factura_Fecha >= @Fecha_Inicio AND E.Factura_Fecha < DATEADD(day, 1, @Fecha_Fin)
    GROUP BY X.Emp_Id, X.Prov_Id, D.Suc_Id, D.Articulo_Id
    ORDER BY X.Prov_Id, D.Suc_Id, D.Articulo_Id
END
GO
-- An event (Evento_Encabezado) with its type name.
CREATE PROCEDURE dbo.Rep_Evento @Emp_Id int, @Evento_Id int AS
BEGIN
    SET NOCOUNT ON;
    SELECT E.Emp_Id, E.Evento_Id, E.Evento_Tipo_Id, T.Evento_Nombre AS Evento_Tipo_Nombre, E.Cliente_Id, E.Evento_Cliente_Nombre,
        E.Evento_Cliente_Identificacion, E.Evento_Cliente_Email, E.Evento_Cliente_Telefono_Movil, E.Evento_Cliente_Telefono_Casa,
        E.Evento_Cliente_Telefono_Trabajo, E.Evento_Descripcion, E.Evento_Fecha, E.Evento_Estado, E.Evento_Fecha_Creacion
    FROM Evento_Encabezado E
    LEFT JOIN Evento_Tipo T ON T.Emp_Id = E.Emp_Id AND T.Evento_Tipo_Id = E.Evento_Tipo_Id
    WHERE E.Emp_Id = @Emp_Id AND E.Evento_Id = @Evento_Id
END
GO
-- Till closings opened in the range, one row each; Agrupador_Id/Agrupador_Nombre carry the branch (SUC),
-- the cashier (CAJERO) or the till (CAJA) the report groups them by.
CREATE PROCEDURE dbo.Rep_Caja_Cierre_x_Cierre @Emp_Id int, @Sucursales varchar(max), @Fecha_Inicio datetime, @Fecha_Fin datetime, @Tipo varchar(10) AS
BEGIN
    SET NOCOUNT ON;
    SELECT C.Emp_Id, C.Suc_Id, S.Suc_Nombre, C.Caja_Id, K.Caja_Nombre, C.Usuario_Id, U.Usuario_Nombre, C.Operacion_Id, C.Cierre_Id,
        C.Cierre_Fecha_Apertura, C.Cierre_Fecha_Cierre, C.Cierre_Estado, C.Cierre_Articulos, C.Cierre_Costo, C.Cierre_Exento,
        C.Cierre_Gravado, C.Cierre_Subtotal, C.Cierre_Descuento, C.Cierre_Impuesto, C.Cierre_Total, C.Cierre_FP_Efectivo,
        C.Cierre_FP_Tarjeta, C.Cierre_FP_Cheque, C.Cierre_FP_Cupon, C.Cierre_FP_Monedero, C.Cierre_FP_NotaCredito,
        CASE @Tipo WHEN 'CAJERO' THEN C.Usuario_Id WHEN 'CAJA' THEN C.Caja_Id ELSE C.Suc_Id END AS Agrupador_Id,
        CASE @Tipo WHEN 'CAJERO' THEN U.Usuario_Nombre WHEN 'CAJA' THEN K.Caja_Nombre ELSE S.Suc_Nombre END AS Agrupador_Nombre
    FROM Caja_Cierre C
    JOIN Sucursal S ON S.Emp_Id = C.Emp_Id AND S.Suc_Id = C.Suc_Id
    LEFT JOIN Caja K ON K.Emp_Id = C.Emp_Id AND K.Suc_Id = C.Suc_Id AND K.Caja_Id = C.Caja_Id
    LEFT JOIN Seg_Usuario U ON U.Usuario_Id = C.Usuario_Id
    WHERE C.Emp_Id = @Emp_Id AND CAST(C.Suc_Id AS varchar(20)) IN (SELECT LTRIM(RTRIM(value)) FROM STRING_SPLIT(@Sucursales, ','))
      AND C.Cierre_Fecha_Apertura >= @Fecha_Inicio AND C.Cierre_Fecha_Apertura < DATEADD(day, 1, @Fecha_Fin)
    ORDER BY Agrupador_Id, C.Suc_Id, C.Caja_Id, C.Cierre_Id
END
GO
-- The sale documents of the till closings opened in the range.
CREATE PROCEDURE dbo.Rep_Caja_Cierre_Detallado_Documentos @Emp_Id int, @Sucursales varchar(max), @Fecha_Inicio datetime, @Fecha_Fin datetime AS
BEGIN
    SET NOCOUNT ON;
    SELECT C.Emp_Id, C.Suc_Id, S.Suc_Nombre, C.Caja_Id, C.Cierre_Id, C.Usuario_Id, C.Cierre_Fecha_Apertura, C.Cierre_Fecha_Cierre,
        E.TipoDoc_Id, E.Factura_Id, E.Factura_Fecha, E.Cliente_Id, E.Factura_Cliente, E.Factura_Subtotal, E.Factura_Descuento,
        E.Factura_Impuesto, E.Factura_Total, E.Factura_FP_Efectivo, E.Factura_FP_Tarjeta, E.Factura_FP_Cheque, E.Factura_FP_Cupon,
        E.Factura_FP_Monedero, E.Factura_FP_NotaCredito
    FROM Caja_Cierre C
    JOIN Sucursal S ON S.Emp_Id = C.Emp_Id AND S.Suc_Id = C.Suc_Id
    JOIN (SELECT Emp_Id, Suc_Id, Caja_Id, Cierre_Id, TipoDoc_Id, Factura_Id, Factura_Fecha, Cliente_Id, Factura_Cliente, Factura_Subtotal, Factura_Descuento, Factura_Impuesto, Factura_Total,
                 Factura_FP_Efectivo, Factura_FP_Tarjeta, Factura_FP_Cheque, Factura_FP_Cupon, Factura_FP_Monedero, Factura_FP_NotaCredito FROM Factura_Encabezado
          UNION ALL SELECT Emp_Id, Suc_Id, Caja_Id, Cierre_Id, TipoDoc_Id, Factura_Id, Factura_Fecha, Cliente_Id, Factura_Cliente, Factura_Subtotal, Factura_Descuento, Factura_Impuesto, Factura_Total,
                 Factura_FP_Efectivo, Factura_FP_Tarjeta, Factura_FP_Cheque, Factura_FP_Cupon, Factura_FP_Monedero, Factura_FP_NotaCredito FROM Ticket_Encabezado) E
        ON E.Emp_Id = C.Emp_Id AND E.Suc_Id = C.Suc_Id AND E.Caja_Id = C.Caja_Id AND E.Cierre_Id = C.Cierre_Id
    WHERE C.Emp_Id = @Emp_Id AND CAST(C.Suc_Id AS varchar(20)) IN (SELECT LTRIM(RTRIM(value)) FROM STRING_SPLIT(@Sucursales, ','))
      AND C.Cierre_Fecha_Apertura >= @Fecha_Inicio AND C.Cierre_Fecha_Apertura < DATEADD(day, 1, @Fecha_Fin)
    ORDER BY C.Suc_Id, C.Caja_Id, C.Cierre_Id, E.Factura_Id
END
GO
-- The till closings of one day, one row per till closing; the totals, one row per branch.
CREATE PROCEDURE dbo.Rep_Cierre_Caja_Diario_2 @Emp_Id int, @Sucursales varchar(max), @Fecha datetime AS
BEGIN
    SET NOCOUNT ON;
    SELECT C.Emp_Id, C.Suc_Id, S.Suc_Nombre, C.Caja_Id, C.Cierre_Id, C.Usuario_Id, U.Usuario_Nombre, C.Cierre_Fecha_Apertura,
        C.Cierre_Fecha_Cierre, C.Cierre_Estado, C.Cierre_Articulos, C.Cierre_Exento, C.Cierre_Gravado, C.Cierre_Descuento,
        C.Cierre_Impuesto, C.Cierre_Total, C.Cierre_FP_Efectivo, C.Cierre_FP_Tarjeta, C.Cierre_FP_Cheque, C.Cierre_FP_Cupon,
        C.Cierre_FP_Monedero, C.Cierre_FP_NotaCredito
    FROM Caja_Cierre C
    JOIN Sucursal S ON S.Emp_Id = C.Emp_Id AND S.Suc_Id = C.Suc_Id
    LEFT JOIN Seg_Usuario U ON U.Usuario_Id = C.Usuario_Id
    WHERE C.Emp_Id = @Emp_Id AND CAST(C.Suc_Id AS varchar(20)) IN (SELECT LTRIM(RTRIM(value)) FROM STRING_SPLIT(@Sucursales, ','))
      AND C.Cierre_Fecha_Apertura >= CAST(@Fecha AS date) AND C.Cierre_Fecha_Apertura < DATEADD(day, 1, CAST(@Fecha AS date))
    ORDER BY C.Suc_Id, C.Caja_Id, C.Cierre_Id
END
GO
CREATE PROCEDURE dbo.Rep_Cierre_Caja_Diario_Totales @Emp_Id int, @Sucursales varchar(max), @Fecha datetime AS
BEGIN
    SET NOCOUNT ON;
    SELECT C.Emp_Id, C.Suc_Id, S.Suc_Nombre, COUNT(*) AS Cierres, SUM(C.Cierre_Articulos) AS Cierre_Articulos,
        SUM(C.Cierre_Exento) AS Cierre_Exento, SUM(C.Cierre_Gravado) AS Cierre_Gravado, SUM(C.Cierre_Descuento) AS Cierre_Descuento,
        SUM(C.Cierre_Impuesto) AS Cierre_Impuesto, SUM(C.Cierre_Total) AS Cierre_Total, SUM(C.Cierre_FP_Efectivo) AS Cierre_FP_Efectivo,
        SUM(C.Cierre_FP_Tarjeta) AS Cierre_FP_Tarjeta, SUM(C.Cierre_FP_Cheque) AS Cierre_FP_Cheque, SUM(C.Cierre_FP_Cupon) AS Cierre_FP_Cupon,
        SUM(C.Cierre_FP_Monedero) AS Cierre_FP_Monedero, SUM(C.Cierre_FP_NotaCredito) AS Cierre_FP_NotaCredito
    FROM Caja_Cierre C
    JOIN Sucursal S ON S.Emp_Id = C.Emp_Id AND S.Suc_Id = C.Suc_Id
    WHERE C.Emp_Id = @Emp_Id AND CAST(C.Suc_Id AS varchar(20)) IN (SELECT LTRIM(RTRIM(value)) FROM STRING_SPLIT(@Sucursales, ','))
      AND C.Cierre_Fecha_Apertura >= CAST(@Fecha AS date) AND C.Cierre_Fecha_Apertura < DATEADD(day, 1, CAST(@Fecha AS date))
    GROUP BY C.Emp_Id, C.Suc_Id, S.Suc_Nombre
    ORDER BY C.Suc_Id
END
GO
-- Manual deposit adjustments of the range, of the banks listed.
CREATE PROCEDURE dbo.Rep_Depositos_AjusteManuales @Emp_Id int, @Sucursales varchar(max), @Fecha_Inicio datetime, @Fecha_Fin datetime, @Bancos varchar(max) AS
BEGIN
    SET NOCOUNT ON;
    SELECT A.Emp_Id, A.Suc_Id, S.Suc_Nombre, A.Ajuste_Id, A.Ajuste_Numero, A.Ajuste_Fecha, A.Ajuste_Tipo, A.Ajuste_Descripcion,
        A.Ajuste_Total, A.Ajuste_Estado, A.Banco_Id, A.Moneda_Id, A.Usuario_Id
    FROM Deposito_AjusteManual A
    JOIN Sucursal S ON S.Emp_Id = A.Emp_Id AND S.Suc_Id = A.Suc_Id
    WHERE A.Emp_Id = @Emp_Id AND CAST(A.Suc_Id AS varchar(20)) IN (SELECT LTRIM(RTRIM(value)) FROM STRING_SPLIT(@Sucursales, ','))
      AND CAST(A.Banco_Id AS varchar(20)) IN (SELECT LTRIM(RTRIM(REPLACE(value, '''', ''))) FROM STRING_SPLIT(@Bancos, ','))
      AND A.Ajuste_Fecha >= @Fecha_Inicio AND A.Ajuste_Fecha < DATEADD(day, 1, @Fecha_Fin)
    ORDER BY A.Suc_Id, A.Ajuste_Fecha, A.Ajuste_Id
END
GO
-- The deposits of the range with the till withdrawals each one carries.
CREATE PROCEDURE dbo.Rep_Depositos_DetalleDepositoyNC @Emp_Id int, @Sucursales varchar(max), @Fecha_Inicio datetime, @Fecha_Fin datetime AS
BEGIN
    SET NOCOUNT ON;
    SELECT E.Emp_Id, E.Suc_Id, S.Suc_Nombre, E.Deposito_Id, E.Deposito_Fecha, E.Deposito_NumeroControl, E.Banco_Id, E.Deposito_Cometario,
        E.Deposito_Monto AS Deposito_Monto_Total, D.Detalle_Id, D.Caja_Id, D.Cierre_Id, D.Retiro_Id, D.Deposito_Efectivo,
        D.Deposito_MonedaExt, D.Deposito_Cheque, D.Deposito_Tarjeta, D.Deposito_Monto, D.Deposito_Deposito
    FROM Deposito_Encabezado E
    JOIN Sucursal S ON S.Emp_Id = E.Emp_Id AND S.Suc_Id = E.Suc_Id
    LEFT JOIN Deposito_Detalle D ON D.Emp_Id = E.Emp_Id AND D.Suc_Id = E.Suc_Id AND D.Deposito_Id = E.Deposito_Id
    WHERE E.Emp_Id = @Emp_Id AND CAST(E.Suc_Id AS varchar(20)) IN (SELECT LTRIM(RTRIM(value)) FROM STRING_SPLIT(@Sucursales, ','))
      AND E.Deposito_Fecha >= @Fecha_Inicio AND E.Deposito_Fecha < DATEADD(day, 1, @Fecha_Fin)
    ORDER BY E.Suc_Id, E.Deposito_Fecha, E.Deposito_Id, D.Detalle_Id
END
GO
-- Till withdrawals of the range that no deposit carries yet.
CREATE PROCEDURE dbo.Rep_Depositos_RetirosPendientes @Emp_Id int, @Sucursales varchar(max), @Fecha_Inicio datetime, @Fecha_Fin datetime AS
BEGIN
    SET NOCOUNT ON;
    SELECT R.Emp_Id, R.Suc_Id, S.Suc_Nombre, R.Caja_Id, R.Cierre_Id, R.Retiro_Id, R.Retiro_Fecha, R.Usuario_Id, R.Retiro_Estado,
        R.Retiro_Efectivo, R.Retiro_Cheque, R.Retiro_Tarjeta, R.Retiro_Cupon, R.Retiro_Monedero, R.Retiro_NotaCredito
    FROM Caja_Cierre_Retiro R
    JOIN Sucursal S ON S.Emp_Id = R.Emp_Id AND S.Suc_Id = R.Suc_Id
    WHERE R.Emp_Id = @Emp_Id AND CAST(R.Suc_Id AS varchar(20)) IN (SELECT LTRIM(RTRIM(value)) FROM STRING_SPLIT(@Sucursales, ','))
      AND R.Retiro_Fecha >= @Fecha_Inicio AND R.Retiro_Fecha < DATEADD(day, 1, @Fecha_Fin)
      AND NOT EXISTS (SELECT 1 FROM Deposito_Detalle D WHERE D.Emp_Id = R.Emp_Id AND D.Suc_Id = R.Suc_Id AND D.Caja_Id = R.Caja_Id
                      AND D.Cierre_Id = R.Cierre_Id AND D.Retiro_Id = R.Retiro_Id)
    ORDER BY R.Suc_Id, R.Retiro_Fecha, R.Retiro_Id
END
GO
-- Stock per warehouse and article with its cost (the branch's, else the article's). @Articulos ' ' takes
-- every article; @Condicion ('> 0', '>= 0', '< 0', '<= 0', '= 0', '<>0' or ' ') filters the stock.
CREATE PROCEDURE dbo.Rep_Inv_ExistenciasCosto @Emp_Id int, @Sucursales varchar(max), @Bodegas varchar(max), @Articulos varchar(max), @Condicion varchar(10) AS
BEGIN
    SET NOCOUNT ON;
    SELECT X.Emp_Id, X.Suc_Id, S.Suc_Nombre, X.Bodega_Id, B.Bodega_Nombre, X.Articulo_Id, A.Articulo_Nombre, A.Depto_Id, A.Categoria_Id,
        X.AxB_Existencia, ISNULL(C.AxS_Costo_Actual, A.Articulo_Costo_Actual) AS Costo_Unitario,
        X.AxB_Existencia * ISNULL(C.AxS_Costo_Actual, A.Articulo_Costo_Actual) AS Costo_Total
    FROM Articulo_X_Bodega X
    JOIN Articulo A ON A.Emp_Id = X.Emp_Id AND A.Articulo_Id = X.Articulo_Id
    JOIN Sucursal S ON S.Emp_Id = X.Emp_Id AND S.Suc_Id = X.Suc_Id
    LEFT JOIN Bodega B ON B.Emp_Id = X.Emp_Id AND B.Suc_Id = X.Suc_Id AND B.Bodega_Id = X.Bodega_Id
    LEFT JOIN Articulo_x_Sucursal C ON C.Emp_Id = X.Emp_Id AND C.Suc_Id = X.Suc_Id AND C.Articulo_Id = X.Articulo_Id
    WHERE X.Emp_Id = @Emp_Id AND CAST(X.Suc_Id AS varchar(20)) IN (SELECT LTRIM(RTRIM(value)) FROM STRING_SPLIT(@Sucursales, ','))
      AND CAST(X.Bodega_Id AS varchar(20)) IN (SELECT LTRIM(RTRIM(value)) FROM STRING_SPLIT(@Bodegas, ','))
      AND (LTRIM(RTRIM(@Articulos)) = '' OR X.Articulo_Id IN (SELECT LTRIM(RTRIM(REPLACE(value, '''', ''))) FROM STRING_SPLIT(@Articulos, ',')))
      AND (LTRIM(RTRIM(@Condicion)) = '' OR (@Condicion = '> 0' AND X.AxB_Existencia > 0) OR (@Condicion = '>= 0' AND X.AxB_Existencia >= 0)
           OR (@Condicion = '< 0' AND X.AxB_Existencia < 0) OR (@Condicion = '<= 0' AND X.AxB_Existencia <= 0)
           OR (@Condicion = '= 0' AND X.AxB_Existencia = 0) OR (@Condicion = '<>0' AND X.AxB_Existencia <> 0))
    ORDER BY X.Suc_Id, X.Bodega_Id, X.Articulo_Id
END
GO
-- Articles with negative stock.
CREATE PROCEDURE dbo.Rep_Inv_ExistenciasNeg @Emp_Id int, @Sucursales varchar(max), @Bodegas varchar(max) AS
BEGIN
    SET NOCOUNT ON;
    SELECT X.Emp_Id, X.Suc_Id, S.Suc_Nombre, X.Bodega_Id, B.Bodega_Nombre, X.Articulo_Id, A.Articulo_Nombre, X.AxB_Existencia,
        A.Articulo_Costo_Actual AS Costo_Unitario, X.AxB_Existencia * A.Articulo_Costo_Actual AS Costo_Total
    FROM Articulo_X_Bodega X
    JOIN Articulo A ON A.Emp_Id = X.Emp_Id AND A.Articulo_Id = X.Articulo_Id
    JOIN Sucursal S ON S.Emp_Id = X.Emp_Id AND S.Suc_Id = X.Suc_Id
    LEFT JOIN Bodega B ON B.Emp_Id = X.Emp_Id AND B.Suc_Id = X.Suc_Id AND B.Bodega_Id = X.Bodega_Id
    WHERE X.Emp_Id = @Emp_Id AND CAST(X.Suc_Id AS varchar(20)) IN (SELECT LTRIM(RTRIM(value)) FROM STRING_SPLIT(@Sucursales, ','))
      AND CAST(X.Bodega_Id AS varchar(20)) IN (SELECT LTRIM(RTRIM(value)) FROM STRING_SPLIT(@Bodegas, ','))
      AND X.AxB_Existencia < 0
    ORDER BY X.Suc_Id, X.Bodega_Id, X.Articulo_Id
END
GO
-- Stock per department: the articles of the departments listed, with their stock and cost.
CREATE PROCEDURE dbo.Rep_Inv_ExistenciasXDep @Emp_Id int, @Sucursales varchar(max), @Bodegas varchar(max), @Departamentos varchar(max), @Articulos varchar(max), @Condicion varchar(10) AS
BEGIN
    SET NOCOUNT ON;
    SELECT X.Emp_Id, X.Suc_Id, S.Suc_Nombre, X.Bodega_Id, A.Depto_Id, P.Depto_Nombre, X.Articulo_Id, A.Articulo_Nombre, X.AxB_Existencia,
        A.Articulo_Costo_Actual AS Costo_Unitario, X.AxB_Existencia * A.Articulo_Costo_Actual AS Costo_Total
    FROM Articulo_X_Bodega X
    JOIN Articulo A ON A.Emp_Id = X.Emp_Id AND A.Articulo_Id = X.Articulo_Id
    JOIN Sucursal S ON S.Emp_Id = X.Emp_Id AND S.Suc_Id = X.Suc_Id
    LEFT JOIN Departamento P ON P.Emp_Id = A.Emp_Id AND P.Depto_Id = A.Depto_Id
    WHERE X.Emp_Id = @Emp_Id AND CAST(X.Suc_Id AS varchar(20)) IN (SELECT LTRIM(RTRIM(value)) FROM STRING_SPLIT(@Sucursales, ','))
      AND CAST(X.Bodega_Id AS varchar(20)) IN (SELECT LTRIM(RTRIM(value)) FROM STRING_SPLIT(@Bodegas, ','))
      AND CAST(A.Depto_Id AS varchar(20)) IN (SELECT LTRIM(RTRIM(value)) FROM STRING_SPLIT(@Departamentos, ','))
      AND (LTRIM(RTRIM(@Articulos)) = '' OR X.Articulo_Id IN (SELECT LTRIM(RTRIM(REPLACE(value, '''', ''))) FROM STRING_SPLIT(@Articulos, ',')))
      AND (LTRIM(RTRIM(@Condicion)) = '' OR (@Condicion = '> 0' AND X.AxB_Existencia > 0) OR (@Condicion = '>= 0' AND X.AxB_Existencia >= 0)
           OR (@Condicion = '< 0' AND X.AxB_Existencia < 0) OR (@Condicion = '<= 0' AND X.AxB_Existencia <= 0)
           OR (@Condicion = '= 0' AND X.AxB_Existencia = 0) OR (@Condicion = '<>0' AND X.AxB_Existencia <> 0))
    ORDER BY X.Suc_Id, X.Bodega_Id, A.Depto_Id, X.Articulo_Id
END
GO
-- Stock card: the applied (AP) or received (RE) inventory movements, in or out as their type adds or takes
-- stock, the entry of a received transfer at its destination, the applied receipts of purchases and returns to
-- suppliers (the movement rows their procedures write), the CEDI's dispatches, guide returns and distributions (the
-- movement rows of what they queue), and the sold lines of each article and warehouse in the range, in date order.
CREATE PROCEDURE dbo.Rep_Inv_Kardex @Emp_Id int, @Sucursales varchar(max), @Bodegas varchar(max), @Articulos varchar(max), @Fecha_Inicio datetime, @Fecha_Fin datetime AS
BEGIN
    SET NOCOUNT ON;
    SELECT K.Emp_Id, K.Suc_Id, K.Bodega_Id, K.Articulo_Id, A.Articulo_Nombre, K.Fecha, K.Documento, K.Documento_Id, K.Tipo_Nombre,
        K.Entrada, K.Salida, K.Costo_Unitario
    FROM (SELECT H.Emp_Id, H.Suc_Id, H.Bodega_Id, D.Articulo_Id, ISNULL(H.Mov_Fecha_Aplicado, H.Mov_Fecha) AS Fecha, 'MOV' AS Documento,
                 CAST(H.Mov_Id AS bigint) AS Documento_Id, T.Tipo_Nombre,
                 CASE WHEN T.Tipo_Suma_Inventario = 1 THEN D.Detalle_Cantidad ELSE 0 END AS Entrada,
                 CASE WHEN T.Tipo_Suma_Inventario = 1 THEN 0 ELSE D.Detalle_Cantidad END AS Salida, D.Detalle_Costo_Unitario AS Costo_Unitario
          FROM Mov_Inventario_Encabezado H
          JOIN Mov_Inventario_Detalle D ON D.Emp_Id = H.Emp_Id AND D.Suc_Id = H.Suc_Id AND D.Bodega_Id = H.Bodega_Id AND D.Mov_Id = H.Mov_Id
          JOIN Tipo_Mov_Inventario T ON T.Emp_Id = H.Emp_Id AND T.Tipo_Id = H.Tipo_Id
          WHERE H.Mov_Estado IN ('AP', 'RE')
          UNION ALL
          SELECT H.Emp_Id, H.Suc_Destino, H.Bodega_Destino, D.Articulo_Id, H.Mov_Fecha_Recibido, 'MOV', CAST(H.Mov_Id AS bigint), T.Tipo_Nombre,
                 D.Detalle_Cantidad, 0, D.Detalle_Costo_Unitario
          FROM Mov_Inventario_Encabezado H
          JOIN Mov_Inventario_Detalle D ON D.Emp_Id = H.Emp_Id AND D.Suc_Id = H.Suc_Id AND D.Bodega_Id = H.Bodega_Id AND D.Mov_Id = H.Mov_Id
          JOIN Tipo_Mov_Inventario T ON T.Emp_Id = H.Emp_Id AND T.Tipo_Id = H.Tipo_Id
          WHERE H.Mov_Estado = 'RE' AND H.Bodega_Destino IS NOT NULL
          UNION ALL
          SELECT C.Emp_Id, C.Suc_Id, C.Bodega_Id, C.Articulo_Id, C.Cola_Fecha, C.Documento_Tipo, C.Documento_Id,
                 CASE C.Documento_Tipo WHEN 'DEV' THEN 'DEVOLUCION' WHEN 'DES' THEN 'DESPACHO' WHEN 'GUI' THEN 'DEVOLUCION GUIA'
                     WHEN 'DIS' THEN 'DISTRIBUCION' ELSE 'COMPRA' END, CASE WHEN C.Cola_Cantidad > 0 THEN C.Cola_Cantidad ELSE 0 END,
                 CASE WHEN C.Cola_Cantidad < 0 THEN -C.Cola_Cantidad ELSE 0 END, C.Cola_Costo_Neto
          FROM INV_Cola_Existencias_Histo C WHERE C.Documento_Tipo IN ('LOC', 'EXT', 'CED', 'DEV', 'DES', 'GUI', 'DIS')
          UNION ALL
          SELECT V.Emp_Id, V.Suc_Id, V.Bodega_Id, V.Articulo_Id, E.Factura_Fecha, 'FAC', E.Factura_Id, 'VENTA', 0, V.Detalle_Cantidad, V.Detalle_Costo_Unitario
          FROM (SELECT Emp_Id, Suc_Id, Caja_Id, TipoDoc_Id, Factura_Id, Bodega_Id, Articulo_Id, Detalle_Cantidad, Detalle_Costo_Unitario FROM Factura_Detalle
                UNION ALL SELECT Emp_Id, Suc_Id, Caja_Id, TipoDoc_Id, Factura_Id, Bodega_Id, Articulo_Id, Detalle_Cantidad, Detalle_Costo_Unitario FROM Ticket_Detalle) V
          JOIN (SELECT Emp_Id, Suc_Id, Caja_Id, TipoDoc_Id, Factura_Id, Factura_Fecha FROM Factura_Encabezado
                UNION ALL SELECT Emp_Id, Suc_Id, Caja_Id, TipoDoc_Id, Factura_Id, Factura_Fecha FROM Ticket_Encabezado) E
              ON E.Emp_Id = V.Emp_Id AND E.Suc_Id = V.Suc_Id AND E.Caja_Id = V.Caja_Id AND E.TipoDoc_Id = V.TipoDoc_Id AND E.Factura_Id = V.Factura_Id) K
    JOIN Articulo A ON A.Emp_Id = K.Emp_Id AND A.Articulo_Id = K.Articulo_Id
    WHERE K.Emp_Id = @Emp_Id AND CAST(K.Suc_Id AS varchar(20)) IN (SELECT LTRIM(RTRIM(value)) FROM STRING_SPLIT(@Sucursales, ','))
      AND CAST(K.Bodega_Id AS varchar(20)) IN (SELECT LTRIM(RTRIM(value)) FROM STRING_SPLIT(@Bodegas, ','))
      AND (LTRIM(RTRIM(@Articulos)) = '' OR K.Articulo_Id IN (SELECT LTRIM(RTRIM(REPLACE(value, '''', ''))) FROM STRING_SPLIT(@Articulos, ',')))
      AND K.Fecha >= @Fecha_Inicio AND K.Fecha < DATEADD(day, 1, @Fecha_Fin)
    ORDER BY K.Suc_Id, K.Bodega_Id, K.Articulo_Id, K.Fecha
END
GO
-- Articles in stock at the branches that sold no more than @PorcVentas percent of their stock in the last
-- @DiasAntiguedad days.
CREATE PROCEDURE dbo.Rep_Inv_Articulo_Sin_Movimiento @Emp_Id int, @DiasAntiguedad int, @PorcVentas float, @Sucursales varchar(max) AS
BEGIN
    SET NOCOUNT ON;
    DECLARE @Desde datetime;
    SET @Desde = DATEADD(day, -@DiasAntiguedad, GETDATE());
    SELECT X.Emp_Id, X.Suc_Id, S.Suc_Nombre, X.Articulo_Id, A.Articulo_Nombre, X.Existencia, A.Articulo_Costo_Actual AS Costo_Unitario,
        X.Existencia * A.Articulo_Costo_Actual AS Costo_Total, ISNULL(V.Cantidad, 0) AS Cantidad_Vendida, V.Ultima_Venta
    FROM (SELECT Emp_Id, Suc_Id, Articulo_Id, SUM(AxB_Existencia) AS Existencia FROM Articulo_X_Bodega GROUP BY Emp_Id, Suc_Id, Articulo_Id) X
    JOIN Articulo A ON A.Emp_Id = X.Emp_Id AND A.Articulo_Id = X.Articulo_Id
    JOIN Sucursal S ON S.Emp_Id = X.Emp_Id AND S.Suc_Id = X.Suc_Id
    LEFT JOIN (SELECT D.Emp_Id, D.Suc_Id, D.Articulo_Id, SUM(D.Detalle_Cantidad) AS Cantidad, MAX(E.Factura_Fecha) AS Ultima_Venta
               FROM (SELECT Emp_Id, Suc_Id, Caja_Id, TipoDoc_Id, Factura_Id, Articulo_Id, Detalle_Cantidad FROM Factura_Detalle
                     UNION ALL SELECT Emp_Id, Suc_Id, Caja_Id, TipoDoc_Id, Factura_Id, Articulo_Id, Detalle_Cantidad FROM Ticket_Detalle) D
               JOIN (SELECT Emp_Id, Suc_Id, Caja_Id, TipoDoc_Id, Factura_Id, Factura_Fecha FROM Factura_Encabezado
                     UNION ALL SELECT Emp_Id, Suc_Id, Caja_Id, TipoDoc_Id, Factura_Id, Factura_Fecha FROM Ticket_Encabezado) E
                   ON E.Emp_Id = D.Emp_Id AND E.Suc_Id = D.Suc_Id AND E.Caja_Id = D.Caja_Id AND E.TipoDoc_Id = D.TipoDoc_Id AND E.Factura_Id = D.Factura_Id
               WHERE E.Factura_Fecha >= @Desde
               GROUP BY D.Emp_Id, D.Suc_Id, D.Articulo_Id) V ON V.Emp_Id = X.Emp_Id AND V.Suc_Id = X.Suc_Id AND V.Articulo_Id = X.Articulo_Id
    WHERE X.Emp_Id = @Emp_Id AND CAST(X.Suc_Id AS varchar(20)) IN (SELECT LTRIM(RTRIM(value)) FROM STRING_SPLIT(@Sucursales, ','))
      AND X.Existencia > 0 AND ISNULL(V.Cantidad, 0) <= X.Existencia * @PorcVentas / 100
    ORDER BY X.Suc_Id, X.Articulo_Id
END
GO
-- Price bulletin: the branch prices of the suppliers' articles calculated in the range, with price level 1
-- between @Valor_Minimo and @Valor_Maximo (0 = no top); @Precios lists the levels shown (1..6, empty = all).
CREATE PROCEDURE dbo.Rep_Inv_Boletin_Precio @Emp_Id int, @Sucursales varchar(max), @Proveedores varchar(max), @Valor_Minimo bigint, @Valor_Maximo bigint, @Precios varchar(50), @Fecha_Inicio datetime, @Fecha_Fin datetime AS
BEGIN
    SET NOCOUNT ON;
    SELECT P.Emp_Id, P.Suc_Id, S.Suc_Nombre, X.Prov_Id, P.Articulo_Id, A.Articulo_Nombre, P.PAxS_Fecha_Calculo,
        CASE WHEN LTRIM(RTRIM(@Precios)) = '' OR CHARINDEX('1', @Precios) > 0 THEN P.PAxS_Precio1 END AS Precio1,
        CASE WHEN LTRIM(RTRIM(@Precios)) = '' OR CHARINDEX('1', @Precios) > 0 THEN P.PAxS_Precio1_Anterior END AS Precio1_Anterior,
        CASE WHEN LTRIM(RTRIM(@Precios)) = '' OR CHARINDEX('2', @Precios) > 0 THEN P.PAxS_Precio2 END AS Precio2,
        CASE WHEN LTRIM(RTRIM(@Precios)) = '' OR CHARINDEX('3', @Precios) > 0 THEN P.PAxS_Precio3 END AS Precio3,
        CASE WHEN LTRIM(RTRIM(@Precios)) = '' OR CHARINDEX('4', @Precios) > 0 THEN P.PAxS_Precio4 END AS Precio4,
        CASE WHEN LTRIM(RTRIM(@Precios)) = '' OR CHARINDEX('5', @Precios) > 0 THEN P.PAxS_Precio5 END AS Precio5,
        CASE WHEN LTRIM(RTRIM(@Precios)) = '' OR CHARINDEX('6', @Precios) > 0 THEN P.PAxS_Precio6 END AS Precio6
    FROM Precio_Articulo_x_Sucursal P
    JOIN Articulo A ON A.Emp_Id = P.Emp_Id AND A.Articulo_Id = P.Articulo_Id
    JOIN Sucursal S ON S.Emp_Id = P.Emp_Id AND S.Suc_Id = P.Suc_Id
    JOIN Articulo_x_Proveedor X ON X.Emp_Id = P.Emp_Id AND X.Articulo_Id = P.Articulo_Id
    WHERE P.Emp_Id = @Emp_Id AND CAST(P.Suc_Id AS varchar(20)) IN (SELECT LTRIM(RTRIM(value)) FROM STRING_SPLIT(@Sucursales, ','))
      AND CAST(X.Prov_Id AS varchar(20)) IN (SELECT LTRIM(RTRIM(REPLACE(value, '''', ''))) FROM STRING_SPLIT(@Proveedores, ','))
      AND P.PAxS_Precio1 >= @Valor_Minimo AND (@Valor_Maximo = 0 OR P.PAxS_Precio1 <= @Valor_Maximo)
      AND P.PAxS_Fecha_Calculo >= @Fecha_Inicio AND P.PAxS_Fecha_Calculo < DATEADD(day, 1, @Fecha_Fin)
    ORDER BY X.Prov_Id, P.Articulo_Id, P.Suc_Id
END
GO
-- Cost of each article at each branch against the chain's cost, with the branch's stock; @Condicion as in
-- Rep_Inv_ExistenciasCosto.
CREATE PROCEDURE dbo.Rep_Inv_CostosCadena @Emp_Id int, @Sucursales varchar(max), @Condicion varchar(10) AS
BEGIN
    SET NOCOUNT ON;
    SELECT C.Emp_Id, C.Suc_Id, S.Suc_Nombre, C.Articulo_Id, A.Articulo_Nombre, ISNULL(X.Existencia, 0) AS Existencia,
        C.AxS_Costo_Actual AS Costo_Sucursal, A.Articulo_Costo_Actual AS Costo_Cadena,
        C.AxS_Costo_Actual - A.Articulo_Costo_Actual AS Diferencia
    FROM Articulo_x_Sucursal C
    JOIN Articulo A ON A.Emp_Id = C.Emp_Id AND A.Articulo_Id = C.Articulo_Id
    JOIN Sucursal S ON S.Emp_Id = C.Emp_Id AND S.Suc_Id = C.Suc_Id
    LEFT JOIN (SELECT Emp_Id, Suc_Id, Articulo_Id, SUM(AxB_Existencia) AS Existencia FROM Articulo_X_Bodega GROUP BY Emp_Id, Suc_Id, Articulo_Id) X
        ON X.Emp_Id = C.Emp_Id AND X.Suc_Id = C.Suc_Id AND X.Articulo_Id = C.Articulo_Id
    WHERE C.Emp_Id = @Emp_Id AND CAST(C.Suc_Id AS varchar(20)) IN (SELECT LTRIM(RTRIM(value)) FROM STRING_SPLIT(@Sucursales, ','))
      AND (LTRIM(RTRIM(@Condicion)) = '' OR (@Condicion = '> 0' AND ISNULL(X.Existencia, 0) > 0) OR (@Condicion = '>= 0' AND ISNULL(X.Existencia, 0) >= 0)
           OR (@Condicion = '< 0' AND ISNULL(X.Existencia, 0) < 0) OR (@Condicion = '<= 0' AND ISNULL(X.Existencia, 0) <= 0)
           OR (@Condicion = '= 0' AND ISNULL(X.Existencia, 0) = 0) OR (@Condicion = '<>0' AND ISNULL(X.Existencia, 0) <> 0))
    ORDER BY C.Articulo_Id, C.Suc_Id
END
GO
-- Sales of the range against the current stock, per branch and article of the categories listed.
CREATE PROCEDURE dbo.Rep_Inv_Ventas_Existencias @Emp_Id int, @Sucursales varchar(max), @Categorias varchar(max), @Fecha_Inicio datetime, @Fecha_Fin datetime AS
BEGIN
    SET NOCOUNT ON;
    SELECT X.Emp_Id, X.Suc_Id, S.Suc_Nombre, A.Categoria_Id, X.Articulo_Id, A.Articulo_Nombre, X.Existencia,
        ISNULL(V.Cantidad, 0) AS Cantidad_Vendida, ISNULL(V.Venta, 0) AS Venta
    FROM (SELECT Emp_Id, Suc_Id, Articulo_Id, SUM(AxB_Existencia) AS Existencia FROM Articulo_X_Bodega GROUP BY Emp_Id, Suc_Id, Articulo_Id) X
    JOIN Articulo A ON A.Emp_Id = X.Emp_Id AND A.Articulo_Id = X.Articulo_Id
    JOIN Sucursal S ON S.Emp_Id = X.Emp_Id AND S.Suc_Id = X.Suc_Id
    LEFT JOIN (SELECT D.Emp_Id, D.Suc_Id, D.Articulo_Id, SUM(D.Detalle_Cantidad) AS Cantidad, SUM(D.Detalle_Total) AS Venta
               FROM (SELECT Emp_Id, Suc_Id, Caja_Id, TipoDoc_Id, Factura_Id, Articulo_Id, Detalle_Cantidad, Detalle_Total FROM Factura_Detalle
                     UNION ALL SELECT Emp_Id, Suc_Id, Caja_Id, TipoDoc_Id, Factura_Id, Articulo_Id, Detalle_Cantidad, Detalle_Total FROM Ticket_Detalle) D
               JOIN (SELECT Emp_Id, Suc_Id, Caja_Id, TipoDoc_Id, Factura_Id, Factura_Fecha FROM Factura_Encabezado
                     UNION ALL SELECT Emp_Id, Suc_Id, Caja_Id, TipoDoc_Id, Factura_Id, Factura_Fecha FROM Ticket_Encabezado) E
                   ON E.Emp_Id = D.Emp_Id AND E.Suc_Id = D.Suc_Id AND E.Caja_Id = D.Caja_Id AND E.TipoDoc_Id = D.TipoDoc_Id AND E.Factura_Id = D.Factura_Id
               WHERE E.Factura_Fecha >= @Fecha_Inicio AND E.Factura_Fecha < DATEADD(day, 1, @Fecha_Fin)
               GROUP BY D.Emp_Id, D.Suc_Id, D.Articulo_Id) V ON V.Emp_Id = X.Emp_Id AND V.Suc_Id = X.Suc_Id AND V.Articulo_Id = X.Articulo_Id
    WHERE X.Emp_Id = @Emp_Id AND CAST(X.Suc_Id AS varchar(20)) IN (SELECT LTRIM(RTRIM(value)) FROM STRING_SPLIT(@Sucursales, ','))
      AND CAST(A.Categoria_Id AS varchar(20)) IN (SELECT LTRIM(RTRIM(value)) FROM STRING_SPLIT(@Categorias, ','))
    ORDER BY X.Suc_Id, A.Categoria_Id, X.Articulo_Id
END
GO
-- Daily summary of a branch: its sales of the day per till and how they were paid.
CREATE PROCEDURE dbo.Rep_Resumen_Administrativo @Emp_Id int, @Suc_Id int, @Fecha datetime, @Usuario_Id int AS
BEGIN
    SET NOCOUNT ON;
    SELECT E.Emp_Id, E.Suc_Id, S.Suc_Nombre, CAST(@Fecha AS date) AS Fecha, E.Caja_Id, @Usuario_Id AS Usuario_Id, COUNT(*) AS Documentos,
        SUM(E.Factura_Exento) AS Exento, SUM(E.Factura_Gravado) AS Gravado, SUM(E.Factura_Descuento) AS Descuento,
        SUM(E.Factura_Impuesto) AS Impuesto, SUM(E.Factura_Costo) AS Costo, SUM(E.Factura_Total) AS Total,
        SUM(E.Factura_FP_Efectivo) AS Efectivo, SUM(E.Factura_FP_Tarjeta) AS Tarjeta, SUM(E.Factura_FP_Cheque) AS Cheque,
        SUM(E.Factura_FP_Cupon) AS Cupon, SUM(E.Factura_FP_Monedero) AS Monedero, SUM(E.Factura_FP_NotaCredito) AS NotaCredito
    FROM (SELECT Emp_Id, Suc_Id, Caja_Id, Factura_Fecha, Factura_Exento, Factura_Gravado, Factura_Descuento, Factura_Impuesto, Factura_Costo, Factura_Total,
                 Factura_FP_Efectivo, Factura_FP_Tarjeta, Factura_FP_Cheque, Factura_FP_Cupon, Factura_FP_Monedero, Factura_FP_NotaCredito FROM Factura_Encabezado
          UNION ALL SELECT Emp_Id, Suc_Id, Caja_Id, Factura_Fecha, Factura_Exento, Factura_Gravado, Factura_Descuento, Factura_Impuesto, Factura_Costo, Factura_Total,
                 Factura_FP_Efectivo, Factura_FP_Tarjeta, Factura_FP_Cheque, Factura_FP_Cupon, Factura_FP_Monedero, Factura_FP_NotaCredito FROM Ticket_Encabezado) E
    JOIN Sucursal S ON S.Emp_Id = E.Emp_Id AND S.Suc_Id = E.Suc_Id
    WHERE E.Emp_Id = @Emp_Id AND E.Suc_Id = @Suc_Id
      AND E.Factura_Fecha >= CAST(@Fecha AS date) AND E.Factura_Fecha < DATEADD(day, 1, CAST(@Fecha AS date))
    GROUP BY E.Emp_Id, E.Suc_Id, S.Suc_Nombre, E.Caja_Id
    ORDER BY E.Caja_Id
END
GO
-- Accounting summary of a branch's day: its sales per customer type (Cliente.Tipo_Id) of the types listed.
CREATE PROCEDURE dbo.Rep_Resumen_Contable @Emp_Id int, @Suc_Id int, @TiposDeCliente varchar(max), @Fecha datetime, @Usuario_Id int AS
BEGIN
    SET NOCOUNT ON;
    SELECT E.Emp_Id, E.Suc_Id, S.Suc_Nombre, CAST(@Fecha AS date) AS Fecha, C.Tipo_Id, @Usuario_Id AS Usuario_Id, COUNT(*) AS Documentos,
        SUM(E.Factura_Exento) AS Exento, SUM(E.Factura_Gravado) AS Gravado, SUM(E.Factura_Descuento) AS Descuento,
        SUM(E.Factura_Impuesto) AS Impuesto, SUM(E.Factura_Costo) AS Costo, SUM(E.Factura_Total) AS Total
    FROM (SELECT Emp_Id, Suc_Id, Cliente_Id, Factura_Fecha, Factura_Exento, Factura_Gravado, Factura_Descuento, Factura_Impuesto, Factura_Costo, Factura_Total FROM Factura_Encabezado
          UNION ALL SELECT Emp_Id, Suc_Id, Cliente_Id, Factura_Fecha, Factura_Exento, Factura_Gravado, Factura_Descuento, Factura_Impuesto, Factura_Costo, Factura_Total FROM Ticket_Encabezado) E
    JOIN Sucursal S ON S.Emp_Id = E.Emp_Id AND S.Suc_Id = E.Suc_Id
    JOIN Cliente C ON C.Emp_Id = E.Emp_Id AND C.Cliente_Id = E.Cliente_Id
    WHERE E.Emp_Id = @Emp_Id AND E.Suc_Id = @Suc_Id
      AND CAST(C.Tipo_Id AS varchar(20)) IN (SELECT LTRIM(RTRIM(REPLACE(value, '''', ''))) FROM STRING_SPLIT(@TiposDeCliente, ','))
      AND E.Factura_Fecha >= CAST(@Fecha AS date) AND E.Factura_Fecha < DATEADD(day, 1, CAST(@Fecha AS date))
    GROUP BY E.Emp_Id, E.Suc_Id, S.Suc_Nombre, C.Tipo_Id
    ORDER BY C.Tipo_Id
END
GO
-- Inventory documents of the types listed and their link to accounting (Mov_Estado_Interfaz): @AsociadoAConta
-- 1 only those passed to accounting, 0 only those not, any other value all.
CREATE PROCEDURE dbo.Rep_Trazabilidad @Emp_Id int, @Sucursales varchar(max), @Fecha_Inicio datetime, @Fecha_Fin datetime, @Tipos varchar(max), @AsociadoAConta smallint AS
BEGIN
    SET NOCOUNT ON;
    SELECT H.Emp_Id, H.Suc_Id, S.Suc_Nombre, H.Bodega_Id, H.Tipo_Id, T.Tipo_Nombre, H.Mov_Id, H.Mov_Numero, H.Mov_Fecha, H.Mov_Fecha_Aplicado,
        H.Mov_Estado, H.Mov_Total, H.Mov_Estado_Interfaz,
        CASE WHEN ISNULL(H.Mov_Estado_Interfaz, '') = '' THEN 0 ELSE 1 END AS Asociado_Conta
    FROM Mov_Inventario_Encabezado H
    JOIN Sucursal S ON S.Emp_Id = H.Emp_Id AND S.Suc_Id = H.Suc_Id
    JOIN Tipo_Mov_Inventario T ON T.Emp_Id = H.Emp_Id AND T.Tipo_Id = H.Tipo_Id
    WHERE H.Emp_Id = @Emp_Id AND CAST(H.Suc_Id AS varchar(20)) IN (SELECT LTRIM(RTRIM(value)) FROM STRING_SPLIT(@Sucursales, ','))
      AND CAST(H.Tipo_Id AS varchar(20)) IN (SELECT LTRIM(RTRIM(REPLACE(value, '''', ''))) FROM STRING_SPLIT(@Tipos, ','))
      AND H.Mov_Fecha >= @Fecha_Inicio AND H.Mov_Fecha < DATEADD(day, 1, @Fecha_Fin)
      AND (@AsociadoAConta NOT IN (0, 1) OR (@AsociadoAConta = 1 AND ISNULL(H.Mov_Estado_Interfaz, '') <> '')
           OR (@AsociadoAConta = 0 AND ISNULL(H.Mov_Estado_Interfaz, '') = ''))
    ORDER BY H.Suc_Id, H.Mov_Fecha, H.Mov_Id
END
GO
-- The comments of the inventory movements of the types and states listed (the caller passes the day after
-- the last one).
CREATE PROCEDURE dbo.Rpt_Comentarios_por_Movimientos @Emp_Id int, @Sucursales varchar(max), @Fecha_Inicio datetime, @Fecha_Fin datetime, @Tipos varchar(max), @Estados varchar(max) AS
BEGIN
    SET NOCOUNT ON;
    SELECT H.Emp_Id, H.Suc_Id, S.Suc_Nombre, H.Bodega_Id, H.Tipo_Id, T.Tipo_Nombre, H.Mov_Id, H.Mov_Fecha, H.Mov_Estado, H.Usuario_Id,
        U.Usuario_Nombre, H.Mov_Total, H.Mov_Comentario
    FROM Mov_Inventario_Encabezado H
    JOIN Sucursal S ON S.Emp_Id = H.Emp_Id AND S.Suc_Id = H.Suc_Id
    JOIN Tipo_Mov_Inventario T ON T.Emp_Id = H.Emp_Id AND T.Tipo_Id = H.Tipo_Id
    LEFT JOIN Seg_Usuario U ON U.Usuario_Id = H.Usuario_Id
    WHERE H.Emp_Id = @Emp_Id AND CAST(H.Suc_Id AS varchar(20)) IN (SELECT LTRIM(RTRIM(value)) FROM STRING_SPLIT(@Sucursales, ','))
      AND CAST(H.Tipo_Id AS varchar(20)) IN (SELECT LTRIM(RTRIM(REPLACE(value, '''', ''))) FROM STRING_SPLIT(@Tipos, ','))
      AND H.Mov_Estado IN (SELECT LTRIM(RTRIM(REPLACE(value, '''', ''))) FROM STRING_SPLIT(@Estados, ','))
      AND H.Mov_Fecha >= @Fecha_Inicio AND H.Mov_Fecha < @Fecha_Fin
      AND ISNULL(H.Mov_Comentario, '') <> ''
    ORDER BY H.Suc_Id, H.Mov_Fecha, H.Mov_Id
END
GO
-- Applied (AP) or received (RE) inventory movements of the period (yyyymm) per branch and type, in and out.
CREATE PROCEDURE dbo.Rpt_Inv_Contable_Resumido @Emp_Id int, @Sucursales varchar(max), @Periodo varchar(10) AS
BEGIN
    SET NOCOUNT ON;
    SELECT H.Emp_Id, H.Suc_Id, S.Suc_Nombre, H.Tipo_Id, T.Tipo_Nombre, T.Tipo_Suma_Inventario, COUNT(*) AS Movimientos,
        SUM(H.Mov_Subtotal) AS Subtotal, SUM(H.Mov_Total) AS Total
    FROM Mov_Inventario_Encabezado H
    JOIN Sucursal S ON S.Emp_Id = H.Emp_Id AND S.Suc_Id = H.Suc_Id
    JOIN Tipo_Mov_Inventario T ON T.Emp_Id = H.Emp_Id AND T.Tipo_Id = H.Tipo_Id
    WHERE H.Emp_Id = @Emp_Id AND CAST(H.Suc_Id AS varchar(20)) IN (SELECT LTRIM(RTRIM(value)) FROM STRING_SPLIT(@Sucursales, ','))
      AND H.Mov_Estado IN ('AP', 'RE')
      AND CAST(YEAR(ISNULL(H.Mov_Fecha_Aplicado, H.Mov_Fecha)) * 100 + MONTH(ISNULL(H.Mov_Fecha_Aplicado, H.Mov_Fecha)) AS varchar(10)) = @Periodo
    GROUP BY H.Emp_Id, H.Suc_Id, S.Suc_Nombre, H.Tipo_Id, T.Tipo_Nombre, T.Tipo_Suma_Inventario
    ORDER BY H.Suc_Id, H.Tipo_Id
END
GO
-- Per supplier, the local receipts (Boleta_Local_Encabezado) of a branch against its returns to the
-- supplier (Inv_Dev_Proveedor_Encabezado) in the range.
CREATE PROCEDURE dbo.Rep_Entradas_vrs_Devoluciones @Emp_Id int, @Suc_Id int, @Proveedores varchar(max), @Fecha_Inicio datetime, @Fecha_Fin datetime AS
BEGIN
    SET NOCOUNT ON;
    SELECT P.Emp_Id, @Suc_Id AS Suc_Id, P.Prov_Id, P.Prov_Nombre,
        (SELECT COUNT(*) FROM Boleta_Local_Encabezado B WHERE B.Emp_Id = P.Emp_Id AND B.Suc_Id = @Suc_Id AND B.Prov_Id = P.Prov_Id
            AND B.Boleta_Fecha >= @Fecha_Inicio AND B.Boleta_Fecha < DATEADD(day, 1, @Fecha_Fin)) AS Entradas,
        ISNULL((SELECT SUM(B.Boleta_Total) FROM Boleta_Local_Encabezado B WHERE B.Emp_Id = P.Emp_Id AND B.Suc_Id = @Suc_Id AND B.Prov_Id = P.Prov_Id
            AND B.Boleta_Fecha >= @Fecha_Inicio AND B.Boleta_Fecha < DATEADD(day, 1, @Fecha_Fin)), 0) AS Entradas_Total,
        (SELECT COUNT(*) FROM Inv_Dev_Proveedor_Encabezado D WHERE D.Emp_Id = P.Emp_Id AND D.Suc_Id = @Suc_Id AND D.Proveedor_Id = P.Prov_Id
            AND D.Devolucion_Fecha >= @Fecha_Inicio AND D.Devolucion_Fecha < DATEADD(day, 1, @Fecha_Fin)) AS Devoluciones,
        ISNULL((SELECT SUM(D.Devolucion_Total) FROM Inv_Dev_Proveedor_Encabezado D WHERE D.Emp_Id = P.Emp_Id AND D.Suc_Id = @Suc_Id AND D.Proveedor_Id = P.Prov_Id
            AND D.Devolucion_Fecha >= @Fecha_Inicio AND D.Devolucion_Fecha < DATEADD(day, 1, @Fecha_Fin)), 0) AS Devoluciones_Total
    FROM Proveedor P
    WHERE P.Emp_Id = @Emp_Id AND CAST(P.Prov_Id AS varchar(20)) IN (SELECT LTRIM(RTRIM(REPLACE(value, '''', ''))) FROM STRING_SPLIT(@Proveedores, ','))
    ORDER BY P.Prov_Id
END
GO
-- Dispatch orders of a distribution centre (CEDI) prepared in the range, per customer, with the customer's
-- dispatched total between @Valor_Minimo and @Valor_Maximo (0 = no top).
CREATE PROCEDURE dbo.Rep_Inv_DespClientes @Emp_Id int, @CEDI_Id int, @Fecha_Inicio datetime, @Fecha_Fin datetime, @Valor_Minimo bigint, @Valor_Maximo bigint AS
BEGIN
    SET NOCOUNT ON;
    SELECT D.Emp_Id, D.CEDI_Id, D.Cliente_Id, COUNT(*) AS Pedidos, SUM(D.Desp_Original_Lineas) AS Lineas_Pedidas,
        SUM(D.Desp_Despachado_Lineas) AS Lineas_Despachadas, SUM(D.Desp_Original_Cantidad) AS Cantidad_Pedida,
        SUM(D.Desp_Despachado_Cantidad) AS Cantidad_Despachada, SUM(D.Desp_Total) AS Total
    FROM Inv_Despacho_Encabezado D
    WHERE D.Emp_Id = @Emp_Id AND D.CEDI_Id = @CEDI_Id
      AND D.Desp_Fecha_Prepara >= @Fecha_Inicio AND D.Desp_Fecha_Prepara < DATEADD(day, 1, @Fecha_Fin)
    GROUP BY D.Emp_Id, D.CEDI_Id, D.Cliente_Id
    HAVING SUM(D.Desp_Total) >= @Valor_Minimo AND (@Valor_Maximo = 0 OR SUM(D.Desp_Total) <= @Valor_Maximo)
    ORDER BY D.Cliente_Id
END
GO
-- Dispatch orders of a CEDI prepared in the range, per state.
CREATE PROCEDURE dbo.Rep_Inv_DespEstados_Fecha @Emp_Id int, @CEDI_Id int, @Fecha_Inicio datetime, @Fecha_Fin datetime AS
BEGIN
    SET NOCOUNT ON;
    SELECT D.Emp_Id, D.CEDI_Id, D.Desp_Estado, COUNT(*) AS Pedidos, SUM(D.Desp_Original_Lineas) AS Lineas
    FROM Inv_Despacho_Encabezado D
    WHERE D.Emp_Id = @Emp_Id AND D.CEDI_Id = @CEDI_Id
      AND D.Desp_Fecha_Prepara >= @Fecha_Inicio AND D.Desp_Fecha_Prepara < DATEADD(day, 1, @Fecha_Fin)
    GROUP BY D.Emp_Id, D.CEDI_Id, D.Desp_Estado
    ORDER BY D.Desp_Estado
END
GO
-- Dispatch performance: the lines each user worked (Inv_Despacho_Tiempo) per hour of the day between
-- @Hora_Inicio and @Hora_Fin, against the lines @MinutosXLinea allows in an hour. The _X_User form is one user's.
CREATE PROCEDURE dbo.Rep_Inv_Desp_Rendimiento @Emp_Id int, @CEDI_Id int, @Fecha_Inicio datetime, @Fecha_Fin datetime, @Hora_Inicio int, @Hora_Fin int, @MinutosXLinea float AS
BEGIN
    SET NOCOUNT ON;
    SELECT T.Emp_Id, T.CEDI_Id, T.Detalle_Usuario_Id AS Usuario_Id, U.Usuario_Nombre, DATEPART(hour, T.Detalle_Fecha) AS Hora,
        COUNT(*) AS Lineas, CASE WHEN @MinutosXLinea > 0 THEN 60 / @MinutosXLinea ELSE 0 END AS Lineas_Esperadas,
        COUNT(*) * @MinutosXLinea * 100 / 60 AS Rendimiento
    FROM Inv_Despacho_Tiempo T
    LEFT JOIN Seg_Usuario U ON U.Usuario_Id = T.Detalle_Usuario_Id
    WHERE T.Emp_Id = @Emp_Id AND T.CEDI_Id = @CEDI_Id
      AND T.Detalle_Fecha >= CAST(@Fecha_Inicio AS date) AND T.Detalle_Fecha < DATEADD(day, 1, CAST(@Fecha_Fin AS date))
      AND DATEPART(hour, T.Detalle_Fecha) BETWEEN @Hora_Inicio AND @Hora_Fin
    GROUP BY T.Emp_Id, T.CEDI_Id, T.Detalle_Usuario_Id, U.Usuario_Nombre, DATEPART(hour, T.Detalle_Fecha)
    ORDER BY T.Detalle_Usuario_Id, Hora
END
GO
CREATE PROCEDURE dbo.Rep_Inv_Desp_Rendimiento_X_User @Emp_Id int, @CEDI_Id int, @Fecha_Inicio datetime, @Fecha_Fin datetime, @Hora_Inicio int, @Hora_Fin int, @MinutosXLinea float, @Usuario_Id int AS
BEGIN
    SET NOCOUNT ON;
    SELECT T.Emp_Id, T.CEDI_Id, T.Detalle_Usuario_Id AS Usuario_Id, U.Usuario_Nombre, DATEPART(hour, T.Detalle_Fecha) AS Hora,
        COUNT(*) AS Lineas, CASE WHEN @MinutosXLinea > 0 THEN 60 / @MinutosXLinea ELSE 0 END AS Lineas_Esperadas,
        COUNT(*) * @MinutosXLinea * 100 / 60 AS Rendimiento
    FROM Inv_Despacho_Tiempo T
    LEFT JOIN Seg_Usuario U ON U.Usuario_Id = T.Detalle_Usuario_Id
    WHERE T.Emp_Id = @Emp_Id AND T.CEDI_Id = @CEDI_Id AND T.Detalle_Usuario_Id = @Usuario_Id
      AND T.Detalle_Fecha >= CAST(@Fecha_Inicio AS date) AND T.Detalle_Fecha < DATEADD(day, 1, CAST(@Fecha_Fin AS date))
      AND DATEPART(hour, T.Detalle_Fecha) BETWEEN @Hora_Inicio AND @Hora_Fin
    GROUP BY T.Emp_Id, T.CEDI_Id, T.Detalle_Usuario_Id, U.Usuario_Nombre, DATEPART(hour, T.Detalle_Fecha)
    ORDER BY Hora
END
GO
-- One user's dispatch performance per day: lines worked, minutes from the first to the last mark, and the
-- minutes the lines allow at @MinutosXLinea.
CREATE PROCEDURE dbo.Rep_Inv_Desp_RendDiaXEmp @Emp_Id int, @CEDI_Id int, @Fecha_Inicio datetime, @Fecha_Fin datetime, @MinutosXLinea float, @Usuario_Id int AS
BEGIN
    SET NOCOUNT ON;
    SELECT T.Emp_Id, T.CEDI_Id, T.Detalle_Usuario_Id AS Usuario_Id, U.Usuario_Nombre, CAST(T.Detalle_Fecha AS date) AS Fecha,
        COUNT(*) AS Lineas, MIN(T.Detalle_Fecha) AS Inicio, MAX(T.Detalle_Fecha) AS Fin,
        DATEDIFF(minute, MIN(T.Detalle_Fecha), MAX(T.Detalle_Fecha)) AS Minutos, COUNT(*) * @MinutosXLinea AS Minutos_Esperados
    FROM Inv_Despacho_Tiempo T
    LEFT JOIN Seg_Usuario U ON U.Usuario_Id = T.Detalle_Usuario_Id
    WHERE T.Emp_Id = @Emp_Id AND T.CEDI_Id = @CEDI_Id AND T.Detalle_Usuario_Id = @Usuario_Id
      AND T.Detalle_Fecha >= @Fecha_Inicio AND T.Detalle_Fecha < DATEADD(day, 1, @Fecha_Fin)
    GROUP BY T.Emp_Id, T.CEDI_Id, T.Detalle_Usuario_Id, U.Usuario_Nombre, CAST(T.Detalle_Fecha AS date)
    ORDER BY Fecha
END
GO
-- The users' dispatch performance per month.
CREATE PROCEDURE dbo.Rep_Inv_Desp_RendMesXEmp @Emp_Id int, @CEDI_Id int, @Fecha_Inicio datetime, @Fecha_Fin datetime, @MinutosXLinea float, @Usuarios varchar(max) AS
BEGIN
    SET NOCOUNT ON;
    SELECT T.Emp_Id, T.CEDI_Id, T.Detalle_Usuario_Id AS Usuario_Id, U.Usuario_Nombre, YEAR(T.Detalle_Fecha) AS Anio, MONTH(T.Detalle_Fecha) AS Mes,
        COUNT(*) AS Lineas, COUNT(DISTINCT CAST(T.Detalle_Fecha AS date)) AS Dias, COUNT(*) * @MinutosXLinea AS Minutos_Esperados
    FROM Inv_Despacho_Tiempo T
    LEFT JOIN Seg_Usuario U ON U.Usuario_Id = T.Detalle_Usuario_Id
    WHERE T.Emp_Id = @Emp_Id AND T.CEDI_Id = @CEDI_Id
      AND CAST(T.Detalle_Usuario_Id AS varchar(20)) IN (SELECT LTRIM(RTRIM(value)) FROM STRING_SPLIT(@Usuarios, ','))
      AND T.Detalle_Fecha >= @Fecha_Inicio AND T.Detalle_Fecha < DATEADD(day, 1, @Fecha_Fin)
    GROUP BY T.Emp_Id, T.CEDI_Id, T.Detalle_Usuario_Id, U.Usuario_Nombre, YEAR(T.Detalle_Fecha), MONTH(T.Detalle_Fecha)
    ORDER BY T.Detalle_Usuario_Id, Anio, Mes
END
GO
-- Carrier guides created in the range (the caller passes the day after the last one), of the state given
-- (empty = all) and truck (0 = all), with their documents and packages.
CREATE PROCEDURE dbo.Rep_Inv_Desp_Guia_Transportista @Emp_Id int, @Sucursales varchar(max), @Estado varchar(10), @Fecha_Inicio datetime, @Fecha_Fin datetime, @Camion_Id int AS
BEGIN
    SET NOCOUNT ON;
    SELECT G.Emp_Id, G.Suc_Id, S.Suc_Nombre, G.Guia_Id, G.Camion_Id, C.Camion_Nombre, G.Ruta_Id, G.Chofer_Id, G.Guia_Estado, G.Guia_Marchamo,
        G.Guia_Fec_Crea, G.Guia_Fec_Aplicada, COUNT(D.Detalle_Id) AS Documentos, ISNULL(SUM(D.Documento_Bultos), 0) AS Bultos
    FROM Inv_Guia_Encabezado G
    JOIN Sucursal S ON S.Emp_Id = G.Emp_Id AND S.Suc_Id = G.Suc_Id
    LEFT JOIN Camion C ON C.Emp_Id = G.Emp_Id AND C.Camion_Id = G.Camion_Id
    LEFT JOIN Inv_Guia_Detalle D ON D.Emp_Id = G.Emp_Id AND D.Guia_Id = G.Guia_Id
    WHERE G.Emp_Id = @Emp_Id AND CAST(G.Suc_Id AS varchar(20)) IN (SELECT LTRIM(RTRIM(value)) FROM STRING_SPLIT(@Sucursales, ','))
      AND (LTRIM(RTRIM(@Estado)) = '' OR G.Guia_Estado = @Estado)
      AND (@Camion_Id = 0 OR G.Camion_Id = @Camion_Id)
      AND G.Guia_Fec_Crea >= @Fecha_Inicio AND G.Guia_Fec_Crea < @Fecha_Fin
    GROUP BY G.Emp_Id, G.Suc_Id, S.Suc_Nombre, G.Guia_Id, G.Camion_Id, C.Camion_Nombre, G.Ruta_Id, G.Chofer_Id, G.Guia_Estado, G.Guia_Marchamo,
        G.Guia_Fec_Crea, G.Guia_Fec_Aplicada
    ORDER BY G.Guia_Fec_Crea, G.Guia_Id
END
GO
-- Express orders of a call centre registered in the range, per hour of registration: how many, and the
-- average minutes to register, to dispatch and to finish them.
CREATE PROCEDURE dbo.Exp_Rep_Tiempos_x_Hora @Emp_Id int, @CC_Id int, @Fecha_Inicio datetime, @Fecha_Fin datetime AS
BEGIN
    SET NOCOUNT ON;
    SELECT O.Emp_Id, O.CC_Id, DATEPART(hour, O.Orden_Inicio_Registro) AS Hora, COUNT(*) AS Ordenes, SUM(O.Orden_Total) AS Total,
        AVG(CAST(DATEDIFF(minute, O.Orden_Inicio_Registro, O.Orden_Fin_Registro) AS float)) AS Minutos_Registro,
        AVG(CAST(DATEDIFF(minute, O.Orden_Inicio_Registro, O.Orden_Fec_Despacho) AS float)) AS Minutos_Despacho,
        AVG(CAST(DATEDIFF(minute, O.Orden_Inicio_Registro, O.Orden_Fec_Terminada) AS float)) AS Minutos_Entrega
    FROM Exp_Orden_Encabezado O
    WHERE O.Emp_Id = @Emp_Id AND O.CC_Id = @CC_Id
      AND O.Orden_Inicio_Registro >= @Fecha_Inicio AND O.Orden_Inicio_Registro < DATEADD(day, 1, @Fecha_Fin)
    GROUP BY O.Emp_Id, O.CC_Id, DATEPART(hour, O.Orden_Inicio_Registro)
    ORDER BY Hora
END
GO
-- Express orders of a call centre registered in the range, per receptionist (the login that registered them).
CREATE PROCEDURE dbo.Rep_Exp_Atencion_Recepcionista @Emp_Id int, @CC_Id int, @Fecha_Inicio datetime, @Fecha_Fin datetime AS
BEGIN
    SET NOCOUNT ON;
    SELECT O.Emp_Id, O.CC_Id, O.Orden_Usuario_Registro AS Usuario_Registro, U.Usuario_Nombre, COUNT(*) AS Ordenes, SUM(O.Orden_Total) AS Total,
        AVG(CAST(DATEDIFF(second, O.Orden_Inicio_Registro, O.Orden_Fin_Registro) AS float)) / 60 AS Minutos_Registro
    FROM Exp_Orden_Encabezado O
    LEFT JOIN Seg_Usuario U ON U.Usuario_Login = O.Orden_Usuario_Registro
    WHERE O.Emp_Id = @Emp_Id AND O.CC_Id = @CC_Id
      AND O.Orden_Inicio_Registro >= @Fecha_Inicio AND O.Orden_Inicio_Registro < DATEADD(day, 1, @Fecha_Fin)
    GROUP BY O.Emp_Id, O.CC_Id, O.Orden_Usuario_Registro, U.Usuario_Nombre
    ORDER BY O.Orden_Usuario_Registro
END
GO
-- Express orders of a call centre dispatched in the range, per delivery man and hour of dispatch.
CREATE PROCEDURE dbo.Rep_Exp_Repartidor_Hora @Emp_Id int, @CC_Id int, @Fecha_Inicio datetime, @Fecha_Fin datetime AS
BEGIN
    SET NOCOUNT ON;
    SELECT O.Emp_Id, O.CC_Id, O.Repartidor_Id, DATEPART(hour, O.Orden_Fec_Despacho) AS Hora, COUNT(*) AS Ordenes, SUM(O.Orden_Total) AS Total,
        AVG(CAST(DATEDIFF(minute, O.Orden_Fec_Despacho, O.Orden_Fec_Terminada) AS float)) AS Minutos_Entrega
    FROM Exp_Orden_Encabezado O
    WHERE O.Emp_Id = @Emp_Id AND O.CC_Id = @CC_Id AND O.Repartidor_Id IS NOT NULL
      AND O.Orden_Fec_Despacho >= @Fecha_Inicio AND O.Orden_Fec_Despacho < DATEADD(day, 1, @Fecha_Fin)
    GROUP BY O.Emp_Id, O.CC_Id, O.Repartidor_Id, DATEPART(hour, O.Orden_Fec_Despacho)
    ORDER BY O.Repartidor_Id, Hora
END
GO
-- Price policies at a branch: the articles of each policy that applies there, with the price the policies
-- give (PAxS_Politica_Precio1) against the price in force, where they differ by at least @Valor_Minimo;
-- @Articulos ' ' takes every article.
CREATE PROCEDURE dbo.Precio_Politica_Reporte @Emp_Id int, @Valor_Minimo bigint, @Suc_Id int, @Articulos varchar(max) AS
BEGIN
    SET NOCOUNT ON;
    SELECT P.Emp_Id, P.Suc_Id, S.Suc_Nombre, L.Politica_Id, L.Politica_Nombre, L.Politica_Fecha_Inicio, L.Politica_Fecha_Final,
        P.Articulo_Id, A.Articulo_Nombre, P.PAxS_Precio1 AS Precio_Actual, P.PAxS_Politica_Precio1 AS Precio_Politica,
        P.PAxS_Politica_Precio1 - P.PAxS_Precio1 AS Diferencia, P.PAxS_Fecha_Calculo
    FROM Precio_Politica L
    JOIN Precio_Politica_X_Sucursal PS ON PS.Emp_Id = L.Emp_Id AND PS.Politica_Id = L.Politica_Id
    JOIN Precio_Politica_X_Articulo PA ON PA.Emp_Id = L.Emp_Id AND PA.Politica_Id = L.Politica_Id
    JOIN Precio_Articulo_x_Sucursal P ON P.Emp_Id = L.Emp_Id AND P.Suc_Id = PS.Suc_Id AND P.Articulo_Id = PA.Articulo_Id
    JOIN Articulo A ON A.Emp_Id = P.Emp_Id AND A.Articulo_Id = P.Articulo_Id
    JOIN Sucursal S ON S.Emp_Id = P.Emp_Id AND S.Suc_Id = P.Suc_Id
    WHERE L.Emp_Id = @Emp_Id AND PS.Suc_Id = @Suc_Id
      AND (LTRIM(RTRIM(@Articulos)) = '' OR P.Articulo_Id IN (SELECT LTRIM(RTRIM(REPLACE(value, '''', ''))) FROM STRING_SPLIT(@Articulos, ',')))
      AND ABS(ISNULL(P.PAxS_Politica_Precio1, 0) - ISNULL(P.PAxS_Precio1, 0)) >= @Valor_Minimo
    ORDER BY L.Politica_Id, P.Articulo_Id
END
GO
