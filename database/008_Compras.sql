-- Compras tables (008_WELVAVEXCompras): the purchase suggestion, its lines and discounts, and the
-- supplier agency costs and discount definitions a supplier change reads. Columns read from the
-- code (TSugerido*, TSugeridoDetalle, TReg* records in 002). SQL Server script; one statement per
-- batch.
-- Sugerido_Encabezado: one suggestion per Emp_ID and Sugerido_ID; Sugerido_Estado AP = applied.
CREATE TABLE Sugerido_Encabezado (
    Emp_ID int NOT NULL,
    Sugerido_ID int NOT NULL,
    Sugerido_Tipo int NULL,
    Centro_Compras int NULL,
    Sugerido_Consignacion bit NULL,
    Sugerido_Redondeo_Dum14 bit NULL,
    Sugerido_Total float NULL,
    Sugerido_Lineas int NULL,
    Sugerido_Estado varchar(2) NULL,
    Sugerido_Parametros varchar(max) NULL,
    Sugerido_Usuario_Crea int NULL,
    Sugerido_Fecha_Crea datetime NULL,
    Sugerido_Usuario_Calcula int NULL,
    Sugerido_Fecha_Calcula datetime NULL,
    Sugerido_Usuario_Aplica int NULL,
    Sugerido_Fecha_Aplica datetime NULL,
    Sugerido_Usuario_Anula int NULL,
    Sugerido_Fecha_Anula datetime NULL,
    Sugerido_Recibe_CEDI int NULL,
    Sugerido_Tipo_PVD int NULL,
    Sugerido_Incluye_Demanda bit NULL,
    Sugerido_Incluye_Pedido_Esp bit NULL,
    Sugerido_Carga_Excel bit NULL,
    PRIMARY KEY (Emp_ID, Sugerido_ID)
)
GO
-- Sugerido_Detalle: a line per branch and article, keyed by Emp_ID, Sugerido_ID and Linea_ID.
CREATE TABLE Sugerido_Detalle (
    Emp_ID int NOT NULL,
    Sugerido_ID int NOT NULL,
    Linea_ID int NOT NULL,
    Suc_ID int NULL,
    Articulo_ID varchar(50) NULL,
    Proveedor_ID int NULL,
    Casa_Id int NULL,
    Existencia float NULL,
    Existencia_Sucursal float NULL,
    Existencia_CEDI float NULL,
    Transito float NULL,
    Comprometido float NULL,
    Minimo_Existencia float NULL,
    Maximo_Existencia float NULL,
    Rotacion_EnDias bit NULL,
    PromedioVentaDiaria float NULL,
    PVD_Mensual float NULL,
    Sugerido float NULL,
    Cantidad float NULL,
    Cantidad_Minima float NULL,
    Factor_Empaque float NULL,
    Bonificado int NULL,
    Bonificacion_Monto float NULL,
    Costo float NULL,
    Costo_Promedio float NULL,
    Precio_IVI float NULL,
    ProntoPago float NULL,
    Descuento float NULL,
    ABC varchar(5) NULL,
    Detalle_Pedido_Esp int NULL,
    Detalle_Demanda int NULL,
    PRIMARY KEY (Emp_ID, Sugerido_ID, Linea_ID)
)
GO
-- Sugerido_Descuento: the discount definitions applied to an article of the suggestion.
CREATE TABLE Sugerido_Descuento (
    Emp_Id int NOT NULL,
    Sugerido_Id int NOT NULL,
    Prov_Id int NOT NULL,
    Articulo_Id varchar(50) NOT NULL,
    DefDesc_Id int NOT NULL,
    Detalle_Desc_Porc float NULL,
    Detalle_Desc_Monto float NULL
)
GO
-- Sugerido_Costo, Sugerido_Pedido_Especial, Sugerido_Demanda: rows the generating procedure
-- keeps per suggestion; this part's code only deletes them by Emp_ID and Sugerido_ID.
CREATE TABLE Sugerido_Costo (
    Emp_ID int NOT NULL,
    Sugerido_ID int NOT NULL
)
GO
CREATE TABLE Sugerido_Pedido_Especial (
    Emp_ID int NOT NULL,
    Sugerido_ID int NOT NULL
)
GO
CREATE TABLE Sugerido_Demanda (
    Emp_ID int NOT NULL,
    Sugerido_ID int NOT NULL
)
GO
-- Sugerido_Pedido_Orden_Detalle: the orders applying a suggestion made (Tipo_Doc LOC = local
-- order, EXT = foreign order); e-mailing the suppliers walks them.
CREATE TABLE Sugerido_Pedido_Orden_Detalle (
    Emp_Id int NOT NULL,
    Sugerido_Id int NOT NULL,
    Suc_Id int NOT NULL,
    Documento_ID bigint NOT NULL,
    Tipo_Doc varchar(3) NULL
)
GO
-- Proveedor_Agencia: a supplier's agencies (the first one gives the agency of a supplier change).
CREATE TABLE Proveedor_Agencia (
    Emp_Id int NOT NULL,
    Prov_Id int NOT NULL,
    Agencia_Id int NOT NULL,
    Agencia_Nombre varchar(100) NULL,
    Agencia_Email varchar(200) NULL,
    PRIMARY KEY (Emp_Id, Prov_Id, Agencia_Id)
)
GO
-- Articulo_x_Proveedor_Agencia: an article's cost at a supplier agency.
CREATE TABLE Articulo_x_Proveedor_Agencia (
    AxPA_Impuesto_Especifico float NULL,
    AxPA_Monto_Estiba float NULL,
    Emp_Id int NOT NULL,
    Articulo_Id varchar(50) NOT NULL,
    Prov_Id int NOT NULL,
    Agencia_Id int NOT NULL,
    AxPA_Costo float NULL,
    AxPA_Bonificacion_Monto float NULL,
    AxPA_Desc_Comercial int NULL,
    AxPA_Desc_Financiero int NULL,
    AxPA_Disponible bit NULL,
    AxPA_Factor_Empaque float NULL,
    AxPA_Fec_Actualizacion datetime NULL,
    AxPA_Parte varchar(255) NULL,
    AxPA_Precio_Maximo decimal(18,4) NULL,
    PRIMARY KEY (Emp_Id, Articulo_Id, Prov_Id, Agencia_Id)
)
GO
-- Prov_Def_Descuentos: discount definitions; DefDesc_Aplica_Fecha 1 = only within the dates of
-- the article's row in Articulo_Prov_Agencia_Descuento.
CREATE TABLE Prov_Def_Descuentos (
    Emp_Id int NOT NULL,
    DefDesc_Id int NOT NULL,
    DefDesc_Nombre varchar(100) NULL,
    DefDesc_Aplica_Fecha bit NULL,
    DefDesc_Aplica_Precio bit NULL,
    DefDesc_Fec_Actualizacion datetime NULL,
    PRIMARY KEY (Emp_Id, DefDesc_Id)
)
GO
-- Articulo_Prov_Agencia_Descuento: the percentage of a definition for an article at an agency;
-- the dates are yyyymmdd text, compared with today's date in that form (style 112).
CREATE TABLE Articulo_Prov_Agencia_Descuento (
    Emp_Id int NOT NULL,
    Prov_Id int NOT NULL,
    Agencia_Id int NOT NULL,
    Articulo_Id varchar(50) NOT NULL,
    DefDesc_Id int NOT NULL,
    Detalle_Porcentaje float NULL,
    Detalle_Fecha_Inicial varchar(8) NULL,
    Detalle_Fecha_Final varchar(8) NULL,
    Detalle_Fec_Actualizacion datetime NULL
)
GO
-- Counters and functions
-- EsquemaEmail: the mail templates, one row per section and position of a mail type (TSugerido.EnviarEmail,
-- 025 TOrdenLocal/TOrdenExterior, 020 TEnvioCorreo.Genera_HTML, 027 TGeneral through ufn_EsquemaEmail).
CREATE TABLE EsquemaEmail (
    Email_Tipo int NOT NULL,
    Email_Seccion int NOT NULL,
    Email_Posicion int NOT NULL,
    Email_Html varchar(max) NULL,
    Email_Etiquetas varchar(500) NULL,
    Email_Cambiar_Posicion bit NULL,
    Email_Parametros int NULL,
    PRIMARY KEY (Email_Tipo, Email_Seccion, Email_Posicion)
)
GO
-- Tables first read by 008 (suggestion, purchase centre, negotiation, catalogues it joins).
-- Articulo_Bonificacion: first read at TSugeridoDetalle.vb.
CREATE TABLE Articulo_Bonificacion (
    Bonificacion_Cantidad decimal(18,4) NULL,
    Bonificacion_Bonificacion float NULL,
    emp_id int NULL,
    Prov_Id int NULL,
    Articulo_Id varchar(50) NULL,
    Bonificacion_Fec_Actualizacion datetime NULL,
    Articulo_Nombre varchar(200) NULL
)
GO
-- Articulo_Prov_Descuento: first read at TSugerido.4.vb.
CREATE TABLE Articulo_Prov_Descuento (
    DefDesc_Id int NULL,
    Detalle_Porcentaje float NULL,
    Emp_Id int NULL,
    Prov_Id int NULL,
    Articulo_Id varchar(50) NULL,
    Detalle_Fecha_Inicial datetime NULL,
    Detalle_Fecha_Final datetime NULL,
    Detalle_Fec_Actualizacion datetime NULL
)
GO
-- Boleta_CEDI_Encabezado: first read at TSugerido.2.vb.
CREATE TABLE Boleta_CEDI_Encabezado (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Pedido_Id int NULL,
    SubPedido_Id int NULL,
    Consecutivo int NULL,
    Bodega_Id int NULL,
    Boleta_Id int NULL,
    Cedi_Id int NULL,
    Guia_Id int NULL,
    Boleta_Usuario_Crea int NULL,
    Boleta_Fecha_Crea datetime NULL,
    Boleta_Usuario_Aplica int NULL,
    Boleta_Fecha_Aplica datetime NULL,
    Boleta_Costo_Bruto float NULL,
    Boleta_Descuento float NULL,
    Boleta_Impuesto float NULL,
    Boleta_Costo_Neto float NULL,
    Boleta_Estado varchar(200) NULL,
    Prov_distribuye bit NULL,
    Boleta_Cedi_Observacion varchar(200) NULL,
    Boleta_Fecha_Recibe_Prov datetime NULL,
    Boleta_Costo_Neto_Dolar float NULL
)
GO
-- Casa: first read at TSugeridoDetalle.vb.
CREATE TABLE Casa (
    Casa_Nombre varchar(200) NULL,
    Emp_Id int NULL,
    Casa_Id int NULL,
    Categoria_Id int NULL,
    Prov_Id int NULL,
    Suc_Id int NULL
)
GO
-- Categoria_Articulo: first read at TSugerido.3.vb.
CREATE TABLE Categoria_Articulo (
    Categoria_Id int NULL,
    Emp_Id int NULL,
    Categoria_Nombre varchar(200) NULL,
    Articulo_Id varchar(50) NULL,
    Categoria_Fec_Actualizacion datetime NULL,
    Categoria_Etiqueta_Titulo varchar(200) NULL,
    Categoria_Meta_Descripcion varchar(200) NULL,
    Categoria_Imagen_Menu varchar(200) NULL,
    Categoria_Imagen_Header varchar(200) NULL
)
GO
-- centrocompras_detalle: first read at TSugerido.3.vb.
CREATE TABLE centrocompras_detalle (
    Emp_Id int NULL,
    CC_Id int NULL,
    Suc_Id int NULL,
    CC_Fec_Actualizacion datetime NULL
)
GO
-- CentroCompras_Encabezado: first read at TSugerido.4.vb.
CREATE TABLE CentroCompras_Encabezado (
    Sugerido_ID int NULL,
    Emp_ID int NULL,
    Cc_Id int NULL,
    CC_Nombre varchar(200) NULL,
    CC_Activo bit NULL,
    CC_Suc_Destino_Excesos int NULL,
    CC_Fec_Actualizacion datetime NULL
)
GO
-- Impuesto_Articulo: first read at TSugerido.6.vb.
CREATE TABLE Impuesto_Articulo (
    Emp_id int NULL,
    Articulo_Id varchar(50) NULL,
    Impuesto_id int NULL,
    Consecutivo int NULL,
    Impuesto_Monto float NULL,
    Impuesto_Fec_Actualizacion datetime NULL,
    Impuesto_Porcentaje float NULL,
    AxC_Activo bit NULL,
    Bodega_Id int NULL,
    Suc_Id int NULL
)
GO
-- Impuesto_Sucursal: first read at TSugerido.6.vb.
CREATE TABLE Impuesto_Sucursal (
    Emp_id int NULL,
    Impuesto_id int NULL,
    Suc_Id int NULL,
    Impuesto_Aplica_Venta bit NULL,
    Impuesto_Porcentaje float NULL,
    Impuesto_Aplica_Compra bit NULL,
    Impuesto_Fec_Actualizacion datetime NULL,
    Consecutivo int NULL,
    Articulo_Codigo_Principal varchar(200) NULL,
    Articulo_Decimales varchar(200) NULL,
    Articulo_Id int NULL,
    Articulo_Nombre varchar(200) NULL,
    Sugerido_Id int NULL,
    TipoDoc_id smallint NULL,
    Caja_id smallint NULL,
    Factura_id int NULL,
    Total float NULL
)
GO
-- Inv_Cola_SugeridoDistribuido: first read at TSugerido.4.vb.
CREATE TABLE Inv_Cola_SugeridoDistribuido (
    Emp_Id int NULL,
    CEDI_Id int NULL,
    Bodega_Id int NULL,
    Boleta_Id int NULL
)
GO
-- SubCategoria_Articulo: first read at TSugerido.3.vb.
CREATE TABLE SubCategoria_Articulo (
    SubCategoria_Id int NULL,
    Emp_Id int NULL,
    Categoria_Id int NULL,
    SubCategoria_Nombre varchar(200) NULL,
    SubCategoria_Fec_Actualizacion datetime NULL,
    SubCategoria_Etiqueta_Titulo varchar(200) NULL,
    SubCategoria_Meta_Descripcion varchar(200) NULL,
    SubCategoria_Imagen_Menu varchar(200) NULL,
    SubCategoria_Imagen_Header varchar(200) NULL,
    Consecutivo int NULL
)
GO
-- Sugerido_Monitor_Distribucion: first read at TSugerido.2.vb.
CREATE TABLE Sugerido_Monitor_Distribucion (
    Bodega_Id int NULL,
    Boleta_Id int NULL,
    Dist_id bigint NULL,
    Sugerido_Id int NULL,
    Emp_Id int NULL,
    CEDI_Id int NULL,
    Orden_Id int NULL,
    Suc_Id int NULL,
    Estado varchar(200) NULL,
    Boleta_id_Suc_Entrada int NULL,
    Fecha_Recepcion datetime NULL,
    Pedido_Id int NULL,
    Bodega_Id_Suc_Entrada int NULL
)
GO
-- Sugerido_Negociacion_Proveedor: first read at TSugeridoNegociacionProveedor.vb.
CREATE TABLE Sugerido_Negociacion_Proveedor (
    Emp_ID int NULL,
    Sugerido_ID int NULL,
    Prov_ID int NULL,
    Prov_distribuye bit NULL,
    Sugerido_Cedi int NULL,
    Sugerido_Fecha_Entrada_Estimada datetime NULL,
    Sugerido_Descuento_Financiero float NULL,
    Sugerido_Dias_Descuento_Financiero int NULL
)
GO
-- Procedures of 008. Com_Sugerido_Generar: creates a purchase suggestion (TSugerido.Insert) from the
-- filters the user chose: one line per branch of the list and article of the company sold there that
-- passes the category, subcategory, house and rotation filters and is bought from the chosen suppliers
-- (supplier type 1: everything from the distribution centre). Each line carries the branch's stock,
-- commitments, transit, daily sales, the article's rotation limits and the supplier's cost, pack and
-- discounts; the quantities are left for Com_Sugerido_Calcular. The header stays GU, its dates and users
-- filled as the spreadsheet load fills them (TSugerido.Record_Load reads them all).
CREATE PROCEDURE dbo.Com_Sugerido_Generar @Emp_Id int, @CC_Id int, @Sucursales varchar(max), @Rotacion varchar(50), @Categoria int,
    @SubCategoria int, @Casas varchar(max), @Tipo_Prov int, @Cedi_Id int, @Proveedores varchar(max), @Consignacion bit,
    @Redondeo_Dum14 bit, @Parametros varchar(max), @Usuario_Id int, @Incluye_Pedidos_Esp bit, @Tipo_PVD int, @Tipo int,
    @Incluye_Demandas bit, @Bonificacion_Cubre bit, @Cedi_Recibe int AS
BEGIN
    SET NOCOUNT ON;
    DECLARE @Sugerido_Id int
    SELECT @Sugerido_Id = ISNULL(MAX(Sugerido_ID), 0) + 1 FROM Sugerido_Encabezado WHERE Emp_ID = @Emp_Id
    INSERT INTO Sugerido_Encabezado (Emp_ID, Sugerido_ID, Sugerido_Tipo, Centro_Compras, Sugerido_Consignacion, Sugerido_Redondeo_Dum14,
        Sugerido_Total, Sugerido_Lineas, Sugerido_Estado, Sugerido_Parametros, Sugerido_Usuario_Crea, Sugerido_Fecha_Crea, Sugerido_Usuario_Calcula,
        Sugerido_Fecha_Calcula, Sugerido_Usuario_Aplica, Sugerido_Fecha_Aplica, Sugerido_Usuario_Anula, Sugerido_Fecha_Anula, Sugerido_Recibe_CEDI,
        Sugerido_Tipo_PVD, Sugerido_Incluye_Demanda, Sugerido_Incluye_Pedido_Esp, Sugerido_Carga_Excel)
    VALUES (@Emp_Id, @Sugerido_Id, @Tipo, @CC_Id, @Consignacion, @Redondeo_Dum14, 0, 0, 'GU', @Parametros, @Usuario_Id, GETDATE(), 0,
        GETDATE(), 0, GETDATE(), 0, GETDATE(), @Cedi_Recibe, @Tipo_PVD, @Incluye_Demandas, @Incluye_Pedidos_Esp, 0)
    INSERT INTO Sugerido_Detalle (Emp_ID, Sugerido_ID, Linea_ID, Suc_ID, Articulo_ID, Proveedor_ID, Casa_Id, Existencia, Existencia_Sucursal,
        Existencia_CEDI, Transito, Comprometido, Minimo_Existencia, Maximo_Existencia, Rotacion_EnDias, PromedioVentaDiaria, PVD_Mensual,
        Sugerido, Cantidad, Cantidad_Minima, Factor_Empaque, Bonificado, Bonificacion_Monto, Costo, Costo_Promedio, Precio_IVI, ProntoPago,
        Descuento, ABC, Detalle_Pedido_Esp, Detalle_Demanda)
    SELECT @Emp_Id, @Sugerido_Id, ROW_NUMBER() OVER (ORDER BY S.Suc_Id, A.Articulo_Id), S.Suc_Id, A.Articulo_Id,
        CASE WHEN @Tipo_Prov = 1 THEN @Cedi_Id ELSE P.Prov_Id END, A.Casa_Id,
        ISNULL((SELECT SUM(B.AxB_Existencia) FROM Articulo_X_Bodega B WHERE B.Emp_Id = @Emp_Id AND B.Suc_Id = S.Suc_Id AND B.Articulo_Id = A.Articulo_Id), 0),
        ISNULL((SELECT SUM(B.AxB_Existencia) FROM Articulo_X_Bodega B WHERE B.Emp_Id = @Emp_Id AND B.Suc_Id = S.Suc_Id AND B.Articulo_Id = A.Articulo_Id), 0),
        CASE WHEN @Tipo_Prov = 1 THEN ISNULL((SELECT SUM(B.AxB_Existencia) FROM Articulo_X_Bodega B WHERE B.Emp_Id = @Emp_Id AND B.Suc_Id = @Cedi_Id AND B.Articulo_Id = A.Articulo_Id), 0) ELSE 0 END,
        ISNULL((SELECT SUM(T.Cola_Cantidad) FROM Inv_Cola_Transito T WHERE T.Emp_Id = @Emp_Id AND T.Suc_Id = S.Suc_Id AND T.Articulo_Id = A.Articulo_Id), 0),
        ISNULL((SELECT SUM(B.AxB_Comprometido) FROM Articulo_X_Bodega B WHERE B.Emp_Id = @Emp_Id AND B.Suc_Id = S.Suc_Id AND B.Articulo_Id = A.Articulo_Id), 0),
        ISNULL(A.Articulo_Rotacion_Minimo, 0), ISNULL(A.Articulo_Rotacion_Maximo, 0), ISNULL(A.Articulo_Rotacion_Dias, 0),
        ISNULL((SELECT SUM(B.AxB_Promedio_Diario) FROM Articulo_X_Bodega B WHERE B.Emp_Id = @Emp_Id AND B.Suc_Id = S.Suc_Id AND B.Articulo_Id = A.Articulo_Id), 0),
        ISNULL((SELECT SUM(B.AxB_Promedio_Diario) FROM Articulo_X_Bodega B WHERE B.Emp_Id = @Emp_Id AND B.Suc_Id = S.Suc_Id AND B.Articulo_Id = A.Articulo_Id), 0) * 30,
        0, 0, ISNULL(A.Articulo_Cantidad_Minima, 0), CASE WHEN ISNULL(P.Prov_Factor_Empaque, 0) > 0 THEN P.Prov_Factor_Empaque ELSE 1 END,
        0, ISNULL(P.Prov_Bonificacion_Monto, 0), ISNULL(P.Prov_costo, ISNULL(X.AxS_Costo_Actual, 0)), ISNULL(X.AxS_Costo_Actual, 0),
        ISNULL(X.AxS_Precio1, 0), ISNULL(P.Prov_Desc_Financiero, 0), ISNULL(P.Prov_Desc_Comercial, 0), A.Articulo_ABC, 0, 0
    FROM (SELECT DISTINCT CAST(value AS int) AS Suc_Id FROM STRING_SPLIT(@Sucursales, ',') WHERE value <> '') S
    INNER JOIN Articulo_x_Sucursal X ON X.Emp_Id = @Emp_Id AND X.Suc_Id = S.Suc_Id
    INNER JOIN Articulo A ON A.Emp_Id = X.Emp_Id AND A.Articulo_Id = X.Articulo_Id
    LEFT JOIN Articulo_x_Proveedor P ON P.Emp_Id = A.Emp_Id AND P.Articulo_Id = A.Articulo_Id
        AND ((@Tipo_Prov <> 1 AND P.Prov_Id IN (SELECT CAST(value AS int) FROM STRING_SPLIT(@Proveedores, ',') WHERE value <> ''))
          OR (@Tipo_Prov = 1 AND P.Prov_Principal = 1))
    WHERE ISNULL(A.Articulo_Activo, 1) = 1
      AND (@Categoria = 0 OR A.Categoria_Id = @Categoria)
      AND (@SubCategoria = 0 OR A.SubCategoria_Id = @SubCategoria)
      AND (@Casas = '' OR A.Casa_Id IN (SELECT CAST(value AS int) FROM STRING_SPLIT(@Casas, ',') WHERE value <> ''))
      AND (@Rotacion = '' OR CHARINDEX(ISNULL(A.Articulo_ABC, '-'), @Rotacion) > 0)
      AND (@Tipo_Prov = 1 OR P.Prov_Id IS NOT NULL)
END
GO
-- Com_Sugerido_Calcular: computes the suggested quantity of each line (TSugerido.Calcular): what the
-- branch lacks to reach the article's maximum (in days of sale when the rotation is in days; a month of
-- sales when no maximum is set) from its stock plus transit less commitments, at least the article's
-- minimum purchase, rounded up to whole packs; the quantity to buy starts as the suggestion. The header
-- gets the total cost and the lines to buy, and becomes CA (calculated) by the user.
CREATE PROCEDURE dbo.Com_Sugerido_Calcular @Emp_Id int, @Sugerido_Id int, @Tipo_Prov int, @Cedi_Id int, @Proveedores varchar(max), @Usuario_Id int AS
BEGIN
    SET NOCOUNT ON;
    IF EXISTS (SELECT 1 FROM Sugerido_Encabezado WHERE Emp_ID = @Emp_Id AND Sugerido_ID = @Sugerido_Id AND Sugerido_Estado IN ('AP', 'AN'))
        RETURN;
    UPDATE Sugerido_Detalle SET Sugerido =
        CASE WHEN (CASE WHEN ISNULL(Maximo_Existencia, 0) = 0 THEN ISNULL(PVD_Mensual, 0)
                        WHEN Rotacion_EnDias = 1 THEN Maximo_Existencia * ISNULL(PromedioVentaDiaria, 0)
                        ELSE Maximo_Existencia END)
                  - (ISNULL(Existencia, 0) + ISNULL(Transito, 0) - ISNULL(Comprometido, 0)) > 0
             THEN (CASE WHEN ISNULL(Maximo_Existencia, 0) = 0 THEN ISNULL(PVD_Mensual, 0)
                        WHEN Rotacion_EnDias = 1 THEN Maximo_Existencia * ISNULL(PromedioVentaDiaria, 0)
                        ELSE Maximo_Existencia END)
                  - (ISNULL(Existencia, 0) + ISNULL(Transito, 0) - ISNULL(Comprometido, 0))
             ELSE 0 END
    WHERE Emp_ID = @Emp_Id AND Sugerido_ID = @Sugerido_Id
    UPDATE Sugerido_Detalle SET Sugerido = Cantidad_Minima
    WHERE Emp_ID = @Emp_Id AND Sugerido_ID = @Sugerido_Id AND Sugerido > 0 AND Sugerido < ISNULL(Cantidad_Minima, 0)
    UPDATE Sugerido_Detalle SET Sugerido = CEILING(Sugerido / Factor_Empaque) * Factor_Empaque
    WHERE Emp_ID = @Emp_Id AND Sugerido_ID = @Sugerido_Id AND Sugerido > 0 AND ISNULL(Factor_Empaque, 0) > 0
    UPDATE Sugerido_Detalle SET Cantidad = Sugerido WHERE Emp_ID = @Emp_Id AND Sugerido_ID = @Sugerido_Id
    UPDATE Sugerido_Encabezado SET
        Sugerido_Total = ISNULL((SELECT SUM(D.Cantidad * ISNULL(D.Costo, 0)) FROM Sugerido_Detalle D WHERE D.Emp_ID = @Emp_Id AND D.Sugerido_ID = @Sugerido_Id), 0),
        Sugerido_Lineas = (SELECT COUNT(*) FROM Sugerido_Detalle D WHERE D.Emp_ID = @Emp_Id AND D.Sugerido_ID = @Sugerido_Id AND D.Cantidad > 0),
        Sugerido_Estado = 'CA', Sugerido_Usuario_Calcula = @Usuario_Id, Sugerido_Fecha_Calcula = GETDATE()
    WHERE Emp_ID = @Emp_Id AND Sugerido_ID = @Sugerido_Id
END
GO
-- Com_Sugerido_Aplicar: applies a calculated suggestion (TSugerido.Aplicar): its lines to buy become
-- documents saved (GU) for the user to apply: with supplier type 1 an order of each branch to the
-- distribution centre; otherwise, per branch and supplier, a local purchase order, or a foreign one (with
-- the customs, transport, incoterm and delivery date given) for a foreign supplier. With @Negociacion 1
-- (from Com_Sugerido_Aplicar_Negociacion) the suppliers that distribute through the centre are left out and
-- the orders take the negotiated terms. Each document is kept in Sugerido_Pedido_Orden_Detalle; the
-- suggestion is marked AP by the user.
CREATE PROCEDURE dbo.Com_Sugerido_Aplicar @Emp_Id int, @Sugerido_Id int, @Tipo_Prov int, @Cedi_Id int, @Usuario_Id int, @Aduana_Id int,
    @Transporte_Id int, @Incoterm_Id int, @Fecha_Entrega datetime, @Negociacion bit = 0 AS
BEGIN
    SET NOCOUNT ON;
    DECLARE @Ahora datetime
    SET @Ahora = GETDATE()
    IF EXISTS (SELECT 1 FROM Sugerido_Encabezado WHERE Emp_ID = @Emp_Id AND Sugerido_ID = @Sugerido_Id AND Sugerido_Estado IN ('AP', 'AN'))
        RETURN;
    IF @Tipo_Prov = 1
    BEGIN
        INSERT INTO Pedido_Encabezado (Emp_Id, Suc_Id, Pedido_Id, CEDI_Id, Bodega_Cedi, Pedido_Tipo, Pedido_Costo_Bruto, Pedido_Descuento, Pedido_Impuesto,
            Pedido_Costo_Neto, Pedido_Estado, Pedido_Usuario_Crea, Pedido_Fecha_Crea, Pedido_Lineas, Pedido_Cantidad, Pedido_Sugerido, Pedido_Observacion)
        SELECT @Emp_Id, G.Suc_ID,
            ISNULL((SELECT MAX(X.Pedido_Id) FROM (SELECT P.Pedido_Id FROM Pedido_Encabezado P WHERE P.Emp_Id = @Emp_Id AND P.Suc_Id = G.Suc_ID
                    UNION ALL SELECT H.Pedido_Id FROM Pedido_Encabezado_Historico H WHERE H.Emp_Id = @Emp_Id AND H.Suc_Id = G.Suc_ID) X), 0) + 1,
            @Cedi_Id, (SELECT MIN(B.Bodega_Id) FROM Bodega B WHERE B.Emp_Id = @Emp_Id AND B.Suc_Id = @Cedi_Id), 1, G.Costo, 0, 0, G.Costo, 'GU', @Usuario_Id, @Ahora,
            G.Lineas, G.Cantidad, 1, 'Sugerido ' + CAST(@Sugerido_Id AS varchar(20))
        FROM (SELECT Suc_ID, SUM(Cantidad * ISNULL(Costo, 0)) AS Costo, COUNT(*) AS Lineas, SUM(Cantidad) AS Cantidad FROM Sugerido_Detalle
              WHERE Emp_ID = @Emp_Id AND Sugerido_ID = @Sugerido_Id AND Cantidad > 0 GROUP BY Suc_ID) G
        INSERT INTO Pedido_Detalle (Emp_Id, Suc_Id, Pedido_Id, Detalle_Id, Articulo_Id, Detalle_Cantidad, Detalle_Estado, Detalle_Fecha, Detalle_Sugerido,
            Detalle_Costo_Bruto, Detalle_Descuento, Detalle_Impuesto, Detalle_Costo_Neto, Detalle_Existencia, Detalle_Existencia_Cedi, Detalle_PromedioVentaDiaria,
            Detalle_Minimo_Existencia, Detalle_Maximo_Existencia, Detalle_Cant_Transito, Detalle_Comprometido, Detalle_Pedido_Esp, Detalle_Demanda, Cedi_Id)
        SELECT @Emp_Id, S.Suc_ID, P.Pedido_Id, ROW_NUMBER() OVER (PARTITION BY S.Suc_ID ORDER BY S.Linea_ID), S.Articulo_ID, S.Cantidad, 'GU', @Ahora, S.Sugerido,
            S.Costo, 0, 0, S.Costo, S.Existencia, S.Existencia_CEDI, S.PromedioVentaDiaria, S.Minimo_Existencia, S.Maximo_Existencia, S.Transito, S.Comprometido,
            S.Detalle_Pedido_Esp, S.Detalle_Demanda, @Cedi_Id
        FROM Sugerido_Detalle S
        INNER JOIN Pedido_Encabezado P ON P.Emp_Id = @Emp_Id AND P.Suc_Id = S.Suc_ID AND P.Pedido_Fecha_Crea = @Ahora AND P.Pedido_Usuario_Crea = @Usuario_Id AND P.Pedido_Sugerido = 1
        WHERE S.Emp_ID = @Emp_Id AND S.Sugerido_ID = @Sugerido_Id AND S.Cantidad > 0
        INSERT INTO Sugerido_Pedido_Orden_Detalle (Emp_Id, Sugerido_Id, Suc_Id, Documento_ID, Tipo_Doc)
        SELECT @Emp_Id, @Sugerido_Id, Suc_Id, Pedido_Id, 'PED' FROM Pedido_Encabezado
        WHERE Emp_Id = @Emp_Id AND Pedido_Fecha_Crea = @Ahora AND Pedido_Usuario_Crea = @Usuario_Id AND Pedido_Sugerido = 1
    END
    ELSE
    BEGIN
        INSERT INTO Orden_Local_Encabezado (Emp_Id, Suc_Id, Orden_Id, Bodega_Id, Prov_Id, Agencia_Id, Orden_Descuento_Global, Orden_Observacion, Orden_Costo_Bruto,
            Orden_Descuento, Orden_ProntoPago, Orden_Impuesto, Orden_Gasto, Orden_Bonificacion_Monto, Orden_Costo_Neto, Orden_Estado, Orden_Consignacion,
            Orden_Fecha_Crea, Orden_Usuario_Crea, Orden_Tipo_Transito, Prov_distribuye, Orden_Fecha_Entrada_Estimada, Orden_Descuento_Financiero,
            Orden_Dias_Descuento_Financiero, Orden_Contador, Orden_Fecha_Aplica, Orden_Usuario_Aplica, Orden_Fecha_Anula, Orden_Usuario_Anula)
        SELECT @Emp_Id, G.Suc_ID,
            ISNULL((SELECT MAX(O.Orden_Id) FROM Orden_Local_Encabezado O WHERE O.Emp_Id = @Emp_Id AND O.Suc_Id = G.Suc_ID), 0)
                + ROW_NUMBER() OVER (PARTITION BY G.Suc_ID ORDER BY G.Proveedor_ID),
            (SELECT MIN(B.Bodega_Id) FROM Bodega B WHERE B.Emp_Id = @Emp_Id AND B.Suc_Id = G.Suc_ID), G.Proveedor_ID,
            (SELECT MIN(A.Agencia_Id) FROM Proveedor_Agencia A WHERE A.Emp_Id = @Emp_Id AND A.Prov_Id = G.Proveedor_ID), 0,
            'Sugerido ' + CAST(@Sugerido_Id AS varchar(20)), G.Bruto, G.Descuento, 0, 0, 0, 0, G.Bruto - G.Descuento, 'GU',
            ISNULL((SELECT E.Sugerido_Consignacion FROM Sugerido_Encabezado E WHERE E.Emp_ID = @Emp_Id AND E.Sugerido_ID = @Sugerido_Id), 0),
            @Ahora, @Usuario_Id, 'N', 0, ISNULL(N.Sugerido_Fecha_Entrada_Estimada, @Fecha_Entrega), ISNULL(N.Sugerido_Descuento_Financiero, 0),
            ISNULL(N.Sugerido_Dias_Descuento_Financiero, 0), 0, @Ahora, @Usuario_Id, '19000101', 0
        FROM (SELECT D.Suc_ID, D.Proveedor_ID, SUM(D.Cantidad * ISNULL(D.Costo, 0)) AS Bruto, SUM(D.Cantidad * ISNULL(D.Costo, 0) * ISNULL(D.Descuento, 0) / 100) AS Descuento
              FROM Sugerido_Detalle D LEFT JOIN Proveedor V ON V.Emp_Id = D.Emp_ID AND V.Prov_Id = D.Proveedor_ID
              WHERE D.Emp_ID = @Emp_Id AND D.Sugerido_ID = @Sugerido_Id AND D.Cantidad > 0 AND ISNULL(V.Prov_Extranjero, 0) = 0
              GROUP BY D.Suc_ID, D.Proveedor_ID) G
        LEFT JOIN Sugerido_Negociacion_Proveedor N ON N.Emp_ID = @Emp_Id AND N.Sugerido_ID = @Sugerido_Id AND N.Prov_ID = G.Proveedor_ID AND @Negociacion = 1
        WHERE @Negociacion = 0 OR ISNULL(N.Prov_distribuye, 0) = 0
        INSERT INTO Orden_Local_Detalle (Emp_Id, Suc_Id, Orden_Id, Detalle_Id, Articulo_Id, Detalle_Transito, Detalle_Fecha, Detalle_Bulto, Detalle_Factor_Empaque,
            Detalle_Cantidad, Detalle_Cancelado, Detalle_Recibido, Detalle_Sugerido, Detalle_Demanda, Detalle_Pedido_Esp, Detalle_Bonifica, Detalle_Factor_Unitario,
            Detalle_Costo_Bruto, Detalle_Porc_Descuento, Detalle_Descuento, Detalle_Costo_Neto, Detalle_Porc_Impuesto, Detalle_Impuesto, Detalle_Gasto,
            Detalle_Bonificacion_Monto, Detalle_SubTotal_Bruto, Detalle_SubTotal_Neto, Detalle_Total, Detalle_Estado, Detalle_Existencia, Detalle_Cantidad_Transito)
        SELECT @Emp_Id, S.Suc_ID, O.Orden_Id, ROW_NUMBER() OVER (PARTITION BY S.Suc_ID, S.Proveedor_ID ORDER BY S.Linea_ID), S.Articulo_ID, 1, @Ahora, 0, S.Factor_Empaque,
            S.Cantidad, 0, 0, S.Sugerido, S.Detalle_Demanda, S.Detalle_Pedido_Esp, ISNULL(S.Bonificado, 0), 1,
            S.Costo, ISNULL(S.Descuento, 0), S.Costo * ISNULL(S.Descuento, 0) / 100, S.Costo * (1 - ISNULL(S.Descuento, 0) / 100), 0, 0, 0,
            ISNULL(S.Bonificacion_Monto, 0), S.Cantidad * S.Costo, S.Cantidad * S.Costo * (1 - ISNULL(S.Descuento, 0) / 100),
            S.Cantidad * S.Costo * (1 - ISNULL(S.Descuento, 0) / 100), 'GU', S.Existencia, 0
        FROM Sugerido_Detalle S
        INNER JOIN Orden_Local_Encabezado O ON O.Emp_Id = @Emp_Id AND O.Suc_Id = S.Suc_ID AND O.Prov_Id = S.Proveedor_ID AND O.Orden_Fecha_Crea = @Ahora
            AND O.Orden_Usuario_Crea = @Usuario_Id AND O.Orden_Estado = 'GU'
        WHERE S.Emp_ID = @Emp_Id AND S.Sugerido_ID = @Sugerido_Id AND S.Cantidad > 0
        INSERT INTO Sugerido_Pedido_Orden_Detalle (Emp_Id, Sugerido_Id, Suc_Id, Documento_ID, Tipo_Doc)
        SELECT @Emp_Id, @Sugerido_Id, Suc_Id, Orden_Id, 'LOC' FROM Orden_Local_Encabezado
        WHERE Emp_Id = @Emp_Id AND Orden_Fecha_Crea = @Ahora AND Orden_Usuario_Crea = @Usuario_Id AND Orden_Estado = 'GU' AND Prov_distribuye = 0
        INSERT INTO Orden_Exterior_Encabezado (Emp_Id, Suc_Id, Orden_Id, Aduana_Id, Bodega_Id, Incoterm_Id, Moneda_Id, Pais_Id, Prov_Id, Transporte_Id,
            Orden_Fecha_Entrega, Orden_Tipo_Transito, Orden_Comentario, Orden_Costo_Bruto, Orden_Costo_Neto, Orden_Descuento, Orden_ProntoPago,
            Orden_Descuento_Global, Orden_Impuesto, Orden_Estado, Orden_Fecha_Crea, Orden_Usuario_Crea, Orden_Consignacion)
        SELECT @Emp_Id, G.Suc_ID,
            ISNULL((SELECT MAX(O.Orden_Id) FROM Orden_Exterior_Encabezado O WHERE O.Emp_Id = @Emp_Id AND O.Suc_Id = G.Suc_ID), 0)
                + ROW_NUMBER() OVER (PARTITION BY G.Suc_ID ORDER BY G.Proveedor_ID),
            @Aduana_Id, (SELECT MIN(B.Bodega_Id) FROM Bodega B WHERE B.Emp_Id = @Emp_Id AND B.Suc_Id = G.Suc_ID), @Incoterm_Id, V.Moneda_Id, V.Pais_Id,
            G.Proveedor_ID, @Transporte_Id, @Fecha_Entrega, 'N', 'Sugerido ' + CAST(@Sugerido_Id AS varchar(20)), G.Bruto, G.Bruto - G.Descuento, G.Descuento,
            0, 0, 0, 'GU', @Ahora, @Usuario_Id, 0
        FROM (SELECT D.Suc_ID, D.Proveedor_ID, SUM(D.Cantidad * ISNULL(D.Costo, 0)) AS Bruto, SUM(D.Cantidad * ISNULL(D.Costo, 0) * ISNULL(D.Descuento, 0) / 100) AS Descuento
              FROM Sugerido_Detalle D INNER JOIN Proveedor P ON P.Emp_Id = D.Emp_ID AND P.Prov_Id = D.Proveedor_ID
              WHERE D.Emp_ID = @Emp_Id AND D.Sugerido_ID = @Sugerido_Id AND D.Cantidad > 0 AND P.Prov_Extranjero = 1
              GROUP BY D.Suc_ID, D.Proveedor_ID) G
        INNER JOIN Proveedor V ON V.Emp_Id = @Emp_Id AND V.Prov_Id = G.Proveedor_ID
        INSERT INTO Orden_Exterior_Detalle (Emp_Id, Suc_Id, Orden_Id, Detalle_Id, Articulo_Id, Detalle_Transito, Detalle_Fecha, Detalle_Bulto, Detalle_Factor_Empaque,
            Detalle_Cantidad, Detalle_Cancelado, Detalle_Recibido, Detalle_Sugerido, Detalle_Demanda, Detalle_Bonifica, Detalle_Factor_Unitario, Detalle_Costo_Bruto,
            Detalle_Porc_Descuento, Detalle_Descuento, Detalle_Costo_Neto, Detalle_Porc_Impuesto, Detalle_Impuesto, Detalle_SubTotal_Bruto, Detalle_SubTotal_Neto,
            Detalle_Total, Detalle_Estado, Detalle_Cantidad_Fiscal, Detalle_Pedido_Esp)
        SELECT @Emp_Id, S.Suc_ID, O.Orden_Id, ROW_NUMBER() OVER (PARTITION BY S.Suc_ID, S.Proveedor_ID ORDER BY S.Linea_ID), S.Articulo_ID, 1, @Ahora, 0, S.Factor_Empaque,
            S.Cantidad, 0, 0, S.Sugerido, S.Detalle_Demanda, ISNULL(S.Bonificado, 0), 1, S.Costo, ISNULL(S.Descuento, 0), S.Costo * ISNULL(S.Descuento, 0) / 100,
            S.Costo * (1 - ISNULL(S.Descuento, 0) / 100), 0, 0, S.Cantidad * S.Costo, S.Cantidad * S.Costo * (1 - ISNULL(S.Descuento, 0) / 100),
            S.Cantidad * S.Costo * (1 - ISNULL(S.Descuento, 0) / 100), 'GU', 0, S.Detalle_Pedido_Esp
        FROM Sugerido_Detalle S
        INNER JOIN Orden_Exterior_Encabezado O ON O.Emp_Id = @Emp_Id AND O.Suc_Id = S.Suc_ID AND O.Prov_Id = S.Proveedor_ID AND O.Orden_Fecha_Crea = @Ahora
            AND O.Orden_Usuario_Crea = @Usuario_Id AND O.Orden_Estado = 'GU'
        WHERE S.Emp_ID = @Emp_Id AND S.Sugerido_ID = @Sugerido_Id AND S.Cantidad > 0
        INSERT INTO Sugerido_Pedido_Orden_Detalle (Emp_Id, Sugerido_Id, Suc_Id, Documento_ID, Tipo_Doc)
        SELECT @Emp_Id, @Sugerido_Id, Suc_Id, Orden_Id, 'EXT' FROM Orden_Exterior_Encabezado
        WHERE Emp_Id = @Emp_Id AND Orden_Fecha_Crea = @Ahora AND Orden_Usuario_Crea = @Usuario_Id AND Orden_Estado = 'GU'
    END
    UPDATE Sugerido_Encabezado SET Sugerido_Estado = 'AP', Sugerido_Usuario_Aplica = @Usuario_Id, Sugerido_Fecha_Aplica = @Ahora
    WHERE Emp_ID = @Emp_Id AND Sugerido_ID = @Sugerido_Id
END
GO
-- Com_Sugerido_Aplicar_Negociacion: applies a suggestion with the terms negotiated with its suppliers
-- (TSugerido.AplicarConNegociacion, after saving them in Sugerido_Negociacion_Proveedor): a supplier that
-- distributes through a distribution centre gets one local order at that centre for all the branches'
-- quantities (to be distributed, watched per branch in Sugerido_Monitor_Distribucion as DI); the other
-- suppliers get their orders as Com_Sugerido_Aplicar makes them, with the negotiated terms.
CREATE PROCEDURE dbo.Com_Sugerido_Aplicar_Negociacion @Emp_Id int, @Sugerido_Id int, @Usuario_Id int AS
BEGIN
    SET NOCOUNT ON;
    DECLARE @Ahora datetime
    SET @Ahora = GETDATE()
    IF EXISTS (SELECT 1 FROM Sugerido_Encabezado WHERE Emp_ID = @Emp_Id AND Sugerido_ID = @Sugerido_Id AND Sugerido_Estado IN ('AP', 'AN'))
        RETURN;
    INSERT INTO Orden_Local_Encabezado (Emp_Id, Suc_Id, Orden_Id, Bodega_Id, Prov_Id, Agencia_Id, Orden_Descuento_Global, Orden_Observacion, Orden_Costo_Bruto,
        Orden_Descuento, Orden_ProntoPago, Orden_Impuesto, Orden_Gasto, Orden_Bonificacion_Monto, Orden_Costo_Neto, Orden_Estado, Orden_Consignacion,
        Orden_Fecha_Crea, Orden_Usuario_Crea, Orden_Tipo_Transito, Prov_distribuye, Orden_Fecha_Entrada_Estimada, Orden_Descuento_Financiero,
        Orden_Dias_Descuento_Financiero, Orden_Contador, Orden_Fecha_Aplica, Orden_Usuario_Aplica, Orden_Fecha_Anula, Orden_Usuario_Anula)
    SELECT @Emp_Id, N.Sugerido_Cedi,
        ISNULL((SELECT MAX(O.Orden_Id) FROM Orden_Local_Encabezado O WHERE O.Emp_Id = @Emp_Id AND O.Suc_Id = N.Sugerido_Cedi), 0)
            + ROW_NUMBER() OVER (PARTITION BY N.Sugerido_Cedi ORDER BY N.Prov_ID),
        (SELECT MIN(B.Bodega_Id) FROM Bodega B WHERE B.Emp_Id = @Emp_Id AND B.Suc_Id = N.Sugerido_Cedi), N.Prov_ID,
        (SELECT MIN(A.Agencia_Id) FROM Proveedor_Agencia A WHERE A.Emp_Id = @Emp_Id AND A.Prov_Id = N.Prov_ID), 0, 'Sugerido ' + CAST(@Sugerido_Id AS varchar(20)),
        (SELECT SUM(D.Cantidad * ISNULL(D.Costo, 0)) FROM Sugerido_Detalle D WHERE D.Emp_ID = @Emp_Id AND D.Sugerido_ID = @Sugerido_Id AND D.Proveedor_ID = N.Prov_ID AND D.Cantidad > 0),
        0, 0, 0, 0, 0,
        (SELECT SUM(D.Cantidad * ISNULL(D.Costo, 0) * (1 - ISNULL(D.Descuento, 0) / 100)) FROM Sugerido_Detalle D WHERE D.Emp_ID = @Emp_Id AND D.Sugerido_ID = @Sugerido_Id AND D.Proveedor_ID = N.Prov_ID AND D.Cantidad > 0),
        'GU', 0, @Ahora, @Usuario_Id, 'N', 1, N.Sugerido_Fecha_Entrada_Estimada, ISNULL(N.Sugerido_Descuento_Financiero, 0), ISNULL(N.Sugerido_Dias_Descuento_Financiero, 0), 0, @Ahora, @Usuario_Id, '19000101', 0
    FROM Sugerido_Negociacion_Proveedor N
    WHERE N.Emp_ID = @Emp_Id AND N.Sugerido_ID = @Sugerido_Id AND N.Prov_distribuye = 1
      AND EXISTS (SELECT 1 FROM Sugerido_Detalle D WHERE D.Emp_ID = @Emp_Id AND D.Sugerido_ID = @Sugerido_Id AND D.Proveedor_ID = N.Prov_ID AND D.Cantidad > 0)
    INSERT INTO Orden_Local_Detalle (Emp_Id, Suc_Id, Orden_Id, Detalle_Id, Articulo_Id, Detalle_Transito, Detalle_Fecha, Detalle_Bulto, Detalle_Factor_Empaque,
        Detalle_Cantidad, Detalle_Cancelado, Detalle_Recibido, Detalle_Sugerido, Detalle_Bonifica, Detalle_Factor_Unitario, Detalle_Costo_Bruto, Detalle_Porc_Descuento,
        Detalle_Descuento, Detalle_Costo_Neto, Detalle_Porc_Impuesto, Detalle_Impuesto, Detalle_Gasto, Detalle_Bonificacion_Monto, Detalle_SubTotal_Bruto,
        Detalle_SubTotal_Neto, Detalle_Total, Detalle_Estado, Detalle_Cantidad_Transito)
    SELECT @Emp_Id, O.Suc_Id, O.Orden_Id, ROW_NUMBER() OVER (PARTITION BY O.Orden_Id ORDER BY G.Articulo_ID), G.Articulo_ID, 1, @Ahora, 0, G.Factor_Empaque,
        G.Cantidad, 0, 0, G.Sugerido, G.Bonificado, 1, G.Costo, G.Descuento, G.Costo * G.Descuento / 100, G.Costo * (1 - G.Descuento / 100), 0, 0, 0, 0,
        G.Cantidad * G.Costo, G.Cantidad * G.Costo * (1 - G.Descuento / 100), G.Cantidad * G.Costo * (1 - G.Descuento / 100), 'GU', 0
    FROM (SELECT Proveedor_ID, Articulo_ID, SUM(Cantidad) AS Cantidad, SUM(Sugerido) AS Sugerido, SUM(ISNULL(Bonificado, 0)) AS Bonificado, MAX(ISNULL(Costo, 0)) AS Costo,
                 MAX(ISNULL(Descuento, 0)) AS Descuento, MAX(Factor_Empaque) AS Factor_Empaque
          FROM Sugerido_Detalle WHERE Emp_ID = @Emp_Id AND Sugerido_ID = @Sugerido_Id AND Cantidad > 0 GROUP BY Proveedor_ID, Articulo_ID) G
    INNER JOIN Orden_Local_Encabezado O ON O.Emp_Id = @Emp_Id AND O.Prov_Id = G.Proveedor_ID AND O.Orden_Fecha_Crea = @Ahora AND O.Orden_Usuario_Crea = @Usuario_Id
        AND O.Prov_distribuye = 1
    INSERT INTO Sugerido_Monitor_Distribucion (Emp_Id, CEDI_Id, Bodega_Id, Orden_Id, Suc_Id, Sugerido_Id, Estado)
    SELECT DISTINCT @Emp_Id, O.Suc_Id, O.Bodega_Id, O.Orden_Id, D.Suc_ID, @Sugerido_Id, 'DI'
    FROM Orden_Local_Encabezado O
    INNER JOIN Sugerido_Detalle D ON D.Emp_ID = @Emp_Id AND D.Sugerido_ID = @Sugerido_Id AND D.Proveedor_ID = O.Prov_Id AND D.Cantidad > 0
    WHERE O.Emp_Id = @Emp_Id AND O.Orden_Fecha_Crea = @Ahora AND O.Orden_Usuario_Crea = @Usuario_Id AND O.Prov_distribuye = 1
    INSERT INTO Sugerido_Pedido_Orden_Detalle (Emp_Id, Sugerido_Id, Suc_Id, Documento_ID, Tipo_Doc)
    SELECT @Emp_Id, @Sugerido_Id, Suc_Id, Orden_Id, 'LOC' FROM Orden_Local_Encabezado
    WHERE Emp_Id = @Emp_Id AND Orden_Fecha_Crea = @Ahora AND Orden_Usuario_Crea = @Usuario_Id AND Prov_distribuye = 1
    EXEC dbo.Com_Sugerido_Aplicar @Emp_Id, @Sugerido_Id, 2, 0, @Usuario_Id, 0, 0, 0, @Ahora, 1
END
GO
-- Com_Sugerido_Aplicar_Distribucion: applies the receipt, at the distribution centre, of an order a supplier
-- distributes (pending distribution, PD): its goods enter the centre's warehouse as a receipt does and the
-- branches watched for it become received (RE).
CREATE PROCEDURE dbo.Com_Sugerido_Aplicar_Distribucion @Emp_Id int, @Cedi_Id int, @Bodega_Id int, @Boleta_Id int, @Usuario_Id int, @Valor int = 0 AS
BEGIN
    SET NOCOUNT ON;
    DECLARE @Orden_Id bigint
    DECLARE @Prov_Id int
    DECLARE @Agencia_Id int
    SELECT @Orden_Id = Orden_Id, @Prov_Id = Prov_Id, @Agencia_Id = Agencia_Id FROM Boleta_Local_Encabezado
    WHERE Emp_Id = @Emp_Id AND Suc_Id = @Cedi_Id AND Bodega_Id = @Bodega_Id AND Boleta_Id = @Boleta_Id AND Boleta_Estado = 'PD'
    IF @Orden_Id IS NULL
        RETURN;
    UPDATE Boleta_Local_Encabezado SET Boleta_Estado = 'GU' WHERE Emp_Id = @Emp_Id AND Suc_Id = @Cedi_Id AND Bodega_Id = @Bodega_Id AND Boleta_Id = @Boleta_Id
    EXEC dbo.Inv_Boleta_Local_Aplicar @Emp_Id, @Cedi_Id, @Bodega_Id, @Boleta_Id, @Orden_Id, @Prov_Id, @Agencia_Id, @Usuario_Id, 0
    UPDATE Sugerido_Monitor_Distribucion SET Estado = 'RE', Boleta_Id = @Boleta_Id, Fecha_Recepcion = GETDATE()
    WHERE Emp_Id = @Emp_Id AND CEDI_Id = @Cedi_Id AND Orden_Id = @Orden_Id AND Estado = 'DI'
END
GO
-- Com_Sugerido_Anular_Distribucion: takes back the pending distribution of a receipt at the distribution
-- centre: the receipt returns to saved (GU) and the branches watched for it are released.
CREATE PROCEDURE dbo.Com_Sugerido_Anular_Distribucion @Emp_Id int, @Cedi_Id int, @Bodega_Id int, @Boleta_Id int AS
BEGIN
    SET NOCOUNT ON;
    UPDATE Sugerido_Monitor_Distribucion SET Boleta_Id = NULL, Fecha_Recepcion = NULL
    WHERE Emp_Id = @Emp_Id AND CEDI_Id = @Cedi_Id AND Bodega_Id = @Bodega_Id AND Boleta_Id = @Boleta_Id AND Estado = 'DI'
    UPDATE Boleta_Local_Encabezado SET Boleta_Estado = 'GU', Boleta_Fecha_Aplica = NULL, Boleta_Usuario_Aplica = NULL
    WHERE Emp_Id = @Emp_Id AND Suc_Id = @Cedi_Id AND Bodega_Id = @Bodega_Id AND Boleta_Id = @Boleta_Id AND Boleta_Estado = 'PD'
END
GO
