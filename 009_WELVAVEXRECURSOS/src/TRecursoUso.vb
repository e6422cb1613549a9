' Maps the Recurso_Uso table (id, name, last-update date) to insert, update, delete and query
' operations. Each operation builds its statement with the WELVAVEX.AccesoDatos builders on the
' connection of the inherited _Transaccion. Single-row values travel in the _Cols record: Insert,
' Modify and Remove read it, and ListKey fills it from the first result row through Record_Load.
' List instead leaves the whole result table in _Data and resets _Cols. On failure each public
' operation logs the message through Save_Msg, keeps it in _MsgError and returns False instead of
' letting the exception escape.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports System.Data.SqlClient
Imports WELVAVEX.MENSAJES

Public Class TRecursoUso
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' The current row's values; the Col setter replaces the whole instance, so a reference taken
    ''' earlier no longer follows later loads.
    ''' </summary>
    Private _Cols As TRegRecursoUso

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        ' Created here so Col is usable right after construction, before any load.
        _Cols = New TRegRecursoUso
    End Sub

    Public Property Col() As TRegRecursoUso
        Get
            Return _Cols
        End Get
        Set(ByVal Value As TRegRecursoUso)
            _Cols = Value
        End Set
    End Property

    Public Overrides Function Insert() As Boolean
        Try
            Dim mSQL As New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)
            mSQL.Table = "Recurso_Uso"
            ' The key is computed here at insert time and replaces any Uso_id already set in
            ' _Cols.
            _Cols.Uso_id = GetNext_Identity()
            ' The new key is also left in _Cols, so after a successful Insert the caller can read
            ' it from Col.Uso_id.
            mSQL.Into("Uso_id", New TValue(_Cols.Uso_id))
            mSQL.Into("Uso_Nombre", New TValue(_Cols.Nombre))
            mSQL.Into("Fec_Ult_Actualizacion", New TValue(_Cols.Ult_Actualizacion))
            If mSQL.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, mSQL.MSG_Error, "Insert")
                _MsgError = mSQL.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean
        Try
            Dim mSQL As New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)
            mSQL.Table = "Recurso_Uso"
            mSQL.SetValue("Uso_Nombre", New TValue(_Cols.Nombre))
            mSQL.SetValue("Fec_Ult_Actualizacion", New TValue(_Cols.Ult_Actualizacion))
            ' Only Uso_id filters the update and the key itself is never changed, so _Cols.Uso_id
            ' must already hold the target row's key, as ListKey or Insert leave it.
            mSQL.Where(New TField("Uso_id"), OperadoresFiltros.Igual, New TValue(_Cols.Uso_id))
            If mSQL.Execute Then
                Return True
            Else
                ' Failures are logged under the label "Update", not "Modify".
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, mSQL.MSG_Error, "Update")
                _MsgError = mSQL.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Update")
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    Public Overrides Function Remove() As Boolean
        Try
            Dim mSQL As New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)
            mSQL.Table = "Recurso_Uso"
            ' Same key filter as Modify; the row deleted is whichever one matches _Cols.Uso_id.
            mSQL.Where(New TField("Uso_id"), OperadoresFiltros.Igual, New TValue(_Cols.Uso_id))
            If mSQL.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, mSQL.MSG_Error, "Remove")
                _MsgError = mSQL.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function ListKey() As Boolean
        Try
            Dim mSQL As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            mSQL.Selected(New TField("A", "Uso_id"))
            mSQL.Selected(New TField("A", "Uso_Nombre"))
            mSQL.Selected(New TField("A", "Fec_Ult_Actualizacion"))
            mSQL.From(New TFrom("Recurso_Uso", "A", True))
            mSQL.Where(New TField("A", "Uso_id"), OperadoresFiltros.Igual, New TValue(_Cols.Uso_id))

            If mSQL.Open Then
                ' An empty result returns False even though the query ran; _MsgError then holds
                ' "No hay datos" rather than a database error, and _Cols is reset.
                If mSQL.RowCount > 0 Then
                    _Eof = False
                    ' Clear is called before the result table is added, and Record_Load then reads
                    ' row 0 of Tables(0).
                    Me.Clear()
                    _Data.Tables.Add(mSQL.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, mSQL.MSG_Error, "ListKey")
                _MsgError = mSQL.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns Uso_id and Uso_Nombre under the aliases Id and Nombre; a TipoFiltro other than the
    ''' three handled values adds no filter and lists every row.
    ''' </summary>
    Public Overrides Function List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            Dim mSQL As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            mSQL.Selected(New TField("A", "Uso_id", "Id"))
            mSQL.Selected(New TField("A", "Uso_Nombre", "Nombre"))
            mSQL.From(New TFrom("Recurso_Uso", "A", True))

            If Param.TipoFiltro = TParam.Codigo Then
                mSQL.Where(New TField("A", "Uso_id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.Nombre Then
                mSQL.Where(New TField("A", "Uso_Nombre"), OperadoresFiltros.Igual, New TValue(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.Recurso_Permitido Then

                ' For a company 3 and resource 12, this joins Recurso_Uso_Relacion on Uso_id and
                ' keeps only uses related to that company and resource.
                mSQL.From(New TFrom("Recurso_Uso_Relacion", "B", True))
                mSQL.Where(New TField("B", "Uso_id"), OperadoresFiltros.Igual, New TField("A", "Uso_id"))
                mSQL.Where(New TField("B", "Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                mSQL.Where(New TField("B", "Recurso_id"), OperadoresFiltros.Igual, New TValue(Param.Recurso))

            End If

            If mSQL.Open Then
                ' Unlike ListKey, an empty result still returns True; callers check Eof, and _Cols
                ' is reset because no single row is loaded.
                _Eof = (mSQL.RowCount <= 0)
                Me.Clear()
                _Data.Tables.Add(mSQL.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, mSQL.MSG_Error, "List")
                _MsgError = mSQL.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Expects the unaliased column names that ListKey selects; List's result names its columns Id
    ''' and Nombre and has no date column.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        Dim Reg As DataRow
        Reg = _Data.Tables(0).Rows(0)
        _Cols.Uso_id = Reg.Item("Uso_id")
        _Cols.Nombre = Reg.Item("Uso_Nombre")
        _Cols.Ult_Actualizacion = Reg.Item("Fec_Ult_Actualizacion")
        Reg = Nothing
    End Sub

    ''' <summary>
    ''' The next key is the current maximum plus one, for example 8 when the largest Uso_Id is 7.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim mSQL As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
        Dim Reg As DataRow


        mSQL.Selected(New TMax(New TField("A", "Uso_Id"), "Maximo"))
        mSQL.From(New TFrom("Recurso_Uso", "A", True))

        If mSQL.Open Then
            ' MAX over an empty table yields NULL, so the first row gets key 1.
            If IsDBNull(mSQL.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return mSQL.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            ' A failed query raises its error, so that Insert records it.
            Throw New Exception(mSQL.MSG_Error)
        End If

    End Function

End Class
