' Keeps rows of the Inv_Posicion_Y table, each keyed by company, branch, warehouse, X position and
' Y position id, in step with one shared record object exposed through Col. Callers fill Col and
' then call Insert, Modify, Remove or Modify_Impresores, which build a statement from its fields
' and run it on the connection of the inherited transaction. ListKey reads one row by the full key
' and copies it back into Col through Record_Load. List loads every Y position under one X
' position into the inherited data set for browsing. On failure each of these methods logs the
' message with Save_Msg, keeps it in _MsgError and returns False.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES


Public Class TInvPosicionY
    Inherits TManagerTable
    ''' <summary>
    ''' Single record buffer shared by every method: the write methods read their values and keys
    ''' from it, ListKey and Record_Load overwrite it, and List and a failed ListKey reset it.
    ''' </summary>
    Private _Cols As New TRegInvPosicionY
    Public Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)


    End Sub
    ''' <summary>
    ''' The setter swaps the object itself, so a caller still holding the old instance no longer
    ''' edits what the next Insert or Modify reads.
    ''' </summary>
    Public Property Col() As TRegInvPosicionY
        Get
            Return Me._Cols
        End Get
        Set(ByVal value As TRegInvPosicionY)
            Me._Cols = value
        End Set
    End Property
    ''' <summary>
    ''' The Y id is never taken from the caller. It is computed just before the insert as one more
    ''' than the highest id under the same company, branch, warehouse and X position, and written
    ''' back into Col, so after success Col holds the new key. Example: with ids 1, 2 and 5 present,
    ''' the new row gets 6.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim oInsert As New TInsert(Me._Transaccion.Conexion)
            Me._Cols.Posicion_Y_Id = Me.GetNext_Identity
            ' GetNext_Identity returns 0 only when its query fails, with the message already
            ' stored, so stopping here keeps the insert from running with a key that was never
            ' computed.
            If Me._Cols.Posicion_Y_Id = 0 Then
                Return False
            End If
            oInsert.Table = "Inv_Posicion_Y"
            oInsert.Into("Emp_Id", TUtilField.GetValue(Me._Cols.Emp_Id))
            oInsert.Into("Suc_Id", TUtilField.GetValue(Me._Cols.Suc_Id))
            oInsert.Into("Bodega_Id", TUtilField.GetValue(Me._Cols.Bodega_Id))
            oInsert.Into("Posicion_X_Id", TUtilField.GetValue(Me._Cols.Posicion_X_Id))
            oInsert.Into("Posicion_Y_Id", TUtilField.GetValue(Me._Cols.Posicion_Y_Id))
            oInsert.Into("Posicion_Y_Nombre", TUtilField.GetValue(Me._Cols.Posicion_Y_Nombre))
            ' The update timestamp comes from the local clock at call time, not from any value in
            ' Col.
            oInsert.Into("Posicion_Y_Fec_Actualizacion", TUtilField.GetValue(Now))
            oInsert.Into("Impresor_Id", TUtilField.GetValue(Me._Cols.Impresor_Id))
            If oInsert.Execute Then
                Return True
            Else
                Save_Msg(Me, oInsert.MSG_Error, "Insert")
                Me._MsgError = oInsert.MSG_Error
                Return False
            End If
        Catch ex As System.Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Only the name, timestamp and printer change. All five key columns from Col form the filter,
    ''' so those keys must be set, for example by ListKey, for the statement to reach the intended
    ''' row.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim oModify As New TUpdate(Me._Transaccion.Conexion)
            oModify.Table = "Inv_Posicion_Y"
            oModify.SetValue("Posicion_Y_Nombre", New TValue(Me._Cols.Posicion_Y_Nombre))
            oModify.SetValue("Posicion_Y_Fec_Actualizacion", New TValue(Now))
            oModify.SetValue("Impresor_Id", New TValue(Me._Cols.Impresor_Id))
            oModify.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
            oModify.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Suc_Id))
            oModify.Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Bodega_Id))
            oModify.Where(New TField("Posicion_X_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Posicion_X_Id))
            oModify.Where(New TField("Posicion_Y_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Posicion_Y_Id))
            If oModify.Execute Then
                Return True
            Else
                Save_Msg(Me, oModify.MSG_Error, "Modify")
                Me._MsgError = oModify.MSG_Error
                Return False
            End If
        Catch ex As System.Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the row matched by the full five-part key in Col; Col itself keeps its values
    ''' afterwards.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim oRemove As New TDelete(Me._Transaccion.Conexion)
            oRemove.Table = "Inv_Posicion_Y"
            oRemove.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
            oRemove.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Suc_Id))
            oRemove.Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Bodega_Id))
            oRemove.Where(New TField("Posicion_X_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Posicion_X_Id))
            oRemove.Where(New TField("Posicion_Y_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Posicion_Y_Id))
            If oRemove.Execute Then
                Return True
            Else
                Save_Msg(Me, oRemove.MSG_Error, "Remove")
                Me._MsgError = oRemove.MSG_Error
                Return False
            End If
        Catch ex As System.Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Looks up one row by the five key values in Col. When a row is found, it replaces the data
    ''' set and loads that row into Col. When nothing matches, it sets _Eof, stores "No hay datos"
    ''' and reinitializes Col, so the caller's key values are lost.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim oList As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)
            oList.Selected(New TField("A", "Emp_Id"))
            oList.Selected(New TField("A", "Suc_Id"))
            oList.Selected(New TField("A", "Bodega_Id"))
            oList.Selected(New TField("A", "Posicion_X_Id"))
            oList.Selected(New TField("A", "Posicion_Y_Id"))
            oList.Selected(New TField("A", "Posicion_Y_Nombre"))
            oList.Selected(New TField("A", "Impresor_Id"))
            oList.From(New TFrom("Inv_Posicion_Y", "A"))
            oList.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, TUtilField.GetValue(Me._Cols.Emp_Id))
            oList.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, TUtilField.GetValue(Me._Cols.Suc_Id))
            oList.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, TUtilField.GetValue(Me._Cols.Bodega_Id))
            oList.Where(New TField("A", "Posicion_X_Id"), OperadoresFiltros.Igual, TUtilField.GetValue(Me._Cols.Posicion_X_Id))
            oList.Where(New TField("A", "Posicion_Y_Id"), OperadoresFiltros.Igual, TUtilField.GetValue(Me._Cols.Posicion_Y_Id))
            If oList.Open Then
                If oList.RowCount > 0 Then
                    Me._Eof = False
                    ' Clear runs before the new table is added, so Record_Load, which reads
                    ' Tables(0), sees this result rather than an earlier one.
                    Me.Clear()
                    Me._Data.Tables.Add(oList.Data)
                    Me.Record_Load()
                    Return True
                Else
                    Me._Eof = True
                    Me._MsgError = "No hay datos"
                    Me._Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, oList.MSG_Error, "ListKey")
                Me._MsgError = oList.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Filters by company, branch, warehouse and X position taken from Param rather than Col. It
    ''' renames columns to X_Id, Id and Nombre for display.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim oList As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)
            oList.Selected(New TField("A", "Posicion_X_Id", "X_Id"))
            oList.Selected(New TField("A", "Posicion_Y_Id", "Id"))
            oList.Selected(New TField("A", "Posicion_Y_Nombre", "Nombre"))
            oList.Selected(New TField("A", "Impresor_Id"))
            oList.From(New TFrom("Inv_Posicion_Y", "A"))
            oList.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            oList.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
            oList.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(Param.Bodega))
            oList.Where(New TField("A", "Posicion_X_Id"), OperadoresFiltros.Igual, New TValue(Param.PosicionX))
            If oList.Open Then
                ' An empty result still returns True and still adds its empty table; for example,
                ' zero rows gives _Eof True, which is how the caller learns there is nothing to
                ' show.
                Me._Eof = oList.RowCount <= 0
                Me.Clear()
                Me._Data.Tables.Add(oList.Data)
                Me._MsgError = ""
                ' Col is reset rather than loaded, so a following Modify or Remove needs its keys
                ' set again.
                Me._Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, oList.MSG_Error, "List")
                Me._MsgError = oList.MSG_Error
                Return False
            End If
        Catch ex As System.Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Works like Modify but filters without Posicion_Y_Id, so one statement sets the printer and
    ''' timestamp on every Y position under the X position in Col. The Y id and name in Col are
    ''' ignored. Failures are logged under the name "Modify".
    ''' </summary>
    Public Function Modify_Impresores() As Boolean
        Try
            Dim oModify As New TUpdate(Me._Transaccion.Conexion)
            oModify.Table = "Inv_Posicion_Y"
            oModify.SetValue("Posicion_Y_Fec_Actualizacion", New TValue(Now))
            oModify.SetValue("Impresor_Id", New TValue(Me._Cols.Impresor_Id))
            oModify.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
            oModify.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Suc_Id))
            oModify.Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Bodega_Id))
            oModify.Where(New TField("Posicion_X_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Posicion_X_Id))
            If oModify.Execute Then
                Return True
            Else
                Save_Msg(Me, oModify.MSG_Error, "Modify")
                Me._MsgError = oModify.MSG_Error
                Return False
            End If
        Catch ex As System.Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Copies only the first row of the first table into Col, so the caller must make sure a row
    ''' exists, as ListKey does by checking RowCount first.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        Me._Cols.Initialize()
        With Me._Data.Tables(0).Rows(0)
            Me._Cols.Emp_Id = .Item("Emp_Id")
            Me._Cols.Suc_Id = .Item("Suc_Id")
            Me._Cols.Bodega_Id = .Item("Bodega_Id")
            Me._Cols.Posicion_X_Id = .Item("Posicion_X_Id")
            Me._Cols.Posicion_Y_Id = .Item("Posicion_Y_Id")
            Me._Cols.Posicion_Y_Nombre = .Item("Posicion_Y_Nombre")
            Me._Cols.Impresor_Id = .Item("Impresor_Id")
        End With
    End Sub

    ''' <summary>
    ''' Takes the maximum Posicion_Y_Id within the same company, branch and warehouse, and the X
    ''' position in Col, so numbering restarts at 1 for each X position. For example, a stored
    ''' maximum of 7 yields 8.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim oList As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)
        oList.Selected(New TMax(New TField("A", "Posicion_Y_Id"), "Maximo"))
        oList.From(New TFrom("Inv_Posicion_Y", "A"))
        oList.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
        oList.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Suc_Id))
        oList.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Bodega_Id))
        oList.Where(New TField("Posicion_X_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Posicion_X_Id))
        If oList.Open Then
            ' An aggregate without grouping returns one row even when nothing matches, so Rows(0)
            ' exists and an empty group shows up as DBNull, which starts numbering at 1.
            If IsDBNull(oList.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return CLng(oList.Data.Rows(0).Item("Maximo") + 1)
            End If
        Else
            ' A failed query gives 0 and leaves the text in _MsgError.
            Save_Msg(Me, oList.MSG_Error, "GetNext_Identity")
            Me._MsgError = oList.MSG_Error
            Return 0
        End If
    End Function

End Class
