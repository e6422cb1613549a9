' Maintains the Exp_Color table, one color per company and id, through the TManagerTable query
' builders on the connection in _Transaccion. Insert takes the next per-company id from
' GetNext_Identity before writing, so Col.Color_Id holds the new key afterwards, and Modify
' rewrites only the name and update time. Remove first checks Exp_Ubicacion for rows that
' reference the color and refuses to delete while any exist. When a statement fails or an
' exception is caught, the public methods return False, pass the error with the operation name to
' Save_Msg and keep the text in _MsgError. The list methods leave their results in _Data.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES

Public Class TColor
    Inherits WELVAVEX.AccesoTablas.TManagerTable

#Region "Registros"
    Private _Cols As New WELVAVEX.AccesoTablas.TRegColor

    Public Property Col As WELVAVEX.AccesoTablas.TRegColor
        Get
            Return _Cols
        End Get
        Set(ByVal value As WELVAVEX.AccesoTablas.TRegColor)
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
            Dim oSQL As New TInsert(_Transaccion.Conexion)

            ' Col.Color_Id is overwritten here, so any id the caller set is ignored; if the
            ' company's highest id is 7, the new color gets 8, and Col keeps that value even when
            ' the insert then fails.
            _Cols.Color_Id = GetNext_Identity()

            oSQL.Table = "Exp_Color"
            oSQL.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            oSQL.Into("Color_Id", New TValue(_Cols.Color_Id))
            oSQL.Into("Color_Nombre", New TValue(_Cols.Nombre))
            ' The update time is the local clock at the moment of the call, not a value taken from
            ' Col.
            oSQL.Into("Color_Fec_Actualizacion", New TValue(Now))

            If oSQL.Execute Then
                Return True
            Else
                ' A failure is recorded twice: in Save_Msg, tagged with the operation name, and in
                ' _MsgError for the caller.
                Save_Msg(Me, oSQL.MSG_Error, "Insert")
                _MsgError = oSQL.MSG_Error
            End If

            Return False
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean
        Try
            Dim oSQL As New TUpdate(_Transaccion.Conexion)
            oSQL.Table = "Exp_Color"
            ' Only the name and timestamp change; Emp_Id and Color_Id act as the key and are never
            ' rewritten.
            oSQL.SetValue("Color_Nombre", New TValue(_Cols.Nombre))
            oSQL.SetValue("Color_Fec_Actualizacion", New TValue(Now))
            oSQL.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            oSQL.Where(New TField("Color_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Color_Id))

            If oSQL.Execute Then
                Return True
            Else
                Save_Msg(Me, oSQL.MSG_Error, "Update")
                _MsgError = oSQL.MSG_Error
            End If

            Return False
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Update")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Remove() As Boolean
        Try
            Dim loSelect As New TQuery(_Transaccion.Conexion)
            ' Selecting the constant 1 is enough, because the check only needs to know whether any
            ' Exp_Ubicacion row uses this company and color.
            loSelect.Selected(New TValue(1))
            loSelect.From(New TFrom("Exp_Ubicacion", "A", True))
            loSelect.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            loSelect.Where(New TField("A", "Color_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Color_Id))
            If loSelect.Open Then
                If loSelect.RowCount > 0 Then
                    ' This method's own Catch handles the exception, so the caller gets False with
                    ' this message in MsgError, and the delete below never runs.
                    Throw New System.Exception("Este color no se puede eliminar ya que tiene registros asociados.")
                End If


                Dim oSQL As New TDelete(_Transaccion.Conexion)
                oSQL.Table = "Exp_Color"
                oSQL.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                oSQL.Where(New TField("Color_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Color_Id))

                If oSQL.Execute Then
                    Return True
                Else
                    Save_Msg(Me, oSQL.MSG_Error, "Remove")
                    _MsgError = oSQL.MSG_Error
                End If
                Return False
            Else
                Save_Msg(Me, loSelect.MSG_Error, "Remove")
                _MsgError = loSelect.MSG_Error
            End If
            ' When the reference query fails, execution reaches End Function with no Return, so VB
            ' returns the default False.
            loSelect = Nothing
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function ListKey() As Boolean
        Try
            Dim oSelect As New TQuery(_Transaccion.Conexion)
            oSelect.Selected(New TField("A", "Emp_Id"))
            oSelect.Selected(New TField("A", "Color_Id"))
            oSelect.Selected(New TField("A", "Color_Nombre"))
            oSelect.Selected(New TField("A", "Color_Fec_Actualizacion"))
            oSelect.From(New TFrom("Exp_Color", "A"))
            oSelect.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            oSelect.Where(New TField("A", "Color_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Color_Id))
            If oSelect.Open Then
                ' Zero rows is treated as not found: _Eof is set, Col is reset and False is
                ' returned, and unlike the other failure paths nothing is passed to Save_Msg.
                If oSelect.RowCount > 0 Then
                    _Eof = False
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
                Save_Msg(Me, oSelect.MSG_Error, "ListKey")
                _MsgError = oSelect.MSG_Error
            End If
            Return False
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim oSelect As New TQuery(_Transaccion.Conexion)
            oSelect.Selected(New TField("A", "Emp_Id"))
            oSelect.Selected(New TField("A", "Color_Id"))
            oSelect.Selected(New TField("A", "Color_Nombre"))
            oSelect.Selected(New TField("A", "Color_Fec_Actualizacion"))
            oSelect.From(New TFrom("Exp_Color", "A", True))
            ' Only the company filters the result, so every color of Col.Emp_Id comes back; Col is
            ' then reset and the rows stay in _Data.
            oSelect.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))

            If oSelect.Open Then
                _Eof = (oSelect.RowCount <= 0)
                Me.Clear()
                _Data.Tables.Add(oSelect.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, oSelect.MSG_Error, "List")
                _MsgError = oSelect.MSG_Error
            End If
            Return False
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns Id and Nombre columns for one company, ordered by id. A pTipoFiltro of 0 adds an
    ''' exact match on pId, 1 matches the name against the set built from pNombre, and any other
    ''' value lists the whole company. For example, Lista(5, 2, 0, x) lists every color of company 5
    ''' whatever x holds.
    ''' </summary>
    Public Function Lista(ByVal pEmpresa As Integer, ByVal pTipoFiltro As Integer, ByVal pId As Integer, ByVal pNombre As String) As Boolean
        Try
            Dim oSelect As New TQuery(_Transaccion.Conexion)
            ' The aliases Id and Nombre become the result column names, so code reading _Data
            ' after Lista must use those names rather than the table's.
            oSelect.Selected(New TField("A", "Color_Id", "Id"))
            oSelect.Selected(New TField("A", "Color_Nombre", "Nombre"))

            oSelect.From(New TFrom("Exp_Color", "A", True))
            oSelect.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpresa))

            If pTipoFiltro = 0 Then
                oSelect.Where(New TField("A", "Color_Id"), OperadoresFiltros.Igual, New TValue(pId))
            ElseIf pTipoFiltro = 1 Then
                oSelect.Where(New TField("A", "Color_Nombre  "), OperadoresFiltros.En, New TConjunto(pNombre))
            End If

                oSelect.OrdenBy(New TField("A", "Color_Id"), TipoOrden.Ascendente)


                If oSelect.Open Then
                    _Eof = (oSelect.RowCount <= 0)
                    Me.Clear()
                    _Data.Tables.Add(oSelect.Data)
                    _MsgError = ""
                    _Cols.Initialize()
                    Return True
                Else
                    ' Errors from Lista are passed to Save_Msg under the tag "List", the same tag
                    ' the List method uses.
                    Save_Msg(Me, oSelect.MSG_Error, "List")
                    _MsgError = oSelect.MSG_Error
                End If
                Return False
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        ' Only the first row is loaded; ListKey calls this only after seeing RowCount > 0.
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Color_Id = .Item("Color_Id")
            _Cols.Nombre = .Item("Color_Nombre")
            _Cols.Fec_Actualizacion = .Item("Color_Fec_Actualizacion")
        End With
    End Sub

    Protected Overrides Function GetNext_Identity() As Long
        Dim oSelect As New TQuery(_Transaccion.Conexion)
        ' Ids are numbered per company as MAX(Color_id) within Emp_Id plus one, so one company's
        ' colors never affect another's next id.
        oSelect.Selected(New TMax(New TField("A", "Color_id"), "Maximo"))
        oSelect.From(New TFrom("Exp_Color", "A", True))
        oSelect.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        If oSelect.Open Then
            ' MAX over a company with no colors yields DBNull, so its first color gets 1.
            If IsDBNull(oSelect.Data.Rows(0)("Maximo")) Then
                Return 1
            Else
                Return oSelect.Data.Rows(0)("Maximo") + 1
            End If
        Else
            ' A failed query throws instead of returning a value, and Insert's Catch turns that
            ' into False with the message.
            Throw New System.Exception(oSelect.MSG_Error)
        End If
    End Function
#End Region
#End Region

End Class
