' Reads order headers from Pedido_Encabezado, lists orders per CEDI with the number of saved
' entry-count documents linked to each one, assigns a preparer and builds picking lists through
' stored procedures. Every method takes its filters from _Cols, Col or a ParamFilter and runs on
' _Transaccion.Conexion. On success it places its result tables in _Data. On failure it sets
' _MsgError, usually logs through Metodos.Save_Msg, and returns False. Asignar_Preparador is the
' only method that opens, commits and rolls back a transaction, and Despacho_PickingList runs
' inside it. Callers must fill the _Cols keys before calling List or ListaPedidosPendientes.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.CuentasXCobrar
Imports WELVAVEX.Catalogos
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.Seguridad


Partial Public Class TPedido
    Inherits TManagerTable

#Region "CONSULTAR"

    ''' <summary>
    ''' Always filters by _Cols.Emp_Id and _Cols.Suc_Id, then narrows by order id or by state
    ''' depending on Param.TipoFiltro. On failure _Data keeps whatever it held before, because
    ''' Clear() only runs after a successful open.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim _Qry As New TQuery(_Transaccion.Conexion)
            With _Qry
                .Selected(New TField("A", "Emp_Id"))                                        ''1
                .Selected(New TField("A", "Suc_Id"))                                        ''2
                .Selected(New TField("A", "Pedido_Id"))                                        ''3
                .Selected(New TField("A", "CEDI_Id"))                                        ''4
                .Selected(New TField("A", "Bodega_Cedi"))
                .Selected(New TField("A", "Pedido_PreFactura"))
                .Selected(New TField("A", "Pedido_Costo_Bruto"))
                .Selected(New TField("A", "Pedido_Descuento"))
                .Selected(New TField("A", "Pedido_Impuesto"))
                .Selected(New TField("A", "Pedido_Costo_Neto"))
                .Selected(New TField("A", "Pedido_Estado"))
                .Selected(New TField("A", "Pedido_Usuario_Crea"))
                .Selected(New TField("A", "Pedido_Fecha_Crea"))
                .Selected(New TField("A", "Pedido_Fecha_Aplica"))
                .Selected(New TField("A", "Pedido_Usuario_Aplica"))
                .Selected(New TField("A", "Pedido_Fecha_Anula"))
                .Selected(New TField("A", "Pedido_Usuario_Anula"))
                .Selected(New TField("A", "Pedido_Fecha_Prepara"))
                .Selected(New TField("A", "Pedido_Usuario_Prepara"))
                .Selected(New TField("A", "Pedido_Lineas"))
                .Selected(New TField("A", "Pedido_Cantidad"))
                .Selected(New TField("A", "Pedido_Tipo_Transito"))
                .Selected(New TField("A", "Pedido_Observacion"))
                .Selected(New TField("A", "Tipo_Articulo_id"))

                .From(New TFrom("Pedido_Encabezado", "A", True))

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))

                ' A TipoFiltro other than Pedido or Estado adds no further condition, so every
                ' order of the company and branch is returned.
                Select Case Param.TipoFiltro

                    Case TParam.Pedido
                        .Where(New TField("A", "Pedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Pedido_Id))

                    Case TParam.Estado
                        .Where(New TField("A", "Pedido_Estado"), OperadoresFiltros.Igual, New TValue(_Cols.Estado))
                End Select

            End With

            If _Qry.Open Then
                ' _Eof is True when the query returns zero rows, so an empty result still returns
                ' True.
                _Eof = (_Qry.RowCount <= 0)
                Clear()
                _Data.Tables.Add(_Qry.Data)
                _MsgError = ""
                ' The _Cols values used as filters above are reset after the read, so a caller
                ' must assign them again before the next List.
                _Cols.Initialize()
                Return True
            Else
                Metodos.Save_Msg(Me, _Qry.MSG_Error, "List")
                _MsgError = _Qry.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Two queries are nested here. The inner one counts entry-count documents per order, and the
    ''' outer one joins it by LEFT JOIN to each order with its CEDI name and warehouse. The result,
    ''' ordered by Pedido_Id, replaces the content of _Data.
    ''' </summary>
    Public Function ConsultarPedidos_X_CEDI(pParam As ParamFilter) As Boolean

        Try
            Dim _Qry As New TQuery(_Transaccion.Conexion)
            Dim _JConteos As TJoin
            Dim _Conteos As TQuery


            With _Qry

                ' Groups documents by company, branch and Conteo_Documento. Conteo_Documento is
                ' later matched to Pedido_Id, so each group's count is the number of documents for
                ' one order.
                .Selected(New TField("D", "Emp_id"))
                .Selected(New TField("D", "Suc_id"))
                .Selected(New TField("D", "Conteo_Documento"))
                .Selected(New TCount(New TValue(1), "Conteos"))

                .From(New TFrom("INV_Conteo_Entrada_Encabezado", "D", True))

                .Where(New TField("D", "Conteo_Tipo"), OperadoresFiltros.Igual, New TValue(pParam.TipoConteo))
                ' Only documents of the requested pParam.TipoConteo in state "GU" are counted.
                .Where(New TField("D", "Conteo_estado"), OperadoresFiltros.Igual, New TValue("GU"))

                .GroupBy("D", "Conteo_Documento")
                .GroupBy("D", "Suc_id")
                .GroupBy("D", "Emp_Id")

                ' The grouped query becomes alias C. It is a left join, so orders without any
                ' matching document still appear.
                _JConteos = New TJoin(TTipoJoin.Left, _Qry, "C")
                _JConteos.Where(New TField("C", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                _JConteos.Where(New TField("C", "Suc_id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
                _JConteos.Where(New TField("C", "Conteo_Documento"), OperadoresFiltros.Igual, New TField("A", "Pedido_Id"))


                _Conteos = New TQuery(_Transaccion.Conexion)

                With _Conteos
                    .Selected(New TField("A", "Emp_Id"))    ''1
                    .Selected(New TField("A", "Suc_Id"))    ''2
                    .Selected(New TField("A", "CEDI_Id"))   ''3
                    .Selected(New TField("S", "Suc_Nombre", "CEDI_Nombre"))
                    .Selected(New TField("A", "Pedido_Id", "Id"))
                    .Selected(New TField("B", "Bodega_Id"))
                    .Selected(New TField("B", "Bodega_Nombre"))
                    .Selected(New TDateTOString(New TField("A", "Pedido_Fecha_Crea"), FormatoFechas.YYYYMMdd, "Fecha"))
                    .Selected(New TField("A", "Pedido_Estado"))
                    ' Orders with no match in C get NULL from the left join, which becomes 0 here.
                    ' An order with two "GU" documents of the requested type shows 2, and an order
                    ' with none shows 0.
                    .Selected(New TIsNull(New TField("C", "Conteos"), New TValue(0), "Conteos"))

                    .From(New TFrom("Pedido_Encabezado", "A", True))
                    .From(_JConteos)
                    .From(New TFrom("Bodega", "B", True))
                    .From(New TFrom("Sucursal", "S", True))

                    .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pParam.Empresa))
                    .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pParam.Sucursal))

                    ' "TO" means no state filter. Any other value keeps orders in the requested
                    ' state or in "PR", added as two alternative conditions.
                    If pParam.Estado <> "TO" Then

                        .WhereOR(New TField("A", "Pedido_Estado"), OperadoresFiltros.Igual, New TValue(pParam.Estado))
                        .WhereOR(New TField("A", "Pedido_Estado"), OperadoresFiltros.Igual, New TValue("PR"))

                    End If

                    ' A CEDI of 0 means orders of every CEDI are listed.
                    If pParam.CEDI <> 0 Then
                        .Where(New TField("A", "CEDI_Id"), OperadoresFiltros.Igual, New TValue(pParam.CEDI))
                    End If

                    ' Links the warehouse and branch rows to the order's CEDI_Id, not to its own
                    ' Suc_Id, so CEDI_Nombre is the name of the CEDI branch. An order with no
                    ' matching Bodega or Sucursal row drops out of the result.
                    .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                    .Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Cedi_Id"))
                    .Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                    .Where(New TField("S", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Cedi_Id"))

                    ' The warehouse shown is the order's Bodega_Cedi within that CEDI.
                    .Where(New TField("B", "Bodega_Id"), OperadoresFiltros.Igual, New TField("A", "Bodega_Cedi"))

                    .OrdenBy("A", "Pedido_Id")

                End With


                If _Conteos.Open Then
                    _Eof = (_Conteos.RowCount <= 0)
                    Clear()
                    _Data.Tables.Add(_Conteos.Data)
                    _MsgError = ""
                    _Cols.Initialize()
                    Return True
                Else
                    Metodos.Save_Msg(Me, _Conteos.MSG_Error, "ConsultarPedidos_X_CEDI")
                    _MsgError = _Conteos.MSG_Error
                    Return False
                End If

            End With
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function


#End Region

#Region "PREPARACION"

    ''' <summary>
    ''' The order must exist, and pUsuario/pContraseña must pass TSegUsuario.Usuario_Valido, before
    ''' Inv_Despacho_AsignaPrep records the preparer. Except for TipoFiltro RepMat, the picking list
    ''' is generated first in the same transaction, so either both are committed or both are rolled
    ''' back.
    ''' </summary>
    Public Function Asignar_Preparador(pParam As ParamFilter, pUsuario As String, pContraseña As String) As Boolean

        Try

            ' The transaction opens first, so every exit below either commits or rolls back. This
            ' includes the exception handler.
            _Transaccion.BeginTransaction()

            Dim Sp As TStoreProcedure
            Dim _Seguridad As New TSegUsuario(_Transaccion.Conexion)

            _Cols.Emp_Id = pParam.Empresa
            _Cols.Suc_Id = pParam.Sucursal
            _Cols.Pedido_Id = pParam.Pedido

            ' ListKey looks up the order by the three keys just assigned. If it fails, the message
            ' reports a missing or already applied order.
            If ListKey() Then

                If _Seguridad.Usuario_Valido(pUsuario, pContraseña) Then

                    ' If Ver_Aplica_Transporte fails, execution jumps to myError. Any message is
                    ' whatever that call left in _MsgError.
                    If Not Ver_Aplica_Transporte() Then
                        GoTo myError
                    End If


                    ' The stored procedures below read these _Cols fields, so they are loaded from
                    ' pParam after the lookup. The validated user's Usuario_Id becomes both the
                    ' applying and the preparing user.
                    _Cols.Emp_Id = pParam.Empresa
                    _Cols.CEDI_Id = pParam.CEDI
                    _Cols.Suc_Id = pParam.Sucursal
                    _Cols.Pedido_Id = pParam.Pedido
                    _Cols.Usuario_Aplica = _Seguridad.Col.Usuario_Id
                    _Cols.Usuario_Prepara = _Seguridad.Col.Usuario_Id

                    If pParam.TipoFiltro <> TParam.RepMat Then


                        ' On success, Despacho_PickingList leaves a "Picking" table in _Data for
                        ' the caller. On failure it has already set _MsgError, and myError rolls
                        ' back.
                        If Not Despacho_PickingList() Then
                            GoTo myError
                        End If

                        Sp = New TStoreProcedure(_Transaccion.Conexion)

                        With Sp

                            .SpName = "Inv_Despacho_AsignaPrep"

                            .Param(New TValue(_Cols.Emp_Id), TTipoParamSP.Input)
                            .Param(New TValue(_Cols.CEDI_Id), TTipoParamSP.Input)
                            .Param(New TValue(_Cols.Suc_Id), TTipoParamSP.Input)
                            .Param(New TValue(_Cols.Pedido_Id), TTipoParamSP.Input)
                            .Param(New TValue(_Cols.Usuario_Aplica), TTipoParamSP.Input)

                            If Not .Execute() Then
                                Metodos.Save_Msg(Me, Sp.MSG_Error, "Asignar_Preparador")
                                _MsgError = Sp.MSG_Error
                                _Transaccion.RollBack()
                                Return False
                            End If

                        End With

                        ' The commit covers both the picking list and the preparer assignment.
                        _Transaccion.Commit()

                        Return True
                    Else

                        ' For RepMat no picking list is generated, and only the preparer
                        ' assignment runs with the same five parameters.
                        Sp = New TStoreProcedure(_Transaccion.Conexion)

                        With Sp

                            .SpName = "Inv_Despacho_AsignaPrep"

                            .Param(New TValue(_Cols.Emp_Id), TTipoParamSP.Input)
                            .Param(New TValue(_Cols.CEDI_Id), TTipoParamSP.Input)
                            .Param(New TValue(_Cols.Suc_Id), TTipoParamSP.Input)
                            .Param(New TValue(_Cols.Pedido_Id), TTipoParamSP.Input)
                            .Param(New TValue(_Cols.Usuario_Aplica), TTipoParamSP.Input)

                            If Not .Execute() Then
                                Metodos.Save_Msg(Me, Sp.MSG_Error, "Asignar_Preparador")
                                _MsgError = Sp.MSG_Error
                                _Transaccion.RollBack()
                                Return False
                            End If

                        End With

                        _Transaccion.Commit()

                        Return True

                    End If


                Else
                    _MsgError = "Usuario o contraseña inválida"
                    _Transaccion.RollBack()
                    Return False
                End If


            Else
                _MsgError = "Pedido no existe o ya fue aplicado"
                _Transaccion.RollBack()
                Return False
            End If

' Reached only through GoTo. After the rollback the function ends and returns Boolean's default,
' False.
myError:
            _Transaccion.RollBack()

        Catch ex As Exception

            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            ' Rolls back work done inside the transaction when any step throws, including
            ' exceptions from Despacho_PickingList, which has no handler of its own.
            _Transaccion.RollBack()
            Return False

        End Try

    End Function


    ''' <summary>
    ''' Needs _Cols.Emp_Id and _Cols.CEDI_Id set beforehand. Opens no transaction and leaves _Eof
    ''' unchanged.
    ''' </summary>
    Public Function ListaPedidosPendientes(ByVal pFecha_Desde As Date, pFecha_Hasta As Date, pCliente_id As Integer) As Boolean

        Try

            Dim Sp As New TStoreProcedure(_Transaccion.Conexion)

            With Sp

                .Clear()

                .ResultData = True
                .SpName = "Lista_PedidosPendientes"

                .Param(New TValue(_Cols.Emp_Id), TTipoParamSP.Input)
                .Param(New TValue(_Cols.CEDI_Id), TTipoParamSP.Input)
                .Param(New TValue(pFecha_Desde), TTipoParamSP.Input)
                ' The upper bound sent is one day after pFecha_Hasta, so a Hasta at midnight
                ' becomes midnight of the following day. With Date.MaxValue, AddDays throws, and
                ' the handler returns False.
                .Param(New TValue(pFecha_Hasta.AddDays(1)), TTipoParamSP.Input)
                .Param(New TValue(pCliente_id), TTipoParamSP.Input)

                If Not .Execute() Then
                    Metodos.Save_Msg(Me, .MSG_Error, "ListaPedidosPendientes")
                    _MsgError = .MSG_Error
                    Return False
                End If

                .Data.TableName = "Pedidos"

                ' _Data is not cleared first, so tables from earlier calls stay next to "Pedidos".
                ' An earlier "Pedidos" table is replaced.
                If _Data.Tables.Contains("Pedidos") Then
                    _Data.Tables.Remove("Pedidos")
                End If
                _Data.Tables.Add(.Data)

                Return True

            End With

        Catch ex As Exception

            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Runs INV_Despacho_PickingList for the order in _Cols with Usuario_Prepara and Transporte,
    ''' then reads the result of INV_Despacho_PickingList_IMP into _Data as "Picking". It has no
    ''' Try, so exceptions reach the caller. When called from Asignar_Preparador, both procedures
    ''' run inside that caller's transaction.
    ''' </summary>
    Public Function Despacho_PickingList() As Boolean


        ' The function result starts as False, so each Exit Function below returns False.
        Despacho_PickingList = False

        Dim Sp As New TStoreProcedure(_Transaccion.Conexion)

        With Sp

            .SpName = "INV_Despacho_PickingList"

            .Param(New TValue(_Cols.Emp_Id), TTipoParamSP.Input)
            .Param(New TValue(_Cols.CEDI_Id), TTipoParamSP.Input)
            .Param(New TValue(_Cols.Suc_Id), TTipoParamSP.Input)
            .Param(New TValue(_Cols.Pedido_Id), TTipoParamSP.Input)
            .Param(New TValue(_Cols.Usuario_Prepara), TTipoParamSP.Input)
            .Param(New TValue(_Cols.Transporte), TTipoParamSP.Input)

            ' A failure of this first procedure sets only _MsgError and is not logged through
            ' Save_Msg.
            If Not .Execute() Then
                _MsgError = .MSG_Error
                Exit Function
            End If

            ' The same procedure object is reused. It is cleared before the second procedure's
            ' name and its four parameters are set.
            .Clear()

            ' Only the second procedure's result set is read into .Data.
            .ResultData = True

            .SpName = "INV_Despacho_PickingList_IMP"

            .Param(New TValue(_Cols.Emp_Id), TTipoParamSP.Input)
            .Param(New TValue(_Cols.CEDI_Id), TTipoParamSP.Input)
            .Param(New TValue(_Cols.Suc_Id), TTipoParamSP.Input)
            .Param(New TValue(_Cols.Pedido_Id), TTipoParamSP.Input)

            If Not .Execute() Then
                Metodos.Save_Msg(Me, .MSG_Error, "Despacho_PickingList")
                _MsgError = .MSG_Error
                Exit Function
            End If

            ' Clear() runs only after both procedures succeed, so a failure leaves earlier _Data
            ' content in place.
            Clear()

            .Data.TableName = "Picking"

            _Data.Tables.Add(.Data)
            Return True
        End With


    End Function


    ''' <summary>
    ''' Finds every order in state "AP" for Col.Emp_Id and Col.CEDI_Id, in any branch, and runs
    ''' INV_Despacho_PickingList for each one. The user is Col.Usuario_Aplica and the transport
    ''' value comes from each order's Pedido_Transporte. It begins no transaction of its own.
    ''' </summary>
    Public Function GenerarPickingListAuto() As Boolean

        Try

            Dim _Qry As New TQuery(_Transaccion.Conexion)
            Dim Sp As New TStoreProcedure(_Transaccion.Conexion)

            With _Qry
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Suc_Id"))
                .Selected(New TField("A", "Pedido_Id"))
                .Selected(New TField("A", "CEDI_Id"))
                .Selected(New TField("A", "Pedido_Transporte"))

                .From(New TFrom("Pedido_Encabezado", "A", True))

                .Where(New TField("A", "Pedido_Estado"), OperadoresFiltros.Igual, New TValue("AP"))

                .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(Col.Emp_Id))
                .Where(New TField("A", "CEDI_Id"), OperadoresFiltros.Igual, New TValue(Col.CEDI_Id))

            End With

            If _Qry.Open Then
                _Eof = (_Qry.RowCount <= 0)
                ' _Data is cleared but nothing is added back, so after this call callers only get
                ' the Boolean, _Eof and _MsgError.
                Clear()

                For Each _row As DataRow In _Qry.Data.Rows

                    ' Clear is called before each row so that every execution starts again from
                    ' the procedure name and the six parameters of that row.
                    Sp.Clear()
                    Sp.SpName = "INV_Despacho_PickingList"
                    ' The parameter order is company, CEDI, branch, order, user and transport, the
                    ' same as in Despacho_PickingList.
                    Sp.Param(New TValue(_row!Emp_Id), TTipoParamSP.Input)
                    Sp.Param(New TValue(_row!CEDI_Id), TTipoParamSP.Input)
                    Sp.Param(New TValue(_row!Suc_Id), TTipoParamSP.Input)
                    Sp.Param(New TValue(_row!Pedido_Id), TTipoParamSP.Input)
                    Sp.Param(New TValue(Col.Usuario_Aplica), TTipoParamSP.Input)
                    Sp.Param(New TValue(_row!Pedido_Transporte), TTipoParamSP.Input)

                    ' Stops at the first failing order. Orders earlier in the loop have already
                    ' been sent to the procedure, and this method does not roll them back.
                    If Not Sp.Execute() Then
                        Metodos.Save_Msg(Me, Sp.MSG_Error, "GenerarPickingListAuto")
                        _MsgError = Sp.MSG_Error
                        Return False
                    End If
                Next


                ' With zero "AP" orders the loop does not run, and the method returns True with
                ' _Eof set.
                Return True
            Else
                Metodos.Save_Msg(Me, _Qry.MSG_Error, "GenerarPickingListAuto")
                _MsgError = _Qry.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

#End Region

End Class
