' Maps rows of the INV_Cola_Picking table to a single in-memory record held in _Cols, and moves it
' to and from the database through the query builders of the data-access layer. Seven columns act
' as the key: Emp_id, Cedi_id, Suc_id, Caja_id, Cola_TipoDoc, Cola_Origen and Pedido_id. Callers
' set them on Col before calling Modify, Remove, ListKey or List, which all filter on them.
' ListKey copies the first matching row back into _Cols through Record_Load, while List keeps the
' whole result in _Data and resets _Cols. Each method returns False on failure, passing the
' message to Save_Msg and leaving it in _MsgError instead of throwing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Public Class TCola_Picking
    Inherits TManagerTable

#Region "Construcores"
    ''' <summary>
    ''' Passes the connection to the base class; every statement below is built on
    ''' Me._Transaccion.Conexion rather than on pConexion directly.
    ''' </summary>
    Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
#End Region
    ''' <summary>
    ''' Current record: it supplies the key and field values that Insert, Modify, Remove and both
    ''' queries read, and it receives the row that ListKey loads. ListKey, List and Record_Load all
    ''' change it as a side effect.
    ''' </summary>
    Private _Cols As New TRegCola_Picking
#Region "Metodos Generador"
    ''' <summary>
    ''' Setting Col replaces the whole record, so set it, or at least its key fields, before calling
    ''' any data method.
    ''' </summary>
    Public Property Col As TRegCola_Picking
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegCola_Picking)
            _Cols = value
        End Set
    End Property
    ''' <summary>
    ''' Inserts one row built from _Cols. Consecutivo is not supplied here, and Cola_Fec_Inserta
    ''' gets the current local time from Now rather than _Cols.Fec_Inserta, so whatever the caller
    ''' put in Fec_Inserta is ignored on insert.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim V_Insert As New WELVAVEX.AccesoDatos.TInsert(Me._Transaccion.Conexion)
            V_Insert.Table = "INV_Cola_Picking"
            V_Insert.Into("Emp_id", New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_id))
            V_Insert.Into("Cedi_id", New WELVAVEX.AccesoDatos.TValue(_Cols.Cedi_id))
            V_Insert.Into("Suc_id", New WELVAVEX.AccesoDatos.TValue(_Cols.Suc_id))
            V_Insert.Into("Caja_id", New WELVAVEX.AccesoDatos.TValue(_Cols.Caja_id))
            V_Insert.Into("Cola_TipoDoc", New WELVAVEX.AccesoDatos.TValue(_Cols.TipoDoc))
            V_Insert.Into("Cola_Origen", New WELVAVEX.AccesoDatos.TValue(_Cols.Origen))
            V_Insert.Into("Pedido_id", New WELVAVEX.AccesoDatos.TValue(_Cols.Pedido_id))
            V_Insert.Into("Cola_Fec_Inserta", New WELVAVEX.AccesoDatos.TValue(Now))
            V_Insert.Into("Pedido_Tipo", New WELVAVEX.AccesoDatos.TValue(_Cols.Tipo))
            V_Insert.Into("PreFactura_id", New WELVAVEX.AccesoDatos.TValue(_Cols.PreFactura_id))
            V_Insert.Into("Cliente_id", New WELVAVEX.AccesoDatos.TValue(_Cols.Cliente_id))
            V_Insert.Into("Cola_Estado", New WELVAVEX.AccesoDatos.TValue(_Cols.Estado))
            ' A False from Execute is reported the same way as an exception: the builder's message
            ' goes to Save_Msg and _MsgError, and the caller sees only False.
            If V_Insert.Execute Then
                Return True
            Else
                Save_Msg(Me, V_Insert.MSG_Error, "Insert")
                _MsgError = V_Insert.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message , "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Updates the non-key columns of the rows matching the seven key values in _Cols; the key
    ''' columns themselves cannot be changed this way. Errors are logged under the name "Update",
    ''' not "Modify".
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim V_Update As New WELVAVEX.AccesoDatos.TUpdate(Me._Transaccion.Conexion)
            V_Update.Table = "INV_Cola_Picking"
            ' Unlike Insert, this writes the insertion date from _Cols.Fec_Inserta. A record built
            ' by hand rather than loaded through ListKey therefore overwrites the stored date with
            ' whatever Fec_Inserta holds.
            V_Update.SetValue("Cola_Fec_Inserta", New WELVAVEX.AccesoDatos.TValue(_Cols.Fec_Inserta))
            V_Update.SetValue("Pedido_Tipo", New WELVAVEX.AccesoDatos.TValue(_Cols.Tipo))
            V_Update.SetValue("PreFactura_id", New WELVAVEX.AccesoDatos.TValue(_Cols.PreFactura_id))
            V_Update.SetValue("Cliente_id", New WELVAVEX.AccesoDatos.TValue(_Cols.Cliente_id))
            V_Update.SetValue("Cola_Estado", New WELVAVEX.AccesoDatos.TValue(_Cols.Estado))
            ' All seven key columns are added as conditions, so each of them must be set on _Cols
            ' for the intended row to be hit.
            V_Update.Where(New WELVAVEX.AccesoDatos.TField("Emp_id"), , New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_id))
            V_Update.Where(New WELVAVEX.AccesoDatos.TField("Cedi_id"), , New WELVAVEX.AccesoDatos.TValue(_Cols.Cedi_id))
            V_Update.Where(New WELVAVEX.AccesoDatos.TField("Suc_id"), , New WELVAVEX.AccesoDatos.TValue(_Cols.Suc_id))
            V_Update.Where(New WELVAVEX.AccesoDatos.TField("Caja_id"), , New WELVAVEX.AccesoDatos.TValue(_Cols.Caja_id))
            V_Update.Where(New WELVAVEX.AccesoDatos.TField("Cola_TipoDoc"), , New WELVAVEX.AccesoDatos.TValue(_Cols.TipoDoc))
            V_Update.Where(New WELVAVEX.AccesoDatos.TField("Cola_Origen"), , New WELVAVEX.AccesoDatos.TValue(_Cols.Origen))
            V_Update.Where(New WELVAVEX.AccesoDatos.TField("Pedido_id"), , New WELVAVEX.AccesoDatos.TValue(_Cols.Pedido_id))
            If V_Update.Execute Then
                Return True
            Else
                Save_Msg(Me, V_Update.MSG_Error, "Update")
                _MsgError = V_Update.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message , "Update")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the rows whose seven key columns match _Cols. _Cols itself is left untouched, so it
    ''' still holds the removed values afterwards.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim V_Delete As New WELVAVEX.AccesoDatos.TDelete(Me._Transaccion.Conexion)
            V_Delete.Table = "INV_Cola_Picking"
            V_Delete.Where(New WELVAVEX.AccesoDatos.TField("Emp_id"), , New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_id))
            V_Delete.Where(New WELVAVEX.AccesoDatos.TField("Cedi_id"), , New WELVAVEX.AccesoDatos.TValue(_Cols.Cedi_id))
            V_Delete.Where(New WELVAVEX.AccesoDatos.TField("Suc_id"), , New WELVAVEX.AccesoDatos.TValue(_Cols.Suc_id))
            V_Delete.Where(New WELVAVEX.AccesoDatos.TField("Caja_id"), , New WELVAVEX.AccesoDatos.TValue(_Cols.Caja_id))
            V_Delete.Where(New WELVAVEX.AccesoDatos.TField("Cola_TipoDoc"), , New WELVAVEX.AccesoDatos.TValue(_Cols.TipoDoc))
            V_Delete.Where(New WELVAVEX.AccesoDatos.TField("Cola_Origen"), , New WELVAVEX.AccesoDatos.TValue(_Cols.Origen))
            V_Delete.Where(New WELVAVEX.AccesoDatos.TField("Pedido_id"), , New WELVAVEX.AccesoDatos.TValue(_Cols.Pedido_id))
            If V_Delete.Execute Then
                Return True
            Else
                Save_Msg(Me, V_Delete.MSG_Error, "Remove")
                _MsgError = V_Delete.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message , "Remove")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Looks up a record by the seven key values and, when found, loads it into _Cols. A False
    ''' result covers both no match and a failed query. On no match, _Eof is True, _MsgError is "No
    ''' hay datos" and _Cols is reset. On a failed Open, _Eof keeps its previous value.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim V_Select As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)
            ' Consecutivo is read back here even though Insert never writes it, so its value comes
            ' from the table itself.
            V_Select.Selected(New WELVAVEX.AccesoDatos.TField("A", "Consecutivo"))
            V_Select.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_id"))
            V_Select.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cedi_id"))
            V_Select.Selected(New WELVAVEX.AccesoDatos.TField("A", "Suc_id"))
            V_Select.Selected(New WELVAVEX.AccesoDatos.TField("A", "Caja_id"))
            V_Select.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cola_TipoDoc"))
            V_Select.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cola_Origen"))
            V_Select.Selected(New WELVAVEX.AccesoDatos.TField("A", "Pedido_id"))
            V_Select.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cola_Fec_Inserta"))
            V_Select.Selected(New WELVAVEX.AccesoDatos.TField("A", "Pedido_Tipo"))
            V_Select.Selected(New WELVAVEX.AccesoDatos.TField("A", "PreFactura_id"))
            V_Select.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cliente_id"))
            V_Select.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cola_Estado"))

            V_Select.From(New WELVAVEX.AccesoDatos.TFrom("INV_Cola_Picking", "A", True))
            V_Select.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_id"), , New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_id))
            V_Select.Where(New WELVAVEX.AccesoDatos.TField("A", "Cedi_id"), , New WELVAVEX.AccesoDatos.TValue(_Cols.Cedi_id))
            V_Select.Where(New WELVAVEX.AccesoDatos.TField("A", "Suc_id"), , New WELVAVEX.AccesoDatos.TValue(_Cols.Suc_id))
            V_Select.Where(New WELVAVEX.AccesoDatos.TField("A", "Caja_id"), , New WELVAVEX.AccesoDatos.TValue(_Cols.Caja_id))
            V_Select.Where(New WELVAVEX.AccesoDatos.TField("A", "Cola_TipoDoc"), , New WELVAVEX.AccesoDatos.TValue(_Cols.TipoDoc))
            V_Select.Where(New WELVAVEX.AccesoDatos.TField("A", "Cola_Origen"), , New WELVAVEX.AccesoDatos.TValue(_Cols.Origen))
            V_Select.Where(New WELVAVEX.AccesoDatos.TField("A", "Pedido_id"), , New WELVAVEX.AccesoDatos.TValue(_Cols.Pedido_id))
            If V_Select.Open Then
                If V_Select.RowCount > 0 Then
                    _Eof = False
                    Me.Clear()
                    ' Record_Load reads _Data.Tables(0).Rows(0), so it must run only after this
                    ' query's table has been added here.
                    _Data.Tables.Add(V_Select.Data)
                    Me.Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, V_Select.MSG_Error, "ListKey")
                _MsgError = V_Select.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message , "ListKey")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Runs the same query as ListKey but keeps the full result set in _Data instead of loading a
    ''' row into _Cols. The Param filter is not read; the conditions come from the seven key values
    ''' in _Cols. It returns True even when no rows match, signalling the empty case only through
    ''' _Eof.
    ''' </summary>
    Public Overrides Function List(Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            Dim V_Select As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)
            V_Select.Selected(New WELVAVEX.AccesoDatos.TField("A", "Consecutivo"))
            V_Select.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_id"))
            V_Select.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cedi_id"))
            V_Select.Selected(New WELVAVEX.AccesoDatos.TField("A", "Suc_id"))
            V_Select.Selected(New WELVAVEX.AccesoDatos.TField("A", "Caja_id"))
            V_Select.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cola_TipoDoc"))
            V_Select.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cola_Origen"))
            V_Select.Selected(New WELVAVEX.AccesoDatos.TField("A", "Pedido_id"))
            V_Select.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cola_Fec_Inserta"))
            V_Select.Selected(New WELVAVEX.AccesoDatos.TField("A", "Pedido_Tipo"))
            V_Select.Selected(New WELVAVEX.AccesoDatos.TField("A", "PreFactura_id"))
            V_Select.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cliente_id"))
            V_Select.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cola_Estado"))


            V_Select.From(New WELVAVEX.AccesoDatos.TFrom("INV_Cola_Picking", "A", True))
            V_Select.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_id"), , New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_id))
            V_Select.Where(New WELVAVEX.AccesoDatos.TField("A", "Cedi_id"), , New WELVAVEX.AccesoDatos.TValue(_Cols.Cedi_id))
            V_Select.Where(New WELVAVEX.AccesoDatos.TField("A", "Suc_id"), , New WELVAVEX.AccesoDatos.TValue(_Cols.Suc_id))
            V_Select.Where(New WELVAVEX.AccesoDatos.TField("A", "Caja_id"), , New WELVAVEX.AccesoDatos.TValue(_Cols.Caja_id))
            V_Select.Where(New WELVAVEX.AccesoDatos.TField("A", "Cola_TipoDoc"), , New WELVAVEX.AccesoDatos.TValue(_Cols.TipoDoc))
            V_Select.Where(New WELVAVEX.AccesoDatos.TField("A", "Cola_Origen"), , New WELVAVEX.AccesoDatos.TValue(_Cols.Origen))
            V_Select.Where(New WELVAVEX.AccesoDatos.TField("A", "Pedido_id"), , New WELVAVEX.AccesoDatos.TValue(_Cols.Pedido_id))
            If V_Select.Open Then
                ' For example, 0 rows sets _Eof to True and 3 rows sets it to False. Either way
                ' the result is added and True is returned.
                _Eof = (V_Select.RowCount <= 0)
                Me.Clear()
                _Data.Tables.Add(V_Select.Data)
                _MsgError = ""
                ' _Cols is reset after the query, so the key values used as the filter are gone.
                ' Set them again before a further ListKey, Modify or Remove.
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, V_Select.MSG_Error, "List")
                _MsgError = V_Select.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message , "List")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the first row of the first result table into _Cols after resetting it. It assumes
    ''' that row exists, which ListKey ensures by checking RowCount first.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
 ' CType cannot convert DBNull to Long, Integer or Date, so a NULL in any of these columns raises
 ' InvalidCastException. When called from ListKey, that exception lands in ListKey's Catch and
 ' ListKey returns False.
 _Cols.Consecutivo=CType(.Item("Consecutivo"), long)
 _Cols.Emp_id=CType(.Item("Emp_id"), Integer)
 _Cols.Cedi_id=CType(.Item("Cedi_id"), Integer)
 _Cols.Suc_id=CType(.Item("Suc_id"), Integer)
 _Cols.Caja_id=CType(.Item("Caja_id"), Integer)
 _Cols.TipoDoc=CType(.Item("Cola_TipoDoc"), Integer)
 _Cols.Origen=CType(.Item("Cola_Origen"), Integer)
 _Cols.Pedido_id=CType(.Item("Pedido_id"), long)
 _Cols.Fec_Inserta=CType(.Item("Cola_Fec_Inserta"), date)
 _Cols.Tipo=CType(.Item("Pedido_Tipo"), Integer)
 _Cols.PreFactura_id=CType(.Item("PreFactura_id"), long)
 _Cols.Cliente_id=CType(.Item("Cliente_id"), long)
 _Cols.Estado=CType(.Item("Cola_Estado"), Integer)
        End With
    End Sub

    ''' <summary>
    ''' Returns the constant 1 whatever the table holds.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function
#End Region

End Class
