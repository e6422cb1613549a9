' Keeps the Tipo_Forma_Pago catalog table in step with one in-memory record held in _Cols,
' building insert, update, delete and select statements through the query builder classes on the
' inherited transaction connection. Writes read their values from _Cols, while reads fill the
' inherited _Data dataset and, for a lookup by key, copy its first row back into _Cols through
' Record_Load. Each public operation reports success as a Boolean and, on failure, logs through
' Save_Msg and leaves the error text in _MsgError instead of throwing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Imports WELVAVEX.MENSAJES

Public Class TTipoForma_Pago
    Inherits TManagerTable
    ''' <summary>
    ''' Record buffer shared by all operations: callers fill it before Insert, Modify or Remove and
    ''' read it after ListKey.
    ''' </summary>
    Private _Cols As New TRegTipoForma_Pago
    Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Property Col() As TRegTipoForma_Pago
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegTipoForma_Pago)
            _Cols = value
        End Set
    End Property

    Public Overrides Function Insert() As Boolean
        Try
            Dim Sql As New TInsert(_Transaccion.Conexion)

            Sql.Table = "Tipo_Forma_Pago"

            Sql.Into("Consecutivo", New TValue(_Cols.Consecutivo))
            ' The key is not taken from _Cols but computed as the current maximum plus one; if
            ' that lookup fails, its exception is caught below and Insert returns False.
            Sql.Into("Tipo_Id", New TValue(GetNext_Identity()))
            Sql.Into("Tipo_Nombre", New TValue(_Cols.Tipo_Nombre))
            Sql.Into("Tipo_Fec_Actualizacion", New TValue(_Cols.Fec_Actualizacion))
            Sql.Into("Codigo_Interfaz", New TValue(_Cols.Codigo_Interfaz))
            If Sql.Execute Then
                Return True
            Else
                ' The method name passed to Save_Msg tells the log which operation failed.
                Call Save_Msg(Me, Sql.MSG_Error, "Insert")
                _MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    Public Overrides Function Modify() As Boolean
        Try
            Dim Sql As New TUpdate(_Transaccion.Conexion)

            Sql.Table = "Tipo_Forma_Pago"

            Sql.SetValue("Consecutivo", New TValue(_Cols.Consecutivo))
            Sql.SetValue("Tipo_Nombre", New TValue(_Cols.Tipo_Nombre))
            Sql.SetValue("Tipo_Fec_Actualizacion", New TValue(_Cols.Fec_Actualizacion))
            Sql.SetValue("Codigo_Interfaz", New TValue(_Cols.Codigo_Interfaz))

            ' Tipo_Id is only the filter and never a set column, so Modify cannot change a row's
            ' key.
            Sql.Where(New TField("Tipo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo_Id))
            If Sql.Execute Then
                Return True
            Else
                Call Save_Msg(Me, Sql.MSG_Error, "Update")
                _MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, "Update")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Remove() As Boolean
        Try
            Dim Sql As New TDelete(_Transaccion.Conexion)

            Sql.Table = "Tipo_Forma_Pago"
            Sql.Where(New TField("Tipo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo_Id))
            If Sql.Execute Then
                Return True
            Else
                Call Save_Msg(Me, Sql.MSG_Error, "Remove")
                _MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Looks up the single row whose Tipo_Id equals _Cols.Tipo_Id.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim Sql As New TQuery(_Transaccion.Conexion)

            Sql.Selected(New TField("A", "Consecutivo"))
            Sql.Selected(New TField("A", "Tipo_Id"))
            Sql.Selected(New TField("A", "Tipo_Nombre"))
            Sql.Selected(New TField("A", "Tipo_Fec_Actualizacion"))
            Sql.Selected(New TField("A", "Codigo_Interfaz"))
            Sql.From(New TFrom("Tipo_Forma_Pago", "A", True))


            Sql.Where(New TField("A", "Tipo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo_Id))
            If Sql.Open Then
                ' Only a non-empty result is copied into _Cols; an empty one resets _Cols instead,
                ' so a missing key and a failed query both return False and differ only in
                ' _MsgError.
                If Sql.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(Sql.Data)
                    Call Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Call Save_Msg(Me, Sql.MSG_Error, "ListKey")
                _MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try


            Dim Sql As New TQuery(_Transaccion.Conexion)

            Sql.Selected(New TField("A", "Consecutivo"))
            Sql.Selected(New TField("A", "Tipo_Id"))
            Sql.Selected(New TField("A", "Tipo_Nombre"))
            Sql.Selected(New TField("A", "Tipo_Fec_Actualizacion"))
            Sql.Selected(New TField("A", "Codigo_Interfaz"))

            Sql.From(New TFrom("Tipo_Forma_Pago", "A", True))

            ' Any other filter type returns the whole table; with DiferentesDe, rows whose name
            ' equals Param.Nombre are left out.
            If Param.TipoFiltro = TParam.DiferentesDe Then
                Sql.Where(New TField("A", "Tipo_Nombre"), OperadoresFiltros.Diferente, New TValue(Param.Nombre))
            End If
            If Sql.Open() Then
                ' Unlike ListKey, an empty result still counts as success, with _Eof as the
                ' signal, and _Cols is reset rather than loaded from a row.
                _Eof = (Sql.RowCount <= 0)
                Clear()
                _Data.Tables.Add(Sql.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Call Save_Msg(Me, Sql.MSG_Error, "List")
                _MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Converts each column to the type its field in _Cols holds.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()

        ' Reads row 0 of table 0, so it must only run after a query has put at least one row into
        ' _Data, as ListKey checks before calling it.
        With _Data.Tables(0).Rows(0)
            _Cols.Consecutivo = CLng(.Item("Consecutivo"))

            _Cols.Tipo_Id = CType(.Item("Tipo_Id"), Integer)
            _Cols.Tipo_Nombre = CStr(.Item("Tipo_Nombre"))
            _Cols.Fec_Actualizacion = CDate(.Item("Tipo_Fec_Actualizacion"))
            _Cols.Codigo_Interfaz = CStr(.Item("Codigo_Interfaz"))
        End With
    End Sub
    ''' <summary>
    ''' Computes the next key from MAX(Tipo_Id): with keys 3 and 7 present the result is 8, and an
    ''' empty table gives NULL, so the first key is 1.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Int64

        Dim Sql As New TQuery(_Transaccion.Conexion)
        Sql.Selected(New TMax(New TField("A", "Tipo_Id"), "Maximo"))
        Sql.From(New TFrom("Tipo_Forma_Pago", "A", True))
        If Sql.Open Then
            If IsDBNull(Sql.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return Sql.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            ' Throws rather than returning a flag, leaving the caller's handler to log the error
            ' and report failure.
            Throw New Exception(Sql.MSG_Error)
        End If
    End Function
End Class
