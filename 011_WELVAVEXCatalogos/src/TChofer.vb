' Maps one driver record to the "Chofer" table through insert, update, delete and query builders,
' all created on the inherited transaction's connection. The record being worked on lives in
' _Cols: callers fill it before Insert, Modify, Remove or ListKey, and ListKey refills it from the
' database through Record_Load. List leaves its result as a DataTable in _Data and resets _Cols,
' while Lista and Lista_HandHeld return typed lists instead. Boolean methods log failures with
' Save_Msg, copy the text into _MsgError and return False; the list methods return Nothing on
' failure.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TChofer
    Inherits TManagerTable

    ''' <summary>
    ''' Current record shared by every method here; Insert also writes the generated Chofer_Id back
    ''' into it so the caller can read the new id after a successful insert.
    ''' </summary>
    Private _Cols As New WELVAVEX.AccesoTablas.TRegChofer

    ''' <summary>
    ''' Every operation below builds its command on _Transaccion.Conexion, inherited from
    ''' TManagerTable, so the connection given here is handed to the base constructor.
    ''' </summary>
    Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.new(pConexion)
    End Sub

    ''' <summary>
    ''' The setter replaces the whole record object, so later changes through a reference to the old
    ''' object no longer reach this manager.
    ''' </summary>
    Public Property Col() As WELVAVEX.AccesoTablas.TRegChofer
        Get
            Return _Cols
        End Get
        Set(ByVal value As WELVAVEX.AccesoTablas.TRegChofer)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' GetNext_Identity filters on _Cols.Emp_Id, so Emp_Id must be set before calling Insert. If
    ''' that lookup throws, the Catch below logs it and Insert returns False without executing
    ''' anything.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim lObjInserts As New TInsert(_Transaccion.Conexion)

            ' Example: if the highest Chofer_Id for this company is 7, the new row gets 8; a
            ' company with no drivers gets 1.
            _Cols.Chofer_Id = GetNext_Identity()

            lObjInserts.Table = "Chofer"
            lObjInserts.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            lObjInserts.Into("Chofer_Id", New TValue(_Cols.Chofer_Id))
            lObjInserts.Into("Suc_Id", New TValue(_Cols.Suc_Id))
            lObjInserts.Into("Chofer_Nombre", New TValue(_Cols.Nombre))
            lObjInserts.Into("Chofer_Identificacion", New TValue(_Cols.Chofer_Identificacion))
            ' The update timestamp comes from this machine's clock through Now, not from the
            ' database server.
            lObjInserts.Into("Chofer_Fec_Actualizacion", New TValue(Now))

            If lObjInserts.Execute() Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, lObjInserts.MSG_Error, "Insert")
                _MsgError = lObjInserts.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Only name, identification, branch and timestamp are rewritten; Emp_Id and Chofer_Id from
    ''' _Cols locate the row and are never changed here.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim lObjUpdates As New TUpdate(_Transaccion.Conexion)

            lObjUpdates.Table = "Chofer"
            lObjUpdates.SetValue("Chofer_Nombre", New TValue(_Cols.Nombre))
            lObjUpdates.SetValue("Chofer_Identificacion", New TValue(_Cols.Chofer_Identificacion))
            lObjUpdates.SetValue("Suc_Id", New TValue(_Cols.Suc_Id))
            lObjUpdates.SetValue("Chofer_Fec_Actualizacion", New TValue(Now))

            lObjUpdates.Where(New TField("Emp_Id"), OperadoresFiltros.igual, New TValue(_Cols.Emp_Id))
            lObjUpdates.Where(New TField("Chofer_Id"), OperadoresFiltros.igual, New TValue(_Cols.Chofer_Id))

            If lObjUpdates.Execute() Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, lObjUpdates.MSG_Error, "Modify")
                _MsgError = lObjUpdates.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' The row to delete is located by the same two key columns as Modify, both read from _Cols.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim lObjDeletes As New TDelete(_Transaccion.Conexion)

            lObjDeletes.Table = "Chofer"
            lObjDeletes.Where(New TField("Emp_Id"), OperadoresFiltros.igual, New TValue(_Cols.Emp_Id))
            lObjDeletes.Where(New TField("Chofer_Id"), OperadoresFiltros.igual, New TValue(_Cols.Chofer_Id))

            If lObjDeletes.Execute() Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, lObjDeletes.MSG_Error, "Remove")
                _MsgError = lObjDeletes.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads a single driver by Emp_Id and Chofer_Id into _Cols. Each column Record_Load reads by
    ''' name must appear in this select list, or loading fails.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim lObjTQuery As New TQuery(_Transaccion.Conexion)

            lObjTQuery.Selected(New TField("A", "Emp_Id"))
            lObjTQuery.Selected(New TField("A", "Chofer_Id"))
            lObjTQuery.Selected(New TField("A", "Suc_Id"))
            lObjTQuery.Selected(New TField("A", "Chofer_Nombre"))
            lObjTQuery.Selected(New TField("A", "Chofer_Identificacion"))

            lObjTQuery.From(New TFrom("Chofer", "A", True))

            lObjTQuery.Where(New TField("Emp_Id"), OperadoresFiltros.igual, New TValue(_Cols.Emp_Id))
            lObjTQuery.Where(New TField("Chofer_Id"), OperadoresFiltros.igual, New TValue(_Cols.Chofer_Id))

            If lObjTQuery.Open Then
                ' False here means the key was not found, as opposed to a query error; _MsgError
                ' tells the two cases apart, and _Cols is reset so no previous record remains.
                If lObjTQuery.RowCount > 0 Then
                    _Eof = False
                    ' Record_Load reads _Data.Tables(0), so the new result has to be the first
                    ' table in _Data.
                    Me.Clear()
                    _Data.Tables.Add(lObjTQuery.Data)
                    Call Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, lObjTQuery.MSG_Error, "ListKey")
                _MsgError = lObjTQuery.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Browse query for display: the result stays in _Data with the aliased columns Id, Nombre and
    ''' Identificación. It returns True even with zero rows, so callers check the end-of-data flag
    ''' set below rather than the return value.
    ''' </summary>
    Public Overrides Function List(Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            Dim lObjTQuery As New TQuery(_Transaccion.Conexion)

            lObjTQuery.Selected(New TField("A", "Chofer_Id", "Id"))
            lObjTQuery.Selected(New TField("A", "Chofer_Nombre", "Nombre"))
            lObjTQuery.Selected(New TField("A", "Chofer_Identificacion", "Identificación"))

            lObjTQuery.From(New TFrom("Chofer", "A", True))

            ' The company filter always applies; TipoFiltro adds either a name match or an exact
            ' id match, and any other value lists every driver of the company ordered by name.
            lObjTQuery.Where(New TField("Emp_Id"), OperadoresFiltros.igual, New TValue(Param.Empresa))

            If Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Nombre Then
                lObjTQuery.Where(New TField("A", "Chofer_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Codigo Then
                lObjTQuery.Where(New TField("A", "Chofer_Id"), OperadoresFiltros.igual, New TValue(Param.Id))
            End If

            lObjTQuery.OrdenBy(New TField("A", "Chofer_Nombre"))

            If lObjTQuery.Open Then
                _Eof = lObjTQuery.RowCount <= 0
                Me.Clear()
                _Data.Tables.Add(lObjTQuery.Data)
                _MsgError = ""
                ' _Cols is reset because the result set may hold many rows and none is taken as
                ' the current record.
                _Cols.Initialize()

                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, lObjTQuery.MSG_Error, "List")
                _MsgError = lObjTQuery.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Runs the same filters as List but also selects the branch and maps each row into a new
    ''' TRegChofer. It leaves _Data, _Eof and _Cols untouched, and the returned records carry no
    ''' Emp_Id.
    ''' </summary>
    Public Function Lista(Param As WELVAVEX.AccesoTablas.ParamFilter) As List(Of TRegChofer)
        Try
            Dim lObjTQuery As New TQuery(_Transaccion.Conexion)

            Dim LstResult As New List(Of WELVAVEX.AccesoTablas.TRegChofer)

            lObjTQuery.Selected(New TField("A", "Chofer_Id", "Id"))
            lObjTQuery.Selected(New TField("A", "Chofer_Nombre", "Nombre"))
            lObjTQuery.Selected(New TField("A", "Chofer_Identificacion", "Identificación"))
            lObjTQuery.Selected(New TField("A", "Suc_Id", "SucId"))

            lObjTQuery.From(New TFrom("Chofer", "A", True))

            lObjTQuery.Where(New TField("Emp_Id"), OperadoresFiltros.igual, New TValue(Param.Empresa))

            If Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Nombre Then
                lObjTQuery.Where(New TField("A", "Chofer_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Codigo Then
                lObjTQuery.Where(New TField("A", "Chofer_Id"), OperadoresFiltros.igual, New TValue(Param.Id))
            End If

            lObjTQuery.OrdenBy(New TField("A", "Chofer_Nombre"))

            If lObjTQuery.Open Then

                ' Row fields are read by their aliases from the select list, so renaming an alias
                ' above requires the same change here.
                LstResult = (From A In lObjTQuery.Data.Rows
                             Select New WELVAVEX.AccesoTablas.TRegChofer With {
                             .Chofer_Id = A("Id"),
                             .Nombre = A("Nombre"),
                             .Chofer_Identificacion = A("Identificación"),
                             .Suc_Id = A("SucId")
                             }).ToList()
            Else
                ' Throwing sends the query error into the Catch, where it is logged and the
                ' function returns Nothing.
                Throw New Exception(lObjTQuery.MSG_Error)
            End If

            Return LstResult

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            ' Assigning to the function name makes it return Nothing, which callers must tell
            ' apart from an empty list meaning no matches.
            Lista = Nothing
        End Try
    End Function


    ''' <summary>
    ''' Same as Lista, plus an exact branch filter taken from Param.CEDI, so only drivers of one
    ''' branch are returned.
    ''' </summary>
    Public Function Lista_HandHeld(Param As WELVAVEX.AccesoTablas.ParamFilter) As List(Of TRegChofer)

        Try
            Dim lObjTQuery As New TQuery(_Transaccion.Conexion)

            Dim LstResult As New List(Of WELVAVEX.AccesoTablas.TRegChofer)

            lObjTQuery.Selected(New TField("A", "Chofer_Id", "Id"))
            lObjTQuery.Selected(New TField("A", "Chofer_Nombre", "Nombre"))
            lObjTQuery.Selected(New TField("A", "Chofer_Identificacion", "Identificación"))
            lObjTQuery.Selected(New TField("A", "Suc_Id", "SucId"))
            lObjTQuery.From(New TFrom("Chofer", "A", True))

            lObjTQuery.Where(New TField("Emp_Id"), OperadoresFiltros.igual, New TValue(Param.Empresa))
            ' This branch filter is added before the optional name or id filter, so a name or id
            ' search stays within the branch.
            lObjTQuery.Where(New TField("Suc_Id"), OperadoresFiltros.igual, New TValue(Param.CEDI))

            If Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Nombre Then
                lObjTQuery.Where(New TField("A", "Chofer_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Codigo Then
                lObjTQuery.Where(New TField("A", "Chofer_Id"), OperadoresFiltros.igual, New TValue(Param.Id))
            End If

            lObjTQuery.OrdenBy(New TField("A", "Chofer_Nombre"))

            If lObjTQuery.Open Then

                LstResult = (From A In lObjTQuery.Data.Rows
                             Select New WELVAVEX.AccesoTablas.TRegChofer With {
                             .Chofer_Id = A("Id"),
                             .Nombre = A("Nombre"),
                             .Chofer_Identificacion = A("Identificación"),
                             .Suc_Id = A("SucId")
                             }).ToList()
            Else
                Throw New Exception(lObjTQuery.MSG_Error)
            End If

            Return LstResult

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Lista_HandHeld = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Reads only the first row of the first table, which ListKey fills with the single-key result.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()

        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Suc_Id = .Item("Suc_Id")
            _Cols.Chofer_Id = .Item("Chofer_Id")
            ' Only the name is guarded against DBNull and turned into an empty string; the other
            ' columns are assigned as they come from the row.
            _Cols.Nombre = IIf(Not IsDBNull(.Item("Chofer_Nombre")), .Item("Chofer_Nombre"), "")
            _Cols.Chofer_Identificacion = .Item("Chofer_Identificacion")
        End With
    End Sub

    ''' <summary>
    ''' Computes the next id as MAX(Chofer_Id) plus one within the company in _Cols.Emp_Id, so ids
    ''' are numbered per company. There is no Try here; errors reach the caller, which for Insert is
    ''' its Catch.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim lObjTQuery As New TQuery(_Transaccion.Conexion)

        lObjTQuery.Selected(New TMax(New TField("A", "Chofer_id"), "Maximo"))

        lObjTQuery.From(New TFrom("Chofer", "A", True))

        lObjTQuery.Where(New TField("Emp_Id"), OperadoresFiltros.igual, New TValue(_Cols.Emp_Id))

        If lObjTQuery.Open Then
            ' MAX over no rows gives NULL, which happens when the company has no drivers yet;
            ' numbering then starts at 1.
            If IsDBNull(lObjTQuery.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                ' Example: a maximum of 41 returns 42.
                Return lObjTQuery.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            ' If the query cannot be opened the error is raised to the caller.
            Throw New Exception(lObjTQuery.MSG_Error)
        End If
    End Function

End Class
