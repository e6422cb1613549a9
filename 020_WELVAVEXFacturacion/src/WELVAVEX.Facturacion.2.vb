' Reads and maintains a per-branch dispatch queue of invoices, and checks whether an invoice still
' has detail lines pending delivery, all on the shared _Transaccion connection. Company and branch
' filters, the last seen control date and the invoice key come from _Cols, and listed rows are
' added to _Data. Every method catches its own errors, logs them with Save_Msg, copies the message
' to _MsgError and returns False.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Seguridad
Imports WELVAVEX.CuentasXCobrar
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Inventario
Imports WELVAVEX.Parametros
Imports WELVAVEX.ASIENTOSLDCOM
Imports WELVAVEX.MENSAJES
Imports System.Drawing
Imports System.Drawing.Imaging
Imports NReco.PdfGenerator
Imports System.Net.Mail
Imports System.Security.Cryptography
Imports Neodynamic.WinControls.BarcodeProfessional
Imports QRCoder

Partial Public Class TFactura
    Inherits TManagerTable

#Region "Procesos Facturas"

#End Region

#Region "Procesos Ventas"
#End Region

#Region "Cola_Despacho"


    ''' <summary>
    ''' Reloads the queue only when the control row's Fecha_Ultima_Actualizacion differs from
    ''' _Cols.Fecha. It returns True both when it reloads and when it skips, so a caller sees a
    ''' change only by a new table in _Data. With no control row at all, R stays True and the queue
    ''' is always read.
    ''' </summary>
    Public Function Lista_Facturas_Cola_Despacho() As Boolean
        Try
            Dim F As Date = Now
            Dim R As Boolean = True
            Dim MQ As New TQuery(_Transaccion.Conexion)
            With MQ
                .Selected(New TField("F", "Fecha_Ultima_Actualizacion", "Fecha_Act"))
                .From(New TFrom("Ticket_Cola_Despacho_Control", "F", True))
                .Where(New TField("F", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("F", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            End With

            If MQ.Open = True Then
                If MQ.RowCount > 0 Then
                    ' Example: if _Cols.Fecha already holds the date read on an earlier call and
                    ' the control row has not been touched since, R becomes False and no table is
                    ' added.
                    If MQ.Data.Rows(0).Item("Fecha_Act") = _Cols.Fecha Then
                        R = False
                    End If
                End If
            Else
                Throw New Exception(MQ.MSG_Error)
            End If
            If R = True Then
                Dim MQC As New TQuery(_Transaccion.Conexion)
                With MQC
                    .Selected(New TField("F", "Consecutivo"))
                    .Selected(New TField("F", "Factura_Id", "Factura"))
                    .Selected(New TField("F", "Caja_Id", "Caja"))
                    .Selected(New TField("F", "Factura_Cliente", "Cliente"))
                    .Selected(New TField("F", "Factura_Fecha", "Fecha"))
                    .Selected(New TField("C", "Fecha_Ultima_Actualizacion", "Fecha_Act"))

                    .From(New TFrom("Ticket_Cola_Despacho", "F", True))
                    ' Listing the control table again and tying it to F on Emp_Id and Suc_Id puts
                    ' the current control date on every queue row as Fecha_Act, which a caller can
                    ' read back as the date to compare next time.
                    .From(New TFrom("Ticket_Cola_Despacho_Control", "C", True))

                    .Where(New TField("F", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                    .Where(New TField("F", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))

                    .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("F", "Emp_Id"))
                    .Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TField("F", "Suc_Id"))
                    ' Oldest invoice first, by Factura_Fecha.
                    .OrdenBy("F", "Factura_Fecha", TipoOrden.Ascendente)
                End With
                If MQC.Open = True Then
                    If MQC.RowCount > 0 Then
                        ' Unlike the empty case below, _Cols.Fecha is not updated here, so the
                        ' next call compares against the old date unless the caller copies
                        ' Fecha_Act from the returned rows.
                        _Data.Tables.Add(MQC.Data)
                    Else
                        ' A changed queue with no rows is returned as an empty list, and the
                        ' control date is kept so the next check sees no change.
                        _Data.Tables.Add(MQC.Data)
                        If MQ.RowCount > 0 Then _Cols.Fecha = MQ.Data.Rows(0).Item("Fecha_Act")
                    End If
                Else
                    Throw New Exception(MQC.MSG_Error)
                End If
            End If
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Lista_Facturas_Cola_Despacho")
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Removes one queue entry by its Consecutivo, the key the listing selects. The filter has no
    ''' Emp_Id or Suc_Id condition, and the True result does not report how many rows were removed.
    ''' </summary>
    Public Function Eliminar_Factura_Cola_Despacho(ByVal pConsecutivo As Long) As Boolean
        Try
            Dim MQ As New TDelete(_Transaccion.Conexion)
            With MQ
                .Table = "Ticket_Cola_Despacho"
                .Where(New TField("Consecutivo"), OperadoresFiltros.Igual, New TValue(pConsecutivo))
            End With
            If MQ.Execute = False Then Throw New Exception(MQ.MSG_Error)
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Eliminar_Factura_Cola_Despacho")
            _MsgError = ex.Message
            Return False
        End Try
    End Function


#End Region

#Region "Factura_Detalle_Pendiente_Entrega"


    ''' <summary>
    ''' True when at least one Factura_Detalle_Pendiente_Entrega row matches the invoice in _Cols by
    ''' Emp_Id, Suc_Id, Caja_Id and Factura_Id, with a TipoDoc_Id of 1 or 4.
    ''' </summary>
    Public Function Consultar_Factura_Si_TieneVale() As Boolean
        Try
            Dim MQ As New TQuery(_Transaccion.Conexion)
            With MQ
                .Selected(New TField("A", "Emp_Id"))
                .From(New TFrom("Factura_Detalle_Pendiente_Entrega", "A", True))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "TipoDoc_Id"), OperadoresFiltros.En, New TConjunto("1,4"))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
                .Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))
            End With
            If MQ.Open Then
                ' Only the existence of a row matters; the selected Emp_Id column is never read.
                Return MQ.RowCount > 0
            Else
                ' A failed query also returns False and sets _MsgError, so False
                ' alone does not mean nothing is pending.
                Throw New Exception(MQ.MSG_Error)
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Consultar_Factura_Si_TieneVale")
            _MsgError = ex.Message
            Return False
        End Try
    End Function


#End Region

End Class
