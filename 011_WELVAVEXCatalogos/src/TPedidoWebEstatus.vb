' Reads and writes web-order status headers in Inv_Pedido_Web_Estatus and appends their history
' lines to Inv_Pedido_Web_Estatus_Detalle. The caller first puts the key values (Emp_id, Suc_id,
' Prefactura_id, Pedidoweb_id) into Col, because every query and update builds its filter from
' that shared record. ListKey loads one header into Col and, through Record_Load, attaches its
' detail rows. List leaves the result in the inherited data and resets Col. Insertar and
' Actualizar write the header and then add one detail row through Insertar_Detalle. Each caught
' exception or failed Execute or Open is logged with Save_Msg, copied to _MsgError and reported as
' False or Nothing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TPedidoWebEstatus
    Inherits TManagerTable

    ''' <summary>
    ''' _Cols serves both as the input record (keys and values to write) and as the output record
    ''' that Record_Load fills, so every method reads or overwrites the same object.
    ''' </summary>
    Private _Cols As New TRegPedidoWebEstatus

#Region "Propiedades"

    ''' <summary>
    ''' Setting Col replaces the whole record. Any key values must be present in the new object
    ''' before ListKey, List, Modify or Actualizar is called.
    ''' </summary>
    Public Property Col As TRegPedidoWebEstatus
        Get
            Return _Cols
        End Get
        Set(value As TRegPedidoWebEstatus)
            _Cols = value
        End Set
    End Property

#End Region

#Region "Eventos"

    Sub New(pConexion As Acceso_Generico)

        MyBase.New(pConexion)

    End Sub

#End Region

#Region "Metodos"

    Public Overrides Function Insert() As Boolean

        Try


            Return False

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Modify changes only the state and the last-update date of the header matched by the four
    ''' keys. Unlike Actualizar, it writes no detail row and does not filter on Pedidoweb_Suc_id or
    ''' Cliente_Id.
    ''' </summary>
    Overrides Function Modify() As Boolean

        Try

            Dim Up As New TUpdate(Me._Transaccion.Conexion)

            With Up
                .Table = "Inv_Pedido_Web_Estatus"
                .SetValue("Estado_id", New TValue(Me._Cols.Estado_id))
                .SetValue("Pedidoweb_Fec_Ult_Actualizacion", New TValue(Me._Cols.Fec_Ult_Actualizacion))
                .Where(New TField("Emp_id"), , New TValue(Me._Cols.Emp_id))
                .Where(New TField("Suc_id"), , New TValue(Me._Cols.Suc_id))
                .Where(New TField("Prefactura_id"), , New TValue(Me._Cols.Prefactura_id))
                .Where(New TField("Pedidoweb_id"), , New TValue(Me._Cols.Pedidoweb_id))

                If .Execute Then
                    Return True
                Else
                    MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "Update")
                    _MsgError = .MSG_Error
                    Return False
                End If

            End With

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Update")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    Overrides Function Remove() As Boolean

        Try


            Return False

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Loads the single header matching the four keys. On success it calls Clear before adding the
    ''' query table, so Tables(0) read by Record_Load is this result and not an earlier one.
    ''' </summary>
    Overrides Function ListKey() As Boolean

        Try

            Dim Q As New TQuery(_Transaccion.Conexion)

            With Q
                .Selected(New TField("A", "Emp_id"))
                .Selected(New TField("A", "Suc_id"))
                .Selected(New TField("A", "Prefactura_id"))
                .Selected(New TField("A", "Pedidoweb_id"))
                .Selected(New TField("A", "Pedidoweb_Suc_id"))
                .Selected(New TField("A", "Cliente_Id"))
                .Selected(New TField("A", "Estado_id"))
                .Selected(New TField("A", "Prefactura_Fecha"))
                .Selected(New TField("A", "Pedidoweb_Cantidad_Lineas"))
                .Selected(New TField("A", "Pedidoweb_Fec_Ult_Actualizacion"))
                .Selected(New TField("A", "Pedidoweb_Observacion"))

                .From(New TFrom("Inv_Pedido_Web_Estatus", "A", True))

                .Where(New TField("A", "Emp_id"), , New TValue(Me._Cols.Emp_id))
                .Where(New TField("A", "Suc_id"), , New TValue(Me._Cols.Suc_id))
                .Where(New TField("A", "Prefactura_id"), , New TValue(Me._Cols.Prefactura_id))
                .Where(New TField("A", "Pedidoweb_id"), , New TValue(Me._Cols.Pedidoweb_id))

                If .Open Then

                    ' A positive RowCount guarantees that Rows(0) exists when Record_Load reads
                    ' it.
                    If .RowCount > 0 Then
                        _Eof = False
                        Me.Clear()
                        Me._Data.Tables.Add(.Data)
                        Me.Record_Load()
                        Return True
                    Else
                        ' With no rows, ListKey returns False just as on a query error. Callers
                        ' tell the two cases apart through _Eof, which is True only here, and Col
                        ' is reset to its initial values.
                        _Eof = True
                        _MsgError = "No hay datos"
                        _Cols.Initialize()
                        Return False
                    End If

                Else
                    MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "ListKey")
                    _MsgError = .MSG_Error
                    Return False
                End If

            End With

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' List uses the same four-key filter as ListKey but keeps the rows without loading them into
    ''' Col. Its column list lacks Pedidoweb_Fec_Ult_Actualizacion, which Record_Load reads, so
    ''' Record_Load is not called here.
    ''' </summary>
    Overrides Function List(Param As ParamFilter) As Boolean

        Try

            Dim Q As New TQuery(_Transaccion.Conexion)

            With Q
                .Selected(New TField("A", "Emp_id"))
                .Selected(New TField("A", "Suc_id"))
                .Selected(New TField("A", "Prefactura_id"))
                .Selected(New TField("A", "Pedidoweb_id"))
                .Selected(New TField("A", "Pedidoweb_Suc_id"))
                .Selected(New TField("A", "Cliente_Id"))
                .Selected(New TField("A", "Estado_id"))
                .Selected(New TField("A", "Prefactura_Fecha"))
                .Selected(New TField("A", "Pedidoweb_Cantidad_Lineas"))
                .Selected(New TField("A", "Pedidoweb_Observacion"))

                .From(New TFrom("Inv_Pedido_Web_Estatus", "A", True))

                .Where(New TField("A", "Emp_id"), , New TValue(Me._Cols.Emp_id))
                .Where(New TField("A", "Suc_id"), , New TValue(Me._Cols.Suc_id))
                .Where(New TField("A", "Prefactura_id"), , New TValue(Me._Cols.Prefactura_id))
                .Where(New TField("A", "Pedidoweb_id"), , New TValue(Me._Cols.Pedidoweb_id))

                If .Open Then

                    ' An empty result still counts as success: List returns True with _Eof set,
                    ' and callers must check _Eof before reading rows.
                    _Eof = (.RowCount <= 0)
                    Me.Clear()
                    Me._Data.Tables.Add(.Data)
                    _MsgError = ""
                    ' Col is reset after every successful List, so keys must be set again before
                    ' the next keyed call.
                    _Cols.Initialize()
                    Return True
                Else
                    MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "List")
                    _MsgError = .MSG_Error
                    Return False
                End If

            End With

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Writes the full header from Col and then one detail row from pDetalle, returning the detail
    ''' result. If the detail insert fails, the header has already been executed on the same
    ''' _Transaccion connection and False is returned.
    ''' </summary>
    Public Function Insertar(pDetalle As TRegPedidoWebEstatusDetalle) As Boolean

        Try

            Dim Ins As New TInsert(_Transaccion.Conexion)

            With Ins
                .Table = "Inv_Pedido_Web_Estatus"
                .Into("Emp_id", New TValue(Me._Cols.Emp_id))
                .Into("Suc_id", New TValue(Me._Cols.Suc_id))
                .Into("Prefactura_id", New TValue(Me._Cols.Prefactura_id))
                .Into("Pedidoweb_id", New TValue(Me._Cols.Pedidoweb_id))
                .Into("Pedidoweb_Suc_id", New TValue(Me._Cols.Pedidoweb_Suc_id))
                .Into("Cliente_Id", New TValue(Me._Cols.Cliente_Id))
                .Into("Estado_id", New TValue(Me._Cols.Estado_id))
                ' Several Col members map to differently named columns, for example Fecha to
                ' Prefactura_Fecha and Cantidad_Lineas to Pedidoweb_Cantidad_Lineas. Record_Load
                ' applies the same mapping when reading back.
                .Into("Prefactura_Fecha", New TValue(Me._Cols.Fecha))
                .Into("Pedidoweb_Cantidad_Lineas", New TValue(Me._Cols.Cantidad_Lineas))
                .Into("Pedidoweb_Fec_Ult_Actualizacion", New TValue(Me._Cols.Fec_Ult_Actualizacion))
                .Into("Pedidoweb_Observacion", New TValue(Me._Cols.Observacion))

                If .Execute Then

                    Return Insertar_Detalle(pDetalle)

                Else
                    MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "Insertar")
                    _MsgError = .MSG_Error
                    Return False
                End If

            End With

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Insertar")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Actualizar updates the state and date of the header matched by six columns, adding
    ''' Pedidoweb_Suc_id and Cliente_Id to the four keys. It then records the change as a new detail
    ''' row.
    ''' </summary>
    Public Function Actualizar(pDetalle As TRegPedidoWebEstatusDetalle) As Boolean

        Try

            Dim Up As New TUpdate(Me._Transaccion.Conexion)

            With Up
                .Table = "Inv_Pedido_Web_Estatus"
                .SetValue("Estado_id", New TValue(Me._Cols.Estado_id))
                .SetValue("Pedidoweb_Fec_Ult_Actualizacion", New TValue(Me._Cols.Fec_Ult_Actualizacion))
                .Where(New TField("Emp_id"), , New TValue(Me._Cols.Emp_id))
                .Where(New TField("Suc_id"), , New TValue(Me._Cols.Suc_id))
                .Where(New TField("Prefactura_id"), , New TValue(Me._Cols.Prefactura_id))
                .Where(New TField("Pedidoweb_id"), , New TValue(Me._Cols.Pedidoweb_id))
                .Where(New TField("Pedidoweb_Suc_id"), , New TValue(Me._Cols.Pedidoweb_Suc_id))
                .Where(New TField("Cliente_Id"), , New TValue(Me._Cols.Cliente_Id))

                If .Execute Then

                    Return Insertar_Detalle(pDetalle)

                Else
                    MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "Actualizar")
                    _MsgError = .MSG_Error
                    Return False
                End If

            End With

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Actualizar")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

#End Region

#Region "Metodos Heredados"
    ''' <summary>
    ''' Initialize clears leftover values, including any earlier Detalle, before the first row of
    ''' Tables(0) is copied in. The caller must guarantee that this row exists.
    ''' </summary>
    Protected Overrides Sub Record_Load()

        _Cols.Initialize()

        With Me._Data.Tables(0).Rows(0)
            _Cols.Emp_id = .Item("Emp_id")
            _Cols.Suc_id = .Item("Suc_id")
            _Cols.Prefactura_id = .Item("Prefactura_id")
            _Cols.Pedidoweb_id = .Item("Pedidoweb_id")
            _Cols.Pedidoweb_Suc_id = .Item("Pedidoweb_Suc_id")
            _Cols.Cliente_Id = .Item("Cliente_Id")
            _Cols.Estado_id = .Item("Estado_id")
            _Cols.Fecha = .Item("Prefactura_Fecha")
            _Cols.Cantidad_Lineas = .Item("Pedidoweb_Cantidad_Lineas")
            _Cols.Fec_Ult_Actualizacion = .Item("Pedidoweb_Fec_Ult_Actualizacion")
            _Cols.Observacion = .Item("Pedidoweb_Observacion")

            ' This call must come after the keys are copied, because Cargar_Detalle filters on
            ' _Cols and would otherwise use the keys given by the caller rather than those of the
            ' loaded row.
            Dim pData As DataTable = Cargar_Detalle()

            ' When the detail query fails, Detalle keeps its initialized value and only _MsgError
            ' records the failure. ListKey still returns True in that case.
            If Not IsNothing(pData) Then

                _Cols.Detalle = New DataSet("Detalle")
                _Cols.Detalle.Tables.Add(pData)

            End If

        End With

    End Sub

    ''' <summary>
    ''' A fixed 1 is returned; every key column written by Insertar comes from Col as set by the
    ''' caller.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function
#End Region

#Region "Privados"

    ''' <summary>
    ''' All values come from pDetalle, not from Col, so the caller keeps its keys matching the
    ''' header. A Nothing pDetalle raises an exception that the Catch turns into False.
    ''' </summary>
    Private Function Insertar_Detalle(pDetalle As TRegPedidoWebEstatusDetalle) As Boolean

        Try

            Dim Ins As New TInsert(_Transaccion.Conexion)

            With Ins
                .Table = "Inv_Pedido_Web_Estatus_Detalle"
                .Into("Emp_id", New TValue(pDetalle.Emp_id))
                .Into("Suc_id", New TValue(pDetalle.Suc_id))
                .Into("Prefactura_id", New TValue(pDetalle.Prefactura_id))
                .Into("Pedidoweb_id", New TValue(pDetalle.Pedidoweb_id))
                .Into("Detalle_id", New TValue(pDetalle.Detalle_id))
                .Into("Estado_id", New TValue(pDetalle.Estado_id))
                .Into("Detalle_Fecha", New TValue(pDetalle.Fecha))
                .Into("Detalle_Suc_id", New TValue(pDetalle.Detalle_Suc_id))
                .Into("Detalle_Caja_id", New TValue(pDetalle.Detalle_Caja_id))
                .Into("Detalle_Tipo_Documento", New TValue(pDetalle.Tipo_Documento))
                .Into("Detalle_Documento_id", New TValue(pDetalle.Detalle_Documento_id))
                .Into("Detalle_Prov_id", New TValue(pDetalle.Detalle_Prov_id))
                .Into("Detalle_Agencia_id", New TValue(pDetalle.Detalle_Agencia_id))
                .Into("Usuario_id", New TValue(pDetalle.Usuario_id))
                .Into("Detalle_Observacion", New TValue(pDetalle.Observacion))

                If .Execute Then

                    Return True

                Else
                    MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "Insertar_Detalle")
                    _MsgError = .MSG_Error
                    Return False
                End If

            End With

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Insertar_Detalle")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns every detail row for the four keys in Col, possibly as an empty table. Nothing is
    ''' returned only when the query fails or throws.
    ''' </summary>
    Private Function Cargar_Detalle() As DataTable

        Try

            Dim Q As New TQuery(_Transaccion.Conexion)

            With Q
                .Selected(New TField("A", "Emp_id"))
                .Selected(New TField("A", "Suc_id"))
                .Selected(New TField("A", "Prefactura_id"))
                .Selected(New TField("A", "Pedidoweb_id"))
                .Selected(New TField("A", "Detalle_id"))
                .Selected(New TField("A", "Estado_id"))
                .Selected(New TField("A", "Detalle_Fecha"))
                .Selected(New TField("A", "Detalle_Suc_id"))
                .Selected(New TField("A", "Detalle_Caja_id"))
                .Selected(New TField("A", "Detalle_Tipo_Documento"))
                .Selected(New TField("A", "Detalle_Documento_id"))
                .Selected(New TField("A", "Detalle_Prov_id"))
                .Selected(New TField("A", "Usuario_id"))
                .Selected(New TField("A", "Detalle_Observacion"))

                .From(New TFrom("Inv_Pedido_Web_Estatus_Detalle", "A", True))

                .Where(New TField("A", "Emp_id"), , New TValue(Me._Cols.Emp_id))
                .Where(New TField("A", "Suc_id"), , New TValue(Me._Cols.Suc_id))
                .Where(New TField("A", "Prefactura_id"), , New TValue(Me._Cols.Prefactura_id))
                .Where(New TField("A", "Pedidoweb_id"), , New TValue(Me._Cols.Pedidoweb_id))

                If .Open Then

                    Return .Data

                Else
                    MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "Cargar_Detalle")
                    _MsgError = .MSG_Error
                    Return Nothing
                End If

            End With

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Cargar_Detalle")
            _MsgError = ex.Message
            Return Nothing
        End Try

    End Function

#End Region

End Class
