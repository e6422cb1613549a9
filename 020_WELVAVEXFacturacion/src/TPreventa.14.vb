' Builds the in-memory DataSet layout that holds a presale, and writes the presale's laboratory
' discount rows to the database. Crear_Estructuras_Tablas creates the typed tables, stores them in
' the instance fields and adds them to _Data. Crear_Estructuras wraps that step so that a failure
' sets _MsgError and returns False instead of throwing. Insertar_Detalle_Laboratorio reads a
' "Laboratorio" table from the same _Data, only if one is present, and inserts its rows through
' the connection of _Transaccion. It fills in _Preventa_Id for rows still marked -1, so that field
' must be set before the method runs.
Imports WELVAVEX.Parametros
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Seguridad
Imports WELVAVEX.Inventario
Imports WELVAVEX.Catalogos
Imports WELVAVEX.InterfazConta

Partial Public Class TPreventa
  Inherits TManagerTable

#Region " Atributos privados "


#End Region

#Region " Metodos "

  ''' <summary>
  ''' Inserts one row into PV_Preventa_Detalle_Laboratorio_Descuento for each row of the
  ''' "Laboratorio" table. It returns True when that table is absent or empty, and also when every
  ''' insert succeeds. It stops at the first failed insert and returns False. Rows inserted before
  ''' the failure are not undone here, so the caller's transaction decides whether they persist.
  ''' </summary>
  Protected Function Insertar_Detalle_Laboratorio() As Boolean

    Try

      ' A single TInsert is reused for every row. It is built on the transaction's connection, so
      ' all inserts share that connection.
      Dim Sql As New TInsert(Me._Transaccion.Conexion)

      ' DataTableCollection returns Nothing for an unknown table name, and reading .Rows from it
      ' would throw. The Contains test turns a missing table into a plain True result.
      If Me._Data.Tables.Contains("Laboratorio") Then
        ' With zero rows the loop is skipped, and the method still reports success.
        If Me._Data.Tables("Laboratorio").Rows.Count > 0 Then

          For Each R As DataRow In Me._Data.Tables("Laboratorio").Rows
            ' Clear resets the builder on each pass so that the columns and values of the previous
            ' row do not carry over into this insert.
            Sql.Clear()
            ' Each source row must carry the columns Emp_Id, TipoDoc_id, Suc_Id, Preventa_Id,
            ' Laboratorio_Id, Monto and Cliente_Id. A missing column throws, and the Catch turns
            ' that into False.
            Sql.Table = "PV_Preventa_Detalle_Laboratorio_Descuento"
            Sql.Into("Emp_Id", New TValue(R("Emp_Id")))
            Sql.Into("TipoDoc_id", New TValue(R("TipoDoc_id")))
            Sql.Into("Suc_Id", New TValue(R("Suc_Id")))
            ' A value of -1 marks a row that is not yet tied to a stored presale, so the current
            ' _Preventa_Id is used instead. For example, with _Preventa_Id = 5021, a row holding
            ' -1 is stored under 5021, while a row holding 4800 keeps 4800. A DBNull in this
            ' column cannot be compared with -1, so it raises an exception that ends in the Catch.
            If R("Preventa_Id") = -1 Then
              Sql.Into("Preventa_Id", New TValue(Me._Preventa_Id))
            Else
              Sql.Into("Preventa_Id", New TValue(R("Preventa_Id")))
            End If
            ' The source column names differ from the target ones: Laboratorio_Id is written to
            ' Laboratorio_Descuento_Venta_Id, and Monto is written to Laboratorio_Monto.
            Sql.Into("Laboratorio_Descuento_Venta_Id", New TValue(R("Laboratorio_Id")))
            Sql.Into("Laboratorio_Monto", New TValue(R("Monto")))
            Sql.Into("Cliente_Id", New TValue(R("Cliente_Id")))
            ' The error message combines the "Laboratorio" prefix, the builder's own error and the
            ' SQL text that failed. This lets a caller tell which statement broke.
            If Not Sql.Execute() Then
              Me._MsgError = "Laboratorio " + Sql.MSG_Error + " " + Sql.SQL
              Return False
            End If
          Next

        End If
      End If
      ' This line is reached in three cases: the table is missing, it is empty, or every row was
      ' inserted.
      Return True

    Catch ex As Exception
      ' Exceptions get the same prefix but no SQL text, because the failure may happen before any
      ' statement is built.
      Me._MsgError = "Laboratorio " + ex.Message
      Return False
    End Try

  End Function


#Region " Estructuras "

  ''' <summary>
  ''' Callers must check the Boolean result, because exceptions raised while building the tables do
  ''' not propagate. They end up in _MsgError and the method returns False.
  ''' </summary>
  Private Function Crear_Estructuras() As Boolean

    Try

      ' All of the work is here. Among other causes, it throws if _Data already holds a table with
      ' one of these names, so a second call on the same _Data returns False.
      Crear_Estructuras_Tablas()

      Return True

    Catch ex As Exception
      Me._MsgError = ex.Message
      Return False
    End Try

  End Function

  ''' <summary>
  ''' Replaces each table field with a new empty DataTable, names the tables, adds them to _Data and
  ''' defines their columns. Any references to earlier table instances are no longer the ones held
  ''' in the fields or used for new rows.
  ''' </summary>
  Private Sub Crear_Estructuras_Tablas()

    ' _FactDespCedi is also given a new instance here, but it receives no name and no columns, and
    ' it is not added to _Data.
    Me._Detalle = New DataTable
    Me._Descuento = New DataTable
    Me._Promocion = New DataTable
    Me._Gasto = New DataTable
    Me._Impuestos = New DataTable
    Me._Encabezado = New DataTable
    Me._Encuesta = New DataTable
    Me._FormaPago = New DataTable
    Me._FactDespCedi = New DataTable
    Me._Servicios = New DataTable
    Me._Pendiente_Entrega = New DataTable
    Me._Bonificaciones = New DataTable

    ' Names are set before the tables are added, because _Data indexes tables by name. Other code
    ' that fetches a table by name depends on these exact strings.
    Me._Encabezado.TableName = "Encabezado"
    Me._Detalle.TableName = "Detalle"
    Me._Descuento.TableName = "Descuento"
    Me._Promocion.TableName = "Promocion"
    Me._Gasto.TableName = "Gasto"
    Me._Impuestos.TableName = "Impuestos"
    Me._Encuesta.TableName = "Encuesta"
    Me._FormaPago.TableName = "FormaPago"
    Me._Servicios.TableName = "Servicios"
    Me._Pendiente_Entrega.TableName = "Pendiente_Entrega"
    Me._Bonificaciones.TableName = "Bonificaciones"

    ' The order of Add fixes each table's index in _Data.Tables: Encabezado 0, Detalle 1,
    ' Promocion 2, Descuento 3, Gasto 4, Impuestos 5, FormaPago 6, Encuesta 7, Servicios 8,
    ' Pendiente_Entrega 9 and Bonificaciones 10. This differs from the order of creation and
    ' naming above, so any positional access depends on this list.
    Me._Data.Tables.Add(Me._Encabezado)
    Me._Data.Tables.Add(Me._Detalle)
    Me._Data.Tables.Add(Me._Promocion)
    Me._Data.Tables.Add(Me._Descuento)
    Me._Data.Tables.Add(Me._Gasto)
    Me._Data.Tables.Add(Me._Impuestos)
    Me._Data.Tables.Add(Me._FormaPago)
    Me._Data.Tables.Add(Me._Encuesta)
    Me._Data.Tables.Add(Me._Servicios)
    Me._Data.Tables.Add(Me._Pendiente_Entrega)
    Me._Data.Tables.Add(Me._Bonificaciones)

    'Detalle
    Me._Detalle.Columns.Add(New DataColumn("Emp_Id", Type.GetType("System.Int32")))
    ' Emp_Id, TipoDoc_Id, Suc_Id, Caja_Id and Factura_Id begin every document-level table below,
    ' and Detalle_Id plus Articulo_Id follow them in the line-level ones. These shared columns are
    ' what tie a discount, promotion, expense, tax, bonus or pending-delivery row to its detail
    ' line.
    Me._Detalle.Columns.Add(New DataColumn("TipoDoc_Id", Type.GetType("System.Int32")))
    Me._Detalle.Columns.Add(New DataColumn("Suc_Id", Type.GetType("System.Int32")))
    Me._Detalle.Columns.Add(New DataColumn("Caja_Id", Type.GetType("System.Int32")))
    ' Factura_Id is Int64 in every table that has it. Values copied between tables therefore need
    ' no narrowing.
    Me._Detalle.Columns.Add(New DataColumn("Factura_Id", Type.GetType("System.Int64")))
    Me._Detalle.Columns.Add(New DataColumn("Detalle_Id", Type.GetType("System.Int32")))
    ' Articulo_Id is a String in every table, so article keys are compared as text. For example,
    ' "0012" and "12" count as different articles.
    Me._Detalle.Columns.Add(New DataColumn("Articulo_Id", Type.GetType("System.String")))
    Me._Detalle.Columns.Add(New DataColumn("Articulo_Nombre", Type.GetType("System.String")))
    Me._Detalle.Columns.Add(New DataColumn("Bodega_Id", Type.GetType("System.Int32")))
    Me._Detalle.Columns.Add(New DataColumn("Fecha", Type.GetType("System.DateTime")))
    ' Cantidad and Saldo are Double, which allows fractional quantities on a detail line.
    Me._Detalle.Columns.Add(New DataColumn("Cantidad", Type.GetType("System.Double")))
    Me._Detalle.Columns.Add(New DataColumn("Saldo", Type.GetType("System.Double")))
    Me._Detalle.Columns.Add(New DataColumn("Costo_Unitario", Type.GetType("System.Double")))
    Me._Detalle.Columns.Add(New DataColumn("Precio_Unitario", Type.GetType("System.Double")))
    Me._Detalle.Columns.Add(New DataColumn("Descuento_Monto", Type.GetType("System.Double")))
    Me._Detalle.Columns.Add(New DataColumn("Descuento_Porc", Type.GetType("System.Double")))
    Me._Detalle.Columns.Add(New DataColumn("Gasto", Type.GetType("System.Double")))
    Me._Detalle.Columns.Add(New DataColumn("Impuesto_Monto", Type.GetType("System.Double")))
    Me._Detalle.Columns.Add(New DataColumn("Impuesto_Porc", Type.GetType("System.Double")))
    Me._Detalle.Columns.Add(New DataColumn("Puntaje", Type.GetType("System.Int32")))
    Me._Detalle.Columns.Add(New DataColumn("Total", Type.GetType("System.Double")))
    Me._Detalle.Columns.Add(New DataColumn("AcumMonedero", Type.GetType("System.Double")))
    Me._Detalle.Columns.Add(New DataColumn("PorcMonedero", Type.GetType("System.Double")))
    ' Regalo is the only Boolean in this table apart from Tiene_Serie. An unset value reads back
    ' as DBNull, not False.
    Me._Detalle.Columns.Add(New DataColumn("Regalo", Type.GetType("System.Boolean")))
    Me._Detalle.Columns.Add(New DataColumn("Costo_Unitario_Dolar", Type.GetType("System.Double")))
    Me._Detalle.Columns.Add(New DataColumn("Tipo_Cambio", Type.GetType("System.Double")))
    Me._Detalle.Columns.Add(New DataColumn("Porc_Precio_Sug", Type.GetType("System.Double")))
    ' Factor_Unidades is Int16, so it only accepts values from -32768 to 32767. Assigning a larger
    ' number fails when the row value is set.
    Me._Detalle.Columns.Add(New DataColumn("Factor_Unidades", Type.GetType("System.Int16")))
    Me._Detalle.Columns.Add(New DataColumn("Tiene_Serie", Type.GetType("System.Boolean")))
    Me._Detalle.Columns.Add(New DataColumn("Interfaz_Autorizacion", Type.GetType("System.String")))

    'Descuentos
    Me._Descuento.Columns.Add(New DataColumn("Emp_Id", Type.GetType("System.Int32")))
    ' A single detail line can own several discount rows, which differ by Descuento_Id. Each holds
    ' both an amount (Monto) and a rate (Porcentaje).
    Me._Descuento.Columns.Add(New DataColumn("TipoDoc_Id", Type.GetType("System.Int32")))
    Me._Descuento.Columns.Add(New DataColumn("Suc_Id", Type.GetType("System.Int32")))
    Me._Descuento.Columns.Add(New DataColumn("Caja_Id", Type.GetType("System.Int32")))
    Me._Descuento.Columns.Add(New DataColumn("Factura_Id", Type.GetType("System.Int64")))
    Me._Descuento.Columns.Add(New DataColumn("Detalle_Id", Type.GetType("System.Int32")))
    Me._Descuento.Columns.Add(New DataColumn("Articulo_Id", Type.GetType("System.String")))
    Me._Descuento.Columns.Add(New DataColumn("Descuento_Id", Type.GetType("System.Int32")))
    Me._Descuento.Columns.Add(New DataColumn("Nombre", Type.GetType("System.String")))
    Me._Descuento.Columns.Add(New DataColumn("Monto", Type.GetType("System.Double")))
    Me._Descuento.Columns.Add(New DataColumn("Porcentaje", Type.GetType("System.Double")))

    'Promociones
    Me._Promocion.Columns.Add(New DataColumn("Emp_Id", Type.GetType("System.Int32")))
    ' Promotion rows follow the same line-level key as discounts, and also add Tipo and
    ' Promocion_Id to tell promotions apart on the same line.
    Me._Promocion.Columns.Add(New DataColumn("TipoDoc_Id", Type.GetType("System.Int32")))
    Me._Promocion.Columns.Add(New DataColumn("Suc_Id", Type.GetType("System.Int32")))
    Me._Promocion.Columns.Add(New DataColumn("Caja_Id", Type.GetType("System.Int32")))
    Me._Promocion.Columns.Add(New DataColumn("Factura_Id", Type.GetType("System.Int64")))
    Me._Promocion.Columns.Add(New DataColumn("Detalle_Id", Type.GetType("System.Int32")))
    Me._Promocion.Columns.Add(New DataColumn("Articulo_Id", Type.GetType("System.String")))
    Me._Promocion.Columns.Add(New DataColumn("Tipo", Type.GetType("System.Int32")))
    Me._Promocion.Columns.Add(New DataColumn("Promocion_Id", Type.GetType("System.Int32")))
    Me._Promocion.Columns.Add(New DataColumn("Nombre", Type.GetType("System.String")))
    Me._Promocion.Columns.Add(New DataColumn("Precio", Type.GetType("System.Double")))

    'Gastos
    Me._Gasto.Columns.Add(New DataColumn("Emp_Id", Type.GetType("System.Int32")))
    ' In this table Suc_Id comes before TipoDoc_Id, unlike every other table here. Access by name
    ' is unaffected, but access by column index differs.
    Me._Gasto.Columns.Add(New DataColumn("Suc_Id", Type.GetType("System.Int32")))
    Me._Gasto.Columns.Add(New DataColumn("TipoDoc_Id", Type.GetType("System.Int32")))
    Me._Gasto.Columns.Add(New DataColumn("Caja_Id", Type.GetType("System.Int32")))
    Me._Gasto.Columns.Add(New DataColumn("Factura_Id", Type.GetType("System.Int64")))
    Me._Gasto.Columns.Add(New DataColumn("Detalle_Id", Type.GetType("System.Int32")))
    Me._Gasto.Columns.Add(New DataColumn("Articulo_Id", Type.GetType("System.String")))
    Me._Gasto.Columns.Add(New DataColumn("Gasto_Id", Type.GetType("System.Int32")))
    Me._Gasto.Columns.Add(New DataColumn("Valor", Type.GetType("System.Double")))
    Me._Gasto.Columns.Add(New DataColumn("Monto", Type.GetType("System.Double")))
    Me._Gasto.Columns.Add(New DataColumn("Impuesto", Type.GetType("System.Double")))
    Me._Gasto.Columns.Add(New DataColumn("Total", Type.GetType("System.Double")))

    'Impuestos
    Me._Impuestos.Columns.Add(New DataColumn("Emp_Id", Type.GetType("System.Int32")))
    ' Tax rows repeat the line key and carry a rate (Porc), a quantity (Cant, Int32) and a price
    ' (Precio) for each Impuesto_Id.
    Me._Impuestos.Columns.Add(New DataColumn("TipoDoc_Id", Type.GetType("System.Int32")))
    Me._Impuestos.Columns.Add(New DataColumn("Suc_Id", Type.GetType("System.Int32")))
    Me._Impuestos.Columns.Add(New DataColumn("Caja_Id", Type.GetType("System.Int32")))
    Me._Impuestos.Columns.Add(New DataColumn("Factura_Id", Type.GetType("System.Int64")))
    Me._Impuestos.Columns.Add(New DataColumn("Detalle_Id", Type.GetType("System.Int32")))
    Me._Impuestos.Columns.Add(New DataColumn("Articulo_Id", Type.GetType("System.String")))
    Me._Impuestos.Columns.Add(New DataColumn("Impuesto_Id", Type.GetType("System.Int32")))
    Me._Impuestos.Columns.Add(New DataColumn("Porc", Type.GetType("System.Double")))
    Me._Impuestos.Columns.Add(New DataColumn("Cant", Type.GetType("System.Int32")))
    Me._Impuestos.Columns.Add(New DataColumn("Precio", Type.GetType("System.Double")))

    'Encabezado
    Me._Encabezado.Columns.Add(New DataColumn("Emp_Id", Type.GetType("System.Int32")))
    ' Most header columns are Double totals. The remaining columns are identifiers, Fecha, Cliente
    ' and the OnLine flag, plus Factura_Cedi from the payment block.
    Me._Encabezado.Columns.Add(New DataColumn("TipoDoc_Id", Type.GetType("System.Int32")))
    Me._Encabezado.Columns.Add(New DataColumn("Suc_Id", Type.GetType("System.Int32")))
    Me._Encabezado.Columns.Add(New DataColumn("Caja_Id", Type.GetType("System.Int32")))
    Me._Encabezado.Columns.Add(New DataColumn("Factura_Id", Type.GetType("System.Int64")))
    Me._Encabezado.Columns.Add(New DataColumn("Tipo_Id", Type.GetType("System.Int32")))
    Me._Encabezado.Columns.Add(New DataColumn("SubDoc_id", Type.GetType("System.Int32")))
    Me._Encabezado.Columns.Add(New DataColumn("Bodega_Id", Type.GetType("System.Int32")))
    ' Cliente_Id and Vendedor_Id are Int64 here, while Afiliado_Id and Usuario_Id are Int32.
    Me._Encabezado.Columns.Add(New DataColumn("Cliente_Id", Type.GetType("System.Int64")))
    Me._Encabezado.Columns.Add(New DataColumn("Afiliado_Id", Type.GetType("System.Int32")))
    Me._Encabezado.Columns.Add(New DataColumn("Usuario_Id", Type.GetType("System.Int32")))
    Me._Encabezado.Columns.Add(New DataColumn("Vendedor_Id", Type.GetType("System.Int64")))
    Me._Encabezado.Columns.Add(New DataColumn("Fecha", Type.GetType("System.DateTime")))
    Me._Encabezado.Columns.Add(New DataColumn("Articulos", Type.GetType("System.Double")))
    Me._Encabezado.Columns.Add(New DataColumn("Cliente", Type.GetType("System.String")))
    Me._Encabezado.Columns.Add(New DataColumn("Puntos", Type.GetType("System.Double")))
    Me._Encabezado.Columns.Add(New DataColumn("Costo", Type.GetType("System.Double")))
    Me._Encabezado.Columns.Add(New DataColumn("Costo_Bonificacion", Type.GetType("System.Double")))
    Me._Encabezado.Columns.Add(New DataColumn("Exento", Type.GetType("System.Double")))
    Me._Encabezado.Columns.Add(New DataColumn("Exento_Bruto", Type.GetType("System.Double")))
    Me._Encabezado.Columns.Add(New DataColumn("Gravado", Type.GetType("System.Double")))
    Me._Encabezado.Columns.Add(New DataColumn("Gravado_Bruto", Type.GetType("System.Double")))
    Me._Encabezado.Columns.Add(New DataColumn("Subtotal", Type.GetType("System.Double")))
    Me._Encabezado.Columns.Add(New DataColumn("Descuento", Type.GetType("System.Double")))
    Me._Encabezado.Columns.Add(New DataColumn("Descuento_Gravado", Type.GetType("System.Double")))
    Me._Encabezado.Columns.Add(New DataColumn("Descuento_Exento", Type.GetType("System.Double")))
    Me._Encabezado.Columns.Add(New DataColumn("Gasto", Type.GetType("System.Double")))
    Me._Encabezado.Columns.Add(New DataColumn("Impuesto", Type.GetType("System.Double")))
    Me._Encabezado.Columns.Add(New DataColumn("Total_Sin_Redondeo", Type.GetType("System.Double")))
    Me._Encabezado.Columns.Add(New DataColumn("Servicios", Type.GetType("System.Double")))
    Me._Encabezado.Columns.Add(New DataColumn("Total", Type.GetType("System.Double")))
    Me._Encabezado.Columns.Add(New DataColumn("Saldo", Type.GetType("System.Double")))
    Me._Encabezado.Columns.Add(New DataColumn("Porcentaje_Descuento_Global", Type.GetType("System.Double")))
    Me._Encabezado.Columns.Add(New DataColumn("AcumMonedero", Type.GetType("System.Double")))
    Me._Encabezado.Columns.Add(New DataColumn("MonederoTarj_id", Type.GetType("System.Int32")))
    Me._Encabezado.Columns.Add(New DataColumn("Operacion_id", Type.GetType("System.Int32")))
    Me._Encabezado.Columns.Add(New DataColumn("Cierre_id", Type.GetType("System.Int32")))
    Me._Encabezado.Columns.Add(New DataColumn("OnLine", Type.GetType("System.Boolean")))

    'Formas Pago
    Me._Encabezado.Columns.Add(New DataColumn("FP_Efectivo", Type.GetType("System.Double")))
    ' These FP_ columns keep one total for each payment kind on the header row. The FormaPago
    ' table keeps the individual payments.
    Me._Encabezado.Columns.Add(New DataColumn("FP_Tarjeta", Type.GetType("System.Double")))
    Me._Encabezado.Columns.Add(New DataColumn("FP_Cheque", Type.GetType("System.Double")))
    Me._Encabezado.Columns.Add(New DataColumn("FP_Monedero", Type.GetType("System.Double")))
    Me._Encabezado.Columns.Add(New DataColumn("FP_NotaCredito", Type.GetType("System.Double")))
    Me._Encabezado.Columns.Add(New DataColumn("FP_Cupon", Type.GetType("System.Double")))
    Me._Encabezado.Columns.Add(New DataColumn("FP_Puntos", Type.GetType("System.Double")))
    Me._Encabezado.Columns.Add(New DataColumn("FP_Apartado", Type.GetType("System.Double")))
    Me._Encabezado.Columns.Add(New DataColumn("Costo_Dolar", Type.GetType("System.Double")))
    Me._Encabezado.Columns.Add(New DataColumn("Factura_Cedi", Type.GetType("System.Boolean")))
    Me._Encabezado.Columns.Add(New DataColumn("PreFactura_id", Type.GetType("System.Int32")))
    Me._Encabezado.Columns.Add(New DataColumn("Apartado_id", Type.GetType("System.Int32")))

    'Encuesta
    Me._Encuesta.Columns.Add(New DataColumn("Emp_id", Type.GetType("System.Int32")))
    ' These column names use "_id" in lower case. DataColumnCollection looks names up
    ' case-insensitively when only one column matches, so code reading "Emp_Id" still finds
    ' "Emp_id".
    Me._Encuesta.Columns.Add(New DataColumn("TipoDoc_Id", Type.GetType("System.Int32")))
    Me._Encuesta.Columns.Add(New DataColumn("Suc_id", Type.GetType("System.Int32")))
    Me._Encuesta.Columns.Add(New DataColumn("Caja_id", Type.GetType("System.Int32")))
    Me._Encuesta.Columns.Add(New DataColumn("Factura_id", Type.GetType("System.Int64")))
    Me._Encuesta.Columns.Add(New DataColumn("Pregunta_id", Type.GetType("System.Int32")))
    Me._Encuesta.Columns.Add(New DataColumn("Fecha", Type.GetType("System.DateTime")))
    Me._Encuesta.Columns.Add(New DataColumn("Pregunta", Type.GetType("System.String")))
    Me._Encuesta.Columns.Add(New DataColumn("Respuesta", Type.GetType("System.String")))

    'Formas de pago
    Me._FormaPago.Columns.Add(New DataColumn("Emp_Id", Type.GetType("System.Int32")))
    ' Payment rows use Ticket_Id instead of Factura_Id as their document number, so code that
    ' links them to the header must map between the two names.
    Me._FormaPago.Columns.Add(New DataColumn("TipoDoc_Id", Type.GetType("System.Int32")))
    Me._FormaPago.Columns.Add(New DataColumn("Suc_Id", Type.GetType("System.Int32")))
    Me._FormaPago.Columns.Add(New DataColumn("Caja_Id", Type.GetType("System.Int32")))
    Me._FormaPago.Columns.Add(New DataColumn("Ticket_Id", Type.GetType("System.Int64")))
    Me._FormaPago.Columns.Add(New DataColumn("Tipo_Id", Type.GetType("System.Int32")))
    Me._FormaPago.Columns.Add(New DataColumn("Pago_Id", Type.GetType("System.Int32")))
    Me._FormaPago.Columns.Add(New DataColumn("Fecha", Type.GetType("System.DateTime")))
    Me._FormaPago.Columns.Add(New DataColumn("Numero", Type.GetType("System.String")))
    Me._FormaPago.Columns.Add(New DataColumn("Descripcion", Type.GetType("System.String")))
    Me._FormaPago.Columns.Add(New DataColumn("Aprovacion", Type.GetType("System.String")))
    Me._FormaPago.Columns.Add(New DataColumn("Moneda_Id", Type.GetType("System.Int32")))
    Me._FormaPago.Columns.Add(New DataColumn("Banco_Id", Type.GetType("System.Int32")))
    ' MonederoTarj_Id matches the header's MonederoTarj_id apart from letter case. Tarjeta_id and
    ' Banco_Id describe the card or bank used for each payment row.
    Me._FormaPago.Columns.Add(New DataColumn("MonederoTarj_Id", Type.GetType("System.Int32")))
    Me._FormaPago.Columns.Add(New DataColumn("Tarjeta_id", Type.GetType("System.Int32")))
    Me._FormaPago.Columns.Add(New DataColumn("Total", Type.GetType("System.Double")))
    Me._FormaPago.Columns.Add(New DataColumn("Total_Moneda", Type.GetType("System.Double")))
    ' Total, Total_Moneda and Total_Tipo_Cambio give each payment three amounts, alongside
    ' Moneda_Id for the currency.
    Me._FormaPago.Columns.Add(New DataColumn("Total_Tipo_Cambio", Type.GetType("System.Double")))
    ' Suc_Ref, Caj_Ref and Fac_Ref hold a reference to another branch, cash register and document
    ' number.
    Me._FormaPago.Columns.Add(New DataColumn("Suc_Ref", Type.GetType("System.Int32")))
    Me._FormaPago.Columns.Add(New DataColumn("Caj_Ref", Type.GetType("System.Int32")))
    Me._FormaPago.Columns.Add(New DataColumn("Fac_Ref", Type.GetType("System.Int32")))

    'Servicios
    Me._Servicios.Columns.Add(New DataColumn("Emp_id", Type.GetType("System.Int32")))
    ' Service rows hang off the document, not a detail line, because they have no Detalle_Id or
    ' Articulo_Id. Each one holds Monto, Impuesto and Total.
    Me._Servicios.Columns.Add(New DataColumn("TipoDoc_id", Type.GetType("System.Int32")))
    Me._Servicios.Columns.Add(New DataColumn("Suc_id", Type.GetType("System.Int32")))
    Me._Servicios.Columns.Add(New DataColumn("Caja_id", Type.GetType("System.Int32")))
    Me._Servicios.Columns.Add(New DataColumn("Factura_id", Type.GetType("System.Int64")))
    Me._Servicios.Columns.Add(New DataColumn("Servicio_id", Type.GetType("System.Int32")))
    Me._Servicios.Columns.Add(New DataColumn("Monto", Type.GetType("System.Double")))
    Me._Servicios.Columns.Add(New DataColumn("Impuesto", Type.GetType("System.Double")))
    Me._Servicios.Columns.Add(New DataColumn("Total", Type.GetType("System.Double")))

    'Bonoficaciones
    With Me._Bonificaciones
      ' Each bonus row links a billed line (Detalle_Id, Articulo_Id, Detalle_Cant_Facturado) to
      ' the bonus article and its quantity (Articulo_Bono, Detalle_Cant_Bono).
      .Columns.Add(New DataColumn("Emp_Id", Type.GetType("System.Int32")))
      .Columns.Add(New DataColumn("TipoDoc_Id", Type.GetType("System.Int32")))
      .Columns.Add(New DataColumn("Suc_Id", Type.GetType("System.Int32")))
      .Columns.Add(New DataColumn("Caja_Id", Type.GetType("System.Int32")))
      .Columns.Add(New DataColumn("Factura_Id", Type.GetType("System.Int64")))
      .Columns.Add(New DataColumn("Detalle_Id", Type.GetType("System.Int32")))
      .Columns.Add(New DataColumn("Articulo_Id", Type.GetType("System.String")))
      ' Both quantity columns in this table are Int32, unlike the Double Cantidad on detail lines.
      .Columns.Add(New DataColumn("Detalle_Cant_Facturado", Type.GetType("System.Int32")))
      .Columns.Add(New DataColumn("Bonificacion_Id", Type.GetType("System.Int32")))
      .Columns.Add(New DataColumn("Articulo_Bono", Type.GetType("System.String")))
      .Columns.Add(New DataColumn("Detalle_Cant_Bono", Type.GetType("System.Int32")))
    End With

    'Pendientes Entrega
    With Me._Pendiente_Entrega
      ' Pending-delivery rows repeat the detail line key and record three Double quantities for
      ' the line: Detalle_Cantidad, Detalle_Entregado and Detalle_Domicilio.
      .Columns.Add(New DataColumn("Emp_id", Type.GetType("System.Int32")))
      .Columns.Add(New DataColumn("TipoDoc_id", Type.GetType("System.Int32")))
      .Columns.Add(New DataColumn("Suc_id", Type.GetType("System.Int32")))
      .Columns.Add(New DataColumn("Caja_id", Type.GetType("System.Int32")))
      .Columns.Add(New DataColumn("Factura_id", Type.GetType("System.Int64")))
      .Columns.Add(New DataColumn("Detalle_Id", Type.GetType("System.Int32")))
      .Columns.Add(New DataColumn("Articulo_id", Type.GetType("System.String")))
      .Columns.Add(New DataColumn("Detalle_Cantidad", Type.GetType("System.Double")))
      .Columns.Add(New DataColumn("Detalle_Entregado", Type.GetType("System.Double")))
      .Columns.Add(New DataColumn("Detalle_Domicilio", Type.GetType("System.Double")))
    End With

  End Sub

#End Region

#End Region

End Class
