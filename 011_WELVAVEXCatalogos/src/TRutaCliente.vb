' Maintains the INV_Ruta_Cliente table, which links customers to routes within a company and
' stores each customer's visiting position (Ruta_Orden) and a default-route flag. Most methods
' build their SQL from the keys in the _Cols record (Emp_id, Ruta_id, Cliente_id), so callers set
' those through Col before calling a write, a read or a move. Reads replace the inherited _Data
' set with their result as its only table, and ListKey then copies the first row back into _Cols
' through Record_Load. Actualizar_Clientes reconciles a route's whole customer list in one
' transaction by calling Consultar_Clientes, then Verificar_Default for each incoming row, then
' Eliminar_Clientes_Excluidos. Subir_Nivel and Bajar_Nivel swap a customer's position with its
' neighbour. Failures are logged with Save_Msg and kept in _MsgError, and most methods report them
' as False rather than throwing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Public Class TRutaCliente
    Inherits TManagerTable

    ''' <summary>
    ''' Working record whose key fields feed the WHERE clauses of nearly every command here.
    ''' Record_Load overwrites it, and Initialize resets it after an empty ListKey, after every
    ''' successful List and after a miss in ListKeyXOrden.
    ''' </summary>
    Private _Cols As New TRegRutaCliente

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    ''' <summary>
    ''' Callers fill the keys here before calling any method, and they read back the row that
    ''' ListKey loaded.
    ''' </summary>
    Public Property Col As TRegRutaCliente
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegRutaCliente)
            _Cols = value
        End Set
    End Property
    ''' <summary>
    ''' Writes one row taken entirely from _Cols, including its Orden, and stamps the update date
    ''' with the client clock (Now). Unlike Insert_unitario, it does not compute a position and does
    ''' not clear default flags elsewhere.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim sSql As New TInsert(_Transaccion.Conexion)

            sSql.Table = "INV_Ruta_Cliente"

            sSql.Into("Emp_id", New TValue(_Cols.Emp_id))
            sSql.Into("Ruta_id", New TValue(_Cols.Ruta_id))
            sSql.Into("Cliente_id", New TValue(_Cols.Cliente_id))
            sSql.Into("Ruta_Orden", New TValue(_Cols.Orden))
            sSql.Into("Ruta_Default", New TValue(_Cols.Ruta_Default))
            sSql.Into("Ruta_Fec_Actualizacion", New TValue(Now))


            ' On failure the builder's message is both logged and kept in _MsgError, so a caller
            ' that gets False can read the reason.
            If sSql.Execute Then
                Return True
            Else
                Save_Msg(Me, sSql.MSG_Error, "Insert")
                _MsgError = sSql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Changes only the position, the default flag and the date. The three key columns appear only
    ''' in the WHERE clause, so this method cannot move a link to another route or customer.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim sSql As New TUpdate(_Transaccion.Conexion)

            sSql.Table = "INV_Ruta_Cliente"

            sSql.SetValue("Ruta_Orden", New TValue(_Cols.Orden))
            sSql.SetValue("Ruta_Default", New TValue(_Cols.Ruta_Default))
            sSql.SetValue("Ruta_Fec_Actualizacion", New TValue(Now))
            sSql.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            sSql.Where(New TField("Ruta_id"), OperadoresFiltros.Igual, New TValue(_Cols.Ruta_id))
            sSql.Where(New TField("Cliente_id"), OperadoresFiltros.Igual, New TValue(_Cols.Cliente_id))

            If sSql.Execute Then
                Return True
            Else
                Save_Msg(Me, sSql.MSG_Error, "Modify")
                _MsgError = sSql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes the single link named by the three keys in _Cols and leaves the remaining positions
    ''' in the route as they are.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try

            Dim sSql As New TDelete(_Transaccion.Conexion)

            sSql.Table = "INV_Ruta_Cliente"
            sSql.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            sSql.Where(New TField("Ruta_id"), OperadoresFiltros.Igual, New TValue(_Cols.Ruta_id))
            sSql.Where(New TField("Cliente_id"), OperadoresFiltros.Igual, New TValue(_Cols.Cliente_id))

            If sSql.Execute Then
                Return True
            Else
                Save_Msg(Me, sSql.MSG_Error, "Remove")
                _MsgError = sSql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Reads the full row for the key in _Cols. On a hit it replaces _Data and lets Record_Load
    ''' copy the row into _Cols, so Orden and Ruta_Default now hold database values, which
    ''' Subir_Nivel and Bajar_Nivel rely on. On no rows it sets _Eof and "No hay datos" and
    ''' initializes _Cols, so the keys are cleared as well and must be set again.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try

            Dim sSql As New TQuery(_Transaccion.Conexion)

            sSql.Selected(New TField("A", "Emp_id"))
            sSql.Selected(New TField("A", "Ruta_id"))
            sSql.Selected(New TField("A", "Cliente_id"))
            sSql.Selected(New TField("A", "Ruta_Orden"))
            sSql.Selected(New TField("A", "Ruta_Default"))
            sSql.Selected(New TField("A", "Ruta_Fec_Actualizacion"))

            sSql.From(New TFrom("INV_Ruta_Cliente", "A", True))

            sSql.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            sSql.Where(New TField("A", "Ruta_id"), OperadoresFiltros.Igual, New TValue(_Cols.Ruta_id))
            sSql.Where(New TField("A", "Cliente_id"), OperadoresFiltros.Igual, New TValue(_Cols.Cliente_id))

            If sSql.Open Then
                If sSql.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(sSql.Data)

                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, sSql.MSG_Error, "ListKey")
                _MsgError = sSql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Param is not read. The filter uses the three keys in _Cols. The method returns True even
    ''' when nothing matches, with _Eof telling whether rows came back. Because _Cols is initialized
    ''' afterwards, a second call without setting new keys filters on the initialized values.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try

            Dim sSql As New TQuery(_Transaccion.Conexion)

            sSql.Selected(New TField("A", "Emp_id"))
            sSql.Selected(New TField("A", "Ruta_id"))
            sSql.Selected(New TField("A", "Cliente_id"))
            sSql.Selected(New TField("A", "Ruta_Orden"))

            sSql.From(New TFrom("INV_Ruta_Cliente", "A", True))

            sSql.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            sSql.Where(New TField("A", "Ruta_id"), OperadoresFiltros.Igual, New TValue(_Cols.Ruta_id))
            sSql.Where(New TField("A", "Cliente_id"), OperadoresFiltros.Igual, New TValue(_Cols.Cliente_id))

            If sSql.Open Then
                _Eof = sSql.RowCount <= 0
                Clear()
                _Data.Tables.Add(sSql.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, sSql.MSG_Error, "List")
                _MsgError = sSql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Unlike List, it filters on Param.Empresa and Param.Ruta, so it returns every customer of one
    ''' route as records. Ruta_Default is not selected and stays at the record's default value.
    ''' There is no ORDER BY, so the list order is whatever the database returns. A failed query
    ''' ends in Nothing, not an empty list.
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegRutaCliente)
        Try

            Dim sSql As New TQuery(_Transaccion.Conexion)
            Dim lstResultado As New List(Of TRegRutaCliente)

            sSql.Selected(New TField("A", "Emp_id"))
            sSql.Selected(New TField("A", "Ruta_id"))
            sSql.Selected(New TField("A", "Cliente_id"))
            sSql.Selected(New TField("A", "Ruta_Orden"))

            sSql.From(New TFrom("INV_Ruta_Cliente", "A", True))

            sSql.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            sSql.Where(New TField("A", "Ruta_id"), OperadoresFiltros.Igual, New TValue(Param.Ruta))

            If sSql.Open Then
                ' Casting the rows to Object makes A late-bound, so A("Emp_id") resolves at run
                ' time to the DataRow column indexer, and each column value is converted to the
                ' record's field type on assignment.
                lstResultado = sSql.Data.Rows.Cast(Of Object).Select(Function(A) New TRegRutaCliente With {.Emp_id = A("Emp_id"), _
                                                                                                    .Ruta_id = A("Ruta_id"), _
                                                                                                    .Cliente_id = A("Cliente_id"), _
                                                                                                    .Orden = A("Ruta_Orden")}).ToList
            Else
                Throw New Exception(sSql.MSG_Error)
            End If

            Return lstResultado
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Next visiting position in the route: MAX(Ruta_Orden) + 1. An empty route yields NULL and so
    ''' 1. A failed query raises its error.
    ''' </summary>
    Public Function GetNext_Identity_Unitario() As Long

        Dim sSql As New TQuery(_Transaccion.Conexion)

        sSql.Selected(New TMax(New TField("A", "Ruta_orden"), "Maximo"))
        sSql.From(New TFrom("INV_Ruta_Cliente", "A", True))
        sSql.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
        sSql.Where(New TField("A", "Ruta_id"), OperadoresFiltros.Igual, New TValue(_Cols.Ruta_id))

        If sSql.Open Then
            ' An aggregate query without GROUP BY returns exactly one row even when nothing
            ' matches, so Rows(0) exists and only its value can be NULL.
            If IsDBNull(sSql.Data.Rows(0)("Maximo")) Then
                Return 1
            Else
                ' Gaps are not filled. For stored positions 1, 2 and 4, MAX is 4 and the new
                ' position is 5.
                Return sSql.Data.Rows(0)("Maximo") + 1
            End If
        End If

        Throw New Exception(sSql.MSG_Error)

    End Function
    ''' <summary>
    ''' pDatos.Tables(0) must carry the columns Id, Orden and Ruta_Default, which are the names
    ''' Consultar_Clientes gives the stored rows. For each incoming row, the method clears the
    ''' customer's other default flags, updates a stored row whose Id matches, or inserts a new row.
    ''' It then deletes stored customers missing from pDatos and commits. Every write failure rolls
    ''' the whole transaction back.
    ''' </summary>
    Public Function Actualizar_Clientes(ByVal pDatos As DataSet) As Boolean
        Try
            _Transaccion.BeginTransaction()

            Dim sSql_Ins As New TInsert(_Transaccion.Conexion)
            Dim sSql_Upd As New TUpdate(_Transaccion.Conexion)

            ' Starts True and is set back to True at the end of each matched row, so every
            ' incoming row counts as new until a stored row with the same Id is found.
            Dim blnInsertar As Boolean = True

            If Consultar_Clientes() Then

                Dim drActual As DataRow = Nothing
                Dim drNuevo As DataRow = Nothing

                For Each drNuevo In pDatos.Tables(0).Rows

                    ' Runs before the match search. It clears this customer's flag in every route,
                    ' including this one, so the update or insert below has to write the flag back
                    ' for this route.
                    If Not Verificar_Default(drNuevo) Then
                        Throw New Exception(_MsgError)
                    End If

                    If _Data.Tables(0).Rows.Count > 0 Then

                        For Each drActual In _Data.Tables(0).Rows

                            If drNuevo("Id") = drActual("Id") Then
                                blnInsertar = False

                                ' A row with an unchanged position is skipped unless it is flagged
                                ' default, because Verificar_Default has just cleared that flag.
                                ' For example, stored Orden 3 with incoming Orden 3 and
                                ' Ruta_Default True is updated to restore the flag, while the same
                                ' row with False is not written.
                                If drNuevo("Orden") <> drActual("Orden") OrElse drNuevo("Ruta_Default") Then
                                    sSql_Upd.Table = "INV_Ruta_Cliente"
                                    sSql_Upd.SetValue("Ruta_Orden", New TValue(drNuevo("Orden")))
                                    sSql_Upd.SetValue("Ruta_Fec_Actualizacion", New TValue(Now))
                                    sSql_Upd.SetValue("Ruta_Default", New TValue(drNuevo("Ruta_Default")))

                                    sSql_Upd.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                                    sSql_Upd.Where(New TField("Ruta_id"), OperadoresFiltros.Igual, New TValue(_Cols.Ruta_id))
                                    sSql_Upd.Where(New TField("Cliente_id"), OperadoresFiltros.Igual, New TValue(drNuevo("Id")))

                                    If sSql_Upd.Execute Then
                                        ' The same builder is reused for every row. Clear drops
                                        ' the previous table, values and WHERE conditions so they
                                        ' do not pile up on the next update.
                                        sSql_Upd.Clear()
                                    Else
                                        Save_Msg(Me, sSql_Upd.MSG_Error, "Actualizar_Clientes")
                                        _MsgError = sSql_Upd.MSG_Error
                                        ' The rollback undoes the earlier updates, inserts and
                                        ' flag clears of this call before returning.
                                        _Transaccion.RollBack()
                                        Return False
                                    End If

                                End If
                                Exit For
                            End If
                        Next
                    End If

                    If blnInsertar Then
                        sSql_Ins.Table = "INV_Ruta_Cliente"
                        sSql_Ins.Into("Emp_Id", New TValue(_Cols.Emp_id))
                        sSql_Ins.Into("Ruta_id", New TValue(_Cols.Ruta_id))
                        sSql_Ins.Into("Cliente_Id", New TValue(drNuevo("Id")))
                        sSql_Ins.Into("Ruta_Orden", New TValue(drNuevo("Orden")))
                        sSql_Ins.Into("Ruta_Fec_Actualizacion", New TValue(Now))
                        sSql_Ins.Into("Ruta_Default", New TValue(drNuevo("Ruta_Default")))

                        If sSql_Ins.Execute Then
                            ' Resets the reused insert builder so the next row starts with no
                            ' columns.
                            sSql_Ins.Clear()
                        Else
                            Save_Msg(Me, sSql_Ins.MSG_Error, "Actualizar_Clientes")
                            _MsgError = sSql_Ins.MSG_Error
                            _Transaccion.RollBack()
                            Return False
                        End If
                    Else
                        blnInsertar = True
                    End If

                Next

                ' _Data still holds the list read before the loop, so customers inserted in this
                ' call are not delete candidates.
                If Not Eliminar_Clientes_Excluidos(pDatos) Then
                    Throw New Exception(_MsgError)
                End If

                _Transaccion.Commit()
                Return True
            Else
                ' When the current list cannot be read, nothing has been written yet. The empty
                ' transaction is committed and False is returned with Consultar_Clientes' message.
                _Transaccion.Commit()
                Return False
            End If
        Catch ex As Exception
            ' Also catches the exceptions thrown when Verificar_Default or
            ' Eliminar_Clientes_Excluidos report failure, so those cases roll back too.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Appends the customer in _Cols at the end of its route and ignores _Cols.Orden. It opens no
    ''' transaction of its own, so the flag clear and the insert run as two separate statements.
    ''' </summary>
    Public Function Insert_unitario() As Boolean
        Try
            Dim sSql_Upd As New TUpdate(_Transaccion.Conexion)

            sSql_Upd.Table = "INV_Ruta_Cliente"

            ' When this row is the default, clears the default flag of this customer's rows in
            ' every route. Other customers in this route are not touched.
            sSql_Upd.SetValue("Ruta_Default", New TValue(False))
            sSql_Upd.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            sSql_Upd.Where(New TField("Cliente_id"), OperadoresFiltros.Igual, New TValue(_Cols.Cliente_id))

            ' AndAlso means the flag-clearing update runs only when the new row is the default.
            ' For a non-default row the builder is prepared but never executed.
            If _Cols.Ruta_Default AndAlso Not sSql_Upd.Execute Then
                Save_Msg(Me, sSql_Upd.MSG_Error, "Update")
                _MsgError = sSql_Upd.MSG_Error
                Return False
            End If

            Dim sSql As New TInsert(_Transaccion.Conexion)

            sSql.Table = "INV_Ruta_Cliente"
            sSql.Into("Emp_Id", New TValue(_Cols.Emp_id))
            ' The position is read before the insert. With positions 1 to 4 already in the route,
            ' the new customer gets 5. If that query fails, its exception lands in the catch below
            ' and the method returns False.
            sSql.Into("Ruta_Orden", New TValue(GetNext_Identity_Unitario()))
            sSql.Into("Ruta_id", New TValue(_Cols.Ruta_id))
            sSql.Into("Cliente_id", New TValue(_Cols.Cliente_id))
            sSql.Into("Ruta_Default", New TValue(_Cols.Ruta_Default))
            sSql.Into("Ruta_Fec_Actualizacion", New TValue(Now))

            If sSql.Execute Then
                Return True
            Else
                Save_Msg(Me, sSql.MSG_Error, "Insert")
                _MsgError = sSql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Rewrites only Ruta_Orden for each row of pDs.Tables(0), which must have Orden, Ruta_id and
    ''' Cliente_id columns. The company comes from pEmp_Id and the route from each row, so one call
    ''' may touch several routes. It stops at the first failure, and rows already written stay
    ''' changed.
    ''' </summary>
    Public Function Modify_Unitario(ByVal pEmp_Id As Integer, ByVal pDs As DataSet) As Boolean
        Try
            Dim sSql As New TUpdate(_Transaccion.Conexion)

            For Each dr As DataRow In pDs.Tables(0).Rows
                ' Clearing at the top of each pass keeps the previous row's WHERE conditions out
                ' of this update.
                sSql.Clear()
                sSql.Table = "INV_Ruta_Cliente"
                sSql.SetValue("Ruta_Orden", New TValue(dr("Orden")))
                sSql.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
                sSql.Where(New TField("Ruta_id"), OperadoresFiltros.Igual, New TValue(dr("Ruta_id")))
                sSql.Where(New TField("Cliente_id"), OperadoresFiltros.Igual, New TValue(dr("Cliente_id")))

                If Not sSql.Execute Then
                    Save_Msg(Me, sSql.MSG_Error, "Modificar")
                    _MsgError = sSql.MSG_Error
                    Return False
                End If
            Next


            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Moves the customer in _Cols one position earlier by swapping with the row before it. For
    ''' example, a customer at 3 becomes 2 and the customer at 2 becomes 3. It returns False without
    ''' writing when ListKey finds no row.
    ''' </summary>
    Public Function Subir_Nivel() As Boolean
        Try
            If ListKey() Then
                Dim Actual As Integer = _Cols.Orden
                Dim Siguiente As Integer = Actual - 1

                ' Searches by the Emp_id and Ruta_id in _Cols, so it must follow ListKey. On a hit
                ' it leaves _Cols untouched, and the update below still targets the current
                ' customer.
                Dim pId As TRegRutaCliente = ListKeyXOrden(Siguiente)

                Dim sSql As New TUpdate(_Transaccion.Conexion)

                sSql.Table = "INV_Ruta_Cliente"

                ' The current row moves first, so for a moment both rows hold the same position.
                ' Modificar_Orden finds the neighbour by Ruta_id and Cliente_id rather than by
                ' position, so the shared value does not affect which row it updates.
                sSql.SetValue("Ruta_Orden", New TValue(Siguiente))
                sSql.SetValue("Ruta_Fec_Actualizacion", New TField("Getdate()"))

                sSql.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                sSql.Where(New TField("Ruta_id"), OperadoresFiltros.Igual, New TValue(_Cols.Ruta_id))
                sSql.Where(New TField("Cliente_id"), OperadoresFiltros.Igual, New TValue(_Cols.Cliente_id))


                If Not sSql.Execute Then
                    Throw New Exception(sSql.MSG_Error)
                End If

                If Not Modificar_Orden(Actual, pId) Then
                    Throw New Exception(_MsgError)
                End If

                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Subir_Nivel")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Mirror of Subir_Nivel that moves the customer one position later. For example, a customer at
    ''' 3 becomes 4 and the customer at 4 becomes 3.
    ''' </summary>
    Public Function Bajar_Nivel() As Boolean
        Try
            If ListKey() Then

                Dim Actual As Integer = _Cols.Orden
                Dim Siguiente As Integer = Actual + 1

                Dim pId As TRegRutaCliente = ListKeyXOrden(Siguiente)

                Dim sSql As New TUpdate(_Transaccion.Conexion)

                sSql.Table = "INV_Ruta_Cliente"

                sSql.SetValue("Ruta_Orden", New TValue(Siguiente))
                sSql.SetValue("Ruta_Fec_Actualizacion", New TField("Getdate()"))

                sSql.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                sSql.Where(New TField("Ruta_id"), OperadoresFiltros.Igual, New TValue(_Cols.Ruta_id))
                sSql.Where(New TField("Cliente_id"), OperadoresFiltros.Igual, New TValue(_Cols.Cliente_id))


                If Not sSql.Execute Then
                    Throw New Exception(sSql.MSG_Error)
                End If

                If Not Modificar_Orden(Actual, pId) Then
                    Throw New Exception(_MsgError)
                End If

                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Bajar_Nivel")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Finds the customer at position pOrden in the company and route of _Cols. It never returns
    ''' Nothing. On no row, a failed query or an exception it returns an empty record, and only _Eof
    ''' or _MsgError tell these cases apart. Emp_Id is selected but not copied into the result.
    ''' </summary>
    Public Function ListKeyXOrden(ByVal pOrden As Integer) As TRegRutaCliente
        Dim Reg As New TRegRutaCliente

        Try

            Dim sSql As New TQuery(_Transaccion.Conexion)

            sSql.Selected(New TField("A", "Emp_Id"))
            sSql.Selected(New TField("A", "Ruta_id"))
            sSql.Selected(New TField("A", "Cliente_id"))
            sSql.Selected(New TField("A", "Ruta_Orden"))

            sSql.From(New TFrom("INV_Ruta_Cliente", "A", True))

            sSql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            sSql.Where(New TField("A", "Ruta_Orden"), OperadoresFiltros.Igual, New TValue(pOrden))
            sSql.Where(New TField("A", "Ruta_id"), OperadoresFiltros.Igual, New TValue(_Cols.Ruta_id))

            If sSql.Open Then
                If sSql.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(sSql.Data)
                    ' Only the first row is used. If several customers share a position, which one
                    ' comes back depends on the database's row order.
                    Dim dr As DataRow = _Data.Tables(0).Rows(0)
                    Reg.Ruta_id = dr("Ruta_id")
                    Reg.Cliente_id = dr("Cliente_id")
                    Reg.Orden = dr("Ruta_Orden")
                    dr = Nothing
                    Return Reg
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return Reg
                End If
            Else
                Save_Msg(Me, sSql.MSG_Error, "ListKeyXOrden")
                _MsgError = sSql.MSG_Error
                Return Reg
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Reg
        End Try
    End Function
    ''' <summary>
    ''' Deletes the link named by the parameters, not by _Cols, and then writes the positions given
    ''' in pDs the same way Modify_Unitario does. The positions come from pDs as given; none are
    ''' computed here. If a later update fails, the delete has already run.
    ''' </summary>
    Public Function Eliminar_Unitario(ByVal pEmp_Id As Integer, ByVal pRuta_id As Long, ByVal pCliente_id As Integer, ByVal pDs As DataSet) As Boolean
        Try

            Dim sSql As New TDelete(_Transaccion.Conexion)

            sSql.Table = "INV_Ruta_Cliente"
            sSql.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            sSql.Where(New TField("Ruta_id"), OperadoresFiltros.Igual, New TValue(pRuta_id))
            sSql.Where(New TField("Cliente_id"), OperadoresFiltros.Igual, New TValue(pCliente_id))

            If Not sSql.Execute Then
                Save_Msg(Me, sSql.MSG_Error, "Remove")
                _MsgError = sSql.MSG_Error
                Return False
            End If

            Dim sSql_Actualizar As New TUpdate(_Transaccion.Conexion)

            For Each dr As DataRow In pDs.Tables(0).Rows
                sSql_Actualizar.Clear()
                sSql_Actualizar.Table = "INV_Ruta_Cliente"
                sSql_Actualizar.SetValue("Ruta_Orden", New TValue(dr("Orden")))
                sSql_Actualizar.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
                sSql_Actualizar.Where(New TField("Ruta_id"), OperadoresFiltros.Igual, New TValue(dr("Ruta_id")))
                sSql_Actualizar.Where(New TField("Cliente_id"), OperadoresFiltros.Igual, New TValue(dr("Cliente_id")))

                If Not sSql_Actualizar.Execute Then
                    Save_Msg(Me, sSql_Actualizar.MSG_Error, "Modificar")
                    _MsgError = sSql_Actualizar.MSG_Error
                    Return False
                End If
            Next


            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Replaces _Data with its result as the only table. Actualizar_Clientes and
    ''' Eliminar_Clientes_Excluidos read it as Tables(0).
    ''' </summary>
    Public Function Consultar_Clientes() As Boolean
        Try

            Dim sSql As New TQuery(_Transaccion.Conexion)

            ' The aliases Id and Orden are the column names that Actualizar_Clientes and
            ' Eliminar_Clientes_Excluidos compare against the incoming rows.
            sSql.Selected(New TField("A", "Cliente_Id", "Id"))
            sSql.Selected(New TField("B", "Cliente_Nombre", "Nombre"))
            sSql.Selected(New TField("A", "Ruta_Orden", "Orden"))
            sSql.Selected(New TField("A", "Ruta_Default"))

            sSql.From(New TFrom("INV_Ruta_Cliente", "A", True))
            ' The two WHERE conditions below join the two tables on company and customer. A link
            ' whose customer has no Cliente row is left out of the result.
            sSql.From(New TFrom("Cliente", "B", True))

            sSql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            sSql.Where(New TField("A", "Ruta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Ruta_id))
            sSql.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            sSql.Where(New TField("B", "Cliente_Id"), OperadoresFiltros.Igual, New TField("A", "Cliente_Id"))

            sSql.OrdenBy(New TField("A", "Ruta_Orden"), TipoOrden.Ascendente)

            If sSql.Open Then
                Clear()
                _Data.Tables.Add(sSql.Data)
                Return True
            Else
                Save_Msg(Me, sSql.MSG_Error, "Consultar_Clientes")
                _MsgError = sSql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Works the other way from Consultar_Clientes. It lists every route that holds Param.Cliente
    ''' in Param.Empresa, with the route name, for routes whose Ruta_Estado is 1, ordered by the
    ''' customer's position in each route. It returns True even for zero rows and sets _Eof
    ''' accordingly.
    ''' </summary>
    Public Function List_x_Cliente(ByVal Param As ParamFilter) As Boolean
        Try

            Dim sSql As New TQuery(_Transaccion.Conexion)

            sSql.Selected(New TField("A", "Ruta_id", "Id"))
            sSql.Selected(New TField("A", "Ruta_Nombre", "Nombre"))
            sSql.Selected(New TField("B", "Ruta_Default"))

            sSql.From(New TFrom("INV_Ruta", "A", True))
            sSql.From(New TFrom("INV_Ruta_Cliente", "B", True))

            sSql.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("B", "Emp_id"))
            sSql.Where(New TField("A", "Ruta_id"), OperadoresFiltros.Igual, New TField("B", "Ruta_id"))

            sSql.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            sSql.Where(New TField("B", "Cliente_id"), OperadoresFiltros.Igual, New TValue(Param.Cliente))
            sSql.Where(New TField("A", "Ruta_Estado"), OperadoresFiltros.Igual, New TValue(1))
            sSql.OrdenBy("B", "Ruta_Orden", TipoOrden.Ascendente)

            If sSql.Open Then
                _Eof = sSql.RowCount <= 0
                Clear()
                _Data.Tables.Add(sSql.Data)
                _MsgError = ""
                Return True
            Else
                Save_Msg(Me, sSql.MSG_Error, "List_x_Cliente")
                _MsgError = sSql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Copies the first row of _Data.Tables(0) into _Cols. It needs Emp_id, Ruta_id, Cliente_id,
    ''' Ruta_Orden and Ruta_Default, all of which ListKey selects. The List result has no
    ''' Ruta_Default column.
    ''' </summary>
    Protected Overrides Sub Record_Load()

        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_id = .Item("Emp_id")
            _Cols.Ruta_id = .Item("Ruta_id")
            _Cols.Cliente_id = .Item("Cliente_id")
            _Cols.Orden = .Item("Ruta_Orden")
            _Cols.Ruta_Default = .Item("Ruta_Default")
        End With

    End Sub
    ''' <summary>
    ''' Next route number for the customer: MAX(Ruta_id) + 1 over that customer's rows, e.g. routes
    ''' 2 and 5 give 6. No rows give 1; a failed query raises its error.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim sSql As New TQuery(_Transaccion.Conexion)

        sSql.Selected(New TMax(New TField("A", "Ruta_id"), "Maximo"))
        sSql.From(New TFrom("INV_Ruta_Cliente", "A", True))
        sSql.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
        sSql.Where(New TField("A", "Cliente_id"), OperadoresFiltros.Igual, New TValue(_Cols.Cliente_id))

        If sSql.Open Then
            If IsDBNull(sSql.Data.Rows(0)("Maximo")) Then
                Return 1
            Else
                Return sSql.Data.Rows(0)("Maximo") + 1
            End If
        End If

        Throw New Exception(sSql.MSG_Error)

    End Function
    ''' <summary>
    ''' Gives the neighbour found by ListKeyXOrden the mover's old position. Errors are turned into
    ''' False with _MsgError set, and Subir_Nivel and Bajar_Nivel rethrow them.
    ''' </summary>
    Private Function Modificar_Orden(ByVal pOrdenActual As Integer, ByVal pId As TRegRutaCliente) As Boolean
        Try
            Dim sSql As New TUpdate(_Transaccion.Conexion)

            sSql.Table = "INV_Ruta_Cliente"

            sSql.SetValue("Ruta_Orden", New TValue(pOrdenActual))
            sSql.SetValue("Ruta_Fec_Actualizacion", New TField("Getdate()"))

            sSql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            sSql.Where(New TField("Ruta_id"), OperadoresFiltros.Igual, New TValue(pId.Ruta_id))
            sSql.Where(New TField("Cliente_id"), OperadoresFiltros.Igual, New TValue(pId.Cliente_id))

            If Not sSql.Execute Then
                Throw New Exception(sSql.MSG_Error)
            End If

            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Modificar_Orden")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' For a default row, clears the flag on all of that customer's rows in the company across
    ''' every route, because there is no Ruta_id condition. Non-default rows cause no write. Unlike
    ''' the other methods it does not call Save_Msg and only sets _MsgError, which
    ''' Actualizar_Clientes turns into an exception.
    ''' </summary>
    Private Function Verificar_Default(ByVal pDrActual As DataRow) As Boolean
        Try

            Dim sSql As New TUpdate(_Transaccion.Conexion)

            ' Se supone que solo va a existir un solo registro que sea default. Entonces le quito el estado al resto
            If pDrActual("Ruta_Default") Then
                sSql.Table = "Inv_Ruta_Cliente"
                sSql.SetValue("Ruta_Default", New TValue(False))
                sSql.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                sSql.Where(New TField("Cliente_id"), OperadoresFiltros.Igual, New TValue(pDrActual("Id")))
                If Not sSql.Execute Then
                    _MsgError = sSql.MSG_Error
                    Return False
                End If
            End If
            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Deletes from the route every stored customer whose Id is missing from pDatos. For example,
    ''' stored Ids 10, 20 and 30 with incoming Ids 10 and 30 delete only 20. Each stored row is
    ''' checked against every incoming row.
    ''' </summary>
    Private Function Eliminar_Clientes_Excluidos(ByVal pDatos As DataSet) As Boolean
        Try

            Dim sSql As New TDelete(_Transaccion.Conexion)
            Dim blnEliminar As Boolean = True

            If Not IsNothing(_Data.Tables(0)) Then
                Dim drActual As DataRow = Nothing
                Dim drNuevo As DataRow = Nothing

                For Each drActual In _Data.Tables(0).Rows
                    ' Si la consulta es mayor a cero filas entonces hay datos que revisar

                    If _Data.Tables(0).Rows.Count > 0 Then

                        For Each drNuevo In pDatos.Tables(0).Rows

                            If drNuevo("Id") = drActual("Id") Then
                                blnEliminar = False
                                Exit For
                            End If
                        Next

                    End If
                    ' Si es True, entonces se debe de eliminar
                    If blnEliminar Then
                        sSql.Table = "INV_Ruta_Cliente"
                        sSql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                        sSql.Where(New TField("Ruta_id"), OperadoresFiltros.Igual, New TValue(_Cols.Ruta_id))
                        sSql.Where(New TField("Cliente_Id"), OperadoresFiltros.Igual, New TValue(drActual("Id")))

                        If sSql.Execute Then
                            ' Resets the reused delete builder so the next customer's WHERE
                            ' conditions start empty.
                            sSql.Clear()
                        Else
                            Save_Msg(Me, sSql.MSG_Error, "Eliminar_Clientes_Excluidos")
                            _MsgError = sSql.MSG_Error
                            Return False
                        End If
                    Else
                        ' Sets the flag back after a kept row so that the next stored row starts
                        ' as a delete candidate.
                        blnEliminar = True
                    End If
                Next
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
End Class
