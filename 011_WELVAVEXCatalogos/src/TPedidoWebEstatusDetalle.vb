' Reads rows of the Inv_Pedido_Web_Estatus_Detalle table through the query builder. ListKey finds
' one detail row by its five-column key taken from Col and copies that row into Col through
' Record_Load. List_Status_Detalle returns all detail rows of one header in
' Inv_Pedido_Web_Estatus, leaves them in the inherited data set and resets Col. GetNext_Identity
' derives the next Detalle_id from the same Col key fields, so those fields must be set before it
' is called.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Public Class TPedidoWebEstatusDetalle : Inherits TManagerTable

#Region " Campos "
    ''' <summary>
    ''' ListKey and GetNext_Identity read their filter values from this record, and Record_Load
    ''' overwrites it with the loaded row.
    ''' </summary>
    Dim _Cols As TRegPedidoWebEstatusDetalle = New TRegPedidoWebEstatusDetalle()
#End Region

#Region " Inicializador "
    Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
#End Region

#Region " Propiedades "
    Public Property Col() As TRegPedidoWebEstatusDetalle
        Get
            Return _Cols
        End Get
        Set(ByVal Value As TRegPedidoWebEstatusDetalle)
            _Cols = Value
        End Set
    End Property
#End Region

#Region " TManagerTabla "
    Public Overrides Function Insert() As Boolean
    End Function

    Public Overrides Function Modify() As Boolean
    End Function

    Public Overrides Function Remove() As Boolean
    End Function

    ''' <summary>
    ''' Returns True only when a row with the same Emp_id, Suc_id, Prefactura_id, Pedidoweb_id and
    ''' Detalle_id as Col exists and has been loaded into Col.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean

        Try

            Dim QCommand As New TQuery(_Transaccion.Conexion)

            QCommand.Selected(New TField("A", "Emp_id"))
            QCommand.Selected(New TField("A", "Suc_id"))
            QCommand.Selected(New TField("A", "Prefactura_id"))
            QCommand.Selected(New TField("A", "Pedidoweb_id"))
            QCommand.Selected(New TField("A", "Detalle_id"))
            QCommand.Selected(New TField("A", "Estado_id"))
            QCommand.Selected(New TField("A", "Detalle_Fecha"))
            QCommand.Selected(New TField("A", "Detalle_Suc_id"))
            QCommand.Selected(New TField("A", "Detalle_Caja_id"))
            QCommand.Selected(New TField("A", "Detalle_Tipo_Documento"))
            QCommand.Selected(New TField("A", "Detalle_Documento_id"))
            QCommand.Selected(New TField("A", "Detalle_Prov_id"))
            QCommand.Selected(New TField("A", "Detalle_Agencia_id"))
            QCommand.Selected(New TField("A", "Usuario_id"))
            QCommand.Selected(New TField("A", "Detalle_Observacion"))
            QCommand.From(New TFrom("Inv_Pedido_Web_Estatus_Detalle", "A"))

            ' Every key field is compared by equality against its current value in Col; none is
            ' skipped when left unset.
            QCommand.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            QCommand.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            QCommand.Where(New TField("A", "Prefactura_id"), OperadoresFiltros.Igual, New TValue(_Cols.Prefactura_id))
            QCommand.Where(New TField("A", "Pedidoweb_id"), OperadoresFiltros.Igual, New TValue(_Cols.Pedidoweb_id))
            QCommand.Where(New TField("A", "Detalle_id"), OperadoresFiltros.Igual, New TValue(_Cols.Detalle_id))

            If QCommand.Open Then
                If QCommand.RowCount > 0 Then
                    _Eof = False

                    ' Record_Load reads Tables(0), so the query result must be the first table in
                    ' the data set when it runs.
                    Clear()
                    _Data.Tables.Add(QCommand.Data)	'Enlazar resultado del SQL con la tabla.

                    Record_Load()	 					'Cargar el registro actual en la Clase.

                    Return True
                Else
                    ' An empty result is not logged as an error. Col is reset, _Eof is set and the
                    ' caller sees False.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()

                    Return False
                End If
            Else
                ' A failed Open is logged under the tag ListKey and its text is kept in _MsgError.
                ' Exceptions, including a failed cast inside Record_Load, reach the Catch below
                ' with the same outcome.
                Save_Msg(Me, QCommand.MSG_Error, "ListKey")
                _MsgError = QCommand.MSG_Error

                Return False
            End If

        Catch Ex As Exception
            Save_Msg(Me, Ex.Message, "ListKey")
            _MsgError = Ex.Message

            Return False
        End Try

    End Function
    ' <summary>
    ' Metodo para listar los estados y detalles de una sola prefactura
    ' </summary>
    Public Function List_Status_Detalle(ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pPrefactura_id As Long, ByVal pProceso_id As Long) As Boolean
        ' pProceso_id is matched to the header's Pedidoweb_id, and pSuc_id to the header's
        ' PedidoWeb_Suc_id. The detail rows are then tied to the header's own Suc_id by the join
        ' below.
        Dim QCommand As TQuery
        Try
            QCommand = New TQuery(_Transaccion.Conexion)

            ' Columns come back under the aliases given here, such as Proceso and Estado, so
            ' readers of the data set must use these names.
            QCommand.Selected(New TField("B", "Prefactura_id", "Prefactura"))
            QCommand.Selected(New TField("B", "Pedidoweb_id", "Proceso"))
            QCommand.Selected(New TField("B", "Estado_id", "Estado"))
            QCommand.Selected(New TField("B", "Detalle_Fecha", "Fecha"))
            QCommand.Selected(New TField("B", "Detalle_Documento_id", "Documento"))
            QCommand.Selected(New TField("B", "Detalle_Observacion", "Observacion"))
            ' Two tables in From, related by the equalities in Where, act as an inner join: a
            ' header with no detail rows gives an empty result.
            QCommand.From(New TFrom("Inv_Pedido_Web_Estatus", "A"))
            QCommand.From(New TFrom("Inv_Pedido_Web_Estatus_Detalle", "B"))

            QCommand.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
            QCommand.Where(New TField("A", "PedidoWeb_Suc_id"), OperadoresFiltros.Igual, New TValue(pSuc_id))
            QCommand.Where(New TField("A", "Prefactura_id"), OperadoresFiltros.Igual, New TValue(pPrefactura_id))
            QCommand.Where(New TField("A", "Pedidoweb_id"), OperadoresFiltros.Igual, New TValue(pProceso_id))
            ' Detail rows B are matched to header A on Emp_id, Suc_id, Prefactura_id and Pedidoweb_id.
            QCommand.Where(New TField("B", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
            QCommand.Where(New TField("B", "Suc_id"), OperadoresFiltros.Igual, New TField("A", "Suc_id"))
            QCommand.Where(New TField("B", "Prefactura_id"), OperadoresFiltros.Igual, New TField("A", "Prefactura_id"))
            QCommand.Where(New TField("B", "Pedidoweb_id"), OperadoresFiltros.Igual, New TField("A", "Pedidoweb_id"))

            If QCommand.Open Then
                ' True means only that the query ran. Callers check _Eof for an empty result and
                ' read the rows from the data set, because Col is reset here, not loaded.
                _Eof = QCommand.RowCount <= 0

                Me.Clear()
                _Data.Tables.Add(QCommand.Data)
                _MsgError = ""
                _Cols.Initialize()

                Return True
            Else
                Save_Msg(Me, QCommand.MSG_Error, "List")
                _MsgError = QCommand.MSG_Error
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
    ''' Fills Col from the first row only. A null in any column makes its cast throw, and ListKey's
    ''' Catch turns that into False.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()

        With _Data.Tables(0).Rows(0)
            _Cols.Emp_id = CInt(.Item("Emp_id"))
            _Cols.Suc_id = CInt(.Item("Suc_id"))
            _Cols.Prefactura_id = CLng(.Item("Prefactura_id"))
            _Cols.Pedidoweb_id = CLng(.Item("Pedidoweb_id"))
            _Cols.Detalle_id = CInt(.Item("Detalle_id"))
            _Cols.Estado_id = CInt(.Item("Estado_id"))
            _Cols.Fecha = CDate(.Item("Detalle_Fecha"))
            _Cols.Detalle_Suc_id = CInt(.Item("Detalle_Suc_id"))
            _Cols.Detalle_Caja_id = CInt(.Item("Detalle_Caja_id"))
            _Cols.Tipo_Documento = CInt(.Item("Detalle_Tipo_Documento"))
            _Cols.Detalle_Documento_id = CLng(.Item("Detalle_Documento_id"))
            _Cols.Detalle_Prov_id = CInt(.Item("Detalle_Prov_id"))
            _Cols.Detalle_Agencia_id = CInt(.Item("Detalle_Agencia_id"))
            _Cols.Usuario_id = CInt(.Item("Usuario_id"))
            _Cols.Observacion = CStr(.Item("Detalle_Observacion"))
        End With
    End Sub

    ''' <summary>
    ''' The next Detalle_id is MAX(Detalle_id) + 1 within the four parent key values in Col, so
    ''' existing ids 1, 2 and 5 give 6. A parent with no detail rows gets 1. A failed query throws
    ''' instead of returning.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim Max As New TQuery(_Transaccion.Conexion)

        Max.Selected(New TMax(New TField("A", "Detalle_id"), "Maximo"))
        Max.From(New TFrom("Inv_Pedido_Web_Estatus_Detalle", "A"))
        Max.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
        Max.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
        Max.Where(New TField("A", "Prefactura_id"), OperadoresFiltros.Igual, New TValue(_Cols.Prefactura_id))
        Max.Where(New TField("A", "Pedidoweb_id"), OperadoresFiltros.Igual, New TValue(_Cols.Pedidoweb_id))
        If Max.Open Then
            ' MAX without grouping returns one row even when nothing matches, with a null value,
            ' so Rows(0) is always present.
            If IsDBNull(Max.Data.Rows(0)("Maximo")) Then
                Return 1
            Else
                Return Max.Data.Rows(0)("Maximo") + 1
            End If
        Else
            Throw New Exception(Max.MSG_Error)
        End If
    End Function

#End Region

End Class
