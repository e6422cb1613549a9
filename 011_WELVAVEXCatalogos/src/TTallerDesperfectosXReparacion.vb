' Reads and writes rows of the Taller_Desperfecto_x_Reparacion table on top of the TManagerTable
' base, treating the seven id columns held in the Col record as a row's whole identity. Insert
' writes those ids plus the current time, Remove deletes by them, and ListKey and List query by
' them. ListKey copies the first matching row back into Col through Record_Load, while List leaves
' the rows in _Data and resets Col. The statements take their connection from _Transaccion, and
' failures are recorded through Save_Msg and _MsgError with a False result rather than raised.
Imports Microsoft.VisualBasic
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES


Public Class TTallerDesperfectosXReparacion
    Inherits TManagerTable


    ''' <summary>
    ''' _Cols supplies the key values for every statement this class builds and receives the row
    ''' loaded by ListKey; the constructor creates it, so it is set before any method runs unless a
    ''' caller assigns Nothing through Col.
    ''' </summary>
    Private _Cols As TRegTallerDesperfectosXReparacion
    Public Property Col() As TRegTallerDesperfectosXReparacion
        Get
            Col = _Cols
        End Get
        Set(ByVal RecordCol As TRegTallerDesperfectosXReparacion)
            _Cols = RecordCol
        End Set
    End Property

    ''' <summary>
    ''' Hands the connection to the base class and creates an empty record, so callers fill Col
    ''' before calling Insert, Remove, ListKey or List.
    ''' </summary>
    Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        _Cols = New TRegTallerDesperfectosXReparacion
    End Sub

    ''' <summary>
    ''' Builds an insert of the seven ids from Col plus a timestamp and runs it; a False from
    ''' Execute and a thrown exception both end with the message logged, stored in _MsgError and
    ''' False returned.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim iSql As New TInsert(_Transaccion.Conexion)
            iSql.Table = "Taller_Desperfecto_x_Reparacion"

            iSql.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            iSql.Into("Taller_Id", New TValue(_Cols.Taller_Id))
            iSql.Into("Reparacion_Id", New TValue(_Cols.Reparacion_Id))
            iSql.Into("Categoria_Id", New TValue(_Cols.Categoria_Id))
            iSql.Into("Subcategoria_Id", New TValue(_Cols.Subcategoria_Id))
            iSql.Into("Marca_Id", New TValue(_Cols.Marca_Id))
            iSql.Into("Desperfecto_Id", New TValue(_Cols.Desperfecto_Id))
            ' The update timestamp does not come from Col: it is taken from Now, the local clock
            ' at the moment Insert runs.
            iSql.Into("TDxR_Fec_Actualizacion", New TValue(Now))

            If iSql.Execute = False Then
                Call Save_Msg(Me, iSql.MSG_Error, "Insert")
                _MsgError = iSql.MSG_Error
                Return False
            End If
            Return True
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean

        Return False
    End Function

    ''' <summary>
    ''' Deletes the rows matching the ids in Col, adding one condition per key column, so all seven
    ''' ids must be filled in before calling; the error handling matches Insert.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim dSql As New TDelete(_Transaccion.Conexion)
            dSql.Table = "Taller_Desperfecto_x_Reparacion"

            dSql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            dSql.Where(New TField("Taller_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Taller_Id))
            dSql.Where(New TField("Reparacion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Reparacion_Id))
            dSql.Where(New TField("Categoria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Categoria_Id))
            dSql.Where(New TField("Subcategoria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Subcategoria_Id))
            dSql.Where(New TField("Marca_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Marca_Id))
            dSql.Where(New TField("Desperfecto_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Desperfecto_Id))

            If dSql.Execute = False Then
                Call Save_Msg(Me, dSql.MSG_Error, "Remove")
                _MsgError = dSql.MSG_Error
                Return False
            End If
            Return True
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Looks up the row with the seven ids from Col and, when one is found, copies it back into
    ''' Col; True means at least one row came back.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try

            Dim cSql As New TQuery(_Transaccion.Conexion)
            cSql.Selected(New TField("A", "Emp_Id"))
            cSql.Selected(New TField("A", "Taller_Id"))
            cSql.Selected(New TField("A", "Reparacion_Id"))
            cSql.Selected(New TField("A", "Categoria_Id"))
            cSql.Selected(New TField("A", "Subcategoria_Id"))
            cSql.Selected(New TField("A", "Marca_Id"))
            cSql.Selected(New TField("A", "Desperfecto_Id"))

            cSql.From(New TFrom("Taller_Desperfecto_x_Reparacion", "A", True))

            cSql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            cSql.Where(New TField("A", "Taller_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Taller_Id))
            cSql.Where(New TField("A", "Reparacion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Reparacion_Id))
            cSql.Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Categoria_Id))
            cSql.Where(New TField("A", "Subcategoria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Subcategoria_Id))
            cSql.Where(New TField("A", "Marca_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Marca_Id))
            cSql.Where(New TField("A", "Desperfecto_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Desperfecto_Id))

            ' Three outcomes: rows found set _Eof to False and load Col; an empty result sets _Eof
            ' to True, stores the no-data message, resets Col and returns False without calling
            ' Save_Msg; a failed query is logged and returns False.
            If cSql.Open Then
                If cSql.RowCount > 0 Then
                    _Eof = False
                    Call Clear()
                    ' The result table is added before Record_Load because Record_Load reads row 0
                    ' of _Data.Tables(0), and the RowCount check above ensures that row exists.
                    _Data.Tables.Add(cSql.Data)
                    Call Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Call Save_Msg(Me, cSql.MSG_Error, "ListKey")
                _MsgError = cSql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Runs the same filtered query as ListKey, keyed on the ids in Col, but keeps the rows in
    ''' _Data instead of loading one into Col.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim cSql As New TQuery(_Transaccion.Conexion)
            cSql.Selected(New TField("A", "Emp_Id"))
            cSql.Selected(New TField("A", "Taller_Id"))
            cSql.Selected(New TField("A", "Reparacion_Id"))
            cSql.Selected(New TField("A", "Categoria_Id"))
            cSql.Selected(New TField("A", "Subcategoria_Id"))
            cSql.Selected(New TField("A", "Marca_Id"))
            cSql.Selected(New TField("A", "Desperfecto_Id"))

            cSql.From(New TFrom("Taller_Desperfecto_x_Reparacion", "A", True))

            cSql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            cSql.Where(New TField("A", "Taller_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Taller_Id))
            cSql.Where(New TField("A", "Reparacion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Reparacion_Id))
            cSql.Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Categoria_Id))
            cSql.Where(New TField("A", "Subcategoria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Subcategoria_Id))
            cSql.Where(New TField("A", "Marca_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Marca_Id))
            cSql.Where(New TField("A", "Desperfecto_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Desperfecto_Id))

            If cSql.Open Then
                ' Unlike ListKey, an empty result still returns True; _Eof is the only sign that
                ' no rows matched, and _MsgError is cleared on success.
                _Eof = cSql.RowCount <= 0
                Call Clear()
                _Data.Tables.Add(cSql.Data)
                _MsgError = ""
                ' After a successful List, Col no longer holds the ids that were used as the
                ' filter.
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
    ''' Resets Col and copies the seven ids from the first row of the first table in _Data; it
    ''' expects that row to exist, which ListKey checks before calling.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        Dim Row As DataRow

        _Cols.Initialize()
        Row = _Data.Tables(0).Rows(0)
        _Cols.Emp_Id = Row("Emp_Id")
        _Cols.Taller_Id = Row("Taller_Id")
        _Cols.Reparacion_Id = Row("Reparacion_Id")
        _Cols.Categoria_Id = Row("Categoria_Id")
        _Cols.Subcategoria_Id = Row("Subcategoria_Id")
        _Cols.Marca_Id = Row("Marca_Id")
        _Cols.Desperfecto_Id = Row("Desperfecto_Id")

        Row = Nothing
    End Sub


    ''' <summary>
    ''' Returns a fixed 1; Insert above does not call it and takes every key value from Col.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function

End Class
