' Keeps one Comision_Definicion row per company in step with the shared _Cols record. Insert,
' Modify and Remove key on Col.Emp_Id alone, and ListKey loads the matching row into Col through
' Record_Load. Insert and Modify stamp Comision_Fec_Actualizacion with Now instead of
' Col.Fec_Actualizacion. List leaves its result only in the inherited _Data, under aliased column
' names, and resets Col, so after List a caller reads rows from Data, not from Col.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

''' <summary>
''' The company's commission settings in Comision_Definicion, one row per Emp_Id: the Contado,
''' Credito and Credito_Tipo values. Failures are logged and left in _MsgError, and the method
''' returns False.
''' </summary>
Public Class TComisionDefinicion : Inherits TManagerTable
    ''' <summary>
    ''' Emp_Id must be set here before Insert, Modify, Remove or ListKey, since it is the only key
    ''' any of them uses.
    ''' </summary>
    Private _Cols As New TRegComisionDefinicion
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Property Col() As TRegComisionDefinicion
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegComisionDefinicion)
            _Cols = value
        End Set
    End Property

    Public Overrides Function Insert() As Boolean
        Try
            ' The builder exists only inside this With block, so MSG_Error has to be read here,
            ' before End With.
            With New TInsert(_Transaccion.Conexion)
                .Table = "Comision_Definicion"
                .Into("Emp_Id", New TValue(_Cols.Emp_Id))
                .Into("Comision_Contado", New TValue(_Cols.Contado))
                .Into("Comision_Credito", New TValue(_Cols.Credito))
                .Into("Comision_Credito_Tipo", New TValue(_Cols.Credito_Tipo))
                ' The local clock at the moment of the call; ListKey later reads it back into
                ' Fec_Actualizacion.
                .Into("Comision_Fec_Actualizacion", New TValue(Now))
                If .Execute Then Return True
                Call MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "Insert")
                _MsgError = .MSG_Error
                Return False
            End With
        Catch ex As Exception
            Call MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean
        Try
            With New TUpdate(_Transaccion.Conexion)
                .Table = "Comision_Definicion"
                ' All three values are overwritten together, so Col must hold the current Contado,
                ' Credito and Credito_Tipo, not just the one being changed.
                .SetValue("Comision_Contado", New TValue(_Cols.Contado))
                .SetValue("Comision_Credito", New TValue(_Cols.Credito))
                .SetValue("Comision_Credito_Tipo", New TValue(_Cols.Credito_Tipo))
                .SetValue("Comision_Fec_Actualizacion", New TValue(Now))
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                If .Execute Then Return True
                Call MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "Modify")
                _MsgError = .MSG_Error
                Return False
            End With
        Catch ex As Exception
            Call MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Modify")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Remove() As Boolean
        Try
            With New TDelete(_Transaccion.Conexion)
                .Table = "Comision_Definicion"
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                If .Execute Then Return True
                Call MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "Remove")
                _MsgError = .MSG_Error
                Return False
            End With
        Catch ex As Exception
            Call MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function ListKey() As Boolean
        Try
            With New TQuery(_Transaccion.Conexion)
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Comision_Contado"))
                .Selected(New TField("A", "Comision_Credito"))
                .Selected(New TField("A", "Comision_Credito_Tipo"))
                .Selected(New TField("A", "Comision_Fec_Actualizacion"))
                .From(New TFrom("Comision_Definicion", "A", True))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                If .Open Then
                    ' No row means Eof True, Col reset and "No hay datos" without logging; a
                    ' failed query is logged and leaves Eof as it was.
                    If .RowCount > 0 Then
                        _Eof = False
                        Call Clear()
                        Call _Data.Tables.Add(.Data)
                        Call Record_Load()
                        Return True
                    Else
                        _Eof = True
                        _MsgError = "No hay datos"
                        _Cols.Initialize()
                        Return False
                    End If
                Else
                    Call MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "ListKey")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Call MENSAJES.Metodos.Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            With New TQuery(_Transaccion.Conexion)
                ' Emp_Id comes back as Id and the update date is not selected; readers of Data
                ' must use these aliases.
                .Selected(New TField("A", "Emp_Id", "Id"))
                .Selected(New TField("A", "Comision_Contado", "Contado"))
                .Selected(New TField("A", "Comision_Credito", "Credito"))
                .Selected(New TField("A", "Comision_Credito_Tipo", "Credito_Tipo"))
                .From(New TFrom("Comision_Definicion", "A", True))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                If .Open Then
                    ' An empty result still returns True here, unlike ListKey; a company with no
                    ' settings shows only as Eof True.
                    _Eof = (.RowCount <= 0)
                    Clear()
                    _Data.Tables.Add(.Data)
                    _MsgError = ""
                    ' List never fills Col, so it is cleared to keep values from an earlier
                    ' ListKey from sitting beside the new Data.
                    _Cols.Initialize()
                    Return True
                Else
                    Call MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "List")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Call MENSAJES.Metodos.Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = CInt(.Item("Emp_Id"))
            ' Null amounts and type read as 0. The date is copied only when present and otherwise
            ' keeps the value Initialize gave it.
            _Cols.Contado = IIf(IsDBNull(.Item("Comision_Contado")), 0, .Item("Comision_Contado"))
            _Cols.Credito = IIf(IsDBNull(.Item("Comision_Credito")), 0, .Item("Comision_Credito"))
            _Cols.Credito_Tipo = IIf(IsDBNull(.Item("Comision_Credito_Tipo")), 0, .Item("Comision_Credito_Tipo"))
            If Not IsDBNull(.Item("Comision_Fec_Actualizacion")) Then _Cols.Fec_Actualizacion = .Item("Comision_Fec_Actualizacion")
        End With
    End Sub

End Class
