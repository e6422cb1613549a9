' Reads and writes rows of the Exp_Control_Monitoreo table, each keyed by a company id (Emp_Id)
' and a branch id (Suc_id), through the inherited table manager. Insert, Modify, Remove and
' ListKey take their key and values from the Col record, so callers fill Col before calling them.
' Queries put their result table into the inherited _Data set and set _Eof. ListKey then copies
' the first row back into Col, while List and Lista reset Col. Failures return False and leave the
' text in _MsgError, and builder or exception errors are also passed to Save_Msg.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES

Public Class TControlMonitoreo
    Inherits TManagerTable
    ''' <summary>
    ''' Current record shared by every method here. It starts as an empty instance, so Col is usable
    ''' before any query runs.
    ''' </summary>
    Private _Cols As TRegControlMonitoreo = New TRegControlMonitoreo

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Property Col As TRegControlMonitoreo
        Get
            Return _Cols
        End Get
        Set(Value As TRegControlMonitoreo)
            _Cols = Value
        End Set
    End Property

    Public Overrides Function Insert() As Boolean
        Try
            ' The statement is built on the connection held by the inherited _Transaccion, as are
            ' all the statements in this class.
            Dim MySql As TInsert = New TInsert(_Transaccion.Conexion)
            With MySql
                .Table = "Exp_Control_Monitoreo"
                .Into("Emp_Id", New TValue(_Cols.Emp_Id))
                .Into("Suc_id", New TValue(_Cols.Suc_id))
                .Into("Monitoreo", New TValue(_Cols.Monitoreo))
                ' When Execute fails, the builder's MSG_Error is both logged and kept in
                ' _MsgError, so callers can read why False came back.
                If .Execute Then
                    Return True
                Else
                    Save_Msg(Me, .MSG_Error, "Insert")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean
        Try
            Dim MySql As TUpdate = New TUpdate(_Transaccion.Conexion)
            With MySql
                .Table = "Exp_Control_Monitoreo"
                ' Only Monitoreo is rewritten. Emp_Id and Suc_id from Col serve only as the filter
                ' that picks the row.
                .SetValue("Monitoreo", New TValue(_Cols.Monitoreo))
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
                If .Execute Then
                    Return True
                Else
                    Save_Msg(Me, .MSG_Error, "Update")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Update")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Remove() As Boolean
        Try
            Dim MySql As TDelete = New TDelete(_Transaccion.Conexion)
            With MySql
                .Table = "Exp_Control_Monitoreo"
                ' The delete is filtered on both key columns, so it targets the single company and
                ' branch pair held in Col.
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
                If .Execute Then
                    Return True
                Else
                    Save_Msg(Me, .MSG_Error, "Remove")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function ListKey() As Boolean
        Try
            Dim MySql As TQuery = New TQuery(_Transaccion.Conexion)
            With MySql
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Suc_id"))
                .Selected(New TField("A", "Monitoreo"))
                .From(New TFrom("Exp_Control_Monitoreo", "A", True))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
                ' Open failing is a database error and is logged. An empty result is handled
                ' separately and is not logged.
                If .Open Then
                    If .RowCount > 0 Then
                        _Eof = False
                        ' Record_Load reads _Data.Tables(0), so Clear() runs before the new table
                        ' is added.
                        Clear()
                        _Data.Tables.Add(.Data)
                        Record_Load()
                        Return True
                    Else
                        ' No match gives False with _MsgError set to "No hay datos" and Col reset.
                        ' This lets callers tell a missing row apart from a failed query only by
                        ' the message.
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
            Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Filters on Col.Emp_Id alone, so it returns every branch of that company. Unlike ListKey, it
    ''' returns True even with zero rows; callers check _Eof for that case. Col is reset rather than
    ''' loaded from the result.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try
            Dim MySql As TQuery = New TQuery(_Transaccion.Conexion)
            With MySql
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Suc_id"))
                .Selected(New TField("A", "Monitoreo"))
                .From(New TFrom("Exp_Control_Monitoreo", "A", True))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                If .Open Then
                    _Eof = .RowCount <= 0
                    Clear()
                    _Data.Tables.Add(.Data)
                    _MsgError = ""
                    _Cols.Initialize()
                    Return True
                Else
                    Save_Msg(Me, .MSG_Error, "List")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' When pTipoFiltro is 0, results are narrowed to branch pId. Any other value lists all
    ''' branches of pEmpresa. For example, pEmpresa=1, pTipoFiltro=0 and pId=3 gives at most the row
    ''' (1,3), while pTipoFiltro=1 gives every row of company 1. Columns come back aliased as Id and
    ''' Monitoreo, ordered by Suc_id ascending.
    ''' </summary>
    Public Function Lista(ByVal pEmpresa As Integer, ByVal pTipoFiltro As Integer, ByVal pId As Integer, ByVal pMonitoreo As String) As Boolean
        Try
            Dim MySql As TQuery = New TQuery(_Transaccion.Conexion)
            With MySql
                .Selected(New TField("A", "Suc_id", "Id"))
                .Selected(New TField("A", "Monitoreo", "Monitoreo"))
                .From(New TFrom("Exp_Control_Monitoreo", "A", True))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpresa))
                If pTipoFiltro = 0 Then
                    .Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(pId))
                End If

                .OrdenBy(New TField("A", "Suc_id"), TipoOrden.Ascendente)
                If .Open Then
                    _Eof = .RowCount <= 0
                    Clear()
                    _Data.Tables.Add(.Data)
                    _MsgError = ""
                    _Cols.Initialize()
                    Return True
                Else
                    Save_Msg(Me, .MSG_Error, "List")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads only the first row. CInt and CStr throw on a DBNull column, and because this runs
    ''' inside ListKey's Try, that turns into a False result with the exception text in _MsgError.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = CInt(.Item("Emp_Id"))
            _Cols.Suc_id = CInt(.Item("Suc_id"))
            _Cols.Monitoreo = CStr(.Item("Monitoreo"))
        End With
    End Sub

    ''' <summary>
    ''' Returns the constant 1. Insert writes the key columns straight from Col and does not call
    ''' this.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function

End Class
