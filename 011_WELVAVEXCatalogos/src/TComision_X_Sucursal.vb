' Keeps commission ranges (minimum, maximum, percentage) per company, branch and commission in
' table COMI_Comision_X_Sucursal. List and ListKey fill the inherited _Data set, ListKey then
' copies its first row into _Cols through Record_Load, and Lista returns typed records instead.
' Writes replace a whole set: Insert and Insert_List open a transaction, delete every range for
' the company, branch and commission held in _Cols through EliminarRangos, then insert the new
' rows, committing only if each insert succeeds. Modify and Remove target one range by the
' four-part key of _Cols. Failures are logged through Save_Msg, stored in _MsgError and reported
' as False or Nothing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Public Class TComision_X_Sucursal
    Inherits TManagerTable
    ''' <summary>
    ''' Current record: it supplies the key for ListKey, Modify, Remove and EliminarRangos, the
    ''' company for Insert, and receives the row read by Record_Load.
    ''' </summary>
    Dim _Cols As New TRegComision_X_Sucursal
    Public Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    Public Property Col As TRegComision_X_Sucursal
        Get
            Return _Cols
        End Get
        Set(value As TRegComision_X_Sucursal)
            _Cols = value
        End Set
    End Property

    Public Overrides Function Insert() As Boolean
        Try
            ' The delete and all inserts share this transaction, so a failed insert rolls back the
            ' delete too and the old ranges survive.
            _Transaccion.BeginTransaction()

            ' EliminarRangos uses the key in _Cols, so callers must set Emp_Id, Suc_Id and
            ' Comision_Id there first; List resets _Cols, so after List they must be set again.
            If EliminarRangos() = False Then
                Throw New Exception(_MsgError)
            End If

            ' With no rows the transaction still commits after the delete, so an empty table
            ' clears every range for the key in _Cols.
            If _Data.Tables(0).Rows.Count > 0 Then
                ' One insert object serves every row; Clear after each success empties its column
                ' list before the next row is added.
                Dim ins As New TInsert(_Transaccion.Conexion)
                Dim row As DataRow = Nothing
                For Each row In _Data.Tables(0).Rows
                    ins.Table = "COMI_Comision_X_Sucursal"
                    ' The company comes from _Cols, while branch, commission and range values come
                    ' from each row under the alias names that List gives its columns (Sucursal,
                    ' Comisión, Mínimo, Máximo).
                    ins.Into("Emp_id", New AccesoDatos.TValue(_Cols.Emp_Id))
                    ins.Into("Suc_Id", New AccesoDatos.TValue(row("Sucursal")))
                    ins.Into("Comision_Id", New AccesoDatos.TValue(row("Comisión")))
                    ins.Into("Comision_Rango_Minimo", New AccesoDatos.TValue(row("Mínimo")))
                    ins.Into("Comision_Rango_Maximo", New AccesoDatos.TValue(row("Máximo")))
                    ins.Into("Porcentaje", New AccesoDatos.TValue(row("Porcentaje")))
                    ins.Into("Comision_Fec_Actualizacion", New AccesoDatos.TValue(Now))

                    If ins.Execute() = True Then
                        ins.Clear()
                    Else
                        ' Throwing sends control to the catch, which rolls back the delete and any
                        ' rows already inserted.
                        Throw New Exception(ins.MSG_Error)
                    End If
                Next
                _Transaccion.Commit()
                Return True
            Else
                _Transaccion.Commit()
                Return True
            End If

        Catch ex As Exception
            _Transaccion.Rollback()
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The filter includes the minimum, so only the range of this company, branch and commission
    ''' with that minimum gets the new maximum and percentage.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim upd As New TUpdate(_Transaccion.Conexion)
            upd.Table = "COMI_Comision_X_Sucursal"
            ' The minimum is written back with the same value used in the filter below, so this
            ' method never changes a range's minimum; only the maximum, percentage and date
            ' change.
            upd.SetValue("Comision_Rango_Minimo", New TValue(_Cols.Minimo))
            upd.SetValue("Comision_Rango_Maximo", New TValue(_Cols.Maximo))
            upd.SetValue("Porcentaje", New TValue(_Cols.Porcentaje))
            upd.SetValue("Comision_Fec_Actualizacion", New TValue(Now))
            upd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            upd.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            upd.Where(New TField("Comision_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Comision_Id))
            upd.Where(New TField("Comision_Rango_Minimo"), OperadoresFiltros.Igual, New TValue(_Cols.Minimo))
        
            If upd.Execute() = True Then
                Return True
            Else
                Save_Msg(Me, upd.MSG_Error, "Modify")
                _MsgError = upd.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes only the range whose minimum equals _Cols.Minimo; EliminarRangos instead deletes all
    ''' ranges of the company, branch and commission.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim del As New TDelete(_Transaccion.Conexion)
            del.Table = "COMI_Comision_X_Sucursal"
            del.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            del.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            del.Where(New TField("Comision_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Comision_Id))
            del.Where(New TField("Comision_Rango_Minimo"), OperadoresFiltros.Igual, New TValue(_Cols.Minimo))

            If del.Execute() = True Then
                Return True
            Else
                Save_Msg(Me, del.MSG_Error, "Remove")
                _MsgError = del.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Looks up one range by the four-part key in _Cols and, on a hit, loads it back into _Cols.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean

        Try
            Dim qry As New TQuery(_Transaccion.Conexion)
            qry.Selected(New TField("A", "Emp_Id"))
            qry.Selected(New TField("A", "Suc_Id"))
            qry.Selected(New TField("A", "Comision_Id"))
            qry.Selected(New TField("A", "Comision_Rango_Minimo"))
            qry.Selected(New TField("A", "Comision_Rango_Maximo"))
            qry.Selected(New TField("A", "Porcentaje"))

            ' Columns keep their table names here, which Record_Load needs.
            qry.From(New TFrom("COMI_Comision_X_Sucursal", "A", True))
            qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            qry.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            qry.Where(New TField("A", "Comision_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Comision_Id))
            qry.Where(New TField("A", "Comision_Rango_Minimo"), OperadoresFiltros.Igual, New TValue(_Cols.Minimo))

            If qry.Open = True Then
                If qry.RowCount > 0 Then
                    _Eof = False
                    ' The old table is cleared before the new result is added, so table 0 is
                    ' always this query's result when Record_Load reads it.
                    Clear()
                    _Data.Tables.Add(qry.Data)
                    Record_Load()
                    Return True
                Else
                    ' No match counts as failure: _Eof is set, the message is set and _Cols is
                    ' reset, so stale values from an earlier lookup are not left behind.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, qry.MSG_Error, "ListKey")
                _MsgError = qry.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Lists all ranges of one company, branch and commission with the commission's name, for
    ''' display and as the row source Insert later reads.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean

        Try
            ' A left join keeps ranges whose commission has no row in COMI_Comision; their Nombre
            ' is null.
            Dim ffrom As New TJoin(TTipoJoin.Left, "COMI_Comision", "B", True)
            ffrom.Where(New TField("B", "Comision_Id"), OperadoresFiltros.Igual, New TField("A", "Comision_Id"))

            Dim qry As New TQuery(_Transaccion.Conexion)
            qry.Selected(New TField("A", "Emp_Id"))
            ' These aliases are the column names Insert reads from _Data, so renaming them here
            ' must be matched there.
            qry.Selected(New TField("A", "Suc_Id", "Sucursal"))
            qry.Selected(New TField("A", "Comision_Id", "Comisión"))
            qry.Selected(New TField("B", "Comision_Nombre", "Nombre"))
            qry.Selected(New TField("A", "Comision_Rango_Minimo", "Mínimo"))
            qry.Selected(New TField("A", "Comision_Rango_Maximo", "Máximo"))
            qry.Selected(New TField("A", "Porcentaje"))

            qry.From(New TFrom("COMI_Comision_X_Sucursal", "A", True))
            qry.From(ffrom)
            qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            qry.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
            qry.Where(New TField("A", "Comision_Id"), OperadoresFiltros.Igual, New TValue(Param.Comision))


            If qry.Open = True Then
                ' Unlike ListKey, an empty result still returns True; callers test _Eof to know
                ' whether rows came back.
                _Eof = (qry.RowCount <= 0)
                Clear()
                _Data.Tables.Add(qry.Data)
                _MsgError = ""
                ' _Cols is reset rather than loaded, because these aliased columns do not carry
                ' the names Record_Load reads.
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, qry.MSG_Error, "List")
                _MsgError = qry.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same delete-then-insert flow as Insert, but each record in the list gives its own company,
    ''' branch and commission; the delete still uses the key in _Cols.
    ''' </summary>
    Public Function Insert_List(pListaComisionSucursal As List(Of TRegComision_X_Sucursal)) As Boolean
        Try
            _Transaccion.BeginTransaction()

            If EliminarRangos() = False Then
                Throw New Exception(_MsgError)
            End If

            ' An empty list still commits after the delete, clearing the ranges. A Nothing list
            ' throws on Count, which the catch turns into a rollback and False.
            If pListaComisionSucursal.Count > 0 Then
                Dim ins As New TInsert(_Transaccion.Conexion)
                For Each R In pListaComisionSucursal
                    ins.Table = "COMI_Comision_X_Sucursal"
                    ins.Into("Emp_id", New AccesoDatos.TValue(R.Emp_Id))
                    ins.Into("Suc_Id", New AccesoDatos.TValue(R.Suc_Id))
                    ins.Into("Comision_Id", New AccesoDatos.TValue(R.Comision_Id))
                    ins.Into("Comision_Rango_Minimo", New AccesoDatos.TValue(R.Minimo))
                    ins.Into("Comision_Rango_Maximo", New AccesoDatos.TValue(R.Maximo))
                    ins.Into("Porcentaje", New AccesoDatos.TValue(R.Porcentaje))
                    ins.Into("Comision_Fec_Actualizacion", New AccesoDatos.TValue(Now))

                    If ins.Execute() = True Then
                        ins.Clear()
                    Else
                        Throw New Exception(ins.MSG_Error)
                    End If
                Next
                _Transaccion.Commit()
                Return True
            Else
                _Transaccion.Commit()
                Return True
            End If

        Catch ex As Exception
            _Transaccion.Rollback()
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns the ranges of one company, branch and commission as records without touching _Data
    ''' or _Cols.
    ''' </summary>
    Public Function Lista(Param As ParamFilter) As List(Of TRegComision_X_Sucursal)
        Dim ListSql As New List(Of TRegComision_X_Sucursal)
        Try

            Dim qry As New TQuery(_Transaccion.Conexion)

            qry.Selected(New TField("A", "Emp_Id"))
            qry.Selected(New TField("A", "Suc_Id"))
            qry.Selected(New TField("A", "Comision_Id"))
            qry.Selected(New TField("A", "Comision_Rango_Minimo"))
            qry.Selected(New TField("A", "Comision_Rango_Maximo"))
            qry.Selected(New TField("A", "Porcentaje"))

            qry.From(New TFrom("COMI_Comision_X_Sucursal", "A", True))
            qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            qry.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
            qry.Where(New TField("A", "Comision_Id"), OperadoresFiltros.Igual, New TValue(Param.Comision))

            ' A query with no rows yields an empty list, while a failed query yields Nothing from
            ' the catch, so callers can tell the two apart.
            If qry.Open = True Then
                ListSql = (From A In qry.Data.Rows Select _
                    New TRegComision_X_Sucursal With {.Emp_Id = A("Emp_Id"), .Suc_Id = A("Suc_Id"),
                                                      .Comision_Id = A("Comision_Id"), .Minimo = A("Comision_Rango_Minimo"),
                                                      .Maximo = A("Comision_Rango_Maximo"), .Porcentaje = A("Porcentaje")}).ToList
            Else
                ' Raised so the failure is logged and stored once, in the catch.
                Throw New Exception(qry.MSG_Error)
            End If

            Return ListSql
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Reads row 0 of table 0 by table column names, so it works only on data shaped like ListKey's
    ''' result; List's aliased table has no Suc_Id column.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Suc_Id = .Item("Suc_Id")
            _Cols.Comision_Id = .Item("Comision_Id")
            _Cols.Minimo = .Item("Comision_Rango_Minimo")
            _Cols.Maximo = .Item("Comision_Rango_Maximo")
            _Cols.Porcentaje = .Item("Porcentaje")
        End With
    End Sub

    ''' <summary>
    ''' Returns a fixed 1; these rows are identified by the composite key, and no insert here asks
    ''' for a generated number.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function

    ''' <summary>
    ''' Deletes every range, whatever its minimum, for the company, branch and commission in _Cols.
    ''' It opens no transaction of its own; through the shared connection it runs inside the one
    ''' Insert or Insert_List began.
    ''' </summary>
    Protected Function EliminarRangos() As Boolean
        Try
            Dim del As New TDelete(_Transaccion.Conexion)
            del.Table = "COMI_Comision_X_Sucursal"
            del.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            del.Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            del.Where(New TField("Comision_id"), OperadoresFiltros.Igual, New TValue(_Cols.Comision_Id))

            If del.Execute() = True Then
                Return True
            Else
                ' On failure the message is stored but not logged here; Insert and Insert_List
                ' rethrow it, and their catch logs it after the rollback.
                _MsgError = del.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
End Class
