' Reads and writes rows of COMI_Comision_X_Vendedor, which pair a company, branch, commission and
' seller with cash and credit percentages, using the query builders of the data access layer. The
' _Cols record holds the current key: ListKey fills it through Record_Load, and Modify and Remove
' read it as their four-column filter. Insert and Insert_List replace a whole
' company/branch/commission group inside one transaction. They first call EliminarRangos to delete
' the group named by _Cols, then insert the new rows, and they commit only if every step succeeds.
' List loads a joined grid into _Data, and its column aliases are the names Insert reads back.
' Failures are left in _MsgError and usually logged with Save_Msg, and the methods signal them by
' returning False or Nothing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES.Metodos
Public Class TComision_X_Vendedor : Inherits TManagerTable

    ''' <summary>
    ''' Current record. Modify, Remove and EliminarRangos filter by its key values, and Insert takes
    ''' only Emp_Id from it, so it must describe the target group before any write.
    ''' </summary>
    Private _Cols As New TRegComision_X_Vendedor
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Assigning a new record changes which rows later Modify, Remove, Insert and Insert_List calls
    ''' affect.
    ''' </summary>
    Public Property Col() As TRegComision_X_Vendedor
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegComision_X_Vendedor)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Saves the grid rows in _Data.Tables(0), which must carry List's aliased columns. Example:
    ''' _Cols holds company 1, branch 2, commission 5, and the grid has rows for sellers 10 and 11.
    ''' Every row of group 1/2/5 is deleted, then two rows are inserted, each with company 1 and the
    ''' branch and commission read from its own grid row.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            ' The transaction starts before the delete, so a failed insert also undoes the
            ' deletion.
            _Transaccion.BeginTransaction()
            If EliminarRangos() Then
                ' With an empty grid the group stays deleted and the commit below still runs.
                If _Data.Tables(0).Rows.Count > 0 Then
                    ' One TInsert is reused for all rows. Clear after each successful Execute
                    ' empties the previous row's values before the next row is added.
                    Dim ins As New TInsert(_Transaccion.Conexion)
                    Dim Reg As DataRow = Nothing
                    For Each Reg In _Data.Tables(0).Rows
                        With ins
                            .Table = "COMI_Comision_X_Vendedor"
                            .Into("Emp_id", New TValue(_Cols.Emp_Id))
                            .Into("Suc_Id", New TValue(Reg("Sucursal")))
                            .Into("Comision_Id", New TValue(Reg("Comisión")))
                            .Into("Vendedor_Id", New TValue(Reg("Vendedor")))
                            .Into("Porcentaje_Contado", New TValue(Reg("Contado")))
                            .Into("Porcentaje_Credito", New TValue(Reg("Crédito")))
                            ' Each row is stamped with the local time at which it is inserted.
                            .Into("Vendedor_Fec_Actualizacion", New TValue(Now))

                            If .Execute() Then
                                .Clear()
                            Else
                                ' Throwing sends control to the Catch block, which rolls back the
                                ' deletion and the rows already inserted.
                                Throw New Exception(.MSG_Error)
                            End If
                        End With
                    Next

                    _Transaccion.Commit()
                    Return True
                End If
                _Transaccion.Commit()
                Return True
            Else
                ' EliminarRangos has already put its message in _MsgError. Throwing it routes the
                ' failure through the rollback and the logging below.
                Throw New Exception(_MsgError)
            End If
        Catch ex As Exception
            ' Rollback comes first, so the message is recorded only after the transaction is
            ' undone.
            _Transaccion.Rollback()
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Changes only the two percentages and the timestamp of the row matched on all four key
    ''' columns of _Cols. No transaction is started here.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim Up As New TUpdate(_Transaccion.Conexion)
            With Up
                .Table = "COMI_Comision_X_Vendedor"
                .SetValue("Porcentaje_Contado", New TValue(_Cols.Contado))
                .SetValue("Porcentaje_Credito", New TValue(_Cols.Credito))
                .SetValue("Vendedor_Fec_Actualizacion", New TValue(Now))
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Comision_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Comision_Id))
                .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("Vendedor_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Vendedor_Id))
                If .Execute Then
                    Return True
                Else
                    Save_Msg(Me, .MSG_Error, "Modify")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the single row matched on all four key columns. EliminarRangos filters on three
    ''' columns and so removes every seller in the group.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim Del As New TDelete(_Transaccion.Conexion)
            With Del
                .Table = "COMI_Comision_X_Vendedor"
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Comision_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Comision_Id))
                .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("Vendedor_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Vendedor_Id))
                If .Execute Then
                    Return True
                Else
                    Save_Msg(Me, .MSG_Error, "Remove")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Exact-key lookup. When a row is found, _Data is replaced with the result and its first row
    ''' is copied into _Cols. When nothing matches, _Eof becomes True, _Cols is reset, _Data is left
    ''' as it was, and False is returned.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim Qry As New TQuery(_Transaccion.Conexion)
            With Qry
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Comision_Id"))
                .Selected(New TField("A", "Suc_Id"))
                .Selected(New TField("A", "Vendedor_Id"))
                .Selected(New TField("A", "Porcentaje_Contado"))
                .Selected(New TField("A", "Porcentaje_Credito"))
                .From(New TFrom("COMI_Comision_X_Vendedor", "A", True))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Comision_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Comision_Id))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("A", "Vendedor_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Vendedor_Id))
                If .Open Then
                    If .RowCount > 0 Then
                        _Eof = False
                        ' Clear runs before the table is added so that Tables(0) is the new
                        ' result, which Record_Load reads.
                        Clear()
                        _Data.Tables.Add(.Data)
                        Record_Load()
                        Return True
                    Else
                        _Eof = True
                        _MsgError = "No hay datos"
                        _Cols.Initialize()
                        Return False
                    End If
                Else
                    Save_Msg(Me, .MSG_Error, "ListKey")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the grid for one company, branch and commission. The left joins keep rows whose
    ''' commission or seller has no match, and the name columns then come back empty. Both joins
    ''' match on company as well as id.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try
            Dim Join As New TJoin(TTipoJoin.Left, "COMI_Comision", "B", True)
            Join.Where(New TField("B", "Comision_Id"), OperadoresFiltros.Igual, New TField("A", "Comision_Id"))
            Join.Where(New TField("B", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))

            Dim Join2 As New TJoin(TTipoJoin.Left, "Vendedor", "C", True)
            Join2.Where(New TField("C", "Vendedor_Id"), OperadoresFiltros.Igual, New TField("A", "Vendedor_Id"))
            Join2.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))

            Dim Qry As New TQuery(_Transaccion.Conexion)
            With Qry
                .Selected(New TField("A", "Emp_Id"))
                ' These aliases are the column names Insert reads from _Data, so renaming one
                ' breaks Insert.
                .Selected(New TField("A", "Suc_Id", "Sucursal"))
                .Selected(New TField("A", "Comision_Id", "Comisión"))
                .Selected(New TField("B", "Comision_Nombre", "Nombre_Comisión"))
                .Selected(New TField("A", "Vendedor_Id", "Vendedor"))
                .Selected(New TField("C", "Vendedor_Nombre", "Nombre_Vendedor"))
                .Selected(New TField("A", "Porcentaje_Contado", "Contado"))
                .Selected(New TField("A", "Porcentaje_Credito", "Crédito"))

                .From(New TFrom("COMI_Comision_X_Vendedor", "A", True))
                .From(Join)
                .From(Join2)

                ' There is no seller filter, so every seller in the group is returned.
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
                .Where(New TField("A", "Comision_Id"), OperadoresFiltros.Igual, New TValue(Param.Comision))

                If .Open Then
                    ' An empty result still returns True, with _Eof set and an empty table in
                    ' _Data.
                    _Eof = (.RowCount <= 0)
                    Clear()

                    _Data.Tables.Add(.Data)
                    _MsgError = ""
                    ' _Cols is reset, so the caller must set the group key before calling Insert.
                    _Cols.Initialize()
                    Return True
                Else
                    Save_Msg(Me, .MSG_Error, "List")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Works like Insert but takes its values from the list. The delete still uses the key in
    ''' _Cols, so _Cols must name the group before the call. Each entry's company, branch and
    ''' commission are written exactly as given.
    ''' </summary>
    Public Function Insert_List(ByVal pListaComisionVendedor As List(Of TRegComision_X_Vendedor)) As Boolean
        Try
            _Transaccion.BeginTransaction()
            If EliminarRangos() Then
                ' An empty list leaves the group deleted and commits. A Nothing list throws inside
                ' the Try block and is rolled back.
                If (pListaComisionVendedor.Count > 0) Then
                    Dim ins As New TInsert(_Transaccion.Conexion)

                    For Each reg In pListaComisionVendedor
                        With ins
                            .Table = "COMI_Comision_X_Vendedor"
                            .Into("Emp_id", New TValue(reg.Emp_Id))
                            .Into("Suc_Id", New TValue(reg.Suc_Id))
                            .Into("Comision_Id", New TValue(reg.Comision_Id))
                            .Into("Vendedor_Id", New TValue(reg.Vendedor_Id))
                            .Into("Porcentaje_Contado", New TValue(reg.Contado))
                            .Into("Porcentaje_Credito", New TValue(reg.Credito))
                            .Into("Vendedor_Fec_Actualizacion", New TValue(Now))

                            If .Execute() Then
                                .Clear()
                            Else
                                Throw New Exception(.MSG_Error)
                            End If
                        End With
                    Next

                    _Transaccion.Commit()
                    Return True
                End If
                _Transaccion.Commit()
                Return True
            Else
                Throw New Exception(_MsgError)
            End If
        Catch ex As Exception
            _Transaccion.Rollback()
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Uses the same filter as List but without joins or aliases, turning each row into a new
    ''' record. _Data and _Cols are not touched. It returns Nothing on failure, which callers can
    ''' tell apart from an empty list.
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegComision_X_Vendedor)
        Try
            Dim resultado As New List(Of TRegComision_X_Vendedor)
            Dim Qry As New TQuery(_Transaccion.Conexion)
            With Qry
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Comision_Id"))
                .Selected(New TField("A", "Suc_Id"))
                .Selected(New TField("A", "Vendedor_Id"))
                .Selected(New TField("A", "Porcentaje_Contado"))
                .Selected(New TField("A", "Porcentaje_Credito"))
                .From(New TFrom("COMI_Comision_X_Vendedor", "A", True))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
                .Where(New TField("A", "Comision_Id"), OperadoresFiltros.Igual, New TValue(Param.Comision))
                If .Open Then
                    ' The elements are cast to Object, so A("...") is resolved at run time through
                    ' the DataRow's default indexer.
                    resultado = .Data.Rows.Cast(Of Object).Select(Function(A) New TRegComision_X_Vendedor With {
                        .Comision_Id = A("Comision_Id"),
                        .Contado = A("Porcentaje_Contado"),
                        .Credito = A("Porcentaje_Credito"),
                        .Emp_Id = A("Emp_Id"),
                        .Suc_Id = A("Suc_Id"),
                        .Vendedor_Id = A("Vendedor_Id")
                     }).ToList
                Else
                    Throw New Exception(.MSG_Error)
                End If
            End With
            Return resultado
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Copies the first row of Tables(0) into a freshly reset _Cols. At least one row must exist,
    ''' which ListKey checks before calling it.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Comision_Id = .Item("Comision_Id")
            _Cols.Suc_Id = .Item("Suc_Id")
            _Cols.Vendedor_Id = .Item("Vendedor_Id")
            _Cols.Contado = .Item("Porcentaje_Contado")
            _Cols.Credito = .Item("Porcentaje_Credito")
        End With
    End Sub

    ''' <summary>
    ''' Returns a constant because the keys come from the caller rather than from a generated
    ''' number.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 1 ' En esta tabla no se Requiere
    End Function

    ''' <summary>
    ''' Deletes every seller's row for the company, branch and commission in _Cols. It does not log,
    ''' only setting _MsgError, and it relies on the caller's open transaction so the deletion can
    ''' be rolled back.
    ''' </summary>
    Protected Function EliminarRangos() As Boolean
        Try
            Dim del As New TDelete(_Transaccion.Conexion)
            With del
                .Table = "COMI_Comision_X_Vendedor"
                .Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("Comision_id"), OperadoresFiltros.Igual, New TValue(_Cols.Comision_Id))

                If .Execute() Then
                    Return True
                Else
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

End Class
