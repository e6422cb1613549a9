' Keeps rows of Precio_Parametro_Costo, which pair a company with a DefDesc_Id and record when the
' pair was last written. Col carries the company and DefDesc_Id that Insert, Modify and ListKey
' use as keys. ListKey loads a matching pair back into Col through Record_Load. List returns every
' pair of a company, joined to Prov_Def_Descuentos for its name. On failure a method logs through
' Save_Msg, leaves the text in _MsgError and returns False.
Imports System
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Public Class TPrecioParametroCosto
    Inherits WELVAVEX.AccesoTablas.TManagerTable
    Private _Cols As New TRegPrecioParametroCosto
    Public Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    Public Property Col() As TRegPrecioParametroCosto
        Get
            Return _Cols
        End Get
        Set(ByVal Value As TRegPrecioParametroCosto)
            _Cols = Value
        End Set
    End Property

#Region "Funciones Mantenimientos"
    ''' <summary>
    ''' Writes only the two key columns and a timestamp taken from the local clock.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Dim Sql As WELVAVEX.AccesoDatos.TInsert
        Try
            Sql = New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)
            Sql.Table = "Precio_Parametro_Costo"
            Sql.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            Sql.Into("DefDesc_Id", New TValue(_Cols.DefDesc_Id))
            Sql.Into("Parametro_Fec_Actualizacion", New TValue(Now()))
            If Sql.Execute = True Then Return True Else Save_Msg(Me, Sql.MSG_Error, "Insert") : _MsgError = Sql.MSG_Error : Return False
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' No column other than Parametro_Fec_Actualizacion is set, so Modify only refreshes the
    ''' timestamp of the pair matched by company and DefDesc_Id.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Dim Sql As WELVAVEX.AccesoDatos.TUpdate
        Try
            Sql = New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)
            Sql.Table = "Precio_Parametro_Costo"
            Sql.SetValue("Parametro_Fec_Actualizacion", New TValue(Now()))
            Sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Sql.Where(New TField("DefDesc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.DefDesc_Id))
            If Sql.Execute = True Then Return True Else Save_Msg(Me, Sql.MSG_Error, "Update") : _MsgError = Sql.MSG_Error : Return False
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Update")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Filters on Emp_Id alone. A company with DefDesc_Id 1 and 2 stored loses both rows in one
    ''' call, whatever DefDesc_Id Col holds.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Dim Sql As WELVAVEX.AccesoDatos.TDelete
        Try
            Sql = New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)
            Sql.Table = "Precio_Parametro_Costo"
            Sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            If Sql.Execute = True Then Return True Else Save_Msg(Me, Sql.MSG_Error, "Remove") : _MsgError = Sql.MSG_Error : Return False
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region
#Region "Lists"
    ''' <summary>
    ''' Looks up the exact company and DefDesc_Id pair in Col; the first returned row fills Col.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Dim Sql As WELVAVEX.AccesoDatos.TQuery
        Try
            Sql = New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            Sql.Selected(New TField("A", "Emp_Id"))
            Sql.Selected(New TField("A", "DefDesc_Id"))
            Sql.From(New TFrom("Precio_Parametro_Costo", "A", True))
            Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Sql.Where(New TField("A", "DefDesc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.DefDesc_Id))
            If Sql.Open Then
                If Sql.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(Sql.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, Sql.MSG_Error, "ListKey")
                _MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists every DefDesc_Id stored for Param.Empresa together with its name. Pairs without a
    ''' matching Prov_Def_Descuentos row on company and DefDesc_Id are left out by the join.
    ''' </summary>
    Public Overrides Function List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Dim Sql As WELVAVEX.AccesoDatos.TQuery
        Try
            Sql = New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            Sql.Selected(New TField("A", "Emp_Id", "Empresa"))
            Sql.Selected(New TField("A", "DefDesc_Id", "ID"))
            Sql.Selected(New TField("B", "DefDesc_Nombre", "Nombre"))
            Sql.From(New TFrom("Precio_Parametro_Costo", "A", True))
            Sql.From(New TFrom("Prov_Def_Descuentos", "B", True))
            Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            Sql.Where(New TField("A", "DefDesc_Id"), OperadoresFiltros.Igual, New TField("B", "DefDesc_Id"))
            Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            If Sql.Open Then
                ' Zero rows still return True with Eof set, so callers must check Eof rather than
                ' the return value.
                _Eof = (Sql.RowCount <= 0)
                Clear()
                _Data.Tables.Add(Sql.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, Sql.MSG_Error, "List")
                _MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region
#Region "Funciones Generadas"
    ''' <summary>
    ''' Reads only the two key columns from the first row; ListKey calls it only after a non-empty
    ''' result.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.DefDesc_Id = .Item("DefDesc_Id")
        End With
    End Sub
    ''' <summary>
    ''' Returns a fixed value rather than reading any sequence or table.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 0
    End Function
#End Region


End Class
