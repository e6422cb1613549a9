' Keeps the Exp_Zona table, whose rows are keyed by Emp_Id, CC_id and Zona_id, with insert,
' update, delete, single-row load and filtered listing. All methods read their inputs from the
' shared _Cols record or a ParamFilter and run on the inherited _Transaccion connection. Insert
' first asks GetNext_Identity for the next Zona_id within the same company and call center, and
' Remove first checks Exp_Sucursal_x_Zona so that a zone still used by branches is kept. ListKey
' fills _Cols through Record_Load, while List only stores its result table in _Data. Failures
' return False and leave their text in _MsgError.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.Parametros

Public Class TExp_Zona : Inherits TManagerTable
    Dim _Cols As New Accesotablas.TRegExp_Zona
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    Public Property Col() As Accesotablas.TRegExp_Zona
        Get
            Return _Cols
        End Get
        Set(ByVal Value As Accesotablas.TRegExp_Zona)
            _Cols = Value
        End Set
    End Property
    ''' <summary>
    ''' Creates a zone: the caller sets Emp_Id, CC_id and the descriptive fields, and any Zona_id
    ''' already in _Cols is replaced by the generated one.
    ''' </summary>
    Overrides Function Insert() As Boolean
        Try
            Dim _Add As New TInsert(_Transaccion.Conexion)
            With _Add
                .Table = "Exp_Zona"
                ' If GetNext_Identity throws because its query failed, the Catch below logs the
                ' message and Insert returns False without inserting.
                _Cols.Zona_id = GetNext_Identity()

                .Into("Emp_Id", New TValue(_Cols.Emp_Id))
                .Into("CC_id", New TValue(_Cols.CC_id))
                .Into("Zona_id", New TValue(_Cols.Zona_id))

                ' The record's properties drop the "Zona_" prefix, so Descripcion is stored in
                ' Zona_Descripcion, and likewise for the next columns.
                .Into("Zona_Descripcion", New TValue(_Cols.Descripcion))
                .Into("Zona_Detalle", New TValue(_Cols.Detalle))
                .Into("Zona_HoraInicio", New TValue(_Cols.HoraInicio))
                .Into("Zona_HoraFinal", New TValue(_Cols.HoraFinal))
                .Into("Zona_Fec_Actualizacion", New TValue(_Cols.Fec_Actualizacion))
                'Resultado
                If .Execute() Then
                    Return True
                Else
                    Save_Msg(Me, .Msg_Error, "Insert")
                    _MsgError = .msg_error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Updates only the descriptive columns and the update date; the three key columns are used in
    ''' the WHERE clause and are never changed.
    ''' </summary>
    Overrides Function Modify() As Boolean
        Try
            Dim _Mod As New TUpdate(_Transaccion.Conexion)
            With _Mod
                .Table = "Exp_Zona"
                .SetValue("Zona_Descripcion", New TValue(_Cols.Descripcion))
                .SetValue("Zona_Detalle", New TValue(_Cols.Detalle))
                .SetValue("Zona_HoraInicio", New TValue(_Cols.HoraInicio))
                .SetValue("Zona_HoraFinal", New TValue(_Cols.HoraFinal))
                .SetValue("Zona_Fec_Actualizacion", New TValue(_Cols.Fec_Actualizacion))

                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("CC_id"), OperadoresFiltros.Igual, New TValue(_Cols.CC_id))
                .Where(New TField("Zona_id"), OperadoresFiltros.Igual, New TValue(_Cols.Zona_id))

                If .Execute Then
                    Return True
                Else
                    Save_Msg(Me, .msg_error, "Update")
                    _MsgError = .msg_error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Update")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletion is refused while any row in Exp_Sucursal_x_Zona still points to this zone, and also
    ''' when that check query cannot run.
    ''' </summary>
    Overrides Function Remove() As Boolean
        Try
            Dim _query As New TQuery(_Transaccion.Conexion)
            _query.Selected(New TField("A", "Emp_Id"))
            _query.From(New TFrom("Exp_Sucursal_x_Zona","A",True))
            _query.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _query.Where(New TField("Zona_id"), OperadoresFiltros.Igual, New TValue(_Cols.Zona_id))
            _query.Where(New TField("CC_id"), OperadoresFiltros.Igual, New TValue(_Cols.CC_id))
            If _query.Open Then
                If _query.RowCount > 0 Then
                    ' The message tells the user to remove the branches of the zone first.
                    Save_Msg(Me, "No se puede eliminar la zona hasta eliminar las sucursales", "Remove")
                    _MsgError = "No se puede eliminar la zona hasta eliminar las sucursales"
                    Return False
                End If
            Else
                Save_Msg(Me, _query.MSG_Error, "Remove")
                _MsgError = _query.MSG_Error
                Return False
            End If
            ' The delete is reached only after the check found zero branch rows.
            Dim _Del As New TDelete(_Transaccion.Conexion)
            With _Del
                .Table = "Exp_Zona"
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("CC_id"), OperadoresFiltros.Igual, New TValue(_Cols.CC_id))
                .Where(New TField("Zona_id"), OperadoresFiltros.Igual, New TValue(_Cols.Zona_id))

                If .Execute() Then
                    Return True
                Else
                    Save_Msg(Me, .msg_error, "Remove")
                    _MsgError = .msg_error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Loads the zone whose full key matches _Cols; with no match, _Eof is set and _Cols is reset,
    ''' clearing the caller's key values.
    ''' </summary>
    Overrides Function ListKey() As Boolean
        Try
            Dim _query As New TQuery(_Transaccion.Conexion)
            'picklist
            _query.Selected(New TField("A", "Emp_Id"))
            _query.Selected(New TField("A", "CC_id"))
            _query.Selected(New TField("A", "Zona_id"))
            _query.Selected(New TField("A", "Zona_Descripcion"))
            _query.Selected(New TField("A", "Zona_Detalle"))
            _query.Selected(New TField("A", "Zona_HoraInicio"))
            _query.Selected(New TField("A", "Zona_HoraFinal"))
            _query.Selected(New TField("A", "Zona_Fec_Actualizacion"))
            'join
            _query.From(New TFrom("Exp_Zona", "A", True))
            _query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _query.Where(New TField("A", "CC_id"), OperadoresFiltros.Igual, New TValue(_Cols.CC_id))
            _query.Where(New TField("A", "Zona_id"), OperadoresFiltros.Igual, New TValue(_Cols.Zona_id))
            If _query.Open() Then
                If _query.RowCount > 0 Then
                    _Eof = False
                    ' Clear runs before the add so that Tables(0), which Record_Load reads, is
                    ' this query's result.
                    Clear()
                    _Data.Tables.Add(_query.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, _query.MSG_Error, "ListKey")
                _MsgError = _query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Lists zones for picklists, renaming columns to Id, CC_id and Nombre so callers can bind them
    ''' under those names.
    ''' </summary>
    Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim _query As New TQuery(_Transaccion.Conexion)
            'picklist
            _query.Selected(New TField("A", "Zona_id", "Id"))
            _query.Selected(New TField("A", "CC_id", "CC_id"))
            _query.Selected(New TField("A", "Zona_Descripcion", "Nombre"))
            'join
            _query.From(New TFrom("Exp_Zona", "A", True))
            '***Filtro obligado por Empresa
            _query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            ' A CallCenter_Id of 0 or less adds no filter, so for example 0 lists the zones of
            ' every call center in the company.
            If Param.CallCenter_Id > 0 Then
                _query.Where(New TField("A", "CC_id"), OperadoresFiltros.Igual, New TValue(Param.CallCenter_Id))
            End If

            ' Any TipoFiltro other than Id or Nombre adds no filter. With Nombre, Zona_Descripcion
            ' is compared to Param.Nombre through OperadoresFiltros.Parecido.
            If Param.TipoFiltro = TParam.Id Then
                _query.Where(New TField("A", "Zona_id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.Nombre Then
                _query.Where(New TField("A", "Zona_Descripcion"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If
            If _query.Open() Then
                ' An empty result still counts as success; callers must test _Eof, which is True
                ' when no row matched.
                _Eof = _query.RowCount <= 0
                Clear()
                _Data.Tables.Add(_query.Data)
                _MsgError = ""
                ' _Cols is reset rather than loaded, because List only fills _Data and never calls
                ' Record_Load.
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, _query.MSG_Error, "List")
                _MsgError = _query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Copies row 0 of the first table in _Data into _Cols, mapping the prefixed column names to
    ''' the record's shorter property names.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.CC_id = .Item("CC_id")
            _Cols.Zona_id = .Item("Zona_id")
            _Cols.Descripcion = .Item("Zona_Descripcion")
            _Cols.Detalle = .Item("Zona_Detalle")
            _Cols.HoraInicio = .Item("Zona_HoraInicio")
            _Cols.HoraFinal = .Item("Zona_HoraFinal")
            _Cols.Fec_Actualizacion = .Item("Zona_Fec_Actualizacion")
        End With
    End Sub
    ''' <summary>
    ''' Gives the next Zona_id as the highest existing id plus one, counted only within the current
    ''' Emp_Id and CC_Id, so two call centers can both hold a zone with the same id.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim _Query As New TQuery(_Transaccion.Conexion)
        _Query.Selected(New TMax(New TField("A", "Zona_id"), "Maximo"))
        _Query.From(New TFrom("Exp_Zona", "A", True))
        _Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        _Query.Where(New TField("A", "CC_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CC_id))
        If _Query.Open Then
            '---Si no hay datos,es regreso un 1
            If IsDBNull(_Query.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                ' Example: with zones 1, 2 and 5 for this company and call center, Maximo is 5 and
                ' the new id is 6.
                Return _Query.Data.Rows(0).Item("Maximo") + 1
            End If
        End If
        ' If the query cannot open, the error is raised to the caller.
        Throw New Exception(_Query.MSG_Error)
    End Function

End Class
