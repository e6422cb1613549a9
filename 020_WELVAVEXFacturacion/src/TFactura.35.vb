' Loads stored sale data back into the TFactura object through TQuery queries on
' _Transaccion.Conexion, each filtered by the company, branch, register and document keys held in
' _Cols. Consulta_Encabezado_Regalia puts the Regalia_Encabezado row into _Data and hands it to
' Record_Load_Regalia. Consulta_Detalle_Regalia replaces _Cols.Detalle with a new DataSet of
' detail lines. The three Carga_..._Reimpresion loaders read a caller-named table and append it to
' _Cols.Detalle as Convenio, DescLaboratorio or FormaPago, so Detalle must already exist when they
' run. Whenever a method here returns False it has also set _MsgError.
Imports System.Data
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Parametros
Imports WELVAVEX.Seguridad
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Inventario
Imports WELVAVEX.CuentasXCobrar
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.InterfazConta


Partial Public Class TFactura
    Inherits TManagerTable
#Region "Variables"

#End Region
#Region "Propiedades"
    ' Detalle, FormaPago and Regalia_Id are declared once, in TFactura.vb.
#End Region
#Region "Metodos Privados"

    '*-[29/05/2015]-----------
    Private Function Carga_Convenio_Reimpresion(ByVal pTabla As String) As Boolean
        ' Result stays True unless an exception is caught. A query that fails to open or finds no
        ' rows still returns True and adds nothing to Detalle.
        Dim Result = True

        Try
            Dim _Qry As New TQuery(_Transaccion.Conexion)
            'Seleccion de columnas requeridas
            _Qry.Selected(New TField("A", "Emp_Id"))
            _Qry.Selected(New TField("A", "TipoDoc_id"))
            _Qry.Selected(New TField("A", "Suc_Id"))
            _Qry.Selected(New TField("A", "Caja_Id"))
            _Qry.Selected(New TField("A", "Factura_Id"))

            ' The convenio columns and the FP_ payment flags come from the same row, so one query
            ' fills both the Convenio table and the flags in _Cols.
            _Qry.Selected(New TField("A", "Convenio_Id"))
            _Qry.Selected(New TField("A", "Convenio_Nombre"))
            _Qry.Selected(New TField("A", "Convenio_Imprime_Ticket"))
            _Qry.Selected(New TField("A", "Convenio_Porc_Copago"))
            _Qry.Selected(New TField("A", "Convenio_Afiliado_Id"))
            _Qry.Selected(New TField("A", "Afiliado_Nombre"))
            _Qry.Selected(New TField("A", "Afiliado_Numero_Carne"))
            _Qry.Selected(New TField("A", "Parentesco_Id"))
            _Qry.Selected(New TField("A", "Parentesco_Nombre"))
            _Qry.Selected(New TField("A", "Convenio_OC_Numero"))
            _Qry.Selected(New TField("A", "Convenio_OC_Monto"))
            _Qry.Selected(New TField("A", "Convenio_Monto_Copago"))
            _Qry.Selected(New TField("A", "Convenio_Monto_Cliente"))
            _Qry.Selected(New TField("A", "FP_Efectivo"))
            _Qry.Selected(New TField("A", "FP_Tarjeta"))
            _Qry.Selected(New TField("A", "FP_Cheque"))
            _Qry.Selected(New TField("A", "FP_Monedero"))
            _Qry.Selected(New TField("A", "FP_NotaCredito"))
            _Qry.Selected(New TField("A", "FP_Cupon"))
            _Qry.Selected(New TField("A", "Convenio_Cantidad_Cuotas"))
            _Qry.Selected(New TField("A", "Afiliado_Identificacion"))

            ' pTabla is used as the FROM table, so whatever table the caller names must contain
            ' every column selected above.
            _Qry.From(New TFrom(pTabla, "A", True))

            'Filtro principal
            _Qry.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            ' With the Emp_id filter above, these form a five-part document key; all five values
            ' come from _Cols and must be set before the call.
            _Qry.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
            _Qry.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            _Qry.Where(New TField("A", "Caja_id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
            _Qry.Where(New TField("A", "Factura_id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))

            If _Qry.Open Then
                If _Qry.RowCount > 0 Then
                    ' The table is renamed so callers can find it as Detalle.Tables("Convenio").
                    ' DataSet.Tables.Add throws if a table of that name is already present or if
                    ' Detalle is Nothing, and the Catch turns either case into a False result.
                    _Qry.Data.TableName = "Convenio"
                    _Cols.Detalle.Tables.Add(_Qry.Data)
                    ' Only the first row supplies the FP_ values copied into _Cols. Any further
                    ' matching rows stay only in the Convenio table.
                    _Cols.FP_Efectivo = _Qry.Data.Rows(0)("FP_Efectivo")
                    _Cols.FP_Tarjeta = _Qry.Data.Rows(0)("FP_Tarjeta")
                    _Cols.FP_Cheque = _Qry.Data.Rows(0)("FP_Cheque")
                    _Cols.FP_Monedero = _Qry.Data.Rows(0)("FP_Monedero")
                    _Cols.FP_NotaCredito = _Qry.Data.Rows(0)("FP_NotaCredito")
                    _Cols.FP_Cupon = _Qry.Data.Rows(0)("FP_Cupon")
                End If
            End If


        Catch ex As Exception
            ' Only _MsgError records the failure here; Save_Msg is not called, unlike in the
            ' Regalia queries.
            Result = False
            _MsgError = ex.Message
        End Try

        Return Result
    End Function

    '*-[29/05/2015]-----------
    Private Function Carga_DescLaboratorio_Reimpresion(ByVal pTabla As String) As Boolean
        ' This follows the same pattern as the convenio loader: only an exception makes the result
        ' False.
        Dim Result = True

        Try
            Dim _Qry As New TQuery(_Transaccion.Conexion)
            'Seleccion de columnas requeridas
            _Qry.Selected(New TField("A", "Emp_Id"))
            _Qry.Selected(New TField("A", "TipoDoc_id"))
            _Qry.Selected(New TField("A", "Suc_Id"))
            _Qry.Selected(New TField("A", "Caja_Id"))
            _Qry.Selected(New TField("A", "Factura_Id"))
            ' The discount id and amount are aliased to Id and Monto, so readers of the
            ' DescLaboratorio table must use those names rather than the stored column names.
            _Qry.Selected(New TField("A", "Laboratorio_Descuento_Venta_Id", "Id"))
            _Qry.Selected(New TField("A", "Laboratorio_Monto", "Monto"))
            _Qry.Selected(New TField("A", "Cliente_Id"))

            _Qry.From(New TFrom(pTabla, "A", True))

            'Filtro principal
            _Qry.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Qry.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
            _Qry.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            _Qry.Where(New TField("A", "Caja_id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
            _Qry.Where(New TField("A", "Factura_id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))

            If _Qry.Open Then
                If _Qry.RowCount > 0 Then
                    ' The name lets this table sit beside Convenio and FormaPago in the same
                    ' Detalle DataSet. An existing DescLaboratorio table makes Add throw, and the
                    ' method then returns False.
                    _Qry.Data.TableName = "DescLaboratorio"
                    _Cols.Detalle.Tables.Add(_Qry.Data)
                End If
            End If


        Catch ex As Exception
            Result = False
            _MsgError = ex.Message
        End Try

        Return Result
    End Function

    '*-[18/01/2016]-----------
    Private Function Consulta_Encabezado_Regalia() As Boolean
        ' There are three outcomes. If rows are found, the header is loaded and the method returns
        ' True. If there are no rows, _Eof is set and it returns False with a fixed message. If
        ' Open fails, the error is logged through Save_Msg and it returns False with the query's
        ' error.
        Try
            Dim _Qry As New TQuery(_Transaccion.Conexion)

            _Qry.Selected(New TField("A", "Emp_Id"))
            _Qry.Selected(New TField("A", "Suc_Id"))
            _Qry.Selected(New TField("A", "Caja_Id"))
            _Qry.Selected(New TField("A", "Regalia_Id"))
            _Qry.Selected(New TField("A", "Preventa_Id"))
            _Qry.Selected(New TField("A", "Bodega_Id"))
            _Qry.Selected(New TField("A", "Mov_Id"))
            _Qry.Selected(New TField("A", "Cliente_Id"))
            _Qry.Selected(New TField("A", "Operacion_id"))
            _Qry.Selected(New TField("A", "Cierre_id"))
            _Qry.Selected(New TField("A", "Usuario_Id"))
            _Qry.Selected(New TField("A", "Vendedor_Id"))
            _Qry.Selected(New TField("A", "Regalia_Fecha"))
            _Qry.Selected(New TField("A", "Regalia_Articulos"))
            _Qry.Selected(New TField("A", "Regalia_Cliente"))
            _Qry.Selected(New TField("A", "Regalia_Costo"))
            _Qry.Selected(New TField("A", "Regalia_Total"))
            _Qry.Selected(New TField("A", "Regalia_Nota_Pie"))
            _Qry.Selected(New TField("A", "Regalia_Nota_Encabezado"))
            _Qry.Selected(New TField("A", "Identificacion_Id"))
            _Qry.Selected(New TField("A", "Identificacion_Nombre"))

            ' There is no TipoDoc_id filter here; the header is matched only by company, branch,
            ' register and id.
            _Qry.From(New TFrom("Regalia_Encabezado", "A", True))

            'Filtro principal
            _Qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Qry.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            _Qry.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
            ' _Cols.Factura_Id supplies the Regalia_Id, so the regalia number must be placed in
            ' Factura_Id before the call.
            _Qry.Where(New TField("A", "Regalia_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))

            If _Qry.Open Then
                If _Qry.RowCount > 0 Then
                    ' _Eof is set and Clear() is called before the new table goes into _Data.
                    ' Record_Load_Regalia runs last, so it reads the table just added.
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(_Qry.Data)
                    Record_Load_Regalia()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    Return False
                End If
            Else
                ' The source tag given to Save_Msg is "Consulta_Encabezado", which is shorter than
                ' this method's name.
                Save_Msg(Me, _Qry.MSG_Error, "Consulta_Encabezado")
                _MsgError = _Qry.MSG_Error
                Return False
            End If


        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    '*-[18/01/2016]-----------
    Private Function Consulta_Detalle_Regalia() As Boolean

        Try
            Dim _Qry As New TQuery(_Transaccion.Conexion)

            _Qry.Selected(New TField("A", "Emp_Id"))
            _Qry.Selected(New TField("A", "Suc_Id"))
            _Qry.Selected(New TField("A", "Caja_Id"))
            _Qry.Selected(New TField("A", "Regalia_Id"))
            _Qry.Selected(New TField("A", "Detalle_Id"))
            _Qry.Selected(New TField("A", "Articulo_Id"))
            ' Detalle_Articulo_Nombre is exposed as Articulo_Nombre, while the ordering below uses
            ' the stored column name.
            _Qry.Selected(New TField("A", "Detalle_Articulo_Nombre", "Articulo_Nombre"))
            _Qry.Selected(New TField("A", "Bodega_Id"))
            _Qry.Selected(New TField("A", "Detalle_Fecha"))
            _Qry.Selected(New TField("A", "Detalle_Cantidad"))
            _Qry.Selected(New TField("A", "Detalle_Costo_Unitario"))
            _Qry.Selected(New TField("A", "Detalle_Precio_Unitario"))
            _Qry.Selected(New TField("A", "Detalle_Total"))
            _Qry.Selected(New TField("A", "Detalle_Interfaz_Autorizacion"))

            ' Regalia_Detalle is linked to Articulo only through the two B filters below. A detail
            ' line with no Articulo row for the same company and Articulo_Id is therefore left out
            ' of the result.
            _Qry.From(New TFrom("Regalia_Detalle", "A", True))
            _Qry.From(New TFrom("Articulo", "B", True))
            'Filtro principal
            _Qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Qry.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            _Qry.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
            _Qry.Where(New TField("A", "Regalia_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))

            ' These compare B's columns with A's instead of with fixed values, which makes them
            ' the join condition; no column of B is selected.
            _Qry.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            _Qry.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

            _Qry.OrdenBy(New TField("A", "Detalle_Articulo_Nombre"), TipoOrden.Ascendente)

            ' Detalle is replaced by a new DataSet holding only this result, even when the result
            ' has no rows. Tables added to Detalle earlier are dropped, so loaders that append to
            ' Detalle must run after this call.
            If _Qry.Open Then
                _Cols.Detalle = New DataSet
                _Cols.Detalle.Tables.Add(_Qry.Data)
                Return True
            Else
                Save_Msg(Me, _Qry.MSG_Error, "Consulta_Detalle_Regalia")
                _MsgError = _Qry.MSG_Error
                Return False
            End If


        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    '*-[06/05/2015]-----------
    Private Function Carga_FormaPago_Reimpresion(ByVal pTabla As String) As Boolean
        ' A failed Open is thrown below and caught here, so it also returns False. A query with no
        ' rows still returns True and adds no FormaPago table.
        Try
            Dim _Qry As New TQuery(_Transaccion.Conexion)
            'Seleccion de columnas requeridas
            _Qry.Selected(New TField("A", "Emp_Id"))
            _Qry.Selected(New TField("A", "TipoDoc_id"))
            _Qry.Selected(New TField("A", "Suc_Id"))
            _Qry.Selected(New TField("A", "Caja_Id"))
            ' Ticket_Forma_Pago stores its key as Ticket_Id; any other table name uses Factura_Id.
            If pTabla = "Ticket_Forma_Pago" Then
                _Qry.Selected(New TField("A", "Ticket_Id"))
            Else
                _Qry.Selected(New TField("A", "Factura_Id"))
            End If

            _Qry.Selected(New TField("A", "Tipo_Id"))
            _Qry.Selected(New TField("A", "Pago_Id"))
            _Qry.Selected(New TField("A", "Pago_Fecha"))
            _Qry.Selected(New TField("A", "Pago_Numero"))
            _Qry.Selected(New TField("A", "Pago_Descripcion"))

            ' If pTabla is "Ticket_Forma_Pago" or "Factura_Forma_Pago", the query selects
            ' Pago_Aprovacion. Any other name selects Pago_Aprobacion, so a table passed in must
            ' use the spelling its branch expects.
            If pTabla = "Ticket_Forma_Pago" Or pTabla = "Factura_Forma_Pago" Then
                _Qry.Selected(New TField("A", "Pago_Aprovacion"))
            Else
                _Qry.Selected(New TField("A", "Pago_Aprobacion"))
            End If

            _Qry.Selected(New TField("A", "Moneda_Id"))
            _Qry.Selected(New TField("A", "Banco_Id"))
            _Qry.Selected(New TField("A", "MonederoTarj_Id"))
            _Qry.Selected(New TField("A", "Tarjeta_id"))
            _Qry.Selected(New TField("A", "Pago_Total"))
            _Qry.Selected(New TField("A", "Pago_Total_Moneda"))
            _Qry.Selected(New TField("A", "Pago_Total_Tipo_Cambio"))
            _Qry.Selected(New TField("A", "Autorizador_Id"))
            _Qry.Selected(New TField("A", "Tarjeta_Impuesto"))

            _Qry.From(New TFrom(pTabla, "A", True))

            'Filtro principal
            _Qry.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Qry.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
            _Qry.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            _Qry.Where(New TField("A", "Caja_id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
            ' The ticket key is still compared with _Cols.Factura_Id, so that property must hold
            ' the ticket number when pTabla is Ticket_Forma_Pago.
            If pTabla = "Ticket_Forma_Pago" Then
                _Qry.Where(New TField("A", "Ticket_id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))
            Else
                _Qry.Where(New TField("A", "Factura_id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))
            End If


            If _Qry.Open Then
                If _Qry.RowCount > 0 Then
                    ' The table is named FormaPago so callers can look it up in Detalle. If a
                    ' table of that name is already there, Add throws and the method returns
                    ' False.
                    _Qry.Data.TableName = "FormaPago"
                    _Cols.Detalle.Tables.Add(_Qry.Data)
                End If
            Else
                ' Throwing sends the query error through the Catch, so _MsgError is set in one
                ' place.
                Throw New Exception(_Qry.MSG_Error)
            End If

            Return True

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    '*-[28/10/2014]----------
    Private Function Crear_Estructuras() As Boolean
        ' Any exception from Crear_Estructuras_Tablas becomes a False result, with its message
        ' kept in _MsgError.
        Try
            Crear_Estructuras_Tablas()
            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region
End Class
