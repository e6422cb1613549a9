' Maps a record type onto the Estadistica_Valuacion_Inventario table, which holds costs, six
' prices, stock on hand and stock in transit for each combination of company, period, branch,
' article and warehouse. Callers fill the shared Col buffer, then call Insert, Modify, Remove,
' ListKey or List, and each builds a query object on the inherited transaction's connection from
' the buffer's values. Modify, Remove and both reads match rows on the same five key columns, so
' those must be set in Col first. Reads put their result table into the inherited _Data set, and
' ListKey copies the first row back into Col through Record_Load. Every method except
' GetNext_Identity turns a failure into a logged message, a text in _MsgError and a False result.
Imports WELVAVEX.AccesoDatos


Public Class TValuacion_Inventario
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' Shared record buffer: its key fields are the input for every method's filter, and ListKey
    ''' overwrites all of its fields with the row it reads.
    ''' </summary>
    Private _Cols As New WELVAVEX.AccesoTablas.TRegValuacion_Inventario

#Region "Constructor"

    ''' <summary>
    ''' The connection goes to the base class; the methods here reach the database through the
    ''' inherited _Transaccion.Conexion.
    ''' </summary>
    Public Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

#End Region

#Region "Propiedades"

    ''' <summary>
    ''' Setting Col replaces the whole buffer object, so any key values already set on the previous
    ''' one stop being used by later calls.
    ''' </summary>
    Public Property Col() As WELVAVEX.AccesoTablas.TRegValuacion_Inventario
        Get
            Col = _Cols
        End Get
        Set(ByVal Value As WELVAVEX.AccesoTablas.TRegValuacion_Inventario)
            _Cols = Value
        End Set
    End Property

#End Region

#Region "Metodos"

    ''' <summary>
    ''' Writes all fifteen columns, the five key columns included, from the buffer. A False return
    ''' from Execute is rethrown so that it takes the same path as any other error: it is logged by
    ''' Save_Msg, its text goes to _MsgError, and the caller gets False instead of an exception.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim mSql As New TInsert(Me._Transaccion.Conexion)
            mSql.Table = "Estadistica_Valuacion_Inventario"
            mSql.Into("Emp_id", New TValue(_Cols.Emp_id))
            mSql.Into("Periodo_id", New TValue(_Cols.Periodo_id))
            mSql.Into("Suc_id", New TValue(_Cols.Suc_id))
            mSql.Into("Articulo_id", New TValue(_Cols.Articulo_id))
            mSql.Into("Estadistica_Costo_Bruto", New TValue(_Cols.Costo_Bruto))
            mSql.Into("Estadistica_Costo_Actual", New TValue(_Cols.Costo_Actual))
            mSql.Into("Estadistica_Precio1", New TValue(_Cols.Precio1))
            mSql.Into("Estadistica_Precio2", New TValue(_Cols.Precio2))
            mSql.Into("Estadistica_Precio3", New TValue(_Cols.Precio3))
            mSql.Into("Estadistica_Precio4", New TValue(_Cols.Precio4))
            mSql.Into("Estadistica_Precio5", New TValue(_Cols.Precio5))
            mSql.Into("Estadistica_Precio6", New TValue(_Cols.Precio6))
            mSql.Into("Estadistica_Existencia", New TValue(_Cols.Existencia))
            mSql.Into("Estadistica_Transito", New TValue(_Cols.Transito))
            mSql.Into("Bodega_id", New TValue(_Cols.Bodega_id))
            If mSql.Execute Then
                Return True
            Else
                Throw New Exception(mSql.MSG_Error)
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(ex)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rewrites the ten value columns of the row or rows whose five key columns match the buffer.
    ''' The key columns are only filtered on and never set, so this method cannot change a row's
    ''' key; changing one takes Remove followed by Insert.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim mSql As New TUpdate(Me._Transaccion.Conexion)
            mSql.Table = "Estadistica_Valuacion_Inventario"
            mSql.SetValue("Estadistica_Costo_Bruto", New TValue(_Cols.Costo_Bruto))
            mSql.SetValue("Estadistica_Costo_Actual", New TValue(_Cols.Costo_Actual))
            mSql.SetValue("Estadistica_Precio1", New TValue(_Cols.Precio1))
            mSql.SetValue("Estadistica_Precio2", New TValue(_Cols.Precio2))
            mSql.SetValue("Estadistica_Precio3", New TValue(_Cols.Precio3))
            mSql.SetValue("Estadistica_Precio4", New TValue(_Cols.Precio4))
            mSql.SetValue("Estadistica_Precio5", New TValue(_Cols.Precio5))
            mSql.SetValue("Estadistica_Precio6", New TValue(_Cols.Precio6))
            mSql.SetValue("Estadistica_Existencia", New TValue(_Cols.Existencia))
            mSql.SetValue("Estadistica_Transito", New TValue(_Cols.Transito))
            ' Each Where call leaves the middle operator argument out, so the builder's default
            ' comparison applies; the five conditions together name one warehouse's article in one
            ' period, branch and company.
            mSql.Where(New TField("Emp_id"), , New TValue(_Cols.Emp_id))
            mSql.Where(New TField("Periodo_id"), , New TValue(_Cols.Periodo_id))
            mSql.Where(New TField("Suc_id"), , New TValue(_Cols.Suc_id))
            mSql.Where(New TField("Articulo_id"), , New TValue(_Cols.Articulo_id))
            mSql.Where(New TField("Bodega_id"), , New TValue(_Cols.Bodega_id))
            If mSql.Execute Then
                Return True
            Else
                Throw New Exception(mSql.MSG_Error)
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(ex)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes by the same five key columns used by Modify; the value fields in the buffer play no
    ''' part here.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim mSql As New TDelete(Me._Transaccion.Conexion)
            mSql.Table = "Estadistica_Valuacion_Inventario"
            mSql.Where(New TField("Emp_id"), , New TValue(_Cols.Emp_id))
            mSql.Where(New TField("Periodo_id"), , New TValue(_Cols.Periodo_id))
            mSql.Where(New TField("Suc_id"), , New TValue(_Cols.Suc_id))
            mSql.Where(New TField("Articulo_id"), , New TValue(_Cols.Articulo_id))
            mSql.Where(New TField("Bodega_id"), , New TValue(_Cols.Bodega_id))
            If mSql.Execute Then
                Return True
            Else
                Throw New Exception(mSql.MSG_Error)
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(ex)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the row for the buffer's key. When at least one row comes back, the result becomes the
    ''' first table in _Data and Record_Load copies row 0 into Col; the method then returns True
    ''' with _Eof False. When no row comes back, the method sets _Eof, sets the message "No hay
    ''' datos" and resets Col, and it returns False even though the query itself worked.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim mSql As New TQuery(Me._Transaccion.Conexion)
            mSql.Selected(New TField("A", "Emp_id"))
            mSql.Selected(New TField("A", "Periodo_id"))
            mSql.Selected(New TField("A", "Suc_id"))
            mSql.Selected(New TField("A", "Articulo_id"))
            mSql.Selected(New TField("A", "Estadistica_Costo_Bruto"))
            mSql.Selected(New TField("A", "Estadistica_Costo_Actual"))
            mSql.Selected(New TField("A", "Estadistica_Precio1"))
            mSql.Selected(New TField("A", "Estadistica_Precio2"))
            mSql.Selected(New TField("A", "Estadistica_Precio3"))
            mSql.Selected(New TField("A", "Estadistica_Precio4"))
            mSql.Selected(New TField("A", "Estadistica_Precio5"))
            mSql.Selected(New TField("A", "Estadistica_Precio6"))
            mSql.Selected(New TField("A", "Estadistica_Existencia"))
            mSql.Selected(New TField("A", "Estadistica_Transito"))
            mSql.Selected(New TField("A", "Bodega_id"))
            mSql.From(New TFrom("Estadistica_Valuacion_Inventario", "A", True))
            mSql.Where(New TField("A", "Emp_id"), , New TValue(_Cols.Emp_id))
            mSql.Where(New TField("A", "Periodo_id"), , New TValue(_Cols.Periodo_id))
            mSql.Where(New TField("A", "Suc_id"), , New TValue(_Cols.Suc_id))
            mSql.Where(New TField("A", "Articulo_id"), , New TValue(_Cols.Articulo_id))
            mSql.Where(New TField("A", "Bodega_id"), , New TValue(_Cols.Bodega_id))
            If mSql.Open Then
                If mSql.RowCount > 0 Then
                    _Eof = False
                    ' Record_Load reads _Data.Tables(0), so the fresh result must be the first
                    ' table; Clear runs before the add for that reason.
                    Me.Clear()
                    _Data.Tables.Add(mSql.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Throw New Exception(mSql.MSG_Error)
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(ex)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the same five-key query as ListKey, but it returns True whenever the query opens, zero
    ''' rows included. In that case only _Eof shows that the result was empty. The rows stay in
    ''' _Data and are not copied into Col. Col is reset at the end, so a follow-up call needs its
    ''' key fields set again.
    ''' </summary>
    Public Overrides Function List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            Dim mSql As New TQuery(Me._Transaccion.Conexion)
            mSql.Selected(New TField("A", "Emp_id"))
            mSql.Selected(New TField("A", "Periodo_id"))
            mSql.Selected(New TField("A", "Suc_id"))
            mSql.Selected(New TField("A", "Articulo_id"))
            mSql.Selected(New TField("A", "Estadistica_Costo_Bruto"))
            mSql.Selected(New TField("A", "Estadistica_Costo_Actual"))
            mSql.Selected(New TField("A", "Estadistica_Precio1"))
            mSql.Selected(New TField("A", "Estadistica_Precio2"))
            mSql.Selected(New TField("A", "Estadistica_Precio3"))
            mSql.Selected(New TField("A", "Estadistica_Precio4"))
            mSql.Selected(New TField("A", "Estadistica_Precio5"))
            mSql.Selected(New TField("A", "Estadistica_Precio6"))
            mSql.Selected(New TField("A", "Estadistica_Existencia"))
            mSql.Selected(New TField("A", "Estadistica_Transito"))
            mSql.Selected(New TField("A", "Bodega_id"))
            mSql.From(New TFrom("Estadistica_Valuacion_Inventario", "A", True))
            mSql.Where(New TField("A", "Emp_id"), , New TValue(_Cols.Emp_id))
            mSql.Where(New TField("A", "Periodo_id"), , New TValue(_Cols.Periodo_id))
            mSql.Where(New TField("A", "Suc_id"), , New TValue(_Cols.Suc_id))
            mSql.Where(New TField("A", "Articulo_id"), , New TValue(_Cols.Articulo_id))
            mSql.Where(New TField("A", "Bodega_id"), , New TValue(_Cols.Bodega_id))
            If mSql.Open Then
                ' With zero rows _Eof is True; with one or more rows it is False, and in both
                ' cases the table is still stored.
                _Eof = mSql.RowCount <= 0
                Me.Clear()
                _Data.Tables.Add(mSql.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Throw New Exception(mSql.MSG_Error)
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(ex)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies row 0 of the first table into Col. The caller must make sure that row exists, because
    ''' Rows(0) on an empty table throws. A DBNull in any column makes its CInt, CStr or CDbl
    ''' conversion throw; when the call comes from ListKey, that error lands in ListKey's Catch.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_id = CInt(.Item("Emp_id"))
            _Cols.Periodo_id = CStr(.Item("Periodo_id"))
            _Cols.Suc_id = CInt(.Item("Suc_id"))
            _Cols.Articulo_id = CStr(.Item("Articulo_id"))
            _Cols.Costo_Bruto = CDbl(.Item("Estadistica_Costo_Bruto"))
            _Cols.Costo_Actual = CDbl(.Item("Estadistica_Costo_Actual"))
            _Cols.Precio1 = CDbl(.Item("Estadistica_Precio1"))
            _Cols.Precio2 = CDbl(.Item("Estadistica_Precio2"))
            _Cols.Precio3 = CDbl(.Item("Estadistica_Precio3"))
            _Cols.Precio4 = CDbl(.Item("Estadistica_Precio4"))
            _Cols.Precio5 = CDbl(.Item("Estadistica_Precio5"))
            _Cols.Precio6 = CDbl(.Item("Estadistica_Precio6"))
            _Cols.Existencia = CDbl(.Item("Estadistica_Existencia"))
            _Cols.Transito = CDbl(.Item("Estadistica_Transito"))
            _Cols.Bodega_id = CInt(.Item("Bodega_id"))
        End With
    End Sub

    ''' <summary>
    ''' Returns the selected maximum plus one, or 1 when no row matches and MAX gives DBNull. For
    ''' example, a maximum of 7 yields 8. There is no Try here, so a failed Open raises the
    ''' exception straight to the caller.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim mSql As New TQuery(Me._Transaccion.Conexion)
        mSql.Selected(New TMax(New TField("A", "Emp_Id,Suc_Id, Articulo_Id, Bodega_Id"), "Maximo"))
        mSql.From(New TFrom("Estadistica_Valuacion_Inventario", "A", True))
        mSql.Where(New TField("A", "Emp_id"), , New TValue(_Cols.Emp_id))
        mSql.Where(New TField("A", "Periodo_id"), , New TValue(_Cols.Periodo_id))
        mSql.Where(New TField("A", "Suc_id"), , New TValue(_Cols.Suc_id))
        mSql.Where(New TField("A", "Articulo_id"), , New TValue(_Cols.Articulo_id))
        mSql.Where(New TField("A", "Bodega_id"), , New TValue(_Cols.Bodega_id))
        If mSql.Open Then
            If IsDBNull(mSql.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                ' The stored value is added to 1 before CLng, so the addition uses whatever type
                ' the column has; the result is then converted to Long.
                Return CLng(mSql.Data.Rows(0).Item("Maximo") + 1)
            End If
        Else
            Throw New Exception(mSql.MSG_Error)
        End If
    End Function

#End Region

End Class
