' Keeps the per-company display order of promotion rules in table Promocion_Reglamento, keyed by
' Emp_Id and Promocion_Id. The current record lives in _Cols: Insert, Modify, Remove and ListKey
' read their key from it, and ListKey refills it through Record_Load. List and Lista return a
' company's rows sorted by Promocion_Orden, under the aliases EmpId, Id and Orden that
' InsertarOrdenReglamento expects back in its DataTable. Subir_Nivel and Bajar_Nivel swap a rule's
' order with its neighbour's, and need Emp_Id and Regla_Id set in _Cols first. Every statement
' runs on _Transaccion.Conexion, and errors are logged through MENSAJES and kept in _MsgError.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TReglamentoPromocion
    Inherits TManagerTable

#Region "Propiedades"
    ''' <summary>
    ''' Current record, used both as the key for lookups and writes and as the target that ListKey
    ''' fills; List, Initialize calls and empty lookups reset it.
    ''' </summary>
    Private _Cols As New TRegReglamentoPromocion
#End Region

#Region "Metodos de la Clase"
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Property Col() As TRegReglamentoPromocion
        Get
            Col = _Cols
        End Get
        Set(value As TRegReglamentoPromocion)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Regla_Id is stored in column Promocion_Id, and the update date is taken from the client
    ''' clock (Now), while the reorder methods use the server's Getdate(). Failures return False
    ''' with the message in _MsgError rather than throwing.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Dim oInsert As TInsert
        Try
            oInsert = New TInsert(_Transaccion.Conexion)
            oInsert.Table = "Promocion_Reglamento"
            oInsert.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            oInsert.Into("Promocion_Id", New TValue(_Cols.Regla_Id))
            oInsert.Into("Promocion_Orden", New TValue(_Cols.Orden))
            oInsert.Into("Promocion_Fec_Actualizacion", New TValue(Now))
            If (oInsert.Execute()) Then
                Insert = True
            Else
                MENSAJES.Metodos.Save_Msg(Me, oInsert.MSG_Error, "Insert")
                _MsgError = oInsert.MSG_Error
                Insert = False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Insert = False
        End Try
    End Function
    ''' <summary>
    ''' Only the order and the update date change; the key columns cannot be changed here, and a key
    ''' that matches no row is not detected by this code.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Dim oUpdate As TUpdate
        Try
            oUpdate = New TUpdate(_Transaccion.Conexion)
            oUpdate.Table = "Promocion_Reglamento"
            oUpdate.SetValue("Promocion_Orden", New TValue(_Cols.Orden))
            oUpdate.SetValue("Promocion_Fec_Actualizacion", New TValue(Now))
            oUpdate.Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
            oUpdate.Where(New TField("Promocion_Id"), , New TValue(_Cols.Regla_Id))
            If (oUpdate.Execute) Then
                Modify = True
            Else
                MENSAJES.Metodos.Save_Msg(Me, oUpdate.MSG_Error, "Modify")
                _MsgError = oUpdate.MSG_Error
                Modify = False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Modify = False
        End Try
    End Function
    Public Overrides Function Remove() As Boolean
        Dim oDelete As TDelete
        Try
            oDelete = New TDelete(_Transaccion.Conexion)
            oDelete.Table = "Promocion_Reglamento"
            oDelete.Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
            oDelete.Where(New TField("Promocion_Id"), , New TValue(_Cols.Regla_Id))
            If (oDelete.Execute) Then
                Remove = True
            Else
                MENSAJES.Metodos.Save_Msg(Me, oDelete.MSG_Error, "Remove")
                _MsgError = oDelete.MSG_Error
                Remove = False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Remove = False
        End Try
    End Function
    ''' <summary>
    ''' Loads one rule by the key in _Cols; on success Record_Load copies the first row into _Cols,
    ''' replacing the Orden the caller may have set. False covers both "not found" and query
    ''' failure, and only the empty case sets _Eof to True and clears _Cols.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Dim oQuery As TQuery
        Try
            oQuery = New TQuery(_Transaccion.Conexion)
            oQuery.Selected(New TField("A", "Emp_Id"))
            oQuery.Selected(New TField("A", "Promocion_Id"))
            oQuery.Selected(New TField("A", "Promocion_Orden"))
            oQuery.From(New TFrom("Promocion_Reglamento", "A", True))
            oQuery.Where(New TField("A", "Emp_Id"), , New TValue(_Cols.Emp_Id))
            oQuery.Where(New TField("A", "Promocion_Id"), , New TValue(_Cols.Regla_Id))
            If (oQuery.Open) Then
                If (oQuery.RowCount > 0) Then
                    _Eof = False
                    ' Clear runs before the new table is added, so _Data.Tables(0) is always the
                    ' row just read, which Record_Load depends on.
                    Me.Clear()
                    _Data.Tables.Add(oQuery.Data)
                    Record_Load()
                    ListKey = True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    ListKey = False
                End If
            Else
                MENSAJES.Metodos.Save_Msg(Me, oQuery.MSG_Error, "ListKey")
                _MsgError = oQuery.MSG_Error
                ListKey = False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            ListKey = False
        End Try
    End Function
    ''' <summary>
    ''' Returns True even with no rows, signalling emptiness through _Eof; _Cols is reset, so no
    ''' current record survives a listing.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Dim oQuery As TQuery
        Try
            oQuery = New TQuery(_Transaccion.Conexion)
            oQuery.Selected(New TField("A", "Emp_Id", "EmpId"))
            oQuery.Selected(New TField("A", "Promocion_Id", "Id"))
            oQuery.Selected(New TField("A", "Promocion_Orden", "Orden"))
            oQuery.From(New TFrom("Promocion_Reglamento", "A", True))
            oQuery.Where(New TField("A", "Emp_Id"), , New TValue(Param.Empresa))
            oQuery.OrdenBy("A", "Promocion_Orden")
            If (oQuery.Open) Then
                _Eof = (oQuery.RowCount <= 0)
                Me.Clear()
                _Data.Tables.Add(oQuery.Data)
                _MsgError = ""
                _Cols.Initialize()
                List = True
            Else
                MENSAJES.Metodos.Save_Msg(Me, oQuery.MSG_Error, "List")
                _MsgError = oQuery.MSG_Error
                List = False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            List = False
        End Try
    End Function

    ''' <summary>
    ''' Same query as List, but materialised into objects; an empty result gives an empty list,
    ''' while a failure gives Nothing, so callers must check for both.
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegReglamentoPromocion)
        Dim oQuery As TQuery
        Try
            oQuery = New TQuery(_Transaccion.Conexion)
            Dim ListaColores As New List(Of TRegReglamentoPromocion)
            oQuery.Selected(New TField("A", "Emp_Id", "EmpId"))
            oQuery.Selected(New TField("A", "Promocion_Id", "Id"))
            oQuery.Selected(New TField("A", "Promocion_Orden", "Orden"))
            oQuery.From(New TFrom("Promocion_Reglamento", "A", True))
            oQuery.Where(New TField("A", "Emp_Id"), , New TValue(Param.Empresa))
            oQuery.OrdenBy("A", "Promocion_Orden")
            If (oQuery.Open) Then
                ListaColores = (From A In oQuery.Data.Rows()
                              Select New TRegReglamentoPromocion With {.Emp_Id = A("EmpId"),
                                                            .Regla_Id = A("Id"),
                                                            .Orden = A("Orden")}).ToList
            Else
                Throw (New Exception(oQuery.MSG_Error))
            End If
            Lista = ListaColores
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Lista = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the Promocion_Id of the rule at position pOrden within the company in _Cols.Emp_Id,
    ''' or 0. It replaces _Data with that row but leaves _Cols untouched on success, so the rule
    ''' being moved stays current.
    ''' </summary>
    Function ListKeyXOrden(ByVal pOrden As Integer) As Integer
        Dim oQuery As TQuery
        Try
            oQuery = New TQuery(_Transaccion.Conexion)
            oQuery.Selected(New TField("A", "Emp_Id"))
            oQuery.Selected(New TField("A", "Promocion_Id"))
            oQuery.Selected(New TField("A", "Promocion_Orden"))
            oQuery.From(New TFrom("Promocion_Reglamento", "A", True))
            oQuery.Where(New TField("A", "Emp_Id"), , New TValue(_Cols.Emp_Id))
            oQuery.Where(New TField("A", "Promocion_Orden"), , New TValue(pOrden))
            If (oQuery.Open) Then
                If (oQuery.RowCount > 0) Then
                    _Eof = False
                    Me.Clear()
                    _Data.Tables.Add(oQuery.Data)
                    ' With no ORDER BY, if two rules share the same order the row taken here is
                    ' whichever the query returns first.
                    With _Data.Tables(0).Rows(0)
                        ListKeyXOrden = .Item("Promocion_Id")
                    End With
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    ' 0 is returned for both "no row" and errors; only the empty case sets _Eof,
                    ' which the callers return as their result.
                    ListKeyXOrden = 0
                End If
            Else
                MENSAJES.Metodos.Save_Msg(Me, oQuery.MSG_Error, "ListKeyXOrden")
                _MsgError = oQuery.MSG_Error
                ListKeyXOrden = 0
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            ListKeyXOrden = 0
        End Try
    End Function
    ''' <summary>
    ''' Example: rule A at order 3 and rule B at order 2. ListKey loads A, OrdenP = 2,
    ''' ListKeyXOrden(2) returns B's id, A is set to 2, then Modificar_Orden(3, B) sets B to 3.
    ''' </summary>
    Public Function Subir_Nivel() As Boolean
        Dim Orden, OrdenP, IdPadre As Integer
        Dim oUpdate As TUpdate
        Try
            ' ListKey both checks that the rule exists and loads its current Orden; the caller
            ' only has to set Emp_Id and Regla_Id.
            If Not Me.ListKey Then Return False

            Orden = _Cols.Orden
            OrdenP = Orden - 1

            IdPadre = ListKeyXOrden(OrdenP)
            ' No rule above (the top one): nothing moves. A failed lookup returns False.
            If IdPadre = 0 Then Return _Eof

            oUpdate = New TUpdate(_Transaccion.Conexion)
            oUpdate.Table = "Promocion_Reglamento"
            oUpdate.SetValue("Promocion_Orden", New TValue(OrdenP))
            ' The server date is passed as a TField expression instead of a TValue, so the
            ' timestamp comes from the database rather than the client.
            oUpdate.SetValue("Promocion_Fec_Actualizacion", New TField("Getdate()"))
            oUpdate.Where(New TField("Promocion_Id"), , New TValue(_Cols.Regla_Id))
            oUpdate.Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))

            If (Not oUpdate.Execute) Then Throw (New Exception(oUpdate.MSG_Error))
            ' The moved rule is updated first and the neighbour second; the neighbour is matched
            ' by id, not by order, so the brief duplicate order between the two updates does not
            ' affect it. If this call fails, the first update has already executed.
            If (Not Modificar_Orden(Orden, IdPadre)) Then Throw (New Exception(_MsgError))

            Return True
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Subir_Nivel")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Mirror of Subir_Nivel: a rule at order 3 with another at order 4 ends at 4, and the other
    ''' takes 3.
    ''' </summary>
    Public Function Bajar_Nivel() As Boolean
        Dim Orden, OrdenH, IdHijo As Integer
        Dim oUpdate As TUpdate
        Try
            If Not Me.ListKey Then Return False

            Orden = _Cols.Orden
            OrdenH = Orden + 1

            IdHijo = ListKeyXOrden(OrdenH)
            ' The last rule has no row at Orden + 1, so the method returns True without changing
            ' anything.
            If IdHijo = 0 Then Return _Eof

            oUpdate = New TUpdate(_Transaccion.Conexion)
            oUpdate.Table = "Promocion_Reglamento"
            oUpdate.SetValue("Promocion_Orden", New TValue(OrdenH))
            oUpdate.SetValue("Promocion_Fec_Actualizacion", New TField("Getdate()"))
            oUpdate.Where(New TField("Promocion_Id"), , New TValue(_Cols.Regla_Id))
            oUpdate.Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))

            If (Not oUpdate.Execute) Then Throw (New Exception(oUpdate.MSG_Error))
            If (Not Modificar_Orden(Orden, IdHijo)) Then Throw (New Exception(_MsgError))

            Return True
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Bajar_Nivel")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Rows are processed one by one, each deleted and reinserted, so existing rules take the new
    ''' order and new ones are added. Rules absent from pDatos stay as they are, and an empty table
    ''' returns True with no work done. Rows written before a failure remain, and _Cols ends holding
    ''' the last row processed.
    ''' </summary>
    Public Function InsertarOrdenReglamento(ByVal pDatos As DataTable) As Boolean
        Dim DtRow As DataRow
        Try
            For Each DtRow In pDatos.Rows
                ' Column names are the aliases produced by List and Lista, not the table's column
                ' names.
                _Cols.Emp_Id = DtRow("EmpId")
                _Cols.Regla_Id = DtRow("Id")
                _Cols.Orden = DtRow("Orden")
                Call BorrarRegistro()
                Call InsertarRegistro()
            Next
            Return True
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Throws rather than returning False, so the catch in InsertarOrdenReglamento handles every
    ''' failure.
    ''' </summary>
    Private Sub BorrarRegistro()
        Dim oDelete As TDelete
        oDelete = New TDelete(_Transaccion.Conexion)
        oDelete.Table = "Promocion_Reglamento"
        oDelete.Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
        oDelete.Where(New TField("Promocion_Id"), , New TValue(_Cols.Regla_Id))
        ' A failure stops the loop and the method returns False.
        If (Not oDelete.Execute) Then Throw (New Exception(oDelete.MSG_Error))
    End Sub
    ''' <summary>
    ''' Unlike Insert, this leaves Promocion_Fec_Actualizacion out of the insert.
    ''' </summary>
    Private Sub InsertarRegistro()
        Dim oInsert As TInsert
        oInsert = New TInsert(_Transaccion.Conexion)
        oInsert.Table = "Promocion_Reglamento"
        oInsert.Into("Emp_Id", New TValue(_Cols.Emp_Id))
        oInsert.Into("Promocion_Id", New TValue(_Cols.Regla_Id))
        oInsert.Into("Promocion_Orden", New TValue(_Cols.Orden))
        If (Not oInsert.Execute()) Then Throw (New Exception(oInsert.MSG_Error))
    End Sub

    ''' <summary>
    ''' Reads only the first row, using the table's own column names as ListKey selects them; List's
    ''' aliased columns would not match. A null order becomes 0.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Regla_Id = .Item("Promocion_Id")
            _Cols.Orden = IIf(Not IsDBNull(.Item("Promocion_Orden")), .Item("Promocion_Orden"), 0)
        End With
    End Sub
    ''' <summary>
    ''' Sets the order of rule pId within the company in _Cols.Emp_Id; it is the second half of both
    ''' swaps, and it reports failure through its result and _MsgError.
    ''' </summary>
    Private Function Modificar_Orden(ByVal pOrdenActual As Integer, ByVal pId As Integer) As Boolean
        Dim oUpdate As TUpdate
        Try
            oUpdate = New TUpdate(_Transaccion.Conexion)
            oUpdate.Table = "Promocion_Reglamento"
            oUpdate.SetValue("Promocion_Orden", New TValue(pOrdenActual))
            oUpdate.SetValue("Promocion_Fec_Actualizacion", New TField("Getdate()"))
            oUpdate.Where(New TField("Promocion_Id"), , New TValue(pId))
            oUpdate.Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
            If Not oUpdate.Execute Then Throw (New Exception(oUpdate.MSG_Error))
            Return True
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Modificar_Orden")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The key is supplied by the caller through Regla_Id, and Insert never calls this method.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function
#End Region
End Class
