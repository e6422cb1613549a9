' Stores, changes, deletes and reads rows of the Precio_Tipo_Formula table for one company, using
' the base TManagerTable and the connection of its current transaction (_Transaccion). The Col
' record works as a single buffer. Callers set its keys and values before calling Insert, Modify,
' Remove or ListKey. ListKey then copies the row it finds back into the buffer through
' Record_Load. List instead fills the inherited _Data with an Id/Nombre result set for browsing
' and resets the buffer. Insert, Modify, Remove, ListKey and List return False on failure and
' leave the reason in _MsgError.
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports System.Math
Public Class TPrecioTipoFormula
    Inherits TManagerTable
    ''' <summary>
    ''' The current record, used as input for keys and values and as output of ListKey; Initialize
    ''' resets it.
    ''' </summary>
    Private _Cols As New WELVAVEX.AccesoTablas.TRegPrecioTipoFormula
    Public Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    Public Property Col As WELVAVEX.AccesoTablas.TRegPrecioTipoFormula
        Get
            Return _Cols
        End Get
        Set(value As WELVAVEX.AccesoTablas.TRegPrecioTipoFormula)
            _Cols = value
        End Set
    End Property
    Public Overrides Function Insert() As Boolean
        Try
            Dim i As New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)
            ' The new Id is computed from the company's current maximum, so Emp_Id must be set in
            ' Col first. The assigned Id stays in Col, so the caller can read it after a
            ' successful insert.
            _Cols.Precio_Tipo_Formula_Id = GetNext_Identity()
            i.Table = "Precio_Tipo_Formula"
            i.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            i.Into("Precio_Tipo_Formula_Id", New TValue(_Cols.Precio_Tipo_Formula_Id))
            i.Into("Precio_Tipo_Formula_Nombre", New TValue(_Cols.Precio_Tipo_Formula_Nombre))
            i.Into("Precio_Tipo_Formula_PrecioOrigen", New TValue(_Cols.Precio_Tipo_Formula_PrecioOrigen))
            i.Into("Precio_Tipo_Formula_PrecioDestino", New TValue(_Cols.Precio_Tipo_Formula_PrecioDestino))
            ' The update timestamp is taken from the local clock at call time, not from the Col
            ' buffer.
            i.Into("Precio_Tipo_Formula_Fec_Actualizacion", New TValue(Now))
            If i.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, i.MSG_Error, "Insert")
                _MsgError = i.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    Public Overrides Function Modify() As Boolean
        Try
            Dim u As New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)
            u.Table = "Precio_Tipo_Formula"
            ' Only the name and the timestamp are written. PrecioOrigen and PrecioDestino keep
            ' their stored values whatever Col holds.
            u.SetValue("Precio_Tipo_Formula_Nombre", New TValue(_Cols.Precio_Tipo_Formula_Nombre))
            u.SetValue("Precio_Tipo_Formula_Fec_Actualizacion", New TValue(Now))
            ' Rows are matched on the composite key Emp_Id plus Precio_Tipo_Formula_Id, so both
            ' must be set in Col.
            u.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            u.Where(New TField("Precio_Tipo_Formula_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Precio_Tipo_Formula_Id))
            If u.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, u.MSG_Error, "Modify")
                _MsgError = u.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    Public Overrides Function Remove() As Boolean
        Try
            Dim d As New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)
            d.Table = "Precio_Tipo_Formula"
            ' Deletion uses the same composite key as Modify and ListKey.
            d.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            d.Where(New TField("Precio_Tipo_Formula_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Precio_Tipo_Formula_Id))
            If d.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, d.MSG_Error, "Remove")
                _MsgError = d.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    Public Overrides Function ListKey() As Boolean
        Try
            Dim q As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            q.Selected(New TField("A", "Emp_Id"))
            q.Selected(New TField("A", "Precio_Tipo_Formula_Id"))
            q.Selected(New TField("A", "Precio_Tipo_Formula_Nombre"))
            q.Selected(New TField("A", "Precio_Tipo_Formula_PrecioOrigen"))
            q.Selected(New TField("A", "Precio_Tipo_Formula_PrecioDestino"))
            q.From(New TFrom("Precio_Tipo_Formula", "A", True))
            ' Both key parts come from Col, so the caller fills Emp_Id and Precio_Tipo_Formula_Id
            ' before calling.
            q.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            q.Where(New TField("Precio_Tipo_Formula_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Precio_Tipo_Formula_Id))

            If q.Open Then
                If q.RowCount > 0 Then
                    _Eof = False
                    ' Previous results are cleared before the new table is added, so that
                    ' Tables(0) read by Record_Load is this query's result.
                    Clear()
                    _Data.Tables.Add(q.Data)
                    Record_Load()
                    Return True
                Else
                    ' When no row matches, the function returns False even though the query ran.
                    ' Callers tell this case apart from a query error by _Eof being True and the
                    ' fixed message.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, q.MSG_Error, "ListKey")
                _MsgError = q.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    Public Overrides Function List(Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            Dim q As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            q.Selected(New TField("A", "Precio_Tipo_Formula_Id", "Id"))
            q.Selected(New TField("A", "Precio_Tipo_Formula_Nombre", "Nombre"))
            q.From(New TFrom("Precio_Tipo_Formula", "A", True))
            ' The company filter is always applied. TipoFiltro adds either a similarity match on
            ' the name or an exact Id match. Any other value lists all of the company's formulas,
            ' ordered by name.
            q.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            If Param.TipoFiltro = TParam.Nombre Then
                q.Where(New TField("Precio_Tipo_Formula_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.Numero Then
                q.Where(New TField("Precio_Tipo_Formula_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            End If
            q.OrdenBy("A", "Precio_Tipo_Formula_Nombre", TipoOrden.Ascendente)
            If q.Open Then
                ' An empty result still returns True, so callers must check _Eof to detect it.
                If q.RowCount <= 0 Then _Eof = True Else _Eof = False
                Clear()
                _Data.Tables.Add(q.Data)
                _MsgError = ""
                ' Col is reset here, so after List it holds no row's values until ListKey is
                ' called.
                _Cols.Initialize()
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, q.MSG_Error, "List")
                _MsgError = q.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Only the first row of the first table is read, and ListKey calls this only when at least one
    ''' row exists. A null name becomes an empty string and null flags become False; Emp_Id and the
    ''' Id are read without a null check.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Precio_Tipo_Formula_Id = .Item("Precio_Tipo_Formula_Id")
            _Cols.Precio_Tipo_Formula_Nombre = IIf(Not IsDBNull(.Item("Precio_Tipo_Formula_Nombre")), .Item("Precio_Tipo_Formula_Nombre"), "")
            _Cols.Precio_Tipo_Formula_PrecioOrigen = IIf(Not IsDBNull(.Item("Precio_Tipo_Formula_PrecioOrigen")), .Item("Precio_Tipo_Formula_PrecioOrigen"), False)
            _Cols.Precio_Tipo_Formula_PrecioDestino = IIf(Not IsDBNull(.Item("Precio_Tipo_Formula_PrecioDestino")), .Item("Precio_Tipo_Formula_PrecioDestino"), False)
        End With
    End Sub
    Protected Overrides Function GetNext_Identity() As Long
        Dim q As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
        ' The alias Maximo is the column name read back below.
        q.Selected(New TMax(New TField("A", "Precio_Tipo_Formula_Id"), "Maximo"))
        q.From(New TFrom("Precio_Tipo_Formula", "A", True))
        q.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        If q.Open Then
            ' MAX over a company with no rows yields DBNull, so that company's first formula gets
            ' Id 1; a maximum of 7 gives 8. A failed query also returns 1.
            If IsDBNull(q.Data.Rows(0)("Maximo")) Then Return 1 Else Return q.Data.Rows(0)("Maximo") + 1
        Else : Return 1 : End If
    End Function
End Class
