' Builds the in-memory shape of an invoice for TFactura. Crear_Estructuras_Tablas creates the
' header, detail and child DataTables, names them, and registers them in the shared DataSet _Data.
' It then gives each table its typed columns. The tables are tied together only by key columns
' they repeat: Emp_Id, TipoDoc_Id, Suc_Id, Caja_Id and the invoice id, plus Detalle_Id or
' Servicio_Id in some child tables. No DataRelation, primary key or constraint is declared. _Data
' must exist before the call, and the method should run once per _Data because a DataSet rejects a
' second table with the same name.
#If CONFIG <> "PROFIT" Then

Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.InterfazConta
Imports PARAMETROS = Welvavex.Parametros.Parametros
Imports WELVAVEX.Inventario
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.CuentasXCobrar
Imports WELVAVEX.AccesoTablas
Imports System.Xml.Serialization
Imports WELVAVEX.Codigo_de_Barra


Partial Public Class TFactura
    Inherits TManagerTable


    ''' <summary>
    ''' Crea las estructuras de tablas con las que se trabajará
    ''' en la clase
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub Crear_Estructuras_Tablas()

        ' Each field gets a new, empty DataTable, replacing what it referenced before. Tables
        ' already added to _Data stay there. A second call would therefore leave the fields
        ' pointing at new tables while _Data still holds the old ones, and the later Add calls
        ' would raise DuplicateNameException.
        _Detalle = New DataTable
        _Descuento = New DataTable
        _Promocion = New DataTable
        _Impuestos = New DataTable
        _Gasto = New DataTable
        _Articulo_Gasto = New DataTable
        _Encabezado = New DataTable
        _Encuesta = New DataTable
        _FormaPago = New DataTable
        ' _FactDespCedi is created with the others but is not named, not added to _Data and given
        ' no columns in this method. Operations on _Data, such as writing it as XML, do not
        ' include it.
        _FactDespCedi = New DataTable
        _Servicios = New DataTable
        _Bonificaciones = New DataTable
        _Observaciones = New DataTable
        _Servicio_Impuesto = New DataTable
        _Detalle_Lote = New DataTable


        ' Names are set before the tables are added, because DataSet.Tables.Add gives an unnamed
        ' table a default name such as "Table1". With these names in place, callers can fetch a
        ' table as _Data.Tables("Detalle"), and the same names become the element names when the
        ' DataSet is written as XML.
        _Encabezado.TableName = "Encabezado"
        _Detalle.TableName = "Detalle"
        _Descuento.TableName = "Descuento"
        _Promocion.TableName = "Promocion"
        _Impuestos.TableName = "Impuestos"
        _Gasto.TableName = "Gasto"
        _Articulo_Gasto.TableName = "Articulo_Gasto" ' 20120118 se agrega a asignación de estructuras.
        _Encuesta.TableName = "Encuesta"
        _FormaPago.TableName = "FormaPago"
        _Servicios.TableName = "Servicios"
        _Bonificaciones.TableName = "Bonificaciones"
        _Observaciones.TableName = "Observaciones"
        _Servicio_Impuesto.TableName = "Servicio_Impuesto"
        _Detalle_Lote.TableName = "Detalle_Lote"

        'Agregado 01/02/2007
        _Data.Tables.Add(_Encabezado)
        ' The add order sets each table's index in _Data.Tables, and it differs from the creation
        ' order: Encabezado 0, Detalle 1, Promocion 2, Descuento 3, Impuestos 4, Gasto 5,
        ' Articulo_Gasto 6, FormaPago 7, Encuesta 8, Servicios 9, Bonificaciones 10, Observaciones
        ' 11, Servicio_Impuesto 12, Detalle_Lote 13. Code that reads tables by position depends on
        ' this sequence. Inserting a table in the middle shifts every later index. If _Data is
        ' Nothing, the first Add throws NullReferenceException.
        _Data.Tables.Add(_Detalle)
        _Data.Tables.Add(_Promocion)
        _Data.Tables.Add(_Descuento)
        _Data.Tables.Add(_Impuestos)
        _Data.Tables.Add(_Gasto)
        _Data.Tables.Add(_Articulo_Gasto) ' 20120118 se agrega a asignación de estructuras.
        _Data.Tables.Add(_FormaPago)
        _Data.Tables.Add(_Encuesta)
        _Data.Tables.Add(_Servicios)
        _Data.Tables.Add(_Bonificaciones)
        _Data.Tables.Add(_Observaciones)
        _Data.Tables.Add(_Servicio_Impuesto)
        ' After being added, each table's DataSet property points to _Data. A DataTable can belong
        ' to only one DataSet, so these same objects cannot be added to another DataSet unless
        ' they are first removed from _Data.
        _Data.Tables.Add(_Detalle_Lote)

        '------------ ESTRUCTURA DE TABLA PARA EL DETALLE DE LA FACTURA ------------
        '2016.08.15 TK: 16016 Descuento Financiero.
        _Detalle.Columns.Add(New DataColumn("Emp_Id", System.Type.GetType("System.Int32")))
        ' Every column in this method is added with default settings: AllowDBNull is true and no
        ' DefaultValue is set. A new row holds DBNull in each column until it is assigned, and
        ' reading one with CDbl, CInt or CBool before that throws InvalidCastException.
        _Detalle.Columns.Add(New DataColumn("TipoDoc_Id", System.Type.GetType("System.Int32")))
        _Detalle.Columns.Add(New DataColumn("Suc_Id", System.Type.GetType("System.Int32")))
        _Detalle.Columns.Add(New DataColumn("Caja_Id", System.Type.GetType("System.Int32")))
        ' Factura_Id is Int64 here and in most child tables, so invoice ids above 2,147,483,647
        ' fit. Assigning an Integer value is widened without loss.
        _Detalle.Columns.Add(New DataColumn("Factura_Id", System.Type.GetType("System.Int64")))
        ' Descuento, Promocion, Impuestos, Gasto, Articulo_Gasto, Bonificaciones and Detalle_Lote
        ' also carry Detalle_Id and Articulo_Id. Together with the invoice keys, matching these
        ' values is the only way the schema links their rows to a row of this table.
        _Detalle.Columns.Add(New DataColumn("Detalle_Id", System.Type.GetType("System.Int32")))
        ' Articulo_Id is a String, so article codes compare as text. "007" and "7" are different
        ' values, both in direct comparison and in DataTable.Select filters.
        _Detalle.Columns.Add(New DataColumn("Articulo_Id", System.Type.GetType("System.String")))
        _Detalle.Columns.Add(New DataColumn("Articulo_Nombre", System.Type.GetType("System.String")))
        _Detalle.Columns.Add(New DataColumn("Bodega_Id", System.Type.GetType("System.Int32")))
        _Detalle.Columns.Add(New DataColumn("Fecha", System.Type.GetType("System.DateTime")))
        ' Cantidad, Saldo and most amounts in these tables are Double, so their arithmetic is
        ' binary floating point. For example, 0.1 + 0.2 stored here reads back as
        ' 0.30000000000000004. Totals need rounding before any equality test.
        _Detalle.Columns.Add(New DataColumn("Cantidad", System.Type.GetType("System.Double")))
        _Detalle.Columns.Add(New DataColumn("Saldo", System.Type.GetType("System.Double")))
        _Detalle.Columns.Add(New DataColumn("Costo_Unitario", System.Type.GetType("System.Double")))
        _Detalle.Columns.Add(New DataColumn("Precio_Unitario", System.Type.GetType("System.Double")))
        _Detalle.Columns.Add(New DataColumn("Descuento_Monto", System.Type.GetType("System.Double")))
        _Detalle.Columns.Add(New DataColumn("Descuento_Porc", System.Type.GetType("System.Double")))
        _Detalle.Columns.Add(New DataColumn("Impuesto_Monto", System.Type.GetType("System.Double")))
        _Detalle.Columns.Add(New DataColumn("Impuesto_Porc", System.Type.GetType("System.Double")))
        _Detalle.Columns.Add(New DataColumn("Gasto_Monto", System.Type.GetType("System.Double")))
        _Detalle.Columns.Add(New DataColumn("Gasto_Tipo", System.Type.GetType("System.Int32")))
        _Detalle.Columns.Add(New DataColumn("Gasto_Valor", System.Type.GetType("System.Double")))
        ' Puntaje is Decimal while the amounts around it are Double. row("Puntaje") returns a
        ' boxed Decimal, so DirectCast(row("Puntaje"), Double) throws InvalidCastException,
        ' whereas CDbl converts it.
        _Detalle.Columns.Add(New DataColumn("Puntaje", System.Type.GetType("System.Decimal")))
        _Detalle.Columns.Add(New DataColumn("Detalle_Total_Exento", System.Type.GetType("System.Double")))
        _Detalle.Columns.Add(New DataColumn("Detalle_Total_Gravado", System.Type.GetType("System.Double")))
        _Detalle.Columns.Add(New DataColumn("Total", System.Type.GetType("System.Double")))
        _Detalle.Columns.Add(New DataColumn("AcumMonedero", System.Type.GetType("System.Double")))
        _Detalle.Columns.Add(New DataColumn("PorcMonedero", System.Type.GetType("System.Double")))
        ' Regalo is Boolean but starts as DBNull like every other column. If CBool(row("Regalo"))
        ' on a row where it was never set throws rather than reading False.
        _Detalle.Columns.Add(New DataColumn("Regalo", System.Type.GetType("System.Boolean")))
        _Detalle.Columns.Add(New DataColumn("Costo_Unitario_Dolar", System.Type.GetType("System.Double")))
        _Detalle.Columns.Add(New DataColumn("Tipo_Cambio", System.Type.GetType("System.Double")))
        _Detalle.Columns.Add(New DataColumn("Porc_Precio_Sug", System.Type.GetType("System.Double")))
        ' Factor_Unidades is Int16 and accepts only -32,768 to 32,767. Assigning 40000 raises an
        ' ArgumentException because the value cannot be stored in the column's type.
        _Detalle.Columns.Add(New DataColumn("Factor_Unidades", System.Type.GetType("System.Int16")))
        _Detalle.Columns.Add(New DataColumn("Tiene_Serie", System.Type.GetType("System.Boolean")))
        _Detalle.Columns.Add(New DataColumn("Articulo_Nombre_Corto", System.Type.GetType("System.String")))
        _Detalle.Columns.Add(New DataColumn("Costo_Fact", System.Type.GetType("System.Double")))
        _Detalle.Columns.Add(New DataColumn("Unidad_Simbolo", System.Type.GetType("System.String")))
        _Detalle.Columns.Add(New DataColumn("Peso_Total", System.Type.GetType("System.Double")))
        _Detalle.Columns.Add(New DataColumn("Precio_Original", System.Type.GetType("System.Double")))
        ' Desc_Financiero_Porc and Desc_Financiero_Monto sit beside Descuento_Porc and
        ' Descuento_Monto, each pair holding a percentage and an amount. No expression column
        ' relates the members of a pair, so code that changes one must update the other itself.
        _Detalle.Columns.Add(New DataColumn("Desc_Financiero_Porc", System.Type.GetType("System.Double")))
        _Detalle.Columns.Add(New DataColumn("Desc_Financiero_Monto", System.Type.GetType("System.Double")))
        ' PV_Alerta_Id is Int64 like Factura_Id, while the other id columns in this table are
        ' Int32.
        _Detalle.Columns.Add(New DataColumn("PV_Alerta_Id", System.Type.GetType("System.Int64")))
        _Detalle.Columns.Add(New DataColumn("Interfaz_Autorizacion", System.Type.GetType("System.String")))
        '-----------------------------------------------------------------------------
        '------------ ESTRUCTURA DE TABLA PARA EL DESCUENTO DE LA FACTURA ------------
        _Descuento.Columns.Add(New DataColumn("Emp_Id", System.Type.GetType("System.Int32")))
        ' Descuento has no key of its own. Discount rows for the same detail line differ only by
        ' Descuento_Id, and with no unique constraint, a duplicate row is accepted without error.
        _Descuento.Columns.Add(New DataColumn("TipoDoc_Id", System.Type.GetType("System.Int32")))
        _Descuento.Columns.Add(New DataColumn("Suc_Id", System.Type.GetType("System.Int32")))
        _Descuento.Columns.Add(New DataColumn("Caja_Id", System.Type.GetType("System.Int32")))
        _Descuento.Columns.Add(New DataColumn("Factura_Id", System.Type.GetType("System.Int64")))
        _Descuento.Columns.Add(New DataColumn("Detalle_Id", System.Type.GetType("System.Int32")))
        _Descuento.Columns.Add(New DataColumn("Articulo_Id", System.Type.GetType("System.String")))
        _Descuento.Columns.Add(New DataColumn("Descuento_Id", System.Type.GetType("System.Int32")))
        _Descuento.Columns.Add(New DataColumn("Nombre", System.Type.GetType("System.String")))
        _Descuento.Columns.Add(New DataColumn("Monto", System.Type.GetType("System.Double")))
        _Descuento.Columns.Add(New DataColumn("Porcentaje", System.Type.GetType("System.Double")))
        ' Origen is a plain Int32 with no enumeration or constraint attached, so any integer is
        ' stored. What each value means is decided by the code that writes and reads it.
        _Descuento.Columns.Add(New DataColumn("Origen", System.Type.GetType("System.Int32")))
        '-----------------------------------------------------------------------------

        '------------ ESTRUCTURA DE TABLA PARA LOS ARTICULOS PROMOCIONALES DE LA FACTURA ------------
        _Promocion.Columns.Add(New DataColumn("Emp_Id", System.Type.GetType("System.Int32")))
        ' Promocion repeats the invoice keys, Detalle_Id and Articulo_Id in the same order as
        ' Descuento. It is created after Descuento but added to _Data before it, which is why its
        ' index is 2.
        _Promocion.Columns.Add(New DataColumn("TipoDoc_Id", System.Type.GetType("System.Int32")))
        _Promocion.Columns.Add(New DataColumn("Suc_Id", System.Type.GetType("System.Int32")))
        _Promocion.Columns.Add(New DataColumn("Caja_Id", System.Type.GetType("System.Int32")))
        _Promocion.Columns.Add(New DataColumn("Factura_Id", System.Type.GetType("System.Int64")))
        _Promocion.Columns.Add(New DataColumn("Detalle_Id", System.Type.GetType("System.Int32")))
        _Promocion.Columns.Add(New DataColumn("Articulo_Id", System.Type.GetType("System.String")))
        _Promocion.Columns.Add(New DataColumn("Tipo", System.Type.GetType("System.Int32")))
        _Promocion.Columns.Add(New DataColumn("Promocion_Id", System.Type.GetType("System.Int32")))
        _Promocion.Columns.Add(New DataColumn("Nombre", System.Type.GetType("System.String")))
        _Promocion.Columns.Add(New DataColumn("Precio", System.Type.GetType("System.Double")))
        '-----------------------------------------------------------------------------

        '------------ ESTRUCTURA DE TABLA PARA LOS IMPUESTOS DE LA FACTURA ------------
        _Impuestos.Columns.Add(New DataColumn("Emp_Id", System.Type.GetType("System.Int32")))
        ' Each Impuestos row keeps Porc next to Porc_Original and Porc_Exoneracion. There is no
        ' expression column among them, so nothing in the schema derives Porc from the other two.
        ' Whatever relation holds is set by the code that fills the row.
        _Impuestos.Columns.Add(New DataColumn("TipoDoc_Id", System.Type.GetType("System.Int32")))
        _Impuestos.Columns.Add(New DataColumn("Suc_Id", System.Type.GetType("System.Int32")))
        _Impuestos.Columns.Add(New DataColumn("Caja_Id", System.Type.GetType("System.Int32")))
        _Impuestos.Columns.Add(New DataColumn("Factura_Id", System.Type.GetType("System.Int64")))
        _Impuestos.Columns.Add(New DataColumn("Detalle_Id", System.Type.GetType("System.Int32")))
        _Impuestos.Columns.Add(New DataColumn("Articulo_Id", System.Type.GetType("System.String")))
        _Impuestos.Columns.Add(New DataColumn("Impuesto_Id", System.Type.GetType("System.Int32")))
        _Impuestos.Columns.Add(New DataColumn("Porc", System.Type.GetType("System.Double")))
        _Impuestos.Columns.Add(New DataColumn("Cant", System.Type.GetType("System.Double")))
        _Impuestos.Columns.Add(New DataColumn("Precio", System.Type.GetType("System.Double")))
        _Impuestos.Columns.Add(New DataColumn("Porc_Original", System.Type.GetType("System.Double")))
        _Impuestos.Columns.Add(New DataColumn("Porc_Exoneracion", System.Type.GetType("System.Double")))
        '-----------------------------------------------------------------------------

        '------------ ESTRUCTURA DE TABLA PARA LOS GASTOS DE LA FACTURA ------------
        _Gasto.Columns.Add(New DataColumn("Emp_Id", System.Type.GetType("System.Int32")))
        ' Gasto orders its key columns differently: Suc_Id and Caja_Id come before TipoDoc_Id, and
        ' Detalle_Id before Factura_Id. Access by name is unaffected. Code using ItemArray or
        ' column indexes, however, finds TipoDoc_Id at index 3 here and at index 4 in
        ' Articulo_Gasto, against index 1 in Detalle.
        _Gasto.Columns.Add(New DataColumn("Suc_Id", System.Type.GetType("System.Int32")))
        _Gasto.Columns.Add(New DataColumn("Caja_Id", System.Type.GetType("System.Int32")))
        _Gasto.Columns.Add(New DataColumn("TipoDoc_Id", System.Type.GetType("System.Int32")))
        _Gasto.Columns.Add(New DataColumn("Detalle_Id", System.Type.GetType("System.Int32")))
        _Gasto.Columns.Add(New DataColumn("Factura_Id", System.Type.GetType("System.Int64")))
        _Gasto.Columns.Add(New DataColumn("Articulo_Id", System.Type.GetType("System.String")))
        ' Gasto_Id is carried by both Gasto and Articulo_Gasto. Matching it together with
        ' Detalle_Id and the invoice keys is the only link the schema gives between rows of the
        ' two tables.
        _Gasto.Columns.Add(New DataColumn("Gasto_Id", System.Type.GetType("System.Int32")))
        _Gasto.Columns.Add(New DataColumn("Valor", System.Type.GetType("System.Double")))
        _Gasto.Columns.Add(New DataColumn("Monto", System.Type.GetType("System.Double")))
        _Gasto.Columns.Add(New DataColumn("Impuesto", System.Type.GetType("System.Double")))
        _Gasto.Columns.Add(New DataColumn("Total", System.Type.GetType("System.Double")))
        '-----------------------------------------------------------------------------

        '------------ ESTRUCTURA DE TABLA PARA ARTICULOS DE GASTOS DE LA FACTURA ------------
        _Articulo_Gasto.Columns.Add(New DataColumn("Emp_Id", System.Type.GetType("System.Int32")))
        _Articulo_Gasto.Columns.Add(New DataColumn("Suc_Id", System.Type.GetType("System.Int32")))
        _Articulo_Gasto.Columns.Add(New DataColumn("Caja_Id", System.Type.GetType("System.Int32")))
        ' Bodega_Id is stored per row here, as in Detalle, and not only in Encabezado. Rows
        ' belonging to one invoice can therefore hold different Bodega_Id values.
        _Articulo_Gasto.Columns.Add(New DataColumn("Bodega_Id", System.Type.GetType("System.Int32")))
        _Articulo_Gasto.Columns.Add(New DataColumn("TipoDoc_Id", System.Type.GetType("System.Int32")))
        _Articulo_Gasto.Columns.Add(New DataColumn("Detalle_Id", System.Type.GetType("System.Int32")))
        _Articulo_Gasto.Columns.Add(New DataColumn("Factura_Id", System.Type.GetType("System.Int64")))
        _Articulo_Gasto.Columns.Add(New DataColumn("Articulo_Id", System.Type.GetType("System.String")))
        _Articulo_Gasto.Columns.Add(New DataColumn("Gasto_Id", System.Type.GetType("System.Int32")))
        _Articulo_Gasto.Columns.Add(New DataColumn("Cantidad", System.Type.GetType("System.Double")))
        _Articulo_Gasto.Columns.Add(New DataColumn("Precio_Unitario", System.Type.GetType("System.Double")))
        _Articulo_Gasto.Columns.Add(New DataColumn("Impuesto_Porc", System.Type.GetType("System.Double")))
        _Articulo_Gasto.Columns.Add(New DataColumn("Impuesto_Monto", System.Type.GetType("System.Double")))
        _Articulo_Gasto.Columns.Add(New DataColumn("Total", System.Type.GetType("System.Double")))
        '-----------------------------------------------------------------------------

        '------------ ESTRUCTURA DE TABLA PARA EL ENCABEZADO DE LA FACTURA ------------
        _Encabezado.Columns.Add(New DataColumn("Emp_Id", System.Type.GetType("System.Int32")))
        ' Encabezado has the same five identifying columns the child tables repeat. A child row
        ' belongs to a header row only when Emp_Id, TipoDoc_Id, Suc_Id, Caja_Id and Factura_Id all
        ' match, except where a table spells or types them differently.
        _Encabezado.Columns.Add(New DataColumn("TipoDoc_Id", System.Type.GetType("System.Int32")))
        _Encabezado.Columns.Add(New DataColumn("Suc_Id", System.Type.GetType("System.Int32")))
        _Encabezado.Columns.Add(New DataColumn("Caja_Id", System.Type.GetType("System.Int32")))
        _Encabezado.Columns.Add(New DataColumn("Factura_Id", System.Type.GetType("System.Int64")))
        _Encabezado.Columns.Add(New DataColumn("Tipo_Id", System.Type.GetType("System.Int32")))
        _Encabezado.Columns.Add(New DataColumn("SubDoc_id", System.Type.GetType("System.Int32")))
        _Encabezado.Columns.Add(New DataColumn("Bodega_Id", System.Type.GetType("System.Int32")))
        ' Cliente_Id and Vendedor_Id are Int64, while Afiliado_Id and Usuario_Id are Int32. A
        ' value above 2,147,483,647 fits only in the first two.
        _Encabezado.Columns.Add(New DataColumn("Cliente_Id", System.Type.GetType("System.Int64")))
        _Encabezado.Columns.Add(New DataColumn("Cliente", System.Type.GetType("System.String")))
        _Encabezado.Columns.Add(New DataColumn("Cliente_Telefono", System.Type.GetType("System.String")))
        _Encabezado.Columns.Add(New DataColumn("Cliente_Direccion", System.Type.GetType("System.String")))
        _Encabezado.Columns.Add(New DataColumn("Cliente_Cedula", System.Type.GetType("System.String")))
        _Encabezado.Columns.Add(New DataColumn("Cliente_Plazo", System.Type.GetType("System.Int32")))
        ' Cliente_Precio is Int16, like Detalle.Factor_Unidades, so it is limited to -32,768
        ' through 32,767.
        _Encabezado.Columns.Add(New DataColumn("Cliente_Precio", System.Type.GetType("System.Int16")))
        _Encabezado.Columns.Add(New DataColumn("Cliente_DUI", System.Type.GetType("System.String")))
        _Encabezado.Columns.Add(New DataColumn("Afiliado_Id", System.Type.GetType("System.Int32")))
        _Encabezado.Columns.Add(New DataColumn("Afiliado", System.Type.GetType("System.String")))
        _Encabezado.Columns.Add(New DataColumn("Afiliado_CodigoInterno", System.Type.GetType("System.String")))
        _Encabezado.Columns.Add(New DataColumn("Afiliado_Parentesco", System.Type.GetType("System.String")))
        _Encabezado.Columns.Add(New DataColumn("Usuario_Id", System.Type.GetType("System.Int32")))
        _Encabezado.Columns.Add(New DataColumn("Usuario", System.Type.GetType("System.String")))
        _Encabezado.Columns.Add(New DataColumn("Vendedor_Id", System.Type.GetType("System.Int64")))
        _Encabezado.Columns.Add(New DataColumn("Vendedor", System.Type.GetType("System.String")))
        _Encabezado.Columns.Add(New DataColumn("Fecha", System.Type.GetType("System.DateTime")))
        _Encabezado.Columns.Add(New DataColumn("Articulos", System.Type.GetType("System.Double")))
        ' Puntos is Decimal, matching Detalle.Puntaje. Articulos just above is Double rather than
        ' an integer type, so it can hold a fractional value such as 2.5.
        _Encabezado.Columns.Add(New DataColumn("Puntos", System.Type.GetType("System.Decimal")))
        _Encabezado.Columns.Add(New DataColumn("Costo", System.Type.GetType("System.Double")))
        _Encabezado.Columns.Add(New DataColumn("Costo_Bonificacion", System.Type.GetType("System.Double")))
        _Encabezado.Columns.Add(New DataColumn("Exento", System.Type.GetType("System.Double")))
        _Encabezado.Columns.Add(New DataColumn("Exento_Bruto", System.Type.GetType("System.Double")))
        _Encabezado.Columns.Add(New DataColumn("Gravado", System.Type.GetType("System.Double")))
        _Encabezado.Columns.Add(New DataColumn("Gravado_Bruto", System.Type.GetType("System.Double")))
        _Encabezado.Columns.Add(New DataColumn("Subtotal", System.Type.GetType("System.Double")))
        _Encabezado.Columns.Add(New DataColumn("Descuento", System.Type.GetType("System.Double")))
        ' The header stores Descuento together with Descuento_Gravado and Descuento_Exento. It
        ' likewise stores Exento and Gravado next to Exento_Bruto and Gravado_Bruto. None of these
        ' is an expression column, so their consistency depends entirely on the code that fills
        ' them.
        _Encabezado.Columns.Add(New DataColumn("Descuento_Gravado", System.Type.GetType("System.Double")))
        _Encabezado.Columns.Add(New DataColumn("Descuento_Exento", System.Type.GetType("System.Double")))
        _Encabezado.Columns.Add(New DataColumn("Impuesto", System.Type.GetType("System.Double")))
        _Encabezado.Columns.Add(New DataColumn("Gasto", System.Type.GetType("System.Double")))
        ' Total_Sin_Redondeo, Total and the Redondeo column added further down are independent
        ' Double columns. No formula among them is enforced by the table.
        _Encabezado.Columns.Add(New DataColumn("Total_Sin_Redondeo", System.Type.GetType("System.Double")))
        _Encabezado.Columns.Add(New DataColumn("Servicios", System.Type.GetType("System.Double")))
        _Encabezado.Columns.Add(New DataColumn("Servicio", System.Type.GetType("System.Double")))
        _Encabezado.Columns.Add(New DataColumn("Total", System.Type.GetType("System.Double")))
        _Encabezado.Columns.Add(New DataColumn("Saldo", System.Type.GetType("System.Double")))
        _Encabezado.Columns.Add(New DataColumn("Porcentaje_Descuento_Global", System.Type.GetType("System.Double")))
        _Encabezado.Columns.Add(New DataColumn("AcumMonedero", System.Type.GetType("System.Double")))
        ' MonederoTarj_id is Int32 here, but MonederoTarj_Id in FormaPago is a String. Copying
        ' between them needs a conversion, and a value containing non-digit characters can be
        ' stored only on the FormaPago side.
        _Encabezado.Columns.Add(New DataColumn("MonederoTarj_id", System.Type.GetType("System.Int32")))
        _Encabezado.Columns.Add(New DataColumn("Operacion_id", System.Type.GetType("System.Int32")))
        _Encabezado.Columns.Add(New DataColumn("Cierre_id", System.Type.GetType("System.Int32")))
        _Encabezado.Columns.Add(New DataColumn("OnLine", System.Type.GetType("System.Boolean")))
        ' The FP_ columns keep one Double per payment kind on the header row, while FormaPago
        ' keeps payments as rows. The two are not linked, so they agree only if the filling code
        ' keeps them in step.
        _Encabezado.Columns.Add(New DataColumn("FP_Efectivo", System.Type.GetType("System.Double")))
        _Encabezado.Columns.Add(New DataColumn("FP_Tarjeta", System.Type.GetType("System.Double")))
        _Encabezado.Columns.Add(New DataColumn("FP_Cheque", System.Type.GetType("System.Double")))
        _Encabezado.Columns.Add(New DataColumn("FP_Monedero", System.Type.GetType("System.Double")))
        _Encabezado.Columns.Add(New DataColumn("FP_NotaCredito", System.Type.GetType("System.Double")))
        _Encabezado.Columns.Add(New DataColumn("FP_Cupon", System.Type.GetType("System.Double")))
        _Encabezado.Columns.Add(New DataColumn("FP_Puntos", System.Type.GetType("System.Double")))
        _Encabezado.Columns.Add(New DataColumn("FP_Apartado", System.Type.GetType("System.Double")))
        _Encabezado.Columns.Add(New DataColumn("FP_CoPago", System.Type.GetType("System.Double")))
        _Encabezado.Columns.Add(New DataColumn("Costo_Dolar", System.Type.GetType("System.Double")))
        _Encabezado.Columns.Add(New DataColumn("Factura_Cedi", System.Type.GetType("System.Boolean")))
        _Encabezado.Columns.Add(New DataColumn("PreFactura_id", System.Type.GetType("System.Int32")))
        _Encabezado.Columns.Add(New DataColumn("Apartado_id", System.Type.GetType("System.Int32")))
        _Encabezado.Columns.Add(New DataColumn("Factura_Origen", System.Type.GetType("System.String")))
        _Encabezado.Columns.Add(New DataColumn("CF_Tarjeta_Id", System.Type.GetType("System.String")))
        _Encabezado.Columns.Add(New DataColumn("Factura_Cambio_Efectivo", System.Type.GetType("System.Double")))

        '2016.02.03 TK: 16312
        _Encabezado.Columns.Add(New DataColumn("Redondeo", System.Type.GetType("System.Double")))

        '2016.02.16 TK: 16418 se agrega campo Cupones.
        _Encabezado.Columns.Add(New DataColumn("Cupones", System.Type.GetType("System.Double")))

        '2016.02.17 TK 16453 
        _Encabezado.Columns.Add(New DataColumn("Nota_Encabezado", System.Type.GetType("System.String")))
        _Encabezado.Columns.Add(New DataColumn("Nota_Pie", System.Type.GetType("System.String")))

        '2016.04.05 TK: 16039 Simbolo de Unidad de medida
        _Encabezado.Columns.Add(New DataColumn("Unidad_Simbolo", System.Type.GetType("System.String")))

        'Emigrando 27-01-2017
        _Encabezado.Columns.Add(New DataColumn("Factura_Numero", System.Type.GetType("System.Int32")))

        ' Serie_id and Resolucion_id are Strings. Factura_Numero, Resolucion_Doc_Inicio and
        ' Resolucion_Doc_Final are Int32, so comparisons among those three are numeric: 150 lies
        ' between 100 and 200, whereas as text "150" would sort after "1000".
        _Encabezado.Columns.Add(New DataColumn("Serie_id", System.Type.GetType("System.String")))
        _Encabezado.Columns.Add(New DataColumn("Resolucion_id", System.Type.GetType("System.String")))
        ' Resolucion_Fecha, Resolucion_Fec_Vencimiento and Factura_Exonera_Fecha are DateTime
        ' columns. When unset they hold DBNull, not DateTime.MinValue, so CDate on one throws
        ' InvalidCastException.
        _Encabezado.Columns.Add(New DataColumn("Resolucion_Fecha", System.Type.GetType("System.DateTime")))
        _Encabezado.Columns.Add(New DataColumn("Resolucion_Doc_Inicio", System.Type.GetType("System.Int32")))
        _Encabezado.Columns.Add(New DataColumn("Resolucion_Doc_Final", System.Type.GetType("System.Int32")))
        _Encabezado.Columns.Add(New DataColumn("Resolucion_Tipo_Comprobante_FE", System.Type.GetType("System.String")))

        _Encabezado.Columns.Add(New DataColumn("Identificacion_Id", System.Type.GetType("System.String")))
        _Encabezado.Columns.Add(New DataColumn("Identificacion_Nombre", System.Type.GetType("System.String")))
        _Encabezado.Columns.Add(New DataColumn("Identificacion_Direccion", System.Type.GetType("System.String")))
        ' Estado is a String, so state values compare as text, including case and any trailing
        ' spaces.
        _Encabezado.Columns.Add(New DataColumn("Estado", System.Type.GetType("System.String")))
        ' Descuento_FP and Descuento_Tarjeta_FP are Int32, unlike the Double Descuento amount
        ' columns above. A fractional value assigned to them is converted to an integer by the
        ' column.
        _Encabezado.Columns.Add(New DataColumn("Descuento_FP", System.Type.GetType("System.Int32")))
        _Encabezado.Columns.Add(New DataColumn("Descuento_Tarjeta_FP", System.Type.GetType("System.Int32")))

        ' Factura_Numero_CAI is a String while Factura_Numero is Int32. Leading zeros or
        ' separators are kept only in the String column.
        _Encabezado.Columns.Add(New DataColumn("Factura_Numero_CAI", System.Type.GetType("System.String")))
        _Encabezado.Columns.Add(New DataColumn("Resolucion_Fec_Vencimiento", System.Type.GetType("System.DateTime")))
        _Encabezado.Columns.Add(New DataColumn("Factura_Exonera_Tipo", System.Type.GetType("System.String")))
        _Encabezado.Columns.Add(New DataColumn("Factura_Exonera_NumDoc", System.Type.GetType("System.String")))
        _Encabezado.Columns.Add(New DataColumn("Factura_Exonera_Nombre", System.Type.GetType("System.String")))
        _Encabezado.Columns.Add(New DataColumn("Factura_Exonera_Fecha", System.Type.GetType("System.DateTime")))
        _Encabezado.Columns.Add(New DataColumn("Factura_Exonera_Porcentaje", System.Type.GetType("System.Double")))
        _Encabezado.Columns.Add(New DataColumn("Factura_Exonera_Registro_Doc", System.Type.GetType("System.String")))
        '-----------------------------------------------------------------------------

        '------------ ESTRUCTURA DE TABLA PARA LA ENCUESTA DE LA FACTURA ------------
        _Encuesta.Columns.Add(New DataColumn("Emp_id", System.Type.GetType("System.Int32")))
        ' Encuesta spells its keys Emp_id, Suc_id, Caja_id and Factura_id. DataColumnCollection
        ' falls back to a case-insensitive match, so row("Emp_Id") still finds Emp_id.
        ' Case-sensitive consumers, such as the element names in XML output, see the lowercase
        ' spelling.
        _Encuesta.Columns.Add(New DataColumn("TipoDoc_Id", System.Type.GetType("System.Int32")))
        _Encuesta.Columns.Add(New DataColumn("Suc_id", System.Type.GetType("System.Int32")))
        _Encuesta.Columns.Add(New DataColumn("Caja_id", System.Type.GetType("System.Int32")))
        _Encuesta.Columns.Add(New DataColumn("Factura_id", System.Type.GetType("System.Int64")))
        ' Pregunta_id, together with the invoice keys, is what tells answer rows apart. With no
        ' unique constraint, two rows with the same Pregunta_id are both kept.
        _Encuesta.Columns.Add(New DataColumn("Pregunta_id", System.Type.GetType("System.Int32")))
        _Encuesta.Columns.Add(New DataColumn("Fecha", System.Type.GetType("System.DateTime")))
        _Encuesta.Columns.Add(New DataColumn("Pregunta", System.Type.GetType("System.String")))
        _Encuesta.Columns.Add(New DataColumn("Respuesta", System.Type.GetType("System.String")))
        '-----------------------------------------------------------------------------

        '------------ ESTRUCTURA DE TABLA PARA LA FORMA DE PAGO DE LA FACTURA ------------
        _FormaPago.Columns.Add(New DataColumn("Emp_Id", System.Type.GetType("System.Int32")))
        ' FormaPago has Ticket_Id (Int64) and no Factura_Id column. row("Factura_Id") on a
        ' FormaPago row throws ArgumentException, so code joining payments to Encabezado has to
        ' compare Ticket_Id explicitly.
        _FormaPago.Columns.Add(New DataColumn("TipoDoc_Id", System.Type.GetType("System.Int32")))
        _FormaPago.Columns.Add(New DataColumn("Suc_Id", System.Type.GetType("System.Int32")))
        _FormaPago.Columns.Add(New DataColumn("Caja_Id", System.Type.GetType("System.Int32")))
        _FormaPago.Columns.Add(New DataColumn("Ticket_Id", System.Type.GetType("System.Int64")))
        _FormaPago.Columns.Add(New DataColumn("Tipo_Id", System.Type.GetType("System.Int32")))
        _FormaPago.Columns.Add(New DataColumn("Pago_Id", System.Type.GetType("System.Int32")))
        _FormaPago.Columns.Add(New DataColumn("Fecha", System.Type.GetType("System.DateTime")))
        _FormaPago.Columns.Add(New DataColumn("Numero", System.Type.GetType("System.String")))
        _FormaPago.Columns.Add(New DataColumn("Descripcion", System.Type.GetType("System.String")))
        ' Aprovacion must be used with exactly this spelling, apart from letter case. A lookup for
        ' "Aprobacion" does not resolve to this column.
        _FormaPago.Columns.Add(New DataColumn("Aprovacion", System.Type.GetType("System.String")))
        _FormaPago.Columns.Add(New DataColumn("Moneda_Id", System.Type.GetType("System.Int32")))
        _FormaPago.Columns.Add(New DataColumn("Banco_Id", System.Type.GetType("System.Int32")))
        _FormaPago.Columns.Add(New DataColumn("MonederoTarj_Id", System.Type.GetType("System.String")))
        _FormaPago.Columns.Add(New DataColumn("Tarjeta_id", System.Type.GetType("System.Int32")))
        _FormaPago.Columns.Add(New DataColumn("Total", System.Type.GetType("System.Double")))
        _FormaPago.Columns.Add(New DataColumn("Total_Moneda", System.Type.GetType("System.Double")))
        _FormaPago.Columns.Add(New DataColumn("Total_Tipo_Cambio", System.Type.GetType("System.Double")))
        ' Suc_Ref, Caj_Ref and Fac_Ref are Int32. Fac_Ref holds values only up to 2,147,483,647,
        ' whereas Ticket_Id and the Factura_Id columns are Int64.
        _FormaPago.Columns.Add(New DataColumn("Suc_Ref", System.Type.GetType("System.Int32")))
        _FormaPago.Columns.Add(New DataColumn("Caj_Ref", System.Type.GetType("System.Int32")))
        _FormaPago.Columns.Add(New DataColumn("Fac_Ref", System.Type.GetType("System.Int32")))
        _FormaPago.Columns.Add(New DataColumn("Pago_Cupon_Automatico", System.Type.GetType("System.Boolean")))
        _FormaPago.Columns.Add(New DataColumn("Cierre_Id", System.Type.GetType("System.Int32")))
        ' Pago_Fecha_Vencimiento is a String, unlike Fecha above. Any date stored here keeps the
        ' text format its writer chose and sorts as text, not chronologically.
        _FormaPago.Columns.Add(New DataColumn("Pago_Fecha_Vencimiento", System.Type.GetType("System.String")))
        '2016.12.09 TK 17160
        _FormaPago.Columns.Add(New DataColumn("Autorizador_Id", System.Type.GetType("System.Int32")))
        '-----------------------------------------------------------------------------

        '------------ ESTRUCTURA DE TABLA PARA LOS SERVICIOS DE LA FACTURA ------------
        _Servicios.Columns.Add(New DataColumn("Emp_id", System.Type.GetType("System.Int32")))
        ' Servicios uses the lowercase _id spellings, as Encuesta does, and has no Detalle_Id. Its
        ' rows match the header on the invoice keys alone, and Servicio_Impuesto rows match them
        ' through Servicio_id.
        _Servicios.Columns.Add(New DataColumn("TipoDoc_id", System.Type.GetType("System.Int32")))
        _Servicios.Columns.Add(New DataColumn("Suc_id", System.Type.GetType("System.Int32")))
        _Servicios.Columns.Add(New DataColumn("Caja_id", System.Type.GetType("System.Int32")))
        _Servicios.Columns.Add(New DataColumn("Factura_id", System.Type.GetType("System.Int64")))
        _Servicios.Columns.Add(New DataColumn("Servicio_id", System.Type.GetType("System.Int32")))
        _Servicios.Columns.Add(New DataColumn("Monto", System.Type.GetType("System.Double")))
        _Servicios.Columns.Add(New DataColumn("Impuesto", System.Type.GetType("System.Double")))
        _Servicios.Columns.Add(New DataColumn("Total", System.Type.GetType("System.Double")))
        ' Impuesto_Monto_Devuelto appears both here and in Servicio_Impuesto. No expression or
        ' relation connects the two, so a per-service total and its tax rows agree only if the
        ' code keeps them so.
        _Servicios.Columns.Add(New DataColumn("Impuesto_Monto_Devuelto", System.Type.GetType("System.Double")))
        '-----------------------------------------------------------------------------

        '------------ ESTRUCTURA DE TABLA PARA LAS BONIFICACIONES DE LA FACTURA ------------

        With _Bonificaciones

            ' Each Bonificaciones row carries Detalle_Id and Articulo_Id for the billed line, plus
            ' a separate String Articulo_Bono. A row can therefore name an article different from
            ' its own Articulo_Id.
            .Columns.Add(New DataColumn("Emp_Id", System.Type.GetType("System.Int32")))
            .Columns.Add(New DataColumn("TipoDoc_Id", System.Type.GetType("System.Int32")))
            .Columns.Add(New DataColumn("Suc_Id", System.Type.GetType("System.Int32")))
            .Columns.Add(New DataColumn("Caja_Id", System.Type.GetType("System.Int32")))
            .Columns.Add(New DataColumn("Factura_Id", System.Type.GetType("System.Int64")))
            .Columns.Add(New DataColumn("Detalle_Id", System.Type.GetType("System.Int32")))
            .Columns.Add(New DataColumn("Articulo_Id", System.Type.GetType("System.String")))
            ' Detalle_Cant_Facturado and Detalle_Cant_Bono are independent Double quantities. No
            ' column ties either of them to Detalle.Cantidad.
            .Columns.Add(New DataColumn("Detalle_Cant_Facturado", System.Type.GetType("System.Double")))
            .Columns.Add(New DataColumn("Bonificacion_Id", System.Type.GetType("System.Int32")))
            .Columns.Add(New DataColumn("Articulo_Bono", System.Type.GetType("System.String")))
            .Columns.Add(New DataColumn("Detalle_Cant_Bono", System.Type.GetType("System.Double")))

        End With

        '-----------------------------------------------------------------------------

        '------------ ESTRUCTURA DE TABLA PARA LAS OBSERVACIONES DE LA FACTURA ------------

        With _Observaciones

            ' Observaciones has no Detalle_Id or Articulo_Id. Its rows attach to the header only
            ' through the invoice keys and Observ_Id.
            .Columns.Add(New DataColumn("Emp_Id", System.Type.GetType("System.Int32")))
            .Columns.Add(New DataColumn("TipoDoc_Id", System.Type.GetType("System.Int32")))
            .Columns.Add(New DataColumn("Suc_Id", System.Type.GetType("System.Int32")))
            .Columns.Add(New DataColumn("Caja_Id", System.Type.GetType("System.Int32")))
            ' Factura_Id here is Int32, unlike the Int64 used in the other tables. It holds values
            ' only up to 2,147,483,647, and assigning a larger invoice id raises an
            ' ArgumentException.
            .Columns.Add(New DataColumn("Factura_Id", System.Type.GetType("System.Int32")))
            .Columns.Add(New DataColumn("Observ_Id", System.Type.GetType("System.Int32")))
            .Columns.Add(New DataColumn("FacObs_Valor", System.Type.GetType("System.String")))
            ' FacObs_Fec_Actualizacion is a DateTime that stays DBNull until set.
            .Columns.Add(New DataColumn("FacObs_Fec_Actualizacion", System.Type.GetType("System.DateTime")))

        End With

        '------------ ESTRUCTURA DE TABLA PARA LOS IMPUESTOS DE LOS SERVICIOS ------------
        With _Servicio_Impuesto
            ' Servicio_Impuesto keeps the same trio of rates as Impuestos (Impuesto_Porc,
            ' Impuesto_Porc_Original and Impuesto_Porc_Exoneracion). Its rows are keyed by
            ' Servicio_Id and Impuesto_Id instead of Detalle_Id.
            .Columns.Add(New DataColumn("Emp_Id", System.Type.GetType("System.Int32")))
            .Columns.Add(New DataColumn("TipoDoc_id", System.Type.GetType("System.Int32")))
            .Columns.Add(New DataColumn("Suc_Id", System.Type.GetType("System.Int32")))
            .Columns.Add(New DataColumn("Caja_Id", System.Type.GetType("System.Int32")))
            .Columns.Add(New DataColumn("Factura_Id", System.Type.GetType("System.Int64")))
            .Columns.Add(New DataColumn("Servicio_Id", System.Type.GetType("System.Int32")))
            .Columns.Add(New DataColumn("Impuesto_Id", System.Type.GetType("System.Int32")))
            .Columns.Add(New DataColumn("Impuesto_Porc", System.Type.GetType("System.Double")))
            .Columns.Add(New DataColumn("Impuesto_Porc_Original", System.Type.GetType("System.Double")))
            .Columns.Add(New DataColumn("Impuesto_Porc_Exoneracion", System.Type.GetType("System.Double")))
            ' Impuesto_Monto and Impuesto_Monto_Devuelto are stored as separate Doubles, and the
            ' table computes neither from the rates above.
            .Columns.Add(New DataColumn("Impuesto_Monto", System.Type.GetType("System.Double")))
            .Columns.Add(New DataColumn("Impuesto_Monto_Devuelto", System.Type.GetType("System.Double")))
        End With

        '------------ ESTRUCTURA DE TABLA PARA LOS LOTES DEL DETALLE ------------
        With _Detalle_Lote
            ' Nothing limits how many Detalle_Lote rows share one Detalle_Id. No constraint ties
            ' their Lote_Cantidad values to Detalle.Cantidad for the same line.
            .Columns.Add(New DataColumn("Emp_Id", System.Type.GetType("System.Int32")))
            .Columns.Add(New DataColumn("TipoDoc_id", System.Type.GetType("System.Int32")))
            .Columns.Add(New DataColumn("Suc_Id", System.Type.GetType("System.Int32")))
            .Columns.Add(New DataColumn("Caja_Id", System.Type.GetType("System.Int32")))
            .Columns.Add(New DataColumn("Factura_Id", System.Type.GetType("System.Int64")))
            .Columns.Add(New DataColumn("Detalle_Id", System.Type.GetType("System.Int32")))
            .Columns.Add(New DataColumn("Articulo_Id", System.Type.GetType("System.String")))
            ' Lote_Numero is a String, so lot identifiers compare as text and keep any leading
            ' zeros.
            .Columns.Add(New DataColumn("Lote_Numero", System.Type.GetType("System.String")))
            .Columns.Add(New DataColumn("Lote_Cantidad", System.Type.GetType("System.Double")))
            ' Lote_Vence and Lote_Fecha_Vencimiento are independent columns. A row may have
            ' Lote_Vence set while the date is still DBNull, so readers must check the date for
            ' DBNull before converting it.
            .Columns.Add(New DataColumn("Lote_Vence", System.Type.GetType("System.Boolean")))
            .Columns.Add(New DataColumn("Lote_Fecha_Vencimiento", System.Type.GetType("System.DateTime")))
            .Columns.Add(New DataColumn("Usuario_Id", System.Type.GetType("System.Int32")))
            ' Usuario_Id and Usuario_Id_Autoriza are both Int32. Either one may be left DBNull,
            ' since no column here requires a value.
            .Columns.Add(New DataColumn("Usuario_Id_Autoriza", System.Type.GetType("System.Int32")))
            .Columns.Add(New DataColumn("Fecha_Despacho_Vale", System.Type.GetType("System.DateTime")))
            ' Fecha_Despacho_Vale and Fecha_Actualizacion are DateTime columns that stay DBNull
            ' until code assigns them.
            .Columns.Add(New DataColumn("Fecha_Actualizacion", System.Type.GetType("System.DateTime")))
        End With

    End Sub


End Class

#End If
