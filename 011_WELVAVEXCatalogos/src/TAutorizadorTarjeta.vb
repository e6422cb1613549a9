' Reads and writes rows of the Autorizador_Tarjeta table through the imported query-builder
' objects, with every query running on the connection of the inherited _Transaccion. Modify,
' Remove and ListKey find a single row by the pair Emp_Id and Autorizador_Id held in Col, so
' callers must set those two fields first. ListKey and List put their result table into the
' inherited _Data set and set _Eof. ListKey then copies the first row into Col through
' Record_Load, while the Lista overloads and ListaAutorizador build and return new lists of
' records instead. Errors are passed to Save_Msg and usually copied into _MsgError; Boolean
' methods then return False and list methods return Nothing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.BITACORASQL
Imports WELVAVEX.MENSAJES

''' <summary>
''' The transaction, data set, end-of-data flag and error text used through Me are inherited
''' members, shared by every method here, so a call to one method changes what the next one sees.
''' </summary>
Public Class TAutorizadorTarjeta : Inherits TManagerTable
    ''' <summary>
    ''' Current record. Modify, Remove, ListKey and Obtiene_Errores_AutorizadorTarjeta take their
    ''' key from it, and Record_Load fills it.
    ''' </summary>
    Private _Cols As New TRegAutorizadorTarjeta
    ''' <summary>
    ''' Audit writer used only by Remove. Concepto is set to the runtime class name before each
    ''' delete.
    ''' </summary>
    Private _Bitacora As New TBitacoraSQL

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Setting Col replaces the record object itself, so later calls read their key and values from
    ''' the new instance.
    ''' </summary>
    Public Property Col() As TRegAutorizadorTarjeta
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegAutorizadorTarjeta)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Returns False without building any query, so this class never adds a row.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Return False
    End Function

    Public Overrides Function Modify() As Boolean
        Try
            ' Writes name, code, active flag, automatic close and minimum voucher amount from Col
            ' and stamps the update date from the local clock. Autorizador_Terminal_Operacion and
            ' Consecutivo keep their stored values.
            Dim qUpdate As New TUpdate(Me._Transaccion.Conexion)

            qUpdate.Table = "Autorizador_Tarjeta"
            qUpdate.SetValue("Autorizador_Nombre", New TValue(Me._Cols.Autorizador_Nombre))
            qUpdate.SetValue("Autorizador_Codigo", New TValue(Me._Cols.Autorizador_Codigo))
            qUpdate.SetValue("Autorizador_Activo", New TValue(Me._Cols.Activo))
            qUpdate.SetValue("Autorizador_Cierre_Automatico", New TValue(Me._Cols.Cierre_Automatico))
            qUpdate.SetValue("Autorizador_Monto_Minimo_Voucher", New TValue(Me._Cols.Monto_Minimo_Voucher))
            qUpdate.SetValue("Autorizador_Fec_Actualizacion", New TValue(Now))

            ' Both key conditions are needed because GetNext_Identity numbers Autorizador_Id
            ' separately for each company. Filtering on Autorizador_Id alone could match rows of
            ' other companies.
            qUpdate.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
            qUpdate.Where(New TField("Autorizador_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Autorizador_Id))

            ' A True result from Execute counts as success even when no row matches the key; only
            ' Remove checks RowAfected.
            If qUpdate.Execute() Then
                Return True
            Else
                Save_Msg(Me, qUpdate.MSG_Error, "Modify")
                Me._MsgError = qUpdate.MSG_Error
                Return False
            End If
        Catch ex As Exception
            ' Exceptions are logged with ex.Source as the location, whereas builder errors above
            ' are logged under the method name.
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Remove() As Boolean
        Try
            _Bitacora.Concepto = Me.GetType().Name
            ' Reloads the stored row first, so that Col.Consecutivo holds the value that the
            ' deleted-row record below needs.
            Me.ListKey()

            Dim qDelete As New TDelete(Me._Transaccion.Conexion)

            qDelete.Table = "Autorizador_Tarjeta"
            qDelete.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
            qDelete.Where(New TField("Autorizador_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Autorizador_Id))

            If qDelete.Execute() Then
                ' The audit entry stores the generated delete SQL and the company, and it is
                ' written after every successful Execute, even one that affected no rows.
                _Bitacora.Add("Autorizador_Tarjeta", qDelete.SQL, Me._Cols.Emp_Id, 0, 0, 0, "")
                _Bitacora.Guardar()
                'Si hay registros afectados es por que si se Borro el Registro
                If qDelete.RowAfected > 0 Then
                    ' The deleted-row record carries the table name and Consecutivo. A failed
                    ' Insert is thrown and caught below, so Remove then returns False even though
                    ' the delete has already run.
                    Dim _BitaBorrar As New TBitTablaBorrar(_Transaccion.Conexion)
                    With _BitaBorrar
                        .Col.Tabla_Nombre = "Autorizador_Tarjeta"
                        .Col.Consecutivo = _Cols.Consecutivo
                        If Not .Insert Then
                            Throw New Exception(.MSG_Error)
                        End If
                    End With
                End If

                Return True
            Else
                Save_Msg(Me, qDelete.MSG_Error, "Remove")
                Me._MsgError = qDelete.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function ListKey() As Boolean
        Try
            ' The selected column names must match the Item names that Record_Load reads, because
            ' Record_Load looks columns up by name.
            Dim qListKey As New TQuery(Me._Transaccion.Conexion)

            qListKey.Selected(New TField("A", "Emp_Id"))
            qListKey.Selected(New TField("A", "Autorizador_Id"))
            qListKey.Selected(New TField("A", "Autorizador_Nombre"))
            qListKey.Selected(New TField("A", "Autorizador_Codigo"))
            qListKey.Selected(New TField("A", "Autorizador_Activo"))
            qListKey.Selected(New TField("A", "Autorizador_Terminal_Operacion"))
            qListKey.Selected(New TField("A", "Autorizador_Cierre_Automatico"))
            qListKey.Selected(New TField("A", "Autorizador_Monto_Minimo_Voucher"))
            qListKey.Selected(New TField("A", "Consecutivo"))

            qListKey.From(New TFrom("Autorizador_Tarjeta", "A", True))

            qListKey.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
            qListKey.Where(New TField("Autorizador_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Autorizador_Id))

            If qListKey.Open Then
                ' A non-empty result first empties the inherited data set through Clear and then
                ' loads row 0 into Col. If several rows shared the key, only the first would be
                ' used.
                If qListKey.RowCount > 0 Then
                    Me._Eof = False
                    Me.Clear()
                    Me._Data.Tables.Add(qListKey.Data)

                    Record_Load()

                    Return True
                Else
                    ' No matching row is reported without Save_Msg: _Eof becomes True and the
                    ' message is set. Col is reset, so no values from an earlier record remain in
                    ' it.
                    Me._Eof = True
                    Me._MsgError = "No hay datos"
                    Me._Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, qListKey.MSG_Error, "ListKey")
                Me._MsgError = qListKey.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            ' Builds a browse list with the aliases Id and Nombre, limited to Param.Empresa. It
            ' adds a name or id filter depending on Param.TipoFiltro; any other TipoFiltro lists
            ' the whole company.
            Dim qList As New TQuery(Me._Transaccion.Conexion)
            qList.Selected(New TField("A", "Autorizador_Id", "Id"))
            qList.Selected(New TField("A", "Autorizador_Nombre", "Nombre"))

            qList.From(New TFrom("Autorizador_Tarjeta", "A", True))

            qList.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

            If Param.TipoFiltro = TParam.Nombre Then
                qList.Where(New TField("A", "Autorizador_Nombre"), OperadoresFiltros.Igual, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.Id Then
                qList.Where(New TField("A", "Autorizador_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            End If

            qList.OrdenBy(New TField("A", "Autorizador_Nombre"), TipoOrden.Ascendente)

            If qList.Open Then
                ' An empty result still returns True, and callers tell it apart through _Eof. Col
                ' is reset because this two-column table loads no current record.
                Me._Eof = qList.RowCount <= 0
                Me.Clear()
                Me._Data.Tables.Add(qList.Data)
                Me._MsgError = ""
                Me._Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, qList.MSG_Error, "List")
                Me._MsgError = qList.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Uses the same filters and ordering as List and adds Activo, but turns the rows into new
    ''' records instead of filling _Data. An open failure is thrown so that the shared Catch logs it
    ''' and returns Nothing rather than an empty list.
    ''' </summary>
    Public Function Lista(Param As ParamFilter) As List(Of TRegAutorizadorTarjeta)
        Try
            Dim qList As New TQuery(Me._Transaccion.Conexion)
            Dim _Lista As New List(Of TRegAutorizadorTarjeta)
            qList.Selected(New TField("A", "Autorizador_Id", "Id"))
            qList.Selected(New TField("A", "Autorizador_Nombre", "Nombre"))
            qList.Selected(New TField("A", "Autorizador_Activo", "Activo"))

            qList.From(New TFrom("Autorizador_Tarjeta", "A", True))

            qList.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

            If Param.TipoFiltro = TParam.Nombre Then
                qList.Where(New TField("A", "Autorizador_Nombre"), OperadoresFiltros.Igual, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.Id Then
                qList.Where(New TField("A", "Autorizador_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            End If

            qList.OrdenBy(New TField("A", "Autorizador_Nombre"), TipoOrden.Ascendente)

            If qList.Open Then
                ' Columns are read by their select aliases, not by the table column names.
                _Lista = (From A As DataRow In qList.Data.Rows
                          Select New TRegAutorizadorTarjeta With {.Autorizador_Id = A("Id"), .Autorizador_Nombre = A("Nombre"), .Activo = A("Activo")}).ToList

            Else
                Throw New Exception(qList.MSG_Error)
            End If

            Return _Lista
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns a company's active authorizers linked to the card, to the branch and to the register
    ''' at once. Three chained inner joins mean each link table must match on company and
    ''' authorizer, so an authorizer missing any one link is left out.
    ''' </summary>
    Public Function Lista(ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pCaja_Id As Integer, ByVal pTarjeta_Id As Integer) As List(Of TRegAutorizadorTarjeta)
        Try
            Dim _Lista As New List(Of TRegAutorizadorTarjeta)
            Dim jAXT As New TJoin(TTipoJoin.Inner, "Autorizador_X_Tarjeta", "AXT", True)
            With jAXT
                .Where(New TField("AT", "Emp_Id"), OperadoresFiltros.Igual, New TField("AXT", "Emp_Id"))
                .Where(New TField("AT", "Autorizador_Id"), OperadoresFiltros.Igual, New TField("AXT", "Autorizador_Id"))
                .Where(New TField("AXT", "Tarjeta_Id"), OperadoresFiltros.Igual, New TValue(pTarjeta_Id))
            End With

            ' The branch link is joined against AXT, not AT. Since AXT already equals AT on
            ' company and authorizer, both tie back to the same authorizer.
            Dim jAXS As New TJoin(TTipoJoin.Inner, "Autorizador_X_Sucursal", "AXS", True)
            With jAXS
                .Where(New TField("AXT", "Emp_Id"), OperadoresFiltros.Igual, New TField("AXS", "Emp_Id"))
                .Where(New TField("AXS", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
                .Where(New TField("AXT", "Autorizador_Id"), OperadoresFiltros.Igual, New TField("AXS", "Autorizador_Id"))
                ' Branch links whose AxS_Sucursal_Codigo is blank or "0" do not qualify, so the
                ' authorizer drops out for that branch.
                .Where(New TField("AXS", "AxS_Sucursal_Codigo"), OperadoresFiltros.Diferente, New TValue(""))
                .Where(New TField("AXS", "AxS_Sucursal_Codigo"), OperadoresFiltros.Diferente, New TValue("0"))
            End With

            Dim jAXC As New TJoin(TTipoJoin.Inner, "Autorizador_X_Caja", "AXC", True)
            With jAXC
                ' The register link must match the branch link on Suc_Id as well, which keeps the
                ' register inside the branch given in pSuc_Id.
                .Where(New TField("AXS", "Emp_Id"), OperadoresFiltros.Igual, New TField("AXC", "Emp_Id"))
                .Where(New TField("AXS", "Autorizador_Id"), OperadoresFiltros.Igual, New TField("AXC", "Autorizador_Id"))
                .Where(New TField("AXS", "Suc_Id"), OperadoresFiltros.Igual, New TField("AXC", "Suc_Id"))
                .Where(New TField("AXC", "Caja_Id"), OperadoresFiltros.Igual, New TValue(pCaja_Id))
            End With

            Dim qListKey As New TQuery(Me._Transaccion.Conexion)
            With qListKey
                ' Distinct collapses repeats when an authorizer matches several link rows. No
                ' ordering is set, so the list comes back in whatever order the database returns.
                .Distinct = True
                .Selected(New TField("AT", "Autorizador_Id", "Id"))
                .Selected(New TField("AT", "Autorizador_Nombre", "Nombre"))
                .From(New TFrom("Autorizador_Tarjeta", "AT", True))
                .From(jAXT)
                .From(jAXS)
                .From(jAXC)
                .Where(New TField("AT", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
                .Where(New TField("AT", "Autorizador_Activo"), OperadoresFiltros.Igual, New TValue(1))
            End With

            If qListKey.Open Then
                _Lista = (From A As DataRow In qListKey.Data.Rows
                          Select New TRegAutorizadorTarjeta With {.Autorizador_Id = A("Id"), .Autorizador_Nombre = A("Nombre")}).ToList

            Else
                Throw New Exception(qListKey.MSG_Error)
            End If

            Return _Lista
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Branch-and-card variant without the register check. It lists several tables in FROM and
    ''' joins them in WHERE, and orders results by AxT_Orden from the card link.
    ''' </summary>
    Public Function Lista(ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal ptarjeta_id As Integer) As List(Of TRegAutorizadorTarjeta)
        Try
            Dim _Lista As New List(Of TRegAutorizadorTarjeta)
            Dim qList As New TQuery(Me._Transaccion.Conexion)
            qList.Selected(New TField("A", "Autorizador_Id", "Id"))
            qList.Selected(New TField("A", "Autorizador_Nombre", "Nombre"))

            qList.From(New TFrom("Autorizador_Tarjeta", "A", True))
            qList.From(New TFrom("Autorizador_X_tarjeta", "B", True))
            qList.From(New TFrom("Autorizador_X_Sucursal", "C", True))

            qList.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            qList.Where(New TField("A", "Autorizador_Id"), OperadoresFiltros.Igual, New TField("B", "Autorizador_Id"))

            qList.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            qList.Where(New TField("A", "Autorizador_Id"), OperadoresFiltros.Igual, New TField("C", "Autorizador_Id"))

            ' Company and branch are filtered on C, which the conditions above tie to A and,
            ' through A, to B.
            qList.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
            qList.Where(New TField("C", "Suc_id"), OperadoresFiltros.Igual, New TValue(pSuc_id))
            qList.Where(New TField("B", "Tarjeta_id"), OperadoresFiltros.Igual, New TValue(ptarjeta_id))

            qList.Where(New TField("A", "Autorizador_Activo"), OperadoresFiltros.Igual, New TValue(1))

            ' Without Distinct, an authorizer appears once for each pair of card and branch link
            ' rows that match.
            qList.OrdenBy(New TField("B", "AxT_Orden"), TipoOrden.Ascendente)

            If qList.Open Then
                _Lista = (From A As DataRow In qList.Data.Rows
                          Select New TRegAutorizadorTarjeta With {.Autorizador_Id = A("Id"), .Autorizador_Nombre = A("Nombre")}).ToList

            Else
                Throw New Exception(qList.MSG_Error)
            End If

            Return _Lista
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Lists all active authorizers of a company in Consecutivo order, ignoring card, branch and
    ''' register links.
    ''' </summary>
    Public Function ListaAutorizador(ByVal pEmp_id As Integer) As List(Of TRegAutorizadorTarjeta)
        Try
            Dim _Lista As New List(Of TRegAutorizadorTarjeta)
            Dim qList As New TQuery(Me._Transaccion.Conexion)
            qList.Selected(New TField("A", "Autorizador_Id", "Id"))
            qList.Selected(New TField("A", "Autorizador_Nombre", "Nombre"))

            qList.From(New TFrom("Autorizador_Tarjeta", "A", True))


            qList.Where(New TField("A", "Autorizador_Activo"), OperadoresFiltros.Igual, New TValue(1))
            qList.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_id))

            qList.OrdenBy(New TField("A", "Consecutivo"), TipoOrden.Ascendente)

            If qList.Open Then
                _Lista = (From A As DataRow In qList.Data.Rows
                        Select New TRegAutorizadorTarjeta With {.Autorizador_Id = A("Id"), .Autorizador_Nombre = A("Nombre")}).ToList

            Else
                Throw New Exception(qList.MSG_Error)
            End If

            Return _Lista
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns False when the company has at least one active authorizer whose Autorizador_Id is
    ''' above 1. Otherwise it returns True, including when the query fails to open, because this
    ''' method has no Try and records no error.
    ''' </summary>
    Public Function Panel_Basico(ByVal Param As ParamFilter) As Boolean
        Dim qCount As New TQuery(Me._Transaccion.Conexion)
        qCount.Selected(New TField("A", "Autorizador_Id", "Id"))
        qCount.Selected(New TField("A", "Autorizador_Nombre", "Nombre"))
        qCount.From(New TFrom("Autorizador_Tarjeta", "A", True))
        qCount.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
        qCount.Where(New TField("A", "Autorizador_Id"), OperadoresFiltros.Mayor, New TValue(1))
        qCount.Where(New TField("A", "Autorizador_Activo"), OperadoresFiltros.Igual, New TValue(True))
        If qCount.Open Then
            If qCount.RowCount > 0 Then
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Collects the stored error codes and messages for the authorizer in Col, in Consecutivo
    ''' order. No rows give an empty list; a failure is logged and gives Nothing, but unlike the
    ''' other methods it does not set _MsgError.
    ''' </summary>
    Public Function Obtiene_Errores_AutorizadorTarjeta() As List(Of ListaAutorizadorTarjetaErrores)
        Dim _Tabla As New List(Of ListaAutorizadorTarjetaErrores)
        Dim _RegistroTemporal As ListaAutorizadorTarjetaErrores

        Try
            Dim qList As New TQuery(Me._Transaccion.Conexion)
            With qList
                .Selected(New TField("AE", "Autorizador_Id"))
                .Selected(New TField("AE", "Autorizador_Error_Id"))
                .Selected(New TField("AE", "Autorizador_Error_Mensaje"))
                .From(New TFrom("Autorizador_Errores", "AE", True))
                .Where(New TField("AE", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("AE", "Autorizador_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Autorizador_Id))
                .OrdenBy(New TField("AE", "Consecutivo"), TipoOrden.Ascendente)
                If .Open Then
                    If .RowCount > 0 Then
                        'INICIO | OBTENIENDO REGISTROS
                        For Each _Registro As DataRow In .Data.Rows
                            _RegistroTemporal = New ListaAutorizadorTarjetaErrores
                            With _RegistroTemporal
                                .Autorizador_Id = _Registro("Autorizador_Id")
                                ' Error id and message pass through ToString, so a DBNull there
                                ' becomes text instead of failing, while Autorizador_Id is
                                ' assigned as read.
                                .Autorizador_Error_Id = _Registro("Autorizador_Error_Id").ToString
                                .Autorizador_Error_Mensaje = _Registro("Autorizador_Error_Mensaje").ToString
                            End With
                            _Tabla.Add(_RegistroTemporal)
                        Next
                        'FIN | OBTENIENDO REGISTROS
                    End If
                Else
                    Throw New Exception(.MSG_Error)
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _Tabla = Nothing
        End Try
        'TERMINO | RETORNO DE VALORES
        Return _Tabla
    End Function

    ''' <summary>
    ''' Requires the ListKey result in _Data.Tables(0) with at least one row. Only
    ''' Autorizador_Nombre is guarded against DBNull; the other columns are assigned directly, so
    ''' any error here ends in ListKey's Catch.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        Me._Cols.Initialize()
        With Me._Data.Tables(0).Rows(0)
            Me._Cols.Emp_Id = .Item("Emp_Id")
            Me._Cols.Autorizador_Id = .Item("Autorizador_Id")
            ' IIf evaluates both branches before choosing, which does no harm here because both
            ' are plain reads of the same cell.
            Me._Cols.Autorizador_Nombre = IIf(Not IsDBNull(.Item("Autorizador_Nombre")), .Item("Autorizador_Nombre"), "")
            Me._Cols.Autorizador_Codigo = .Item("Autorizador_Codigo")
            Me._Cols.Activo = .Item("Autorizador_Activo")
            Me._Cols.Consecutivo = .Item("Consecutivo")
            Me._Cols.TerminalOperacion = .Item("Autorizador_Terminal_Operacion")
            Me._Cols.Cierre_Automatico = .Item("Autorizador_Cierre_Automatico")
            Me._Cols.Monto_Minimo_Voucher = .Item("Autorizador_Monto_Minimo_Voucher")
        End With
    End Sub

    ''' <summary>
    ''' Next identifier is MAX(Autorizador_Id) + 1 within the company in Col.Emp_Id, so numbering
    ''' restarts per company. For example, a highest Id of 7 gives 8. A company with no rows yields
    ''' a NULL maximum and returns 1, and a query that fails to open raises its error.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim qNext As New TQuery(Me._Transaccion.Conexion)
        qNext.Selected(New TMax(New TField("A", "Autorizador_Id"), "Maximo"))
        qNext.From(New TFrom("Autorizador_Tarjeta", "A", True))
        qNext.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
        If qNext.Open Then
            ' An aggregate without grouping returns exactly one row, even for a company with no
            ' rows, so Rows(0) always exists and only its value needs checking.
            If IsDBNull(qNext.Data.Rows(0)("Maximo")) Then
                Return 1
            Else
                Return qNext.Data.Rows(0)("Maximo") + 1
            End If
        End If
        Throw New Exception(qNext.MSG_Error)
    End Function

End Class
