' Runs the lifecycle of a branch price-change batch through Col. Insert numbers and saves it;
' Modify and Remove rewrite or drop it; Aplicar copies its stored prices onto the article tables;
' Anular marks it cancelled. Llave, Consulta_Encabezado and Consulta_Detalle build the key filter
' and queries the others share, all from Col's Emp_id, Suc_id and Precios_id, so that key must be
' set before every call except Insert and List. Writing methods throw on any failed statement so
' their single Catch rolls back _Transaccion. ListKey, List and Verifica_Articulos_Excel each
' replace Data with one result table.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

''' <summary>
''' Price change batches of a branch: a header in Cambio_Precios_Encabezado (state "GU" saved, "AP"
''' applied, "AN" cancelled; who created, applied and cancelled it and when) and its article prices
''' in Cambio_Precios_Detalle (Articulo_Id, Detalle_Precio1 to Detalle_Precio6). A header is keyed by
''' Emp_id, Suc_id and Precios_id; Precios_id is numbered per company and branch.
''' </summary>
Public Class TCambioPrecios
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' Working record: the input of every write and of the key filter, and the output of ListKey
    ''' through Record_Load.
    ''' </summary>
    Private _Cols As New TRegCambioPrecios

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Property Col() As TRegCambioPrecios
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegCambioPrecios)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Saves the header ("GU") under the branch's next Precios_id (left in Col) with the rows of
    ''' Col.Detalle's first table, in one transaction.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            _Transaccion.BeginTransaction()
            ' Numbering runs inside the transaction on the same connection as the inserts; any
            ' Precios_id the caller put in Col is overwritten.
            _Cols.Precios_id = GetNext_Identity()
            Dim Ins As New TInsert(_Transaccion.Conexion)
            Ins.Table = "Cambio_Precios_Encabezado"
            Ins.Into("Emp_Id", New TValue(_Cols.Emp_id))
            Ins.Into("Suc_Id", New TValue(_Cols.Suc_id))
            Ins.Into("Precios_Id", New TValue(_Cols.Precios_id))
            Ins.Into("Precios_Descripcion", New TValue(_Cols.Descripcion))
            Ins.Into("Precios_Estado", New TValue("GU"))
            Ins.Into("Precios_Corporativo", New TValue(_Cols.Precio_Coporativo))
            Ins.Into("Usuario_Crea", New TValue(_Cols.Usuario_Crea))
            Ins.Into("Fecha_Crea", New TValue(Now))
            ' Failures become exceptions so that the one Catch rolls back header and detail
            ' together.
            If Not Ins.Execute Then Throw New Exception(Ins.MSG_Error)
            ' The detail is written under the Precios_id just assigned; an empty or missing
            ' Col.Detalle leaves a header with no rows.
            Guardar_Detalle()
            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rewrites the description and corporate flag and replaces the detail rows with Col.Detalle's.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            _Transaccion.BeginTransaction()
            Dim Upd As New TUpdate(_Transaccion.Conexion)
            Upd.Table = "Cambio_Precios_Encabezado"
            Upd.SetValue("Precios_Descripcion", New TValue(_Cols.Descripcion))
            Upd.SetValue("Precios_Corporativo", New TValue(_Cols.Precio_Coporativo))
            ' Only description and corporate flag change; state, creator and dates stay as stored.
            Llave(Upd)
            If Not Upd.Execute Then Throw New Exception(Upd.MSG_Error)
            ' Delete-then-insert replaces the whole detail, so rows absent from Col.Detalle
            ' disappear, and a Nothing Detalle commits a batch with no rows.
            Borrar_Detalle()
            Guardar_Detalle()
            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function

    Public Overrides Function Remove() As Boolean
        Try
            _Transaccion.BeginTransaction()
            ' Detail rows go first so no detail is left under a key whose header has been deleted.
            Borrar_Detalle()
            Dim Del As New TDelete(_Transaccion.Conexion)
            Del.Table = "Cambio_Precios_Encabezado"
            Llave(Del)
            If Not Del.Execute Then Throw New Exception(Del.MSG_Error)
            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the header of Col's key, with its detail rows as Col.Detalle.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim Qry As TQuery = Consulta_Encabezado()
            Qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            Qry.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            Qry.Where(New TField("A", "Precios_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Precios_id))
            If Not Qry.Open Then
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Qry.MSG_Error, "ListKey")
                _MsgError = Qry.MSG_Error
                Return False
            End If
            ' A missing key resets Col, sets Eof and returns False like a failure, with "No hay
            ' datos" in MsgError to tell the cases apart.
            If Qry.RowCount <= 0 Then
                _Eof = True
                _MsgError = "No hay datos"
                _Cols.Initialize()
                Return False
            End If
            _Eof = False
            ' Clear drops the previous result, so Record_Load reads row 0 of this query.
            Clear()
            _Data.Tables.Add(Qry.Data)
            Record_Load()
            ' Consulta_Detalle reads _Cols, which Record_Load has just refilled from the row, so
            ' the key used is the one loaded.
            Dim Det As TQuery = Consulta_Detalle()
            If Not Det.Open Then Throw New Exception(Det.MSG_Error)
            ' Detalle gets a new DataSet holding only this table, the shape Guardar_Detalle reads
            ' back in Modify.
            _Cols.Detalle = New DataSet
            _Cols.Detalle.Tables.Add(Det.Data)
            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The headers of Param.Empresa, newest first; TParam.Sucursal keeps one branch's.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim Qry As TQuery = Consulta_Encabezado()
            Qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            ' Any other TipoFiltro lists every branch of the company.
            If Param.TipoFiltro = TParam.Sucursal Then
                Qry.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
            End If
            ' The sort is by Precios_Id alone, so when all branches are listed, batches of
            ' different branches interleave by number.
            Qry.OrdenBy("A", "Precios_Id", TipoOrden.Descendente)
            If Qry.Open Then
                ' An empty result still returns True, with Eof set.
                _Eof = Qry.RowCount <= 0
                Clear()
                _Data.Tables.Add(Qry.Data)
                _MsgError = ""
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Qry.MSG_Error, "List")
                _MsgError = Qry.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes the batch's prices: on the branch's Articulo_x_Sucursal rows, or on Articulo itself for
    ''' a corporate batch; then marks the header "AP" with Col.Usuario_Aplica. One transaction.
    ''' </summary>
    Public Function Aplicar() As Boolean
        Try
            ' Prices are read from the saved detail, not from Col.Detalle, so unsaved edits are
            ' not applied; the read happens before the transaction starts.
            Dim Det As TQuery = Consulta_Detalle()
            If Not Det.Open Then Throw New Exception(Det.MSG_Error)
            _Transaccion.BeginTransaction()
            For Each Fila As DataRow In Det.Data.Rows
                Dim Upd As New TUpdate(_Transaccion.Conexion)
                ' A corporate batch writes Articulo_Precio1..6 on Articulo; any other batch writes
                ' AxS_Precio1..6 on the branch row. For example, Detalle_Precio3 = 12.5 becomes
                ' Articulo_Precio3 = 12.5 or AxS_Precio3 = 12.5.
                Dim Prefijo As String = IIf(_Cols.Precio_Coporativo, "Articulo_Precio", "AxS_Precio")
                Upd.Table = IIf(_Cols.Precio_Coporativo, "Articulo", "Articulo_x_Sucursal")
                For i As Integer = 1 To 6
                    Upd.SetValue(Prefijo & i, New TValue(Fila("Detalle_Precio" & i)))
                Next
                Upd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                ' With no Suc_Id filter, a corporate batch updates the company-wide Articulo row
                ' whatever branch the batch belongs to.
                If Not _Cols.Precio_Coporativo Then
                    Upd.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
                End If
                Upd.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(Fila("Articulo_Id")))
                If Not Upd.Execute Then Throw New Exception(Upd.MSG_Error)
            Next
            ' The header is marked only after every price row has been written, so a failure rolls
            ' back prices and state together.
            Dim Enc As New TUpdate(_Transaccion.Conexion)
            Enc.Table = "Cambio_Precios_Encabezado"
            Enc.SetValue("Precios_Estado", New TValue("AP"))
            Enc.SetValue("Usuario_Aplica", New TValue(_Cols.Usuario_Aplica))
            Enc.SetValue("Fecha_Aplica", New TValue(Now))
            Llave(Enc)
            If Not Enc.Execute Then Throw New Exception(Enc.MSG_Error)
            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Marks the header of Col's key "AN" with Col.Usuario_Anula and the time.
    ''' </summary>
    Public Function Anular() As Boolean
        Try
            ' Runs outside any transaction and does not read the current state; prices already
            ' written by Aplicar are left as they are.
            Dim Enc As New TUpdate(_Transaccion.Conexion)
            Enc.Table = "Cambio_Precios_Encabezado"
            Enc.SetValue("Precios_Estado", New TValue("AN"))
            Enc.SetValue("Usuario_Anula", New TValue(_Cols.Usuario_Anula))
            Enc.SetValue("Fecha_Anula", New TValue(Now))
            Llave(Enc)
            If Enc.Execute Then Return True
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Enc.MSG_Error, "Anular")
            _MsgError = Enc.MSG_Error
            Return False
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Checks the Articulo_Id of each row of pDsArticulos' first table against the branch's
    ''' Articulo_x_Sucursal: Data gets the rows with the branch's current prices and MsgError, empty
    ''' for an article the branch has.
    ''' </summary>
    Public Function Verifica_Articulos_Excel(ByVal pDsArticulos As DataSet) As Boolean
        Try
            ' Works on a copy, so the caller's DataSet is not changed; the copy becomes Data.
            Dim Resultado As DataTable = pDsArticulos.Tables(0).Copy()
            If Not Resultado.Columns.Contains("MsgError") Then Resultado.Columns.Add("MsgError", GetType(String))
            For i As Integer = 1 To 6
                ' Added price columns are typed Double; a sheet that already has them keeps its
                ' own column type.
                If Not Resultado.Columns.Contains("AxS_Precio" & i) Then Resultado.Columns.Add("AxS_Precio" & i, GetType(Double))
            Next
            For Each Fila As DataRow In Resultado.Rows
                ' One query per row. Articulo_Id is trimmed for the lookup, but the row keeps its
                ' original text.
                Dim Qry As New TQuery(_Transaccion.Conexion)
                For i As Integer = 1 To 6
                    Qry.Selected(New TField("A", "AxS_Precio" & i))
                Next
                Qry.From(New TFrom("Articulo_x_Sucursal", "A", True))
                Qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                Qry.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
                Qry.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(CStr(Fila("Articulo_Id")).Trim))
                ' A query failure aborts the whole check and leaves Data as it was.
                If Not Qry.Open Then Throw New Exception(Qry.MSG_Error)
                If Qry.RowCount > 0 Then
                    For i As Integer = 1 To 6
                        Fila("AxS_Precio" & i) = Qry.Data.Rows(0)("AxS_Precio" & i)
                    Next
                    Fila("MsgError") = ""
                Else
                    ' Rows not found keep whatever AxS_Precio values the sheet brought, or DBNull
                    ' if the columns were added here.
                    Fila("MsgError") = "El artículo " & Fila("Articulo_Id") & " no existe en la sucursal."
                End If
            Next
            Clear()
            _Data.Tables.Add(Resultado)
            ' Returns True even when rows carry errors; callers must read MsgError on each row.
            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Takes Object so TUpdate and TDelete share it through late binding. Unqualified fields make
    ''' it match whichever table the statement targets.
    ''' </summary>
    Private Sub Llave(ByVal pSql As Object)
        pSql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
        pSql.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
        pSql.Where(New TField("Precios_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Precios_id))
    End Sub

    Private Function Consulta_Encabezado() As TQuery
        Dim Qry As New TQuery(_Transaccion.Conexion)
        For Each Campo As String In {"Emp_Id", "Suc_Id", "Precios_Id", "Precios_Descripcion", "Precios_Estado", "Precios_Corporativo",
                                     "Usuario_Crea", "Fecha_Crea", "Usuario_Aplica", "Fecha_Aplica", "Usuario_Anula", "Fecha_Anula"}
            Qry.Selected(New TField("A", Campo))
        Next
        Qry.From(New TFrom("Cambio_Precios_Encabezado", "A", True))
        Return Qry
    End Function

    ''' <summary>
    ''' The key filter is taken from _Cols when this is built, so the key must be set first.
    ''' </summary>
    Private Function Consulta_Detalle() As TQuery
        Dim Qry As New TQuery(_Transaccion.Conexion)
        Qry.Selected(New TField("A", "Articulo_Id"))
        For i As Integer = 1 To 6
            Qry.Selected(New TField("A", "Detalle_Precio" & i))
        Next
        Qry.From(New TFrom("Cambio_Precios_Detalle", "A", True))
        Qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
        Qry.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
        Qry.Where(New TField("A", "Precios_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Precios_id))
        Return Qry
    End Function

    ''' <summary>
    ''' Writes the rows of Col.Detalle's first table (Articulo_Id, Detalle_Precio1 to 6) under Col's
    ''' key; no DataSet writes nothing.
    ''' </summary>
    Private Sub Guardar_Detalle()
        If _Cols.Detalle Is Nothing OrElse _Cols.Detalle.Tables.Count = 0 Then Return
        For Each Fila As DataRow In _Cols.Detalle.Tables(0).Rows
            Dim Ins As New TInsert(_Transaccion.Conexion)
            Ins.Table = "Cambio_Precios_Detalle"
            Ins.Into("Emp_Id", New TValue(_Cols.Emp_id))
            Ins.Into("Suc_Id", New TValue(_Cols.Suc_id))
            Ins.Into("Precios_Id", New TValue(_Cols.Precios_id))
            ' Each price goes through CDbl, so a DBNull or non-numeric price throws and rolls back
            ' the caller's transaction.
            Ins.Into("Articulo_Id", New TValue(CStr(Fila("Articulo_Id"))))
            For i As Integer = 1 To 6
                Ins.Into("Detalle_Precio" & i, New TValue(CDbl(Fila("Detalle_Precio" & i))))
            Next
            If Not Ins.Execute Then Throw New Exception(Ins.MSG_Error)
        Next
    End Sub

    Private Sub Borrar_Detalle()
        Dim Del As New TDelete(_Transaccion.Conexion)
        Del.Table = "Cambio_Precios_Detalle"
        Llave(Del)
        If Not Del.Execute Then Throw New Exception(Del.MSG_Error)
    End Sub

    Protected Overrides Sub Record_Load()
        ' Initialize comes first so that a date whose column is DBNull keeps its default instead
        ' of the previous record's value.
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_id = CInt(.Item("Emp_Id"))
            _Cols.Suc_id = CInt(.Item("Suc_Id"))
            _Cols.Precios_id = CLng(.Item("Precios_Id"))
            _Cols.Descripcion = IIf(IsDBNull(.Item("Precios_Descripcion")), "", .Item("Precios_Descripcion"))
            _Cols.Estado = IIf(IsDBNull(.Item("Precios_Estado")), "", .Item("Precios_Estado"))
            _Cols.Precio_Coporativo = IIf(IsDBNull(.Item("Precios_Corporativo")), False, .Item("Precios_Corporativo"))
            _Cols.Usuario_Crea = IIf(IsDBNull(.Item("Usuario_Crea")), 0, .Item("Usuario_Crea"))
            _Cols.Usuario_Aplica = IIf(IsDBNull(.Item("Usuario_Aplica")), 0, .Item("Usuario_Aplica"))
            _Cols.Usuario_Anula = IIf(IsDBNull(.Item("Usuario_Anula")), 0, .Item("Usuario_Anula"))
            If Not IsDBNull(.Item("Fecha_Crea")) Then _Cols.Fecha_Crea = .Item("Fecha_Crea")
            If Not IsDBNull(.Item("Fecha_Aplica")) Then _Cols.Fecha_Aplica = .Item("Fecha_Aplica")
            If Not IsDBNull(.Item("Fecha_Anula")) Then _Cols.Fecha_Anula = .Item("Fecha_Anula")
        End With
    End Sub

    ''' <summary>
    ''' MAX(Precios_Id) + 1 within the company and branch; 1 for the first one.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        ' Uses the transaction's connection; Insert calls it after BeginTransaction.
        Dim Qry As New TQuery(_Transaccion.Conexion)
        Qry.Selected(New TMax(New TField("A", "Precios_Id"), "Maximo"))
        Qry.From(New TFrom("Cambio_Precios_Encabezado", "A", True))
        Qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
        Qry.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
        If Not Qry.Open Then Throw New Exception(Qry.MSG_Error)
        ' Existing ids 1, 2 and 5 give 6. With no rows, MAX returns DBNull and the result is 1.
        If Not IsDBNull(Qry.Data.Rows(0).Item("Maximo")) Then
            Return Qry.Data.Rows(0).Item("Maximo") + 1
        End If
        Return 1
    End Function

End Class
