' Maps rows of the Promocion_Termino_Condicion table to a TRegEcoPromocionTerminoCondicion record
' held in Col. All database work runs on the connection of the inherited transaction. Callers fill
' Col and then call Insert, Modify, Remove or ListKey. ListKey copies the first matching row back
' into Col through Record_Load. Insert, Modify, Remove and ListKey each catch their errors, pass
' the message to Save_Msg, store it in _MsgError and return False.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.AccesoTablas

Public Class TEcoPromocionTerminoCondicion
    Inherits TManagerTable


#Region "Variables para Encriptacion de Datos"
    Private Const Valor_Llave As String = "12345678"
    Private Const Valor_Vector As String = "1234567890123456"
    Private Const Hash As String = "HASH_PLACEHOLDER"
#End Region

    ''' <summary>
    ''' _Cols is the working record. Insert, Modify and Remove read their values and keys from it,
    ''' while ListKey and Record_Load overwrite it.
    ''' </summary>
    Private _Cols As TRegEcoPromocionTerminoCondicion
    Public Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        _Cols = New TRegEcoPromocionTerminoCondicion
    End Sub

    Public Property Col As TRegEcoPromocionTerminoCondicion
        Get
            Return _Cols
        End Get
        Set(value As TRegEcoPromocionTerminoCondicion)
            _Cols = value
        End Set
    End Property

    Public Overrides Function Insert() As Boolean
        Try
            ' The new Termino_Id is MAX+1 over the whole table, not per company or promotion. It
            ' is assigned to _Cols.Id before the insert runs, so Col keeps the new id even if
            ' Execute fails. A query failure thrown inside GetNext_Identity is caught below and
            ' becomes a False result.
            _Cols.Id = GetNext_Identity()
            Dim Tabla As New TInsert(Me._Transaccion.Conexion)
            Tabla.Table = "Promocion_Termino_Condicion"
            Tabla.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            Tabla.Into("Promocion_Id", New TValue(_Cols.Promocion_Id))
            Tabla.Into("Termino_Id", New TValue(_Cols.Id))
            Tabla.Into("Suc_id", New TValue(_Cols.Suc_Id))
            Tabla.Into("Termino_Tipo", New TValue(_Cols.Tipo))
            Tabla.Into("Termino_Mensaje", New TValue(_Cols.Mensaje))
            ' Passed as a field expression rather than a value, so the database's Getdate()
            ' supplies the timestamp.
            Tabla.Into("Termino_Fec_Actualizacion", New TField("Getdate()"))
            If Tabla.Execute = False Then Throw New Exception(Tabla.MSG_Error)
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean
        Try
            Dim Tabla As New TUpdate(Me._Transaccion.Conexion)
            Tabla.Table = "Promocion_Termino_Condicion"
            ' Only the message and the timestamp change; tipo, branch and id keep their stored
            ' values.
            Tabla.SetValue("Termino_Mensaje", New TValue(_Cols.Mensaje))
            Tabla.SetValue("Termino_Fec_Actualizacion", New TField("Getdate()"))
            ' The filter uses Emp_Id and Promocion_Id but not Termino_Id, so every term row of
            ' that promotion receives the same message.
            Tabla.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Tabla.Where(New TField("Promocion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Promocion_Id))
            If Tabla.Execute Then
                Return True
            Else
                Save_Msg(Me, Tabla.MSG_Error, "ActualizaPromocionTermino")
                _MsgError = Tabla.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    Public Overrides Function Remove() As Boolean
        Try
            Dim Tabla As New TDelete(Me._Transaccion.Conexion)
            Tabla.Table = "Promocion_Termino_Condicion"
            ' Uses the same two-column filter as Modify, so all term rows of the promotion are
            ' deleted together.
            Tabla.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Tabla.Where(New TField("Promocion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Promocion_Id))
            If Tabla.Execute Then
                Return True
            Else
                Save_Msg(Me, Tabla.MSG_Error, "Delete")
                _MsgError = Tabla.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function ListKey() As Boolean
        Try
            Dim Tabla As New TQuery(Me._Transaccion.Conexion)
            Tabla.Selected(New TField("A", "Emp_Id"))
            Tabla.Selected(New TField("A", "Promocion_Id"))
            Tabla.Selected(New TField("A", "Termino_Id"))
            Tabla.Selected(New TField("A", "Suc_id"))
            Tabla.Selected(New TField("A", "Termino_Tipo"))
            Tabla.Selected(New TField("A", "Termino_Mensaje"))
            Tabla.Selected(New TField("A", "Termino_Fec_Actualizacion"))

            Tabla.From(New TFrom("Promocion_Termino_Condicion", "A", True))
            Tabla.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Tabla.Where(New TField("Promocion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Promocion_Id))
            ' When rows come back, the result table is added to _Data and Record_Load copies its
            ' first row into _Cols. When no rows come back, _Eof is set and _Cols is reset, so Col
            ' carries no values from an earlier call.
            If Tabla.Open Then
                If Tabla.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(Tabla.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, Tabla.MSG_Error, "ListKey")
                _MsgError = Tabla.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Expects _Data.Tables(0) to hold at least one row, which ListKey checks before calling. Only
    ''' row 0 is read. A DBNull in any column converted with CInt or CDate throws here.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = CInt(.Item("Emp_Id"))
            _Cols.Id = CInt(.Item("Termino_Id"))
            _Cols.Suc_Id = CInt(.Item("Suc_id"))
            _Cols.Promocion_Id = CInt(.Item("Promocion_Id"))
            _Cols.Tipo = CInt(.Item("Termino_Tipo"))
            _Cols.Mensaje = .Item("Termino_Mensaje")
            _Cols.Fec_Actualizacion = CDate(.Item("Termino_Fec_Actualizacion"))
        End With
    End Sub

    Protected Overrides Function GetNext_Identity() As Long
        Dim Tabla As New TQuery(Me._Transaccion.Conexion)
        Tabla.Selected(New TMax(New TField("A", "Termino_Id"), "Maximo"))
        Tabla.From(New TFrom("Promocion_Termino_Condicion", "A", True))
        If Tabla.Open Then
            ' MAX over an empty table yields NULL, so the first id is 1. Otherwise a stored
            ' maximum of 41, for example, gives 42.
            If IsDBNull(Tabla.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return (Tabla.Data.Rows(0).Item("Maximo") + 1)
            End If
        Else
            ' Thrown rather than returned, so the Catch in Insert records the message and returns
            ' False.
            Throw New Exception(Tabla.MSG_Error)
        End If
    End Function

End Class
