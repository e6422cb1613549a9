' Maps the three ids in Col to rows of the Exp_CallCenter_X_ZonaEntrega table, using the inherited
' TManagerTable query builders on the connection held by _Transaccion. Insert, Modify and Remove
' each build one statement from the current Col values. They report failure by returning False
' with the reason in _MsgError, never by throwing. ListKey and List run the same three-column
' lookup and replace what _Data held, but only ListKey copies the first row back into Col through
' Record_Load. Callers set Col's fields first, then call one method and check its Boolean result.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Public Class TCallCenter_X_ZonaEntrega
    Inherits WELVAVEX.AccesoTablas.TManagerTable

#Region "Registros"
    ''' <summary>
    ''' _Cols holds the current record and every statement reads its ids from here; the Col setter
    ''' swaps in a whole new instance, which later calls then use.
    ''' </summary>
    Private _Cols As New WELVAVEX.AccesoTablas.TRegCallCenter_X_ZonaEntrega

    Public Property Col As WELVAVEX.AccesoTablas.TRegCallCenter_X_ZonaEntrega
        Get
            Return _Cols
        End Get
        Set(ByVal value As WELVAVEX.AccesoTablas.TRegCallCenter_X_ZonaEntrega)
            _Cols = value
        End Set
    End Property
#End Region

#Region "Constructor"
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
#End Region

#Region "Metodos"

#Region "Heredados"
    Public Overrides Function Insert() As Boolean
        Try
            Dim oInsert As New TInsert(_Transaccion.Conexion)
            oInsert.Table = "Exp_CallCenter_X_ZonaEntrega"
            ' The row is keyed only by the three ids the caller put in Col; no id is generated
            ' during the insert.
            oInsert.Into("Emp_id", New TValue(_Cols.Emp_id))
            oInsert.Into("CC_id", New TValue(_Cols.CC_id))
            oInsert.Into("Zona_id", New TValue(_Cols.Zona_id))
            If oInsert.Execute Then
                Return True
            Else
                ' A failed Execute leaves the builder's own error text in _MsgError, so callers
                ' read MsgError after a False result.
                _MsgError = oInsert.MSG_Error
            End If
            Return False
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean
        Try
            Dim oUpdate As New TUpdate(_Transaccion.Conexion)
            oUpdate.Table = "Exp_CallCenter_X_ZonaEntrega"
            ' The statement matches on all three ids together, so only the exact combination in
            ' Col is targeted.
            oUpdate.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            oUpdate.Where(New TField("CC_id"), OperadoresFiltros.Igual, New TValue(_Cols.CC_id))
            oUpdate.Where(New TField("Zona_id"), OperadoresFiltros.Igual, New TValue(_Cols.Zona_id))

            If oUpdate.Execute Then
                Return True
            Else
                _MsgError = oUpdate.MSG_Error
            End If
            Return False
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Remove() As Boolean
        Try
            Dim oDelete As New TDelete(_Transaccion.Conexion)
            oDelete.Table = "Exp_CallCenter_X_ZonaEntrega"
            ' Matching on all three ids removes only that one combination, not other rows that
            ' share just some of the ids.
            oDelete.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            oDelete.Where(New TField("CC_id"), OperadoresFiltros.Igual, New TValue(_Cols.CC_id))
            oDelete.Where(New TField("Zona_id"), OperadoresFiltros.Igual, New TValue(_Cols.Zona_id))

            If oDelete.Execute Then
                Return True
            Else
                _MsgError = oDelete.MSG_Error
            End If

            Return False
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function ListKey() As Boolean
        Try
            Dim oSelect As New TQuery(_Transaccion.Conexion)
            oSelect.Selected(New TField("A", "Emp_id"))
            oSelect.Selected(New TField("A", "CC_id"))
            oSelect.Selected(New TField("A", "Zona_id"))
            oSelect.From(New TFrom("Exp_CallCenter_X_ZonaEntrega", "A"))
            oSelect.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            oSelect.Where(New TField("A", "CC_id"), OperadoresFiltros.Igual, New TValue(_Cols.CC_id))
            oSelect.Where(New TField("A", "Zona_id"), OperadoresFiltros.Igual, New TValue(_Cols.Zona_id))
            If oSelect.Open Then
                ' Zero rows counts as a miss: _Eof is set, Col is reset to its initial values and
                ' False is returned, whereas List returns True on an empty result.
                If oSelect.RowCount > 0 Then
                    _Eof = False
                    ' Record_Load reads Tables(0), so the result is added after Clear and before
                    ' Record_Load is called.
                    Me.Clear()
                    _Data.Tables.Add(oSelect.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                _MsgError = oSelect.MSG_Error
            End If
            Return False
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim oSelect As New TQuery(_Transaccion.Conexion)
            oSelect.Selected(New TField("A", "Emp_id"))
            oSelect.Selected(New TField("A", "CC_id"))
            oSelect.Selected(New TField("A", "Zona_id"))
            oSelect.From(New TFrom("Exp_CallCenter_X_ZonaEntrega", "A", True))
            oSelect.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            oSelect.Where(New TField("A", "CC_id"), OperadoresFiltros.Igual, New TValue(_Cols.CC_id))
            oSelect.Where(New TField("A", "Zona_id"), OperadoresFiltros.Igual, New TValue(_Cols.Zona_id))
            If oSelect.Open Then
                ' _Eof tells callers whether any rows came back; the method still returns True
                ' when none did, because only a failed Open is treated as an error.
                _Eof = (oSelect.RowCount <= 0)
                Me.Clear()
                _Data.Tables.Add(oSelect.Data)
                _MsgError = ""
                ' Col is reset rather than loaded, so after List the matching rows are available
                ' only in _Data.
                _Cols.Initialize()
                Return True
            Else
                _MsgError = oSelect.MSG_Error
            End If
            Return False
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        ' Reads only the first row of the first table, so a row must exist; ListKey ensures this
        ' by checking RowCount first.
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_id = .Item("Emp_id")
            _Cols.CC_id = .Item("CC_id")
            _Cols.Zona_id = .Item("Zona_id")

        End With
    End Sub

    Protected Overrides Function GetNext_Identity() As Long

        ' Returns the constant 1 without any query.
        Return 1

    End Function
#End Region
#End Region

End Class
