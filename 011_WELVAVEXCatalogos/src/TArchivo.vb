' Stores and reads web orders as one header row in Inv_Pedido_Web_Encabezado plus detail rows in
' Inv_Pedido_Web_Detalle, for a company and branch. Insert opens a transaction on the shared
' _Transaccion and takes the order number from the branch counter procedure. It then writes the
' header and every detail line under that same number, and commits or rolls back the whole order.
' ListKey finds one header by company, order and branch, and Record_Load copies it into Col, while
' Pedido_Web_Procesado marks the header identified by Col as processed.
' Determinar_Pedidos_Web_Pendientes_Prefactura fills _Data with pending headers and details from
' two stored procedures, and every method passes errors back through _MsgError.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES.Metodos

Public Class TArchivo
    Inherits TManagerTable

    ''' <summary>
    ''' Holds the current record: Insert and Pedido_Web_Procesado read their values from it, and
    ''' ListKey, through Record_Load, overwrites it.
    ''' </summary>
    Private _Cols As TRegArchivo
    ''' <summary>The source name this class's messages are logged under.</summary>
    Private ReadOnly TagName As String = "TArchivo"

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        _Cols = New TRegArchivo
    End Sub


    Public Property Col() As TRegArchivo
        Get
            Return _Cols
        End Get
        Set(ByVal Value As TRegArchivo)
            _Cols = Value
        End Set
    End Property

    Public Overrides Function Insert() As Boolean
        Dim Id As Integer
        Try
            _Transaccion.BeginTransaction()
            ' The counter value becomes the order number for the header and for every detail row;
            ' for example, a Valor of 15 makes PedidoWeb_id 15 on the header and on each line.
            Id = ContadorSucursal_Sig(_Cols.Emp_Id, _Cols.Suc_Id, "PEDIDOWEB")
            ' The counter helper has already logged, set _MsgError and rolled back on -1.
            If Id = -1 Then Return False

            ' Both helpers report failure by returning False with _MsgError set, and turning that
            ' into an exception sends it through the single catch, so a detail failure still rolls
            ' back the header already written.
            If Not Inserta_Encabezado(Id) Then Throw New Exception(_MsgError)
            If Not Inserta_Detalle(Id) Then Throw New Exception(_MsgError)

            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean

    End Function

    Public Overrides Function Remove() As Boolean

    End Function

    ''' <summary>
    ''' Looks up one header by the company, order and branch already set in Col. On a hit, _Data is
    ''' cleared and the result is added as its first table, which Record_Load reads. With no rows,
    ''' _Eof is set, Col is reset and False is returned, and a query error is logged.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Dim Query As TQuery
        Try
            Query = New TQuery(_Transaccion.Conexion)
            Query.Selected(New TField("A", "Emp_Id"))
            Query.Selected(New TField("A", "PedidoWeb_id"))
            Query.Selected(New TField("A", "Suc_Id"))
            Query.Selected(New TField("A", "Bodega_id"))
            Query.Selected(New TField("A", "Cliente_Id"))
            Query.Selected(New TField("A", "Usuario_Id"))
            Query.Selected(New TField("A", "PedidoWeb_Can_Procesado"))

            Query.Selected(New TField("A", "PedidoWeb_Can_NoProcesado"))
            Query.Selected(New TField("A", "PedidoWeb_Fec_Transaccion"))
            Query.Selected(New TField("A", "PedidoWeb_Procesado"))

            Query.From(New TFrom("Inv_Pedido_Web_Encabezado", "A"))

            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Query.Where(New TField("A", "PedidoWeb_id"), OperadoresFiltros.Igual, New TValue(_Cols.PedidoWeb_id))
            Query.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))

            If Query.Open Then
                If Query.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(Query.Data)

                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, Query.MSG_Error, Me.TagName)
                _MsgError = Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, Me.TagName)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean

    End Function

    ''' <summary>
    ''' Runs the header procedure and then the detail procedure for Col.Emp_Id, and each adds its
    ''' result to _Data under a fixed table name, Encabezado or Detalle, for the caller to read by
    ''' name. The helpers only set _MsgError, so the throw here is what gets their failures logged.
    ''' </summary>
    Public Function Determinar_Pedidos_Web_Pendientes_Prefactura() As Boolean

        Try
            If Not Determinar_Encabezados() Then Throw New Exception(_MsgError)
            If Not Determinar_Detalles() Then Throw New Exception(_MsgError)
            Return True

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Determinar_Pedidos_Web_Pendientes_Prefactura")
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sets PedidoWeb_Procesado to True on the header matching Col's company, order and branch,
    ''' using the current connection; it neither begins nor commits a transaction itself.
    ''' </summary>
    Public Function Pedido_Web_Procesado() As Boolean
        Dim Update As TUpdate
        Try
            Update = New TUpdate(_Transaccion.Conexion)
            Update.Table = "Inv_Pedido_Web_Encabezado"

            Update.SetValue("PedidoWeb_Procesado", New TValue(True))

            Update.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Update.Where(New TField("PedidoWeb_Id"), OperadoresFiltros.Igual, New TValue(_Cols.PedidoWeb_id))
            Update.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))

            If Update.Execute Then
                Return True
            Else
                Save_Msg(Me, Update.MSG_Error, "Pedido_Web_Procesado")
                _MsgError = Update.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Reads the first row of _Data's first table, which ListKey has just put there, and copies the
    ''' key, warehouse, client, user and transaction date into Col.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        Dim Row As DataRow
        _Cols.Initialize()

        Row = _Data.Tables(0).Rows(0)
        _Cols.Emp_Id = Row.Item("Emp_Id")
        _Cols.PedidoWeb_id = Row.Item("PedidoWeb_id")
        _Cols.Suc_Id = Row.Item("Suc_Id")
        _Cols.Bodega_id = Row.Item("Bodega_id")
        _Cols.Cliente_Id = Row.Item("Cliente_Id")
        _Cols.Usuario_Id = Row.Item("Usuario_Id")
        _Cols.PedidoWeb_Transaccion = Row.Item("PedidoWeb_Fec_Transaccion")

        Row = Nothing
    End Sub

    ''' <summary>
    ''' Returns the maximum plus one, or 1 when the maximum is NULL; a failed query raises. For example,
    ''' a maximum of 7 gives 8. Insert does not use this and takes its number from the branch
    ''' counter.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim Query As TQuery
        Query = New TQuery(_Transaccion.Conexion)

        Query.Selected(New TMax(New TField("A", "PedidoWeb_id"), "Maximo"))
        Query.From(New TFrom("Inv_Pedido_Web_Encabezado", "A"))


        Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        Query.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))

        If Query.Open Then
            If IsDBNull(Query.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return Query.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            Throw New Exception(Query.MSG_Error)
        End If
    End Function

    ''' <summary>
    ''' Writes the header under the number passed in rather than Col.PedidoWeb_id; the warehouse,
    ''' client, user, quantities and transaction date come from Col. A failure is logged and
    ''' returned as False so that Insert can roll back.
    ''' </summary>
    Private Function Inserta_Encabezado(ByVal pProceso As Long) As Boolean
        Dim Insert As TInsert
        Try
            Insert = New TInsert(_Transaccion.Conexion)
            Insert.Table = "Inv_Pedido_Web_Encabezado"

            Insert.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            Insert.Into("PedidoWeb_id", New TValue(pProceso))
            Insert.Into("Suc_Id", New TValue(_Cols.Suc_Id))
            Insert.Into("Bodega_id", New TValue(_Cols.Bodega_id))
            Insert.Into("Cliente_Id", New TValue(_Cols.Cliente_Id))
            Insert.Into("Usuario_Id", New TValue(_Cols.Usuario_Id))
            Insert.Into("PedidoWeb_Can_Procesado", New TValue(_Cols.PedidoWeb_Can_Procesado))
            Insert.Into("PedidoWeb_Can_NOProcesado", New TValue(_Cols.PedidoWeb_Can_NoProcesado))
            Insert.Into("PedidoWeb_Fec_Transaccion", New TValue(_Cols.PedidoWeb_Transaccion))

            If Insert.Execute Then
                Return True
            Else
                Save_Msg(Me, Insert.MSG_Error, "Insert")
                _MsgError = Insert.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Detail rows come from the first table of Col.Detalle, and each row supplies its own company,
    ''' branch, line id, article and quantity, while the order number is the one given to the
    ''' header. If Detalle is Nothing or its table is empty, nothing is inserted and True is
    ''' returned.
    ''' </summary>
    Private Function Inserta_Detalle(ByVal pProceso As Long) As Boolean
        Dim Insert As TInsert
        Try
            If Not IsNothing(_Cols.Detalle) Then

                Insert = New TInsert(_Transaccion.Conexion)
                ' One TInsert is reused for every row, and Clear after each successful Execute
                ' empties its values so the next row does not carry the previous row's columns.
                For Each RsDeta As DataRow In _Cols.Detalle.Tables(0).Rows

                    Insert.Table = "Inv_Pedido_Web_Detalle"

                    Insert.Into("Emp_Id", New TValue(RsDeta.Item("Emp_Id")))
                    Insert.Into("PedidoWeb_id", New TValue(pProceso))
                    Insert.Into("Suc_Id", New TValue(RsDeta.Item("Suc_Id")))

                    Insert.Into("Detalle_id", New TValue(RsDeta.Item("Detalle_Id")))
                    Insert.Into("Articulo_Id", New TValue(RsDeta.Item("Articulo_Id")))

                    Insert.Into("Detalle_Cantidad", New TValue(RsDeta.Item("Detalle_Cantidad")))

                    ' Each line is stamped with the current time at its own insert, not with the
                    ' header's transaction date.
                    Insert.Into("Detalle_Fec_Transaccion", New TValue(Now))

                    If Insert.Execute Then
                        Insert.Clear()

                    Else
                        Save_Msg(Me, Insert.MSG_Error, "Insertar_Detalle")
                        _MsgError = Insert.MSG_Error
                        ' Rows already written stay in the open transaction, and Insert's catch
                        ' rolls them back.
                        Return False
                    End If

                Next

                Return True
            Else
                Return True
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Actualizar_Detalle")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Calls the branch counter procedure with the company, branch and a key name, and returns the
    ''' Valor column of its first row as the next number. Any failure, including an empty result
    ''' where Rows(0) fails, rolls back the transaction and returns -1.
    ''' </summary>
    Public Function ContadorSucursal_Sig(ByVal pEmpresa As Integer, ByVal pSucursal As Integer, ByVal pLlave As String) As Integer
        Dim Ok As Boolean = False
        Dim Store As TStoreProcedure
        Try
            Store = New TStoreProcedure(_Transaccion.Conexion)
            Store.ResultData = True
            Store.SpName = "PV_Contador_Sucursal_Control"
            Store.Param(New TValue(pEmpresa))
            Store.Param(New TValue(pSucursal))
            Store.Param(New TValue(pLlave))

            If Not Store.Execute Then Throw New Exception(Store.MSG_Error)
            Store.Data.TableName = "Cosecutivo"
            ' The result is kept in _Data as Cosecutivo, and any earlier table of that name is
            ' removed first, so repeated calls do not collide on the table name.
            If _Data.Tables.Contains("Cosecutivo") Then _Data.Tables.Remove("Cosecutivo")
            _Data.Tables.Add(Store.Data)
            Return Store.Data.Rows(0).Item("Valor")
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' On failure this only sets _MsgError and does not log; the caller turns the failure into a
    ''' logged exception.
    ''' </summary>
    Private Function Determinar_Encabezados() As Boolean
        Dim Store As TStoreProcedure
        Try
            Store = New TStoreProcedure(_Transaccion.Conexion)
            Store.ResultData = True
            Store.SpName = "PV_Prefactura_Determina_Lista_Pendiente"
            Store.Param(New TValue(_Cols.Emp_Id))

            If Store.Execute Then
                Store.Data.TableName = "Encabezado"
                _Data.Tables.Add(Store.Data)
                Return True
            Else
                _MsgError = Store.MSG_Error
                Return False
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Works like Determinar_Encabezados for the detail lines, and adds its result to _Data as the
    ''' table Detalle.
    ''' </summary>
    Private Function Determinar_Detalles() As Boolean
        Dim Store As TStoreProcedure
        Try
            Store = New TStoreProcedure(_Transaccion.Conexion)
            Store.ResultData = True
            Store.SpName = "PV_Prefactura_Determina_Lista_Pendiente_Detalle"
            Store.Param(New TValue(_Cols.Emp_Id))

            If Store.Execute Then
                Store.Data.TableName = "Detalle"
                _Data.Tables.Add(Store.Data)
                Return True
            Else
                _MsgError = Store.MSG_Error
                Return False
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
End Class
