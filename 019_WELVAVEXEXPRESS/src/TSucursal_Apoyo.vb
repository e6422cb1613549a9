' Maps rows of the Exp_Sucursal_Apoyo table onto a TRegSucursal_Apoyo record held in _Cols, keyed
' by the three columns Emp_id, Zona_id and Suc_id. Callers fill Col, then call Insert, Remove or
' one of the reads. Each builds a statement object on the base class's _Transaccion connection and
' runs it. On failure it copies the statement's or exception's message into _MsgError and returns
' False instead of throwing. ListKey loads the matching row back into Col through Record_Load,
' while List leaves its result table in _Data and resets Col.
Imports WELVAVEX.AccesoDatos, WELVAVEX.AccesoTablas
Public Class TSucursal_Apoyo
    Inherits TManagerTable
    ''' <summary>
    ''' Current record, used both ways: every statement takes its key values from here, and ListKey
    ''' writes the loaded row back into it.
    ''' </summary>
    Private _Cols As TRegSucursal_Apoyo = New TRegSucursal_Apoyo
    Public Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Replacing the record object changes what later calls send; the class keeps no other copy of
    ''' the key.
    ''' </summary>
    Public Property Col As TRegSucursal_Apoyo
        Get
            Return _Cols
        End Get
        Set(value As TRegSucursal_Apoyo)
            _Cols = value
        End Set
    End Property

    Public Overrides Function Insert() As Boolean
        Try
            Dim Sql As TInsert = New TInsert(_Transaccion.Conexion)
            Sql.Table = "Exp_Sucursal_Apoyo"

            ' All three key columns come from Col, so Col must be fully set before Insert.
            Sql.Into("Emp_id", New TValue(_Cols.Emp_id))
            Sql.Into("Zona_id", New TValue(_Cols.Zona_id))
            Sql.Into("Suc_id", New TValue(_Cols.Suc_id))
            If Sql.Execute() Then
                Return True
            Else
                _MsgError = Sql.MSG_Error
                Return False
            End If


        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean
        Try
            Dim Sql As TUpdate = New TUpdate(_Transaccion.Conexion)
            Sql.Table = "Exp_Sucursal_Apoyo"
            Sql.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            Sql.Where(New TField("Zona_id"), OperadoresFiltros.Igual, New TValue(_Cols.Zona_id))
            Sql.Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            If Sql.Execute() Then
                Return True
            Else
                _MsgError = Sql.MSG_Error
                Return False
            End If


        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Remove() As Boolean
        Try
            Dim Sql As TDelete = New TDelete(_Transaccion.Conexion)
            Sql.Table = "Exp_Sucursal_Apoyo"

            ' The three conditions together select only the row matching the whole key.
            Sql.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            Sql.Where(New TField("Zona_id"), OperadoresFiltros.Igual, New TValue(_Cols.Zona_id))
            Sql.Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))

            If Sql.Execute() Then
                Return True
            Else
                _MsgError = Sql.MSG_Error
                Return False
            End If


        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function ListKey() As Boolean
        Try
            Dim Sql As TQuery = New TQuery(_Transaccion.Conexion)
            Sql.Selected(New TField("A", "Emp_id"))
            Sql.Selected(New TField("A", "Zona_id"))
            Sql.Selected(New TField("A", "Suc_id"))

            Sql.From(New TFrom("Exp_Sucursal_Apoyo", "A", True))

            Sql.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            Sql.Where(New TField("A", "Zona_id"), OperadoresFiltros.Igual, New TValue(_Cols.Zona_id))
            Sql.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))

            ' Open runs the query. A failed query returns False with the query's message; an empty
            ' but successful result is handled separately below.
            If Sql.Open Then
                If Sql.RowCount > 0 Then
                    _Eof = False
                    ' Clear runs before the new table is added so that Record_Load, which reads
                    ' Tables(0).Rows(0), sees this query's rows.
                    Clear()
                    _Data.Tables.Add(Sql.Data)
                    Record_Load()
                    Return True
                Else
                    ' No match: Col is reset so key values from an earlier call don't linger, and
                    ' False is returned even though the query itself succeeded.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                _MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try
            Dim Sql As TQuery = New TQuery(_Transaccion.Conexion)
            Sql.Selected(New TField("A", "Emp_id"))
            Sql.Selected(New TField("A", "Zona_id"))
            Sql.Selected(New TField("A", "Suc_id"))

            Sql.From(New TFrom("Exp_Sucursal_Apoyo", "A", True))

            ' The filter comes from Col's full key, not from Param, so only rows for one key
            ' triple come back.
            Sql.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            Sql.Where(New TField("A", "Zona_id"), OperadoresFiltros.Igual, New TValue(_Cols.Zona_id))
            Sql.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))

            If Sql.Open Then
                ' Unlike ListKey, an empty result still returns True. Callers read Eof to tell the
                ' cases apart, and the rows stay in _Data instead of being copied into Col.
                _Eof = (Sql.RowCount <= 0)
                Clear()
                _Data.Tables.Add(Sql.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                _MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        ' Precondition: _Data holds at least one row, which ListKey ensures by checking RowCount
        ' first. The names read here must match the columns ListKey selects, or Item fails for a
        ' missing column.
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_id = .Item("Emp_id")
            _Cols.Zona_id = .Item("Zona_id")
            _Cols.Suc_id = .Item("Suc_id")
        End With
    End Sub

    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function
End Class
