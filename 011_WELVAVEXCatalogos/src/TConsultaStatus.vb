' Reads web order status rows from Inv_Pedido_Web_Estatus, either as one record by its full key or
' as a list for one client. ListKey clears _Data, adds the matching row as its first table and has
' Record_Load copy it into Col. List_Status instead leaves the whole result in _Data with display
' aliases and resets Col. Both methods report through _Eof and _MsgError and log query failures,
' and no method here writes to the table.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES.Metodos

Public Class TConsultaStatus
    Inherits TManagerTable

    ''' <summary>
    ''' The current status record: Record_Load fills it, and ListKey on no rows and List_Status both
    ''' reset it.
    ''' </summary>
    Private _Cols As TRegPedido_Web_Estatus
    ''' <summary>The source name this class's messages are logged under.</summary>
    Private ReadOnly TagName As String = "TConsultaStatus"

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        _Cols = New TRegPedido_Web_Estatus
    End Sub


    Public Property Col() As TRegPedido_Web_Estatus
        Get
            Return _Cols
        End Get
        Set(ByVal Value As TRegPedido_Web_Estatus)
            _Cols = Value
        End Set
    End Property

    Public Overrides Function Insert() As Boolean

    End Function

    Public Overrides Function Modify() As Boolean

    End Function

    Public Overrides Function Remove() As Boolean

    End Function



    ''' <summary>
    ''' The key is the four values Emp_id, Suc_id, Prefactura_id and Pedidoweb_id taken from Col, so
    ''' Col must hold them before the call. No rows gives False, with _Eof True and Col reset.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Dim Query As TQuery
        Try
            Query = New TQuery(_Transaccion.Conexion)
            Query.Selected(New TField("A", "Emp_id"))
            Query.Selected(New TField("A", "Suc_id"))
            Query.Selected(New TField("A", "Prefactura_id"))
            Query.Selected(New TField("A", "Pedidoweb_id"))
            Query.Selected(New TField("A", "Pedidoweb_Suc_id"))
            Query.Selected(New TField("A", "Cliente_Id"))
            Query.Selected(New TField("A", "Estado_id"))
            Query.Selected(New TField("A", "Prefactura_Fecha"))
            Query.Selected(New TField("A", "Pedidoweb_Cantidad_Lineas"))
            Query.Selected(New TField("A", "Pedidoweb_Fec_Ult_Actualizacion"))
            Query.Selected(New TField("A", "Pedidoweb_Observacion"))

            Query.From(New TFrom("Inv_Pedido_Web_Estatus", "A"))

            Query.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            Query.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            Query.Where(New TField("A", "Prefactura_id"), OperadoresFiltros.Igual, New TValue(_Cols.Prefactura_id))
            Query.Where(New TField("A", "Pedidoweb_id"), OperadoresFiltros.Igual, New TValue(_Cols.Pedidoweb_id))


            If Query.Open Then
                If Query.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(Query.Data)

                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, Query.MSG_Error, Me.TagName)
                _MsgError = Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, Me.TagName)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' The branch filter is on Pedidoweb_Suc_id, the order's branch, not on Suc_id. The columns are
    ''' renamed for display, so for example Pedidoweb_id appears as Proceso and Prefactura_Fecha
    ''' appears as Fecha.
    ''' </summary>
    Public Function List_Status(ByVal pEmp_id As Integer, ByVal pCliente_Id As Long, ByVal pSuc_id As Integer) As Boolean
        Dim Query As TQuery
        Try
            Query = New TQuery(_Transaccion.Conexion)
            Query.Selected(New TField("A", "Pedidoweb_id", "Proceso"))
            Query.Selected(New TField("A", "Prefactura_id", "Prefactura"))
            Query.Selected(New TField("A", "Pedidoweb_Suc_id", "Sucursal"))
            Query.Selected(New TField("A", "Estado_id", "Estado"))
            Query.Selected(New TField("A", "Prefactura_Fecha", "Fecha"))
            Query.Selected(New TField("A", "Pedidoweb_Cantidad_Lineas", "Lineas"))
            Query.Selected(New TField("A", "Pedidoweb_Observacion", "Observacion"))

            Query.From(New TFrom("Inv_Pedido_Web_Estatus", "A"))

            Query.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
            Query.Where(New TField("A", "Cliente_id"), OperadoresFiltros.Igual, New TValue(pCliente_Id))

            Query.Where(New TField("A", "PedidoWeb_Suc_id"), OperadoresFiltros.Igual, New TValue(pSuc_id))

            If Query.Open Then
                ' An empty result still counts as success: with 0 rows _Eof becomes True but the
                ' method returns True, so callers must check _Eof to tell an empty list from a
                ' found one.
                _Eof = Query.RowCount <= 0
                Clear()
                _Data.Tables.Add(Query.Data)
                _MsgError = ""
                ' Col is reset because a list has no single current record.
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, Query.MSG_Error, "List")
                _MsgError = Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean

    End Function

    ''' <summary>
    ''' Reads the first row of _Data's first table, where ListKey has just placed its result. Column
    ''' names map to differently named fields, for example Prefactura_Fecha to Fecha and
    ''' Pedidoweb_Observacion to Observacion.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        Dim Row As DataRow
        _Cols.Initialize()

        Row = _Data.Tables(0).Rows(0)
        _Cols.Emp_id = Row.Item("Emp_id")
        _Cols.Suc_id = Row.Item("Suc_id")
        _Cols.Prefactura_id = Row.Item("Prefactura_id")
        _Cols.Pedidoweb_id = Row.Item("Pedidoweb_id")
        _Cols.Pedidoweb_Suc_id = Row.Item("Pedidoweb_Suc_id")
        _Cols.Cliente_Id = Row.Item("Cliente_Id")
        _Cols.Estado_id = Row.Item("Estado_id")
        _Cols.Fecha = Row.Item("Prefactura_Fecha")
        _Cols.Cantidad_Lineas = Row.Item("Pedidoweb_Cantidad_Lineas")


        _Cols.Fec_Ult_Actualizacion = Row.Item("Pedidoweb_Fec_Ult_Actualizacion")
        _Cols.Observacion = Row.Item("Pedidoweb_Observacion")


        Row = Nothing
    End Sub

    ''' <summary>
    ''' Status rows get no generated identity, and the value 0 is returned unconditionally.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 0
    End Function
End Class
