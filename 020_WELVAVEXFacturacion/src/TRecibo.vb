' Records a payment receipt against an earlier document and reads receipts and document headers
' back. Insert takes staged tables "Recibo", "FormaPago" and "Apartado" from _Data and writes, in
' order, the receipt header plus a queue row, one row per payment form, and the layaway update
' date, all inside one transaction unless the caller opted out. The shared _Cols record carries
' the key: Insertar_Encabezado fills it from the staged header, and Actualizar_Fecha_Apartado then
' filters on it, so the steps must keep this order. ListKey and List read Factura_Encabezado by
' the key in _Cols, while Exists and Lista_Recibo read the Recibo table.
Option Strict On
Option Explicit On
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Seguridad
Imports WELVAVEX.Catalogos
Imports WELVAVEX.MENSAJES

Public Class TRecibo

    Inherits TManagerTable

    ''' <summary>
    ''' Shared key and result record: ListKey, List, Exists and Lista_Recibo filter on its Emp_Id,
    ''' Suc_Id, Caja_Id (and TipoDoc_id, Factura_Id) fields, Record_Load fills it, and
    ''' Insertar_Encabezado overwrites its key with the staged header, putting Documento_Id rather
    ''' than Recibo_Id into Factura_Id.
    ''' </summary>
    Private _Cols As New TRegFactura '  lleva el control de las columnas que se obtinen de la base . 
    ''' <summary>
    ''' Built on the same connection as this table and reached only through the OperacionCaja
    ''' property; no method here calls it otherwise.
    ''' </summary>
    Private _OperacionCaja As TOperacionCaja
    ''' <summary>
    ''' True by default, so Insert begins, commits and rolls back its own transaction; passing False
    ''' lets a caller that already holds a transaction on this connection run Insert inside it and
    ''' decide the commit or rollback itself.
    ''' </summary>
    Private _Iniciar_Transaccion As Boolean = True

  
    ''' <summary>
    ''' Default form: Insert will manage its own transaction.
    ''' </summary>
    Sub New(pConexion As Acceso_Generico)

        MyBase.New(pConexion)

        _OperacionCaja = New TOperacionCaja(pConexion)

    End Sub
    ''' <summary>
    ''' pIniciar_transaccion False is for callers that wrap this insert in a larger transaction they
    ''' control.
    ''' </summary>
    Sub New(pConexion As Acceso_Generico, pIniciar_transaccion As Boolean)

        MyBase.New(pConexion)
        _Iniciar_Transaccion = pIniciar_transaccion
        _OperacionCaja = New TOperacionCaja(pConexion)

    End Sub
    '-----------------------
    ' PROPIEDADES
    '-----------------------
    Public Property Col() As TRegFactura
        Get
            ' Callers set the key fields through this property before calling ListKey, List,
            ' Exists or Lista_Recibo.
            Col = _Cols
        End Get
        Set(ByVal value As TRegFactura)
            _Cols = value
        End Set
    End Property
    ''' <summary>
    ''' Pass-through to the cash-operation record held by _OperacionCaja.
    ''' </summary>
    Public Property OperacionCaja() As TRegCajaCierre
        Get
            OperacionCaja = _OperacionCaja.Col
        End Get
        Set(ByVal value As TRegCajaCierre)
            _OperacionCaja.Col = value
        End Set
    End Property
    '-------------------------------------
    ' METODOS
    '-------------------------------------
    Public Overrides Function Insert() As Boolean

        ' Each step returns False with _MsgError filled; the Throw turns that into an exception so
        ' a single Catch logs and rolls back. Insertar_Encabezado has to go first because it loads
        ' the _Cols key that Actualizar_Fecha_Apartado uses in its WHERE.
        Try
            ' Skipped when the caller owns the transaction; all writes below still go through
            ' _Transaccion.Conexion.
            If _Iniciar_Transaccion Then _Transaccion.BeginTransaction()


            '********************************
            '    Ecabezado del documento
            '********************************
            If Not Insertar_Encabezado() Then
                ' Rethrows the step's own message so the Catch below keeps it in _MsgError.
                Throw New Exception(_MsgError)

            End If
            ''********************************
            ''    FORMA DE PAGO
            ''********************************
            If Not Insertar_FormaPago() Then
                Throw New Exception(_MsgError)

            End If
            If Not Actualizar_Fecha_Apartado() Then
                Throw New Exception(_MsgError)

            End If

            ' Commit only after all three steps succeed, so a receipt is never stored without its
            ' payment rows and layaway update.
            If _Iniciar_Transaccion Then _Transaccion.Commit()

            Insert = True


        Catch ex As Exception

            ' Logged with the exception source and kept in _MsgError for the caller to show.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            ' Undoes rows already written, e.g. the Recibo and Ticket_Cola_Acumulados rows when a
            ' later payment row fails; when the caller owns the transaction it must roll back
            ' itself.
            If _Iniciar_Transaccion Then _Transaccion.RollBack()
            Insert = False
        End Try
    End Function
    ''' <summary>
    ''' Receipts cannot be changed through this class; the call always reports failure.
    ''' </summary>
    Public Overrides Function Modify() As Boolean

        Return False

    End Function
    ''' <summary>
    ''' Deleting is likewise refused; the call always returns False.
    ''' </summary>
    Public Overrides Function Remove() As Boolean


        Return False


    End Function
    ''' <summary>
    ''' Loads one Factura_Encabezado row by the five-part key in _Cols and copies it into _Cols
    ''' through Record_Load, so the key must be set before the call.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Dim __Query As TQuery

        Try

            __Query = New TQuery(_Transaccion.Conexion)

            '-----------------------------------------------
            '** columnas de la tabla Factura_Encabezado 
            '-----------------------------------------------
            __Query.Selected(New TField("A", "Emp_Id"))
            __Query.Selected(New TField("A", "TipoDoc_id"))
            __Query.Selected(New TField("A", "Suc_Id"))
            __Query.Selected(New TField("A", "Caja_Id"))
            __Query.Selected(New TField("A", "Factura_Id"))
            __Query.Selected(New TField("A", "Tipo_Id"))
            __Query.Selected(New TField("A", "Bodega_Id"))
            __Query.Selected(New TField("A", "Cliente_Id"))
            __Query.Selected(New TField("A", "Usuario_Id"))
            __Query.Selected(New TField("A", "Vendedor_Id"))
            __Query.Selected(New TField("A", "Factura_Fecha"))
            '//
            __Query.Selected(New TField("A", "Factura_Articulos"))
            __Query.Selected(New TField("A", "Factura_Cliente"))
            __Query.Selected(New TField("A", "Factura_Puntos"))
            __Query.Selected(New TField("A", "Factura_Costo"))
            '//
            __Query.Selected(New TField("A", "Factura_Exento"))
            __Query.Selected(New TField("A", "Factura_Exento_Bruto"))
            __Query.Selected(New TField("A", "Factura_Gravado"))
            __Query.Selected(New TField("A", "Factura_Gravado_Bruto"))
            __Query.Selected(New TField("A", "Factura_Subtotal"))
            __Query.Selected(New TField("A", "Factura_Descuento"))
            __Query.Selected(New TField("A", "Factura_Impuesto"))
            __Query.Selected(New TField("A", "Factura_Total_Sin_Redondeo"))
            __Query.Selected(New TField("A", "Factura_Total"))
            '//
            __Query.Selected(New TField("A", "CF_Tarjeta_Id"))

            ' Single table, aliased "A" to match the TField prefixes above.
            __Query.From(New TFrom("Factura_Encabezado", "A", True))

            ' Five equality filters, all taken from _Cols; a field left at its initial value
            ' filters on that value.
            __Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            __Query.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
            __Query.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            __Query.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
            __Query.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))

            '----------------------------------------
            If __Query.Open Then

                ' A miss sets _Eof, stores "No hay datos" and reinitializes _Cols, so the caller
                ' must set the key again before retrying.
                If __Query.RowCount > 0 Then

                    _Eof = False

                    ' Clearing first leaves the query result as Tables(0), which Record_Load
                    ' reads.
                    Clear()
                    _Data.Tables.Add(__Query.Data)

                    ' A null or unconvertible column makes Record_Load throw; the Catch below then
                    ' returns False with that message.
                    Record_Load()

                    ListKey = True

                Else

                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    ListKey = False
                End If

            Else
                ' Query failure is logged under the label "ListKey" and its message passed on in
                ' _MsgError.
                Save_Msg(Me, __Query.MSG_Error, "ListKey")
                _MsgError = __Query.MSG_Error
                ListKey = False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            ListKey = False
        End Try

    End Function
    ''' <summary>
    ''' Runs the same keyed query as ListKey without CF_Tarjeta_Id and ignores Param; rows stay in
    ''' _Data and are not copied to _Cols.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Dim __Query As TQuery
        Try

            __Query = New TQuery(_Transaccion.Conexion)

            '-----------------------------------------------
            '** columnas de la tabla Factura_Encabezado 
            '-----------------------------------------------
            __Query.Selected(New TField("A", "Emp_Id"))
            __Query.Selected(New TField("A", "TipoDoc_id"))
            __Query.Selected(New TField("A", "Suc_Id"))
            __Query.Selected(New TField("A", "Caja_Id"))
            __Query.Selected(New TField("A", "Factura_Id"))
            __Query.Selected(New TField("A", "Tipo_Id"))
            __Query.Selected(New TField("A", "Bodega_Id"))
            __Query.Selected(New TField("A", "Cliente_Id"))
            __Query.Selected(New TField("A", "Usuario_Id"))
            __Query.Selected(New TField("A", "Vendedor_Id"))
            __Query.Selected(New TField("A", "Factura_Fecha"))
            '//
            __Query.Selected(New TField("A", "Factura_Articulos"))
            __Query.Selected(New TField("A", "Factura_Cliente"))
            __Query.Selected(New TField("A", "Factura_Puntos"))
            __Query.Selected(New TField("A", "Factura_Costo"))
            '//
            __Query.Selected(New TField("A", "Factura_Exento"))
            __Query.Selected(New TField("A", "Factura_Exento_Bruto"))
            __Query.Selected(New TField("A", "Factura_Gravado"))
            __Query.Selected(New TField("A", "Factura_Gravado_Bruto"))
            __Query.Selected(New TField("A", "Factura_Subtotal"))
            __Query.Selected(New TField("A", "Factura_Descuento"))
            __Query.Selected(New TField("A", "Factura_Impuesto"))
            __Query.Selected(New TField("A", "Factura_Total_Sin_Redondeo"))
            __Query.Selected(New TField("A", "Factura_Total"))

            __Query.From(New TFrom("Factura_Encabezado", "A", True))

            __Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            __Query.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
            __Query.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            __Query.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
            __Query.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))

            ''----------------------------------------
            If __Query.Open Then

                ' Zero rows still returns True; callers test _Eof to tell an empty result.
                _Eof = __Query.RowCount <= 0

                Clear()
                _Data.Tables.Add(__Query.Data)
                _MsgError = ""
                ' _Cols is reset after the query, so the key used for it is not kept.
                _Cols.Initialize()
                Return True

            Else
                Save_Msg(Me, __Query.MSG_Error, "List")
                _MsgError = __Query.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try



    End Function
    ''' <summary>
    ''' Checks the Recibo table for a receipt whose Recibo_Id equals _Cols.Factura_Id within the
    ''' same company, branch and register; TipoDoc_id is not part of this filter.
    ''' </summary>
    Function Exists() As Boolean

        Dim __Query As TQuery

        Try

            __Query = New TQuery(_Transaccion.Conexion)

            __Query.Selected(New TField("A", "Emp_Id"))
            __Query.Selected(New TField("A", "Usuario_id"))

            __Query.From(New TFrom("Recibo", "A", True))

            __Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))

            __Query.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            __Query.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
            __Query.Where(New TField("A", "Recibo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))

            If __Query.Open Then
                ' Query errors also give False, but they set _MsgError and log under "Exists",
                ' unlike a plain miss.
                Return __Query.RowCount > 0
            Else
                Save_Msg(Me, __Query.MSG_Error, "Exists")
                _MsgError = __Query.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try


    End Function
    ''' <summary>
    ''' Reads the first row of the first table in _Data, so it is only valid right after a query
    ''' that returned rows. CInt, CDbl, CDate, CDec and CStr throw on DBNull, so every selected
    ''' column must be non-null.
    ''' </summary>
    Protected Overrides Sub Record_Load()

        Dim __Row As DataRow
        _Cols.Initialize()
        __Row = _Data.Tables(0).Rows(0)
        '/
        _Cols.Emp_Id = CInt(__Row.Item("Emp_Id"))
        _Cols.Suc_Id = CInt(__Row.Item("Suc_Id"))
        _Cols.Caja_Id = CInt(__Row.Item("Caja_Id"))
        _Cols.Factura_Id = CLng(__Row.Item("Factura_Id"))
        '/
        _Cols.Tipo_Id = CInt(__Row.Item("Tipo_Id"))
        _Cols.Bodega_Id = CInt(__Row.Item("Bodega_Id"))
        _Cols.Cliente_Id = CInt(__Row.Item("Cliente_Id"))
        _Cols.Usuario_Id = CInt(__Row.Item("Usuario_Id"))
        _Cols.Vendedor_Id = CInt(__Row.Item("Vendedor_Id"))
        _Cols.Fecha = CDate(__Row.Item("Factura_Fecha"))
        '/
        _Cols.Articulos = CDbl(__Row.Item("Factura_Articulos"))
        _Cols.Cliente = CStr(__Row.Item("Factura_Cliente"))
        _Cols.Puntos = CDec(__Row.Item("Factura_Puntos"))
        _Cols.Costo = CDbl(__Row.Item("Factura_Costo"))
        '/
        _Cols.Exento = CDbl(__Row.Item("Factura_Exento"))
        _Cols.Exento_Bruto = CDbl(__Row.Item("Factura_Exento_Bruto"))
        _Cols.Gravado = CDbl(__Row.Item("Factura_Gravado"))
        _Cols.Gravado_Bruto = CDbl(__Row.Item("Factura_Gravado_Bruto"))
        _Cols.Subtotal = CDbl(__Row.Item("Factura_Subtotal"))
        _Cols.Descuento = CDbl(__Row.Item("Factura_Descuento"))
        _Cols.Impuesto = CDbl(__Row.Item("Factura_Impuesto"))
        _Cols.Total_Sin_Redondeo = CDbl(__Row.Item("Factura_Total_Sin_Redondeo"))
        _Cols.Total = CDbl(__Row.Item("Factura_Total"))
        '/
        _Cols.CF_Tarjeta_Id = CStr(__Row.Item("CF_Tarjeta_Id"))

        '/
        __Row = Nothing
    End Sub
    ''' <summary>
    ''' Fixed value: receipt numbers come from the staged Recibo_Id column, not from this method.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long

        Return 1

    End Function
    '----------------------
    ' PROTECTED
    '-----------------------
    Protected Function Insertar_Encabezado() As Boolean


        ' Writes the receipt header to Recibo from the first staged "Recibo" row, then a
        ' Ticket_Cola_Acumulados row for it, through one TInsert reused between the two.
        Try

            Dim __Insert_EncFac As New TInsert(_Transaccion.Conexion)
            ' A missing "Recibo" table or an empty one throws here, and the Catch returns False
            ' with the "Recibo " prefix.
            Dim __RowEnc As DataRow = _Data.Tables("Recibo").Rows(0)

            ' The key is stored in _Cols before any insert, because Actualizar_Fecha_Apartado
            ' later matches the Apartado row on these values.
            _Cols.Emp_Id = CInt(__RowEnc.Item("Emp_Id"))
            _Cols.Suc_Id = CInt(__RowEnc.Item("Suc_Id"))
            _Cols.Caja_Id = CInt(__RowEnc.Item("Caja_Id"))
            _Cols.Factura_Id = CLng(__RowEnc.Item("Documento_Id"))

            __Insert_EncFac.Table = "Recibo"

            __Insert_EncFac.Into("Emp_Id", New TValue(__RowEnc.Item("Emp_Id")))
            __Insert_EncFac.Into("Suc_Id", New TValue(__RowEnc.Item("Suc_Id")))
            __Insert_EncFac.Into("Caja_Id", New TValue(__RowEnc.Item("Caja_Id")))
            ' Recibo_Id is written exactly as staged; no number is generated here.
            __Insert_EncFac.Into("Recibo_Id", New TValue(__RowEnc.Item("Recibo_Id")))

            'parametros usados cuando se quiere seccionar
            __Insert_EncFac.Into("Suc_Documento", New TValue(__RowEnc.Item("Suc_Documento")))
            __Insert_EncFac.Into("Caja_Documento", New TValue(__RowEnc.Item("Caja_Documento")))


            __Insert_EncFac.Into("Documento_Id", New TValue(__RowEnc.Item("Documento_Id")))
            __Insert_EncFac.Into("Cliente_Id", New TValue(__RowEnc.Item("Cliente_Id")))

            'operacion que realizo el recibo
            __Insert_EncFac.Into("Operacion_id", New TValue(__RowEnc.Item("Operacion_id")))
            ' Ties the receipt to the cash closing it belongs to; the same Cierre_Id goes to the
            ' queue row and each payment row.
            __Insert_EncFac.Into("Cierre_id", New TValue(__RowEnc.Item("Cierre_id")))

            __Insert_EncFac.Into("Recibo_Fecha", New TValue(__RowEnc.Item("Fecha")))
            __Insert_EncFac.Into("Recibo_Total", New TValue(__RowEnc.Item("Total")))
            __Insert_EncFac.Into("Usuario_id", New TValue(__RowEnc.Item("Usuario_id")))

            '-------------------------------------------------------------------------------
            __Insert_EncFac.Into("Recibo_FP_Efectivo", New TValue(__RowEnc.Item("FP_Efectivo")))
            ' One total per payment kind (cash, card, cheque, wallet, credit note, coupon), each
            ' copied from the staged column of the same base name.
            __Insert_EncFac.Into("Recibo_FP_Tarjeta", New TValue(__RowEnc.Item("FP_Tarjeta")))
            __Insert_EncFac.Into("Recibo_FP_Cheque", New TValue(__RowEnc.Item("FP_Cheque")))

            __Insert_EncFac.Into("Recibo_FP_Monedero", New TValue(__RowEnc.Item("FP_Monedero")))
            __Insert_EncFac.Into("Recibo_FP_NotaCredito", New TValue(__RowEnc.Item("FP_NotaCredito")))
            __Insert_EncFac.Into("Recibo_FP_Cupon", New TValue(__RowEnc.Item("FP_Cupon")))

            __Insert_EncFac.Into("Recibo_Redondeo", New TValue(__RowEnc.Item("Redondeo")))

            ' Guid is added only when the staged value is non-null; otherwise the column is left
            ' out of the insert.
            If Not IsDBNull(__RowEnc.Item("Guid")) Then
                __Insert_EncFac.Into("Guid", New TValue(__RowEnc.Item("Guid")))
            End If

            ' Balance before this payment, stored so Lista_Recibo can show it next to
            ' Recibo_Total.
            __Insert_EncFac.Into("Saldo_Anterior", New TValue(__RowEnc.Item("Saldo_Anterior")))

            If Not __Insert_EncFac.Execute() Then
                ' The generated SQL is attached to the message for diagnosis.
                _MsgError = "Recibo " + __Insert_EncFac.MSG_Error + " " + __Insert_EncFac.SQL
                Return False
            End If

            '-------------------------------------------------------------------------------------
            '   INSERT a la tabla de cola acumulados
            '-------------------------------------------------------------------------------------
            __Insert_EncFac.Clear()
            ' The Clear just before drops the Recibo columns so the reused TInsert starts empty
            ' for the new table.
            __Insert_EncFac.Table = "Ticket_Cola_Acumulados"
            __Insert_EncFac.Into("Emp_Id", New TValue(__RowEnc.Item("Emp_Id")))
            __Insert_EncFac.Into("Suc_Id", New TValue(__RowEnc.Item("Suc_Id")))
            __Insert_EncFac.Into("Caja_Id", New TValue(__RowEnc.Item("Caja_Id")))
            ' The receipt enters the queue under its own Recibo_Id, with Factura_Tipo set to
            ' Tk_Recibo to tell it apart from other document types sharing the table.
            __Insert_EncFac.Into("Factura_Id", New TValue(__RowEnc.Item("Recibo_Id")))
            __Insert_EncFac.Into("Factura_Tipo", New TValue(TTipoDoc.Tk_Recibo))
            __Insert_EncFac.Into("Cierre_Id", New TValue(__RowEnc.Item("Cierre_Id")))
            'en esta columna nos indicaria que si ya hemos migrado la factura contablemente
            __Insert_EncFac.Into("Factura_Aplicada", New TValue(False))
            __Insert_EncFac.Into("Factura_Fecha", New TValue(__RowEnc.Item("Fecha")))

            ' A failure here leaves the Recibo row already written; Insert's rollback removes it.
            If Not __Insert_EncFac.Execute Then
                _MsgError = __Insert_EncFac.MSG_Error
                Return False
            End If

            Return True

        Catch ex As Exception
            ' Any exception, including a missing staged column, is prefixed "Recibo " for the
            ' caller.
            _MsgError = "Recibo " + ex.Message
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Inserts one Recibo_Forma_Pago row per staged "FormaPago" row, numbering Pago_Id from 1 in
    ''' table order: three rows give Pago_Id 1, 2 and 3. An empty table inserts nothing and returns
    ''' True.
    ''' </summary>
    Protected Function Insertar_FormaPago() As Boolean

        Try

            Dim __Row As DataRow
            Dim __Num_Pago As Integer = 0

            Dim __Insert As New TInsert(_Transaccion.Conexion)

            For Each __Row In _Data.Tables("FormaPago").Rows

                __Num_Pago = __Num_Pago + 1
                ' Clearing each pass stops columns from the previous payment carrying over.
                __Insert.Clear()
                __Insert.Table = "Recibo_Forma_Pago"

                __Insert.Into("Emp_Id", New TValue(__Row.Item("Emp_Id")))
                __Insert.Into("Suc_Id", New TValue(__Row.Item("Suc_Id")))
                __Insert.Into("Caja_Id", New TValue(__Row.Item("Caja_Id")))
                ' The receipt number is read from the staged Ticket_Id column, which must match
                ' the header's Recibo_Id.
                __Insert.Into("Recibo_Id", New TValue(__Row.Item("Ticket_Id")))

                __Insert.Into("Tipo_Id", New TValue(__Row.Item("Tipo_Id")))
                ' Local counter, so Pago_Id is unique only within this receipt.
                __Insert.Into("Pago_Id", New TValue(__Num_Pago))
                '/
                __Insert.Into("Pago_Fecha", New TValue(__Row.Item("Fecha")))
                __Insert.Into("Pago_Numero", New TValue(__Row.Item("Numero")))
                __Insert.Into("Pago_Descripcion", New TValue(__Row.Item("Descripcion")))
                ' Column and source names are spelled "Aprovacion" and must stay that way to match
                ' the table and the staged row.
                __Insert.Into("Pago_Aprovacion", New TValue(__Row.Item("Aprovacion")))
                '/
                __Insert.Into("Moneda_Id", New TValue(__Row.Item("Moneda_Id")))
                __Insert.Into("Banco_Id", New TValue(__Row.Item("Banco_Id")))
                __Insert.Into("MonederoTarj_Id", New TValue(__Row.Item("MonederoTarj_Id")))
                __Insert.Into("Tarjeta_id", New TValue(__Row.Item("Tarjeta_id")))

                '/
                __Insert.Into("Pago_Total", New TValue(__Row.Item("Total")))
                __Insert.Into("Pago_Total_Moneda", New TValue(__Row.Item("Total_Moneda")))
                __Insert.Into("Pago_Total_Tipo_Cambio", New TValue(__Row.Item("Total_Tipo_Cambio")))

                '/
                __Insert.Into("Pago_Suc_Ref", New TValue(__Row.Item("Suc_Ref")))
                __Insert.Into("Pago_Caj_Ref", New TValue(__Row.Item("Caj_Ref")))
                __Insert.Into("Pago_Fac_Ref", New TValue(__Row.Item("Fac_Ref")))

                'operacion que realizo el recibo
                __Insert.Into("Cierre_Id", New TValue(__Row.Item("Cierre_Id")))

                '/
                __Insert.Into("Autorizador_Id", New TValue(__Row.Item("Autorizador_Id")))

                '/
                If Not __Insert.Execute Then
                    ' Stops at the first failed payment; earlier rows stay written until Insert
                    ' rolls back.
                    _MsgError = "Forma de pago " + __Insert.MSG_Error + " " + __Insert.SQL
                    Return False
                End If


            Next


            Return True

        Catch ex As Exception
            ' Exceptions from this method carry the prefix "cheques " whatever the payment kind.
            _MsgError = "cheques " + ex.Message
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Sets Apartado_Fec_Actualizacion on the Apartado row with TipoDoc Tk_Apartado and the _Cols
    ''' key. A staged "Apartado" table with more than 13 columns supplies FechaActualizar; otherwise
    ''' the server date is used. Example: 14 columns gives FechaActualizar, while 13 columns or no
    ''' rows give Getdate().
    ''' </summary>
    Protected Function Actualizar_Fecha_Apartado() As Boolean

        Try
            Dim __Valor As Date
            Dim __Fecha_Modificacion As Date = CDate("1900-01-01")
            Dim __TE_Caracteristica As Integer = 0

            Dim __Table_Caracteristica As Data.DataTable = Nothing

            'tabla que contiene las caracteristicas de apartado
            If _Data.Tables("Apartado").Rows.Count > 0 Then

                Dim __Apartado_Tmp As Data.DataRow = _Data.Tables("Apartado").Rows(0)
                ' The column count shows whether FechaActualizar is present; only a table wider
                ' than 13 columns is read for it.
                __TE_Caracteristica = _Data.Tables("Apartado").Columns.Count

                If __TE_Caracteristica > 13 Then

                    ' CDate throws on a null or non-date value, and the Catch returns False.
                    __Fecha_Modificacion = CDate(__Apartado_Tmp.Item("FechaActualizar"))

                End If
            End If

            Dim __Update As New TUpdate(_Transaccion.Conexion)

            '---------------------------------------------------------------------
            'actualizar la fecha de actualizacion del apartado
            '---------------------------------------------------------------------
            __Update.Table = "Apartado"

            ' Same test as above; with no staged rows the count stays 0 and the server-date branch
            ' runs.
            If __TE_Caracteristica > 13 Then

                __Update.SetValue("Apartado_Fec_Actualizacion", New TValue(__Fecha_Modificacion))
                'Condiciones
                __Update.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                __Update.Where(New TField("TipoDoc_id"), OperadoresFiltros.Igual, New TValue(TTipoDoc.Tk_Apartado))
                __Update.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                __Update.Where(New TField("Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
                __Update.Where(New TField("Factura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))

                If __Update.Execute Then
                    Return True
                Else
                    _MsgError = __Update.MSG_Error
                    Return False
                End If

            Else

                ' Passed as a TField rather than a TValue, so Getdate() is written as an
                ' expression and the server supplies the current date and time.
                __Update.SetValue("Apartado_Fec_Actualizacion", New TField("Getdate()"))
                'Condiciones
                __Update.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                __Update.Where(New TField("TipoDoc_id"), OperadoresFiltros.Igual, New TValue(TTipoDoc.Tk_Apartado))
                __Update.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                __Update.Where(New TField("Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
                __Update.Where(New TField("Factura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))

                If __Update.Execute Then
                    Return True
                Else
                    _MsgError = __Update.MSG_Error
                    Return False
                End If

            End If

        Catch ex As Exception
            ' A missing "Apartado" table also ends here, making Insert fail and roll back.
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Lists the receipts (payments) made on the document keyed by _Cols.Emp_Id, Suc_Id, Caja_Id
    ''' and Factura_Id, oldest first, into _Data. No receipt gives False with "No hay datos".
    ''' </summary>
    Public Function Lista_Recibo() As Boolean
        ' Filters on Suc_Documento, Caja_Documento and Documento_Id, so _Cols must hold the paid
        ' document's branch, register and number, not the receipt's own.
        Try
            Dim __Query As New TQuery(_Transaccion.Conexion)
            __Query.Selected(New TField("A", "Emp_Id"))
            __Query.Selected(New TField("A", "Suc_Id"))
            __Query.Selected(New TField("A", "Caja_Id"))
            __Query.Selected(New TField("A", "Recibo_Id"))
            __Query.Selected(New TField("A", "Recibo_Fecha"))
            __Query.Selected(New TField("A", "Recibo_Total"))
            __Query.Selected(New TField("A", "Saldo_Anterior"))
            __Query.Selected(New TField("A", "Usuario_id"))
            __Query.From(New TFrom("Recibo", "A", True))
            __Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            __Query.Where(New TField("A", "Suc_Documento"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            __Query.Where(New TField("A", "Caja_Documento"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
            __Query.Where(New TField("A", "Documento_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))
            ' Ascending Recibo_Fecha, so Saldo_Anterior reads as a running balance from the first
            ' payment on.
            __Query.OrdenBy(New TField("A", "Recibo_Fecha"), TipoOrden.Ascendente)
            If __Query.Open Then
                ' Unlike List, an empty result returns False, though _Data still holds the empty
                ' table.
                _Eof = __Query.RowCount <= 0
                Clear()
                _Data.Tables.Add(__Query.Data)
                If _Eof Then
                    _MsgError = "No hay datos"
                    Return False
                End If
                Return True
            Else
                ' Query failure is logged under "Lista_Recibo" and its message kept in _MsgError.
                Save_Msg(Me, __Query.MSG_Error, "Lista_Recibo")
                _MsgError = __Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

End Class
