' Reads and writes rows of the Eco_Gasto_Envio_X_Nivel2 table, where each row ties a company
' (Emp_id) and a Gasto_Id to one Nivel1_Id/Nivel2_Id pair, and all four columns together pick out
' a single row. Insert, Modify, Remove, RemoveByGastoEnvio and ListKey take their key values from
' the record held in Col, so the caller fills Col first. ListKey puts its result into the
' inherited _Data, and Record_Load copies the first row back into Col. ListFiltro and Lista leave
' Col alone and return new record lists instead. Failures are logged through Save_Msg and kept in
' _MsgError, and the caller gets False or Nothing; GetNext_Identity is the only method that throws
' instead.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Public Class TEcoGastoEnvioXNivel2
    Inherits WELVAVEX.AccesoTablas.TManagerTable
    ''' <summary>
    ''' Holds the current row. Every write and ListKey read their keys from it, and ListKey and
    ''' Record_Load overwrite it.
    ''' </summary>
    Private _Cols As New WELVAVEX.AccesoTablas.TRegEcoGastoEnvioXNivel2
    Public Property Col() As WELVAVEX.AccesoTablas.TRegEcoGastoEnvioXNivel2
        Get
            Col = _Cols
        End Get
        Set(ByVal Value As WELVAVEX.AccesoTablas.TRegEcoGastoEnvioXNivel2)
            _Cols = Value
        End Set
    End Property
    ''' <summary>
    ''' The connection goes to TManagerTable. The queries below reach the database through the
    ''' inherited _Transaccion.Conexion.
    ''' </summary>
    Public Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    ''' <summary>
    ''' Writes only the four key columns from Col; Nivel1_Nombre and Nivel2_Nombre are not stored in
    ''' this table. A failed Execute and a thrown exception both log the message, store it in
    ''' _MsgError and return False.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim QueryT As New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)
            QueryT.Table = "Eco_Gasto_Envio_X_Nivel2"
            QueryT.Into("Emp_id", New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            QueryT.Into("Gasto_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Gasto_Id))
            QueryT.Into("Nivel1_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Nivel1_Id))
            QueryT.Into("Nivel2_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Nivel2_Id))
            If QueryT.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, QueryT.MSG_Error, "Insert")
                _MsgError = QueryT.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    Public Overrides Function Modify() As Boolean
        Try
            Dim QueryT As New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)
            QueryT.Table = "Eco_Gasto_Envio_X_Nivel2"
            ' All four key columns are also in the filter, so this writes back the values it matched on.
            QueryT.SetValue("Gasto_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Gasto_Id))
            QueryT.SetValue("Nivel1_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Nivel1_Id))
            QueryT.SetValue("Nivel2_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Nivel2_Id))
            ' All four key columns are matched, as in Remove, so only one zone row of the rule is
            ' touched.
            QueryT.Where(New WELVAVEX.AccesoDatos.TField("Emp_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            QueryT.Where(New WELVAVEX.AccesoDatos.TField("Gasto_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Gasto_Id))
            QueryT.Where(New WELVAVEX.AccesoDatos.TField("Nivel1_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Nivel1_Id))
            QueryT.Where(New WELVAVEX.AccesoDatos.TField("Nivel2_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Nivel2_Id))
            If QueryT.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, QueryT.MSG_Error, "Modify")
                _MsgError = QueryT.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes the single row that matches all four keys in Col. A row with the same Gasto_Id but
    ''' another zone pair is kept; RemoveByGastoEnvio is the call that clears a whole Gasto_Id.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim QueryT As New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)
            QueryT.Table = "Eco_Gasto_Envio_X_Nivel2"
            QueryT.Where(New WELVAVEX.AccesoDatos.TField("Emp_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            QueryT.Where(New WELVAVEX.AccesoDatos.TField("Gasto_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Gasto_Id))
            QueryT.Where(New WELVAVEX.AccesoDatos.TField("Nivel1_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Nivel1_Id))
            QueryT.Where(New WELVAVEX.AccesoDatos.TField("Nivel2_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Nivel2_Id))
            If QueryT.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, QueryT.MSG_Error, "Remove")
                _MsgError = QueryT.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Filters only on Emp_Id and Gasto_Id, so it finds every zone pair stored for that Gasto_Id.
    ''' Only the first returned row is loaded into Col. The rest stay in _Data, and _Eof tells the
    ''' caller whether anything was found.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim QueryT As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            QueryT.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_id"))
            QueryT.Selected(New WELVAVEX.AccesoDatos.TField("A", "Gasto_Id"))
            QueryT.Selected(New WELVAVEX.AccesoDatos.TField("A", "Nivel1_Id"))
            QueryT.Selected(New WELVAVEX.AccesoDatos.TField("A", "Nivel2_Id"))
            QueryT.From(New WELVAVEX.AccesoDatos.TFrom("Eco_Gasto_Envio_X_Nivel2", "A", True))
            QueryT.Where(New WELVAVEX.AccesoDatos.TField("Emp_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            QueryT.Where(New WELVAVEX.AccesoDatos.TField("Gasto_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Gasto_Id))
            If QueryT.Open Then
                If QueryT.RowCount > 0 Then
                    _Eof = False
                    ' Record_Load reads _Data.Tables(0), so Clear must run before the result table
                    ' is added. That way the table read is this query's result.
                    Call Clear()
                    _Data.Tables.Add(QueryT.Data)
                    ' The query does not select the name columns, so Record_Load leaves both names
                    ' at the values Initialize gave them.
                    Call Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    ' With no rows, Col is reset, so the Emp_Id and Gasto_Id used for the search
                    ' are lost after the call.
                    _Cols.Initialize()
                    Return False
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, QueryT.MSG_Error, "ListKey")
                _MsgError = QueryT.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    Public Overrides Function List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns one Gasto_Id/Nivel1_Id entry per row of Param.Empresa, sorted by Gasto_Id. Nivel2_Id
    ''' is not selected. For example, rows (Gasto 1, Nivel1 5, Nivel2 7) and (1, 5, 8) give two
    ''' identical entries (1, 5). An empty result gives Nothing, never an empty list.
    ''' </summary>
    Public Function ListFiltro(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As List(Of TRegEcoGastoEnvioXNivel2)
        Try
            Dim QueryT As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            Dim Lista As List(Of TRegEcoGastoEnvioXNivel2) = New List(Of TRegEcoGastoEnvioXNivel2)
            QueryT.Selected(New WELVAVEX.AccesoDatos.TField("A", "Gasto_Id", "Gasto_Id"))
            QueryT.Selected(New WELVAVEX.AccesoDatos.TField("A", "Nivel1_Id", "Nivel1_Id"))
            QueryT.From(New WELVAVEX.AccesoDatos.TFrom("Eco_Gasto_Envio_X_Nivel2", "A", True))
            QueryT.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Param.Empresa))
            ' With the Nombre filter type, Param.Nombre is compared against the Gasto_Id column,
            ' which narrows the result to one Gasto_Id.
            If Param.TipoFiltro = TParam.Nombre Then
                QueryT.Where(New WELVAVEX.AccesoDatos.TField("A", "Gasto_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Param.Nombre))
            End If
            QueryT.OrdenBy(New WELVAVEX.AccesoDatos.TField("A", "Gasto_Id"), WELVAVEX.AccesoDatos.TipoOrden.Ascendente)
            If QueryT.Open Then
                If QueryT.RowCount > 0 Then
                    For Each rows As DataRow In QueryT.Data.Rows
                        Dim Reg As New TRegEcoGastoEnvioXNivel2
                        ' CInt fails on a DBNull value. The Catch then logs it and the whole call
                        ' returns Nothing rather than a partial list.
                        Reg.Gasto_Id = CInt(rows.Item("Gasto_Id"))
                        Reg.Nivel1_Id = CInt(rows.Item("Nivel1_Id"))
                        Lista.Add(Reg)
                    Next
                Else
                    Lista = Nothing
                End If
            Else
                ' A failed query also gives Nothing. The reason is logged and kept in _MsgError.
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, QueryT.MSG_Error, "ListFiltro")
                _MsgError = QueryT.MSG_Error
                Lista = Nothing
            End If
            Return Lista
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the zone pairs of one Gasto_Id for pEmp_Id, each with its Nivel1 and Nivel2 names.
    ''' The names come from Eco_Nivel1 and Eco_Nivel2, joined through the Where conditions below.
    ''' Only table A is filtered by company. Emp_Id is not set on the returned records.
    ''' </summary>
    Public Function Lista(ByVal pEmp_Id As Integer, ByVal pGasto_Id As Integer) As List(Of TRegEcoGastoEnvioXNivel2)
        Try
            Dim QueryT As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            Dim ListaRegistro As List(Of TRegEcoGastoEnvioXNivel2) = New List(Of TRegEcoGastoEnvioXNivel2)
            QueryT.Selected(New WELVAVEX.AccesoDatos.TField("A", "Gasto_Id", "Gasto_Id"))
            QueryT.Selected(New WELVAVEX.AccesoDatos.TField("A", "Nivel1_Id", "Nivel1_Id"))
            QueryT.Selected(New WELVAVEX.AccesoDatos.TField("A", "Nivel2_Id", "Nivel2_Id"))
            QueryT.Selected(New WELVAVEX.AccesoDatos.TField("B", "Nivel1_Nombre", "Nivel1_Nombre"))
            QueryT.Selected(New WELVAVEX.AccesoDatos.TField("C", "Nivel2_Nombre", "Nivel2_Nombre"))
            QueryT.From(New WELVAVEX.AccesoDatos.TFrom("Eco_Gasto_Envio_X_Nivel2", "A", True))
            QueryT.From(New WELVAVEX.AccesoDatos.TFrom("Eco_Nivel1", "B", True))
            QueryT.From(New WELVAVEX.AccesoDatos.TFrom("Eco_Nivel2", "C", True))
            QueryT.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(pEmp_Id))
            QueryT.Where(New WELVAVEX.AccesoDatos.TField("A", "Gasto_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(pGasto_Id))
            ' These three equalities act as the join. A row of A whose Nivel1_Id has no match in
            ' Eco_Nivel1 drops out of the result. So does a row whose Nivel1_Id/Nivel2_Id pair has
            ' no match in Eco_Nivel2.
            QueryT.Where(New WELVAVEX.AccesoDatos.TField("B", "Nivel1_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("A", "Nivel1_Id"))
            ' Ties C to the same Nivel1 as A through B. For example, A (Nivel1 3, Nivel2 4) does
            ' not pick up a C row with Nivel1 2 and Nivel2 4.
            QueryT.Where(New WELVAVEX.AccesoDatos.TField("B", "Nivel1_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("C", "Nivel1_Id"))
            QueryT.Where(New WELVAVEX.AccesoDatos.TField("C", "Nivel2_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("A", "Nivel2_Id"))
            If QueryT.Open Then
                If QueryT.RowCount > 0 Then
                    For Each rows As DataRow In QueryT.Data.Rows
                        Dim Reg As New TRegEcoGastoEnvioXNivel2
                        Reg.Gasto_Id = CInt(rows.Item("Gasto_Id"))
                        Reg.Nivel1_Id = CInt(rows.Item("Nivel1_Id"))
                        Reg.Nivel2_Id = CInt(rows.Item("Nivel2_Id"))
                        Reg.Nivel1_Nombre = CStr(rows.Item("Nivel1_Nombre"))
                        Reg.Nivel2_Nombre = CStr(rows.Item("Nivel2_Nombre"))
                        ListaRegistro.Add(Reg)
                    Next
                Else
                    ListaRegistro = Nothing
                End If
            Else
                ' Unlike ListFiltro, a failed Open here is neither logged nor stored in _MsgError.
                ' The caller sees the same Nothing as for an empty result.
                ListaRegistro = Nothing
            End If
            Return ListaRegistro
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Deletes every zone row of pGasto_Id for the company in Col, so Col.Emp_Id must be set before
    ''' the call. The other key fields of Col are ignored.
    ''' </summary>
    Public Function RemoveByGastoEnvio(ByVal pGasto_Id As Integer) As Boolean
        Try
            Dim QueryT As New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)
            QueryT.Table = "Eco_Gasto_Envio_X_Nivel2"
            ' Company (from Col) and rule number are matched, so only this company's rows with
            ' this rule number are deleted.
            QueryT.Where(New WELVAVEX.AccesoDatos.TField("Emp_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            QueryT.Where(New WELVAVEX.AccesoDatos.TField("Gasto_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(pGasto_Id))
            If QueryT.Execute Then
                Return True
            Else
                ' Logged under the name "Remove", so these log entries look the same as those of
                ' Remove.
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, QueryT.MSG_Error, "Remove")
                _MsgError = QueryT.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Loads only row 0 of the first table in _Data into Col, and the caller must make sure that
    ''' row exists. Initialize runs first, so fields the row lacks keep their reset values rather
    ''' than those of the previous record. The name columns are copied only when the query selected
    ''' them, as the joined query in Lista does.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = CInt(.Item("Emp_id"))
            _Cols.Gasto_Id = CInt(.Item("Gasto_Id"))
            _Cols.Nivel1_Id = CInt(.Item("Nivel1_Id"))
            _Cols.Nivel2_Id = CInt(.Item("Nivel2_Id"))
            If .Table.Columns.Contains("Nivel1_Nombre") Then
                _Cols.Nivel1_Nombre = CStr(.Item("Nivel1_Nombre"))
            End If
            If .Table.Columns.Contains("Nivel2_Nombre") Then
                _Cols.Nivel2_Nombre = CStr(.Item("Nivel2_Nombre"))
            End If
        End With
    End Sub
    ''' <summary>
    ''' Returns the company's highest Gasto_Id plus one. For example, if stored rows have Gasto_Id 3
    ''' and 7, the result is 8. With no rows, MAX yields DBNull and the result is 1. A failed query
    ''' throws, unlike the other methods, which return False.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim QueryT As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
        QueryT.Selected(New WELVAVEX.AccesoDatos.TMax(New WELVAVEX.AccesoDatos.TField("A", "Gasto_Id"), "Maximo"))
        QueryT.From(New WELVAVEX.AccesoDatos.TFrom("Eco_Gasto_Envio_X_Nivel2", "A", True))
        QueryT.Where(New WELVAVEX.AccesoDatos.TField("Emp_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
        If QueryT.Open Then
            If IsDBNull(QueryT.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                ' Several rows can share one Gasto_Id, but MAX still counts it once, so the next
                ' number lies above every Gasto_Id the company has stored.
                Return CLng(QueryT.Data.Rows(0).Item("Maximo") + 1)
            End If
        Else
            Throw New Exception(QueryT.MSG_Error)
        End If
    End Function
End Class
