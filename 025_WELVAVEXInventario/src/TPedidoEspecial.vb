' Persists and queries special orders, each stored as one header row in INV_Pedidos_Esp_Encabezado
' plus numbered lines in INV_Pedidos_Esp_Detalle, all keyed by Emp_Id, Suc_Id and Pedido_Id.
' Writes read their input from the inherited _Data set: the header from row 0 of table
' "Encabezado" and the lines from table "Detalle". ListKey builds exactly that shape when it loads
' an order. Insert, Modify and Remove wrap their header and detail steps in one transaction and
' turn any step's False into an exception, so the catch rolls back. The _Cols record carries the
' current key between steps, and the _Aplicar flag switches which audit columns Modify writes.
Imports System.Data
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Public Class TPedidoEspecial
    Inherits TManagerTable

    ''' <summary>
    ''' Key and loaded values of the current order. ListKey, List and Remove filter by its key,
    ''' while Insertar_Encabezado, Modificar_Encabezado and Record_Load overwrite it, so its
    ''' contents depend on which of these ran last.
    ''' </summary>
    Private _Cols As TRegPedidos_Esp_Encabezado
    ''' <summary>
    ''' When True, Modificar_Encabezado writes the apply date and user instead of the creation ones.
    ''' Only Aplicar sets it, and Aplicar's Finally resets it even when the call fails.
    ''' </summary>
    Private _Aplicar As Boolean = False
    Public Property Col() As TRegPedidos_Esp_Encabezado
        Get
            Return _Cols
        End Get
        Set(ByVal Value As TRegPedidos_Esp_Encabezado)
            _Cols = Value
        End Set
    End Property
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        ' Created here so every method can read and assign its fields before any load has run.
        _Cols = New TRegPedidos_Esp_Encabezado
    End Sub

#Region "    OVERRIDES"
    Public Overrides Function Insert() As Boolean
        Try
            ' A helper that returns False is turned into an exception carrying its _MsgError, so
            ' the single catch logs it and rolls back everything done since BeginTransaction.
            _Transaccion.BeginTransaction()

            ' The header must go first: Insertar_Encabezado assigns the new Pedido_Id into _Cols,
            ' and Insertar_Detalle writes that id on every line.
            If Insertar_Encabezado() = False Then Throw New Exception(_MsgError)

            If Insertar_Detalle() = False Then Throw New Exception(_MsgError)

            _Transaccion.Commit()

            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function
    Public Overrides Function Modify() As Boolean
        Try
            _Transaccion.BeginTransaction()

            ' Modificar_Encabezado copies the key from the Encabezado row into _Cols, and
            ' Modificar_Detalle deletes and reinserts lines by that key, so this order is
            ' required.
            If Modificar_Encabezado() = False Then Throw New Exception(_MsgError)

            If Modificar_Detalle() = False Then Throw New Exception(_MsgError)

            _Transaccion.Commit()

            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Loads one order by the key already in _Cols. The header lands in a table named Encabezado,
    ''' Record_Load copies it into _Cols, and LlenarDetallePedido adds a Detalle table, giving _Data
    ''' the shape Insert and Modify read.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim sql As New TQuery(_Transaccion.Conexion)

            sql.Selected(New TField("A", "Emp_Id"))
            sql.Selected(New TField("A", "Suc_Id"))
            sql.Selected(New TField("A", "Pedido_Id"))
            sql.Selected(New TField("A", "Cliente_Id"))
            sql.Selected(New TField("A", "Pedido_Estado"))
            sql.Selected(New TField("A", "Pedido_Fecha_Crea"))
            sql.Selected(New TField("A", "Pedido_Usuario_Crea"))
            sql.Selected(New TField("A", "Pedido_Fecha_Aplica"))
            sql.Selected(New TField("A", "Pedido_Usuario_Aplica"))
            sql.Selected(New TField("A", "Pedido_Fecha_Vencimiento"))

            sql.From(New TFrom("INV_Pedidos_Esp_Encabezado", "A", True))

            sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.igual, New TValue(_Cols.Emp_Id))
            sql.Where(New TField("A", "Suc_Id"), OperadoresFiltros.igual, New TValue(_Cols.Suc_Id))
            sql.Where(New TField("A", "Pedido_Id"), OperadoresFiltros.igual, New TValue(_Cols.Pedido_Id))

            If sql.Open Then
                If sql.RowCount > 0 Then
                    _Eof = False
                    ' Record_Load reads Tables(0), so the header table has to be the first table
                    ' in _Data after Clear.
                    Clear()
                    ' The name matters: Insertar_Encabezado and Modificar_Encabezado look the
                    ' header up as Tables("Encabezado").
                    sql.Data.TableName = "Encabezado"
                    _Data.Tables.Add(sql.Data)
                    Record_Load()
                    LlenarDetallePedido()
                    Return True
                Else
                    ' No match sets _Eof, resets _Cols and returns False with a message. A query
                    ' failure instead returns False with _Eof left unchanged.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, sql.MSG_Error, "ListKey")
                _MsgError = sql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Runs the same key filter on _Cols as ListKey, without the due date column, and leaves the
    ''' result as an unnamed table in _Data. Unlike ListKey it returns True even with zero rows,
    ''' signalling emptiness only through _Eof, and it resets _Cols afterwards.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try

            Dim sql As New TQuery(_Transaccion.Conexion)

            sql.Selected(New TField("A", "Emp_Id"))
            sql.Selected(New TField("A", "Suc_Id"))
            sql.Selected(New TField("A", "Pedido_Id"))
            sql.Selected(New TField("A", "Cliente_Id"))
            sql.Selected(New TField("A", "Pedido_Estado"))
            sql.Selected(New TField("A", "Pedido_Fecha_Crea"))
            sql.Selected(New TField("A", "Pedido_Usuario_Crea"))
            sql.Selected(New TField("A", "Pedido_Fecha_Aplica"))
            sql.Selected(New TField("A", "Pedido_Usuario_Aplica"))

            sql.From(New TFrom("INV_Pedidos_Esp_Encabezado", "A", True))

            sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.igual, New TValue(_Cols.Emp_Id))
            sql.Where(New TField("A", "Suc_Id"), OperadoresFiltros.igual, New TValue(_Cols.Suc_Id))
            sql.Where(New TField("A", "Pedido_Id"), OperadoresFiltros.igual, New TValue(_Cols.Pedido_Id))

            If sql.Open Then

                _Eof = sql.RowCount <= 0

                Clear()

                _Data.Tables.Add(sql.Data)

                _MsgError = ""

                _Cols.Initialize()

                Return True
            Else
                Save_Msg(Me, sql.MSG_Error, "List")
                _MsgError = sql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    Public Overrides Function Remove() As Boolean
        Try
            _Transaccion.BeginTransaction()

            ' Lines are deleted before the header, both by the key in _Cols, inside one
            ' transaction, so a failure in either step undoes both. _Cols must hold the order's
            ' key before the call.
            If Remover_Detalle() = False Then Throw New Exception(_MsgError)

            If Remover_Encabezado() = False Then Throw New Exception(_MsgError)

            Me._Transaccion.Commit()

            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Calls stored procedure Rep_Inv_PedidoEspecial_Prov with four inputs added in this order:
    ''' company, provider set, from date, to date.
    ''' </summary>
    Public Function ListXProveedor(pParam As ParamFilter) As Boolean

        Dim R As Boolean = False
        Try
            Dim S As New TStoreProcedure(_Transaccion.Conexion)

            S.ResultData = True
            S.SpName = "Rep_Inv_PedidoEspecial_Prov"

            S.Param(New TValue(pParam.Empresa), TTipoParamSP.Input)
            ' The provider value is wrapped in TConjuntoString, unlike the other three parameters,
            ' which use TValue.
            S.Param(New TConjuntoString(pParam.Proveedor), TTipoParamSP.Input)
            S.Param(New TValue(pParam.FechaDesde), TTipoParamSP.Input)
            S.Param(New TValue(pParam.FechaHasta), TTipoParamSP.Input)

            If S.Execute = False Then
                Save_Msg(Me, S.MSG_Error, "ListXProveedor")
                _MsgError = S.MSG_Error
                R = False
            Else
                Clear()
                ' Naming the result Articulos lets callers find it by name in _Data.
                S.Data.TableName = "Articulos"
                _Data.Tables.Add((S.Data))

                R = True
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            R = False
        End Try
        Return R
    End Function

    ''' <summary>
    ''' Expects _Data to hold an Encabezado table with the header in row 0. A missing table or row
    ''' throws inside the Try and comes back as False with the exception message.
    ''' </summary>
    Public Function Insertar_Encabezado() As Boolean

        Try

            Dim row As DataRow = _Data.Tables("Encabezado").Rows(0)

            _Cols.Emp_Id = row.Item("Emp_Id")
            _Cols.Suc_Id = row.Item("Suc_Id")
            ' Emp_Id and Suc_Id are assigned first because GetNext_Identity filters its MAX by
            ' those two fields of _Cols.
            _Cols.Pedido_Id = GetNext_Identity()

            Dim sql As New TInsert(_Transaccion.Conexion)

            sql.Table = "INV_Pedidos_Esp_Encabezado"

            sql.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            sql.Into("Suc_Id", New TValue(_Cols.Suc_Id))
            sql.Into("Pedido_Id", New TValue(_Cols.Pedido_Id))
            sql.Into("Cliente_Id", New TValue(row.Item("Cliente_Id")))
            sql.Into("Pedido_Estado", New TValue(row.Item("Pedido_Estado")))

            ' The creation time comes from the clock, not from the row. The apply date gets a
            ' fixed placeholder, which Aplicar later replaces with Now.
            sql.Into("Pedido_Fecha_Crea", New TValue(Now))
            sql.Into("Pedido_Usuario_Crea", New TValue(row.Item("Pedido_Usuario_Crea")))
            sql.Into("Pedido_Fecha_Aplica", New TValue(New Date(1900, 1, 1)))
            sql.Into("Pedido_Usuario_Aplica", New TValue(row.Item("Pedido_Usuario_Aplica")))

            sql.Into("Pedido_Fecha_Vencimiento", New TValue(row.Item("Pedido_Fecha_Vencimiento")))

            If sql.Execute Then
                Return True
            Else
                Save_Msg(Me, sql.MSG_Error, "Insertar_Encabezado")
                _MsgError = sql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Insertar_Encabezado")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Writes every row of the Detalle table under the key in _Cols and numbers Detalle_Id from 1
    ''' in row order, ignoring any Detalle_Id in the input. For three rows the ids are 1, 2 and 3.
    ''' </summary>
    Public Function Insertar_Detalle() As Boolean

        Try

            If Not IsNothing(_Data) Then

                ' When the "Detalle" table has no rows, this fails with "No hay detalle". Insert and
                ' Modify then roll back.
                If _Data.Tables("Detalle").Rows.Count > 0 Then

                    Dim row As DataRow = Nothing

                    ' One TInsert serves all rows. The Clear after each successful Execute resets
                    ' it before the next row's columns are added.
                    Dim sql As New TInsert(_Transaccion.Conexion)

                    Dim i As Integer = 1

                    For Each row In _Data.Tables("Detalle").Rows

                        sql.Table = "INV_Pedidos_Esp_Detalle"

                        sql.Into("Emp_Id", New TValue(_Cols.Emp_Id))
                        sql.Into("Suc_Id", New TValue(_Cols.Suc_Id))
                        sql.Into("Pedido_Id", New TValue(_Cols.Pedido_Id))
                        sql.Into("Detalle_Id", New TValue(i))
                        sql.Into("Articulo_Id", New TValue(row.Item("Articulo_Id")))
                        sql.Into("Articulo_Nombre", New TValue(row.Item("Articulo_Nombre")))
                        sql.Into("Detalle_TipoLinea", New TValue(row.Item("Detalle_TipoLinea")))
                        sql.Into("Detalle_Cantidad", New TValue(row.Item("Detalle_Cantidad")))


                        ' The first failing row stops the loop and returns False. Rows already
                        ' written stay until the caller's transaction rolls back.
                        If sql.Execute Then
                            sql.Clear()
                            i += 1
                        Else
                            Save_Msg(Me, sql.MSG_Error, "Insertar_Detalle")
                            _MsgError = sql.MSG_Error
                            Return False
                        End If

                    Next

                    Return True

                Else
                    _MsgError = "No hay detalle"
                    Return False
                End If


            Else
                _MsgError = "No hay detalle"
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Updates the header whose key is in the Encabezado row and copies that key into _Cols for
    ''' Modificar_Detalle, Aplicar and Anular. The key columns themselves are never updated.
    ''' </summary>
    Public Function Modificar_Encabezado() As Boolean

        Try

            Dim row As DataRow = _Data.Tables("Encabezado").Rows(0)

            _Cols.Emp_Id = row.Item("Emp_Id")
            _Cols.Suc_Id = row.Item("Suc_Id")
            _Cols.Pedido_Id = row.Item("Pedido_Id")

            Dim sql As New TUpdate(_Transaccion.Conexion)

            With row

                sql.Table = "INV_Pedidos_Esp_Encabezado"

                sql.SetValue("Cliente_Id", New TValue(row.Item("Cliente_Id")))
                sql.SetValue("Pedido_Estado", New TValue(row.Item("Pedido_Estado")))
                ' On a plain edit, Pedido_Fecha_Crea is restamped with Now and the creation user
                ' rewritten. During Aplicar the apply pair is written instead, and the other pair
                ' keeps its stored values.
                If _Aplicar = False Then
                    sql.SetValue("Pedido_Fecha_Crea", New TValue(Now))
                    sql.SetValue("Pedido_Usuario_Crea", New TValue(row.Item("Pedido_Usuario_Crea")))
                Else
                    sql.SetValue("Pedido_Fecha_Aplica", New TValue(Now))
                    sql.SetValue("Pedido_Usuario_Aplica", New TValue(row.Item("Pedido_Usuario_Aplica")))
                End If
                sql.SetValue("Pedido_Fecha_Vencimiento", New TValue(row.Item("Pedido_Fecha_Vencimiento")))

            End With

            sql.Where(New TField("Emp_Id"), OperadoresFiltros.igual, New TValue(_Cols.Emp_Id))
            sql.Where(New TField("Suc_Id"), OperadoresFiltros.igual, New TValue(_Cols.Suc_Id))
            sql.Where(New TField("Pedido_Id"), OperadoresFiltros.igual, New TValue(_Cols.Pedido_Id))

            If sql.Execute Then
                Return True
            Else
                Save_Msg(Me, sql.MSG_Error, "Modificar_Encabezado")
                _MsgError = sql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Modificar_Encabezado")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Lists the headers of one company and branch whose creation date lies between FechaDesde and
    ''' FechaHasta, both ends inclusive. Results come newest Pedido_Id first, with columns renamed
    ''' Id, Fecha and Estado.
    ''' </summary>
    Public Function ConsultarPedidosEsp_X_Fechas(pParam As ParamFilter) As Boolean
        Try

            Dim sql As New TQuery(_Transaccion.Conexion)

            sql.Selected(New TField("A", "Emp_Id"))
            sql.Selected(New TField("A", "Suc_Id"))
            sql.Selected(New TField("A", "Pedido_Id", "Id"))
            sql.Selected(New TField("A", "Pedido_Fecha_Crea", "Fecha"))
            sql.Selected(New TField("A", "Pedido_Estado", "Estado"))

            sql.From(New TFrom("INV_Pedidos_Esp_Encabezado", "A", True))

            sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.igual, New TValue(pParam.Empresa))
            sql.Where(New TField("A", "Suc_Id"), OperadoresFiltros.igual, New TValue(pParam.Sucursal))
            ' An Estado of "TO" drops the state filter so every state is returned. Any other
            ' value, such as "AP", must equal Pedido_Estado exactly.
            If pParam.Estado <> "TO" Then
                sql.Where(New TField("A", "Pedido_Estado"), OperadoresFiltros.igual, New TValue(pParam.Estado))
            End If
            sql.Where(New TField("A", "Pedido_Fecha_Crea"), OperadoresFiltros.MayorOIgual, New TValue(pParam.FechaDesde))
            sql.Where(New TField("A", "Pedido_Fecha_Crea"), OperadoresFiltros.MenorOIgual, New TValue(pParam.FechaHasta))

            sql.OrdenBy("A", "Pedido_Id", TipoOrden.DESCENDENTE)

            If sql.Open Then

                _Eof = sql.RowCount <= 0

                Clear()

                _Data.Tables.Add(sql.Data)

                _MsgError = ""

                _Cols.Initialize()

                Return True
            Else
                Save_Msg(Me, sql.MSG_Error, "ConsultarPedidosEsp_X_Fechas")
                _MsgError = sql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Left joins keep headers that have no detail lines or no matching Cliente row. Line
    ''' quantities are summed through TSum into a column named Detalle_Cantidad. Filters are
    ''' company, branch and the optional state only, with no date range.
    ''' </summary>
    Public Function ListaDashboardInvWeb(pParam As ParamFilter) As Boolean
        Try

            ' Join conditions compare a column with a column (TField on both sides), whereas the
            ' main Where compares columns with parameter values.
            Dim vDetalle As New TJoin(TTipoJoin.Left, "INV_Pedidos_Esp_Detalle", "D", True)
            Dim vCliente As New TJoin(TTipoJoin.Left, "Cliente", "B", True)

            vDetalle.Where(New TField("D", "Emp_Id"), OperadoresFiltros.igual, New TField("A", "Emp_Id"))
            vDetalle.Where(New TField("D", "Suc_Id"), OperadoresFiltros.igual, New TField("A", "Suc_Id"))
            vDetalle.Where(New TField("D", "Pedido_Id"), OperadoresFiltros.igual, New TField("A", "Pedido_Id"))

            vCliente.Where(New TField("B", "Emp_Id"), OperadoresFiltros.igual, New TField("A", "Emp_Id"))
            vCliente.Where(New TField("B", "Cliente_Id"), OperadoresFiltros.igual, New TField("A", "Cliente_Id"))

            Dim sql As New TQuery(_Transaccion.Conexion)

            sql.Selected(New TField("A", "Pedido_Id"))
            sql.Selected(New TField("A", "Pedido_Fecha_Crea"))
            sql.Selected(New TField("B", "Cliente_Nombre"))
            sql.Selected(New TSum(New TField("D", "Detalle_Cantidad", "Detalle_Cantidad"), "Detalle_Cantidad"))

            sql.From(New TFrom("INV_Pedidos_Esp_Encabezado", "A", True))
            sql.From(vDetalle)
            sql.From(vCliente)

            sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.igual, New TValue(pParam.Empresa))
            sql.Where(New TField("A", "Suc_Id"), OperadoresFiltros.igual, New TValue(pParam.Sucursal))
            If pParam.Estado <> "TO" Then
                sql.Where(New TField("A", "Pedido_Estado"), OperadoresFiltros.igual, New TValue(pParam.Estado))
            End If

            sql.OrdenBy("A", "Pedido_Id", TipoOrden.DESCENDENTE)

            If sql.Open Then

                _Eof = sql.RowCount <= 0

                Clear()

                _Data.Tables.Add(sql.Data)

                _MsgError = ""

                _Cols.Initialize()

                Return True
            Else
                Save_Msg(Me, sql.MSG_Error, "ListaDashboardInvWeb")
                _MsgError = sql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sets _Aplicar so that Modify writes the apply user and date. After Modify has committed, a
    ''' separate update forces Pedido_Estado to "AP" and restamps Pedido_Fecha_Aplica, overriding
    ''' any state given in the Encabezado row.
    ''' </summary>
    Public Function Aplicar() As Boolean

        Try

            _Aplicar = True

            ' If Modify returns False, nothing else runs and the function reaches its end without
            ' a Return. It then yields the Boolean default False, with Modify's _MsgError intact.
            If Modify() Then

                Dim sql As New TUpdate(_Transaccion.Conexion)

                sql.Table = "INV_Pedidos_Esp_Encabezado"

                sql.SetValue("Pedido_Estado", New TValue("AP"))
                sql.SetValue("Pedido_Fecha_Aplica", New TValue(Now))

                ' This key is the one Modificar_Encabezado copied into _Cols during Modify.
                sql.Where(New TField("Emp_Id"), OperadoresFiltros.igual, New TValue(_Cols.Emp_Id))
                sql.Where(New TField("Suc_Id"), OperadoresFiltros.igual, New TValue(_Cols.Suc_Id))
                sql.Where(New TField("Pedido_Id"), OperadoresFiltros.igual, New TValue(_Cols.Pedido_Id))

                If sql.Execute Then
                    Return True
                Else
                    Save_Msg(Me, sql.MSG_Error, "Aplicar")
                    _MsgError = sql.MSG_Error
                    Return False
                End If

            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        Finally
            _Aplicar = False
        End Try

    End Function

    ''' <summary>
    ''' Follows the same two-step pattern as Aplicar, but with _Aplicar False, so Modify restamps
    ''' the creation fields before the state is set to "AN". A failed Modify likewise falls through
    ''' to False.
    ''' </summary>
    Public Function Anular() As Boolean

        Try

            If Modify() Then

                Dim sql As New TUpdate(_Transaccion.Conexion)

                sql.Table = "INV_Pedidos_Esp_Encabezado"

                sql.SetValue("Pedido_Estado", New TValue("AN"))

                sql.Where(New TField("Emp_Id"), OperadoresFiltros.igual, New TValue(_Cols.Emp_Id))
                sql.Where(New TField("Suc_Id"), OperadoresFiltros.igual, New TValue(_Cols.Suc_Id))
                sql.Where(New TField("Pedido_Id"), OperadoresFiltros.igual, New TValue(_Cols.Pedido_Id))

                If sql.Execute Then
                    Return True
                Else
                    Save_Msg(Me, sql.MSG_Error, "Anular")
                    _MsgError = sql.MSG_Error
                    Return False
                End If

            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Resets _Cols and then copies row 0 of the first table into it. ListKey calls it only after
    ''' checking that RowCount is above zero, since Rows(0) on an empty table throws.
    ''' </summary>
    Protected Overrides Sub Record_Load()

        _Cols.Initialize()

        Dim row As DataRow = _Data.Tables(0).Rows(0)

        _Cols.Emp_Id = row.Item("Emp_Id")
        _Cols.Suc_Id = row.Item("Suc_Id")
        _Cols.Pedido_Id = row.Item("Pedido_Id")
        _Cols.Cliente_Id = row.Item("Cliente_Id")
        _Cols.Estado = row.Item("Pedido_Estado")
        _Cols.Fecha_Crea = row.Item("Pedido_Fecha_Crea")
        _Cols.Usuario_Crea = row.Item("Pedido_Usuario_Crea")
        _Cols.Fecha_Aplica = row.Item("Pedido_Fecha_Aplica")
        _Cols.Usuario_Aplica = row.Item("Pedido_Usuario_Aplica")

        row = Nothing

    End Sub
    ''' <summary>
    ''' Computes the next Pedido_Id as MAX(Pedido_Id) plus 1 within the Emp_Id and Suc_Id in _Cols,
    ''' so numbering is per company and branch. If the highest existing id is 41, the result is 42.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long

        Dim sql As New TQuery(_Transaccion.Conexion)

        sql.Selected(New TMax(New TField("A", "Pedido_Id"), "Maximo"))
        sql.From(New TFrom("INV_Pedidos_Esp_Encabezado", "A", True))

        sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.igual, New TValue(_Cols.Emp_Id))
        sql.Where(New TField("A", "Suc_Id"), OperadoresFiltros.igual, New TValue(_Cols.Suc_Id))

        If sql.Open Then
            ' With no orders yet for that company and branch, MAX yields DBNull, and numbering
            ' starts at 1.
            If IsDBNull(sql.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return sql.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            ' Thrown rather than returned, so Insertar_Encabezado's catch turns a query error into
            ' False and Insert then rolls back.
            Throw New Exception(sql.MSG_Error)
        End If

    End Function

    ''' <summary>
    ''' Replaces all lines instead of comparing them. Existing rows for the key are deleted and the
    ''' Detalle table is reinserted, so Detalle_Id is renumbered from 1 on every Modify.
    ''' </summary>
    Private Function Modificar_Detalle() As Boolean

        Try

            If Remover_Detalle() Then
                Return Insertar_Detalle()
            Else
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Deletes the header row matching the key in _Cols. Remove calls it only after Remover_Detalle
    ''' has succeeded.
    ''' </summary>
    Private Function Remover_Encabezado() As Boolean
        Try

            Dim sql As New TDelete(_Transaccion.Conexion)

            sql.Table = "INV_Pedidos_Esp_Encabezado"

            sql.Where(New TField("Emp_Id"), OperadoresFiltros.igual, New TValue(_Cols.Emp_Id))
            sql.Where(New TField("Suc_Id"), OperadoresFiltros.igual, New TValue(_Cols.Suc_Id))
            sql.Where(New TField("Pedido_Id"), OperadoresFiltros.igual, New TValue(_Cols.Pedido_Id))

            If sql.Execute Then
                Return True
            Else
                Save_Msg(Me, sql.MSG_Error, "Remover_Encabezado")
                _MsgError = sql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes every detail line of the order keyed by _Cols. Both Remove and Modificar_Detalle use
    ''' it, the latter before reinserting the lines.
    ''' </summary>
    Private Function Remover_Detalle() As Boolean
        Try

            Dim sql As New TDelete(_Transaccion.Conexion)

            sql.Table = "INV_Pedidos_Esp_Detalle"

            sql.Where(New TField("Emp_Id"), OperadoresFiltros.igual, New TValue(_Cols.Emp_Id))
            sql.Where(New TField("Suc_Id"), OperadoresFiltros.igual, New TValue(_Cols.Suc_Id))
            sql.Where(New TField("Pedido_Id"), OperadoresFiltros.igual, New TValue(_Cols.Pedido_Id))

            If sql.Execute Then
                Return True
            Else
                Save_Msg(Me, sql.MSG_Error, "Remover_Detalle")
                _MsgError = sql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Adds the order's lines to _Data as a table named Detalle, the name Insertar_Detalle reads,
    ''' with each line's Articulo_Decimales taken from Articulo_Info.
    ''' </summary>
    Private Function LlenarDetallePedido() As Boolean

        Try

            Dim sql As New TQuery(_Transaccion.Conexion)

            sql.Selected(New TField("A", "Emp_id"))
            sql.Selected(New TField("A", "Suc_Id"))
            sql.Selected(New TField("A", "Pedido_Id"))
            sql.Selected(New TField("A", "Detalle_Id"))
            sql.Selected(New TField("A", "Articulo_id"))
            sql.Selected(New TField("A", "Articulo_Nombre"))
            sql.Selected(New TField("A", "Detalle_TipoLinea"))
            sql.Selected(New TField("A", "Detalle_Cantidad"))
            sql.Selected(New TField("B", "Articulo_Decimales"))

            sql.From(New TFrom("INV_Pedidos_Esp_Detalle", "A", True))
            sql.From(New TFrom("Articulo_Info", "B", True))

            sql.Where(New TField("A", "Emp_id"), OperadoresFiltros.igual, New TValue(_Cols.Emp_Id))
            sql.Where(New TField("A", "Suc_Id"), OperadoresFiltros.igual, New TValue(_Cols.Suc_Id))
            sql.Where(New TField("A", "Pedido_Id"), OperadoresFiltros.igual, New TValue(_Cols.Pedido_Id))
            sql.Where(New TField("B", "Emp_id"), OperadoresFiltros.igual, New TField("A", "Emp_id"))
            ' These two conditions join Articulo_Info on company and article inside the Where
            ' clause, so a line whose article has no Articulo_Info row is left out of the result.
            sql.Where(New TField("B", "Articulo_id"), OperadoresFiltros.igual, New TField("A", "Articulo_id"))

            If sql.Open Then
                sql.Data.TableName = "Detalle"
                _Data.Tables.Add(sql.Data)
                Return True
            Else
                ' A query error is thrown into the local catch, so the caller sees only False.
                Throw New Exception(sql.MSG_Error)
            End If

        Catch ex As Exception
            Return False
        End Try

    End Function

End Class
