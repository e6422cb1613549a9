' Lists the rows of Taller_Reparacion_Estados and computes the next Estado_Id for that table, on
' top of the TManagerTable base. List selects the id, name and description under the aliases Id,
' Nombre and Descripcion, stores the result in _Data and resets Col. Record_Load reads those same
' aliases back into Col, so the two must stay in step.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Public Class TTallerEstado
    Inherits TManagerTable

    ''' <summary>
    ''' _Cols is created in the constructor, reset by List, and filled by Record_Load from the first
    ''' listed row.
    ''' </summary>
    Private _Cols As TRegTallerEstado
    Public Property Col() As TRegTallerEstado
        Get
            Col = _Cols
        End Get
        Set(ByVal RecordCol As TRegTallerEstado)
            _Cols = RecordCol
        End Set
    End Property


    Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        _Cols = New TRegTallerEstado
    End Sub

    Public Overrides Function Insert() As Boolean
        Try
            Return True
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean
        Try
            Return True
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, "Update")
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    Public Overrides Function Remove() As Boolean
        Try
            Return True
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    Public Overrides Function ListKey() As Boolean
        Try
            Return True
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Reads every row of the table with no filter, so the values in Col play no part; an empty
    ''' table still returns True, with _Eof set to True.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim cSql As New TQuery(_Transaccion.Conexion)
            ' The columns are aliased Id, Nombre and Descripcion, so consumers of the listed data see those
            ' names rather than the table column names.
            cSql.Selected(New TField("A", "Estado_Id", "Id"))
            cSql.Selected(New TField("A", "Estado_Nombre", "Nombre"))
            cSql.Selected(New TField("A", "Estado_Descripcion", "Descripcion"))

            cSql.From(New TFrom("Taller_Reparacion_Estados", "A", True))

            If cSql.Open Then
                _Eof = cSql.RowCount <= 0
                Call Clear()
                _Data.Tables.Add(cSql.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            End If

            Call Save_Msg(Me, cSql.MSG_Error, "List")
            _MsgError = cSql.MSG_Error
            Return False
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Looks columns up by the aliases List assigns rather than by table column names, so renaming
    ''' an alias in List breaks this lookup; it needs at least one row in _Data.Tables(0).
    ''' </summary>
    Protected Overrides Sub Record_Load()
        Dim Row As DataRow

        _Cols.Initialize()
        Row = _Data.Tables(0).Rows(0)

        _Cols.Estado_Id = Row("Id")
        _Cols.Nombre = Row("Nombre")
        _Cols.Descripcion = Row("Descripcion")

        Row = Nothing
    End Sub


    ''' <summary>
    ''' Returns one more than the largest Estado_Id, for example a maximum of 7 gives 8; on an empty
    ''' table MAX yields DBNull and the result is 1.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        ' This method has no Try block, so an exception from the query reaches the caller
        ' unlogged.
        Dim cSql As New TQuery(_Transaccion.Conexion)
        cSql.Selected(New TMax(New TField("A", "Estado_Id"), "Maximo"))
        cSql.From(New TFrom("Taller_Reparacion_Estados", "A", True))

        If cSql.Open Then
            If IsDBNull(cSql.Data.Rows(0)("Maximo")) Then
                Return 1
            Else
                Return cSql.Data.Rows(0)("Maximo") + 1
            End If
        Else
            ' A failed query raises an error instead of returning a number.
            Call Save_Msg(Me, cSql.MSG_Error, "GetNext_Identity")
            _MsgError = cSql.MSG_Error
            Throw New Exception(cSql.MSG_Error)
        End If
    End Function

End Class
