' Writes the secondary detail records of a ticket: discount notes, alerts, serial numbers,
' observations, coupons, promotions and sponsors. Each method looks for one named table in the
' shared _Data DataSet. For each row it fills a single reused TInsert bound to
' _Transaccion.Conexion and executes it. A missing table counts as success. The first failed
' Execute or caught exception stores a prefixed text in _MsgError and returns False, so the caller
' must check every result and decide what to do with rows already written on that connection.
Imports WELVAVEX.Seguridad
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Parametros
Imports WELVAVEX.Inventario
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.CuentasXCobrar
Imports System.Web
Imports WELVAVEX.ASIENTOSLDCOM
Imports WELVAVEX.InterfazConta
Imports WELVAVEX.MENSAJES
Imports NReco.PdfGenerator

Partial Public Class TFactura
    Inherits TManagerTable


    ''' <summary>
    ''' Copies every row of the "Descuento_Nota" table into Ticket_Detalle_Descuento_Nota. It
    ''' returns True with nothing written when the table is absent or has no rows.
    ''' </summary>
    Protected Function Insertar_Detalle_Descuento_Nota() As Boolean
        Try
            Dim Drw As DataRow
            ' Detail numbering starts at zero on every call and is raised before each insert, so
            ' three discount rows get Detalle_Id 1, 2 and 3 no matter what the source rows
            ' contain.
            Dim Contador As Integer = 0
            ' One TInsert is built on the shared connection and reused for all rows. Clear is
            ' called at the top of each pass, before the target table and columns are set again.
            Dim Insert_Detalle As New TInsert(_Transaccion.Conexion)
            If _Data.Tables.Contains("Descuento_Nota") Then
                For Each Drw In _Data.Tables("Descuento_Nota").Rows
                    Insert_Detalle.Clear()
                    Contador += 1
                    Insert_Detalle.Table = "Ticket_Detalle_Descuento_Nota"
                    ' The invoice key columns are taken from each source row, not from _Cols, so
                    ' the caller must have stamped them on the rows beforehand.
                    Insert_Detalle.Into("Emp_Id", New TValue(Drw("Emp_Id")))
                    Insert_Detalle.Into("TipoDoc_id", New TValue(Drw("TipoDoc_id")))
                    Insert_Detalle.Into("Suc_Id", New TValue(Drw("Suc_Id")))
                    Insert_Detalle.Into("Caja_Id", New TValue(Drw("Caja_Id")))
                    Insert_Detalle.Into("Factura_Id", New TValue(Drw("Factura_Id")))
                    Insert_Detalle.Into("Detalle_Id", New TValue(Contador))
                    Insert_Detalle.Into("Articulo_Id", New TValue(Drw("Articulo_Id")))
                    Insert_Detalle.Into("Descuento_Id", New TValue(Drw("Descuento_Id")))
                    ' Only Nombre and Origen get null handling here: a DBNull name becomes an
                    ' empty string and a DBNull origin becomes 0. Monto, Porcentaje and the key
                    ' columns are passed through unchanged, DBNull included.
                    Insert_Detalle.Into("Descuento_Nombre", New TValue(IIf(IsDBNull(Drw("Nombre")), "", Drw("Nombre"))))
                    Insert_Detalle.Into("Descuento_Monto", New TValue(Drw("Monto")))
                    Insert_Detalle.Into("Descuento_Porcentaje", New TValue(Drw("Porcentaje")))
                    Insert_Detalle.Into("Descuento_Origen", New TValue(IIf(IsDBNull(Drw("Origen")), 0, Drw("Origen"))))
                    ' Processing stops at the first failed insert, and the message carries the
                    ' generated SQL for diagnosis. Rows inserted earlier in this loop are not
                    ' removed by this method.
                    If Not Insert_Detalle.Execute() Then
                        _MsgError = "Descuento_Nota " & Insert_Detalle.MSG_Error & " " & Insert_Detalle.SQL
                        Return False
                    End If
                Next
            End If
            Return True
        Catch ex As Exception
            _MsgError = "Descuento_Nota " & ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Copies each row of the "Alertas" table into Ticket_Detalle_Alerta, numbering Detalle_Id from
    ''' 1 within this call. The invoice keys and all alert fields are read from the row with no null
    ''' substitution.
    ''' </summary>
    Protected Function Insertar_Detalle_Alertas() As Boolean
        Try
            Dim Drw As DataRow
            Dim Contador As Integer = 0
            Dim Insert_Detalle As New TInsert(_Transaccion.Conexion)
            If _Data.Tables.Contains("Alertas") Then
                For Each Drw In _Data.Tables("Alertas").Rows
                    Insert_Detalle.Clear()
                    Contador += 1
                    Insert_Detalle.Table = "Ticket_Detalle_Alerta"
                    Insert_Detalle.Into("Emp_Id", New TValue(Drw("Emp_Id")))
                    Insert_Detalle.Into("TipoDoc_id", New TValue(Drw("TipoDoc_id")))
                    Insert_Detalle.Into("Suc_Id", New TValue(Drw("Suc_Id")))
                    Insert_Detalle.Into("Caja_Id", New TValue(Drw("Caja_Id")))
                    Insert_Detalle.Into("Factura_Id", New TValue(Drw("Factura_Id")))
                    Insert_Detalle.Into("Detalle_Id", New TValue(Contador))
                    Insert_Detalle.Into("Articulo_Id", New TValue(Drw("Articulo_Id")))
                    Insert_Detalle.Into("Alerta_Id", New TValue(Drw("Alerta_Id")))
                    Insert_Detalle.Into("Tipo_Alerta_Id", New TValue(Drw("Tipo_Alerta_Id")))
                    Insert_Detalle.Into("Detalle_Alerta_Nombre", New TValue(Drw("Detalle_Alerta_Nombre")))
                    Insert_Detalle.Into("Detalle_Alerta_Descripcion", New TValue(Drw("Detalle_Alerta_Descripcion")))
                    Insert_Detalle.Into("Detalle_Alerta_Color", New TValue(Drw("Detalle_Alerta_Color")))
                    Insert_Detalle.Into("Detalle_Alerta_Mensaje", New TValue(Drw("Detalle_Alerta_Mensaje")))
                    Insert_Detalle.Into("Detalle_Tipo_Alerta_Nombre", New TValue(Drw("Detalle_Tipo_Alerta_Nombre")))
                    Insert_Detalle.Into("Detalle_Tipo_Alerta_Prioridad", New TValue(Drw("Detalle_Tipo_Alerta_Prioridad")))
                    If Not Insert_Detalle.Execute() Then
                        ' The prefix here is "Alerta" while the catch below uses "Alertas"; a log
                        ' search for either failure needs both texts.
                        _MsgError = "Alerta " & Insert_Detalle.MSG_Error & " " & Insert_Detalle.SQL
                        Return False
                    End If
                Next
            End If
            Return True
        Catch ex As Exception
            _MsgError = "Alertas " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Stores serial-number rows from the "Serie" table in Ticket_Detalle_Serie. Unlike the two
    ''' methods above, the TInsert and counter are created only when the table exists, so an absent
    ''' table costs no allocation.
    ''' </summary>
    Protected Function Insertar_Detalle_Serie() As Boolean
        Try
            If _Data.Tables.Contains("Serie") Then
                Dim Insert_Detalle As New TInsert(_Transaccion.Conexion)
                Dim Drw As DataRow
                Dim Contador As Integer = 0
                For Each Drw In _Data.Tables("Serie").Rows
                    Insert_Detalle.Clear()
                    Contador += 1
                    Insert_Detalle.Table = "Ticket_Detalle_Serie"
                    Insert_Detalle.Into("Emp_id", New TValue(Drw("Emp_Id")))
                    Insert_Detalle.Into("TipoDoc_id", New TValue(Drw("TipoDoc_id")))
                    Insert_Detalle.Into("Suc_id", New TValue(Drw("Suc_Id")))
                    Insert_Detalle.Into("Caja_id", New TValue(Drw("Caja_Id")))
                    Insert_Detalle.Into("Factura_id", New TValue(Drw("Factura_Id")))
                    Insert_Detalle.Into("Articulo_id", New TValue(Drw("Articulo_id")))
                    ' Contador gives the Nth serial row of this call Detalle_ID N, for example 1
                    ' and 2 for an item sold with two serials.
                    Insert_Detalle.Into("Detalle_ID", New TValue(Contador))
                    ' The source columns Serie, Fecha, Devuelto, Fecha_Dev and DiasGarantia map to
                    ' the Detalle_-prefixed targets. A null return date is inserted as DBNull
                    ' rather than replaced.
                    Insert_Detalle.Into("Detalle_Serie", New TValue(Drw("Serie")))
                    Insert_Detalle.Into("Detalle_Fecha", New TValue(Drw("Fecha")))
                    Insert_Detalle.Into("Detalle_Devuelto", New TValue(Drw("Devuelto")))
                    Insert_Detalle.Into("Detalle_Fecha_Dev", New TValue(Drw("Fecha_Dev")))
                    Insert_Detalle.Into("Detalle_DiasGarantia", New TValue(Drw("DiasGarantia")))
                    If Not Insert_Detalle.Execute() Then
                        _MsgError = "Series " & Insert_Detalle.MSG_Error & " " & Insert_Detalle.SQL
                        Return False
                    End If
                Next
            End If
            Return True
        Catch ex As Exception
            _MsgError = "Series " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the "Observaciones" rows into Ticket_Detalle_Observacion. No Detalle_Id is generated
    ''' here; each row supplies its own identifying columns (GrupoObs_Id, Observ_Id,
    ''' Observ_Custom_Id) along with the invoice keys.
    ''' </summary>
    Protected Function Insertar_Observaciones() As Boolean
        Try
            If _Data.Tables.Contains("Observaciones") Then
                Dim Insert_Detalle As New TInsert(_Transaccion.Conexion)
                Dim Drw As DataRow
                For Each Drw In _Data.Tables("Observaciones").Rows
                    Insert_Detalle.Clear()
                    Insert_Detalle.Table = "Ticket_Detalle_Observacion"
                    Insert_Detalle.Into("Emp_Id", New TValue(Drw("Emp_Id")))
                    Insert_Detalle.Into("TipoDoc_Id", New TValue(Drw("TipoDoc_Id")))
                    Insert_Detalle.Into("Suc_Id", New TValue(Drw("Suc_Id")))
                    Insert_Detalle.Into("Caja_Id", New TValue(Drw("Caja_Id")))
                    Insert_Detalle.Into("Factura_Id", New TValue(Drw("Factura_Id")))
                    Insert_Detalle.Into("GrupoObs_Id", New TValue(Drw("GrupoObs_Id")))
                    Insert_Detalle.Into("Observ_Id", New TValue(Drw("Observ_Id")))
                    Insert_Detalle.Into("Observ_Custom_Id", New TValue(Drw("Observ_Custom_Id")))
                    Insert_Detalle.Into("FacObs_Valor", New TValue(Drw("FacObs_Valor")))
                    Insert_Detalle.Into("FacObs_Nombre", New TValue(Drw("FacObs_Nombre")))
                    ' The update date is taken from the source row, unlike
                    ' Insertar_Detalle_Patrocinador, which stamps the current time.
                    Insert_Detalle.Into("FacObs_Fec_Actualizacion", New TValue(Drw("FacObs_Fec_Actualizacion")))
                    Insert_Detalle.Into("GrupoObs_Tipo", New TValue(Drw("GrupoObs_Tipo")))
                    If Not Insert_Detalle.Execute() Then
                        _MsgError = "Observaciones " & Insert_Detalle.MSG_Error & " " & Insert_Detalle.SQL
                        Return False
                    End If
                Next
            End If
            Return True
        Catch ex As Exception
            _MsgError = "Observaciones " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes coupon discounts from "CuponDescuento" into Ticket_Detalle_Cupon. This method
    ''' requires _Cols to be loaded before it is called.
    ''' </summary>
    Protected Function Insertar_Detalle_Cupon() As Boolean
        Try
            If _Data.Tables.Contains("CuponDescuento") Then
                Dim Insert_Detalle As New TInsert(_Transaccion.Conexion)
                Dim Drw As DataRow
                Dim Contador As Integer = 0
                For Each Drw In _Data.Tables("CuponDescuento").Rows
                    Insert_Detalle.Clear()
                    Contador += 1
                    Insert_Detalle.Table = "Ticket_Detalle_Cupon"
                    ' Unlike the other methods, the invoice key comes from _Cols and not from the
                    ' row. Every coupon row is therefore attached to the invoice currently held in
                    ' _Cols, whatever key values the source row carries.
                    Insert_Detalle.Into("Emp_Id", New TValue(_Cols.Emp_Id))
                    Insert_Detalle.Into("TipoDoc_id", New TValue(_Cols.TipoDoc_id))
                    Insert_Detalle.Into("Suc_Id", New TValue(_Cols.Suc_Id))
                    Insert_Detalle.Into("Caja_Id", New TValue(_Cols.Caja_Id))
                    Insert_Detalle.Into("Factura_Id", New TValue(_Cols.Factura_Id))
                    ' Numbering restarts at 1 for each call, so two coupon rows produce Detalle_Id
                    ' 1 and 2.
                    Insert_Detalle.Into("Detalle_Id", New TValue(Contador))
                    Insert_Detalle.Into("Articulo_Id", New TValue(Drw("Articulo_Id")))
                    Insert_Detalle.Into("Promocion_Cupon_Id", New TValue(Drw("Promocion_Cupon_Id")))
                    Insert_Detalle.Into("Promocion_Nombre", New TValue(Drw("Promocion_Nombre")))
                    Insert_Detalle.Into("Promocion_Cupon_Tipo", New TValue(Drw("Promocion_Cupon_Tipo")))
                    Insert_Detalle.Into("Promocion_Cupon_Descuento", New TValue(Drw("Promocion_Cupon_Descuento")))
                    Insert_Detalle.Into("Promocion_Cupon_Porcentaje", New TValue(Drw("Promocion_Cupon_Porcentaje")))
                    Insert_Detalle.Into("Promocion_Cupon_Monto", New TValue(Drw("Promocion_Cupon_Monto")))
                    Insert_Detalle.Into("Promocion_Cupon_Piezas_Base", New TValue(Drw("Promocion_Cupon_Piezas_Base")))
                    Insert_Detalle.Into("Promocion_Cupon_Piezas_Nocobradas", New TValue(Drw("Promocion_Cupon_Piezas_Nocobradas")))
                    ' The row's plain Monto column is stored as Detalle_Cupon_Monto, separate from
                    ' Promocion_Cupon_Monto copied just above.
                    Insert_Detalle.Into("Detalle_Cupon_Monto", New TValue(Drw("Monto")))
                    If Not Insert_Detalle.Execute() Then
                        ' On failure the message includes the SQL text, and the loop ends without
                        ' touching rows already inserted.
                        _MsgError = "CuponDescuento " & Insert_Detalle.MSG_Error & " " & Insert_Detalle.SQL
                        Return False
                    End If
                Next
            End If
            Return True
        Catch ex As Exception
            ' The catch prefix "CuponesPromociones" differs from the "CuponDescuento" prefix used
            ' for a failed Execute.
            _MsgError = "CuponesPromociones " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies "Promocion" rows into Ticket_Detalle_Promocion with Detalle_Id counted from 1 in this
    ''' call. The row's Tipo, Nombre and Precio columns map to the Promocion_-prefixed targets, and
    ''' Promocion_Cantidad maps across by the same name.
    ''' </summary>
    Protected Function Insertar_Detalle_Promocion() As Boolean
        Try
            Dim Drw As DataRow
            Dim Contador As Integer = 0
            Dim Insert_Detalle As New TInsert(_Transaccion.Conexion)
            If _Data.Tables.Contains("Promocion") Then
                For Each Drw In _Data.Tables("Promocion").Rows
                    Insert_Detalle.Clear()
                    Contador += 1
                    Insert_Detalle.Table = "Ticket_Detalle_Promocion"
                    Insert_Detalle.Into("Emp_Id", New TValue(Drw("Emp_Id")))
                    Insert_Detalle.Into("TipoDoc_id", New TValue(Drw("TipoDoc_id")))
                    Insert_Detalle.Into("Suc_Id", New TValue(Drw("Suc_Id")))
                    Insert_Detalle.Into("Caja_Id", New TValue(Drw("Caja_Id")))
                    Insert_Detalle.Into("Factura_Id", New TValue(Drw("Factura_Id")))
                    Insert_Detalle.Into("Detalle_Id", New TValue(Contador))
                    Insert_Detalle.Into("Articulo_Id", New TValue(Drw("Articulo_Id")))
                    Insert_Detalle.Into("Promocion_Tipo", New TValue(Drw("Tipo")))
                    Insert_Detalle.Into("Promocion_Id", New TValue(Drw("Promocion_Id")))
                    Insert_Detalle.Into("Promocion_Nombre", New TValue(Drw("Nombre")))
                    Insert_Detalle.Into("Promocion_Precio", New TValue(Drw("Precio")))
                    Insert_Detalle.Into("Promocion_Cantidad", New TValue(Drw("Promocion_Cantidad")))
                    If Not Insert_Detalle.Execute() Then
                        ' Error prefix "Promociones" on a failed insert versus "Promocion" in the
                        ' catch below.
                        _MsgError = "Promociones " & Insert_Detalle.MSG_Error & " " & Insert_Detalle.SQL
                        Return False
                    End If
                Next
            End If
            Return True
        Catch ex As Exception
            _MsgError = "Promocion " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes sponsor-promotion rows from "Patrocinador" into Ticket_Patrocinador. The invoice keys
    ''' are read from each row, and Detalle_Id is numbered from 1 per call.
    ''' </summary>
    Protected Function Insertar_Detalle_Patrocinador() As Boolean
        Try
            Dim Drw As DataRow
            Dim Contador As Integer = 0
            Dim Insert_Detalle As New TInsert(_Transaccion.Conexion)
            If _Data.Tables.Contains("Patrocinador") Then
                For Each Drw In _Data.Tables("Patrocinador").Rows
                    Insert_Detalle.Clear()
                    Contador += 1
                    Insert_Detalle.Table = "Ticket_Patrocinador"
                    Insert_Detalle.Into("Emp_Id", New TValue(Drw("Emp_Id")))
                    Insert_Detalle.Into("TipoDoc_id", New TValue(Drw("TipoDoc_id")))
                    Insert_Detalle.Into("Suc_Id", New TValue(Drw("Suc_Id")))
                    Insert_Detalle.Into("Caja_Id", New TValue(Drw("Caja_Id")))
                    Insert_Detalle.Into("Factura_Id", New TValue(Drw("Factura_Id")))
                    Insert_Detalle.Into("Detalle_Id", New TValue(Contador))
                    Insert_Detalle.Into("Promocion_Id", New TValue(Drw("Promocion_Id")))
                    Insert_Detalle.Into("Promocion_Cant_Cupones", New TValue(Drw("Promocion_Cant_Cupones")))
                    Insert_Detalle.Into("Promocion_Cant_Patrocinadores", New TValue(Drw("Promocion_Cant_Patrocinadores")))
                    Insert_Detalle.Into("Promocion_Limite_Cupones", New TValue(Drw("Promocion_Limite_Cupones")))
                    ' The update timestamp is the local clock at the moment each row is built, not
                    ' a value from the source row. Rows written in one call can therefore carry
                    ' slightly different times.
                    Insert_Detalle.Into("Promocion_Fec_Actualizacion", New TValue(Now))
                    ' As in the other methods, the first failed insert ends the loop and returns
                    ' False with the SQL appended. Earlier sponsor rows from this call stay
                    ' written.
                    If Not Insert_Detalle.Execute() Then
                        _MsgError = "Promocion Patrocinador " & Insert_Detalle.MSG_Error & " " & Insert_Detalle.SQL
                        Return False
                    End If
                Next
            End If
            Return True
        Catch ex As Exception
            ' Exceptions such as a missing source column or a failed conversion inside TValue land
            ' here with the same prefix as a failed Execute.
            _MsgError = "Promocion Patrocinador " & ex.Message
            Return False
        End Try
    End Function

End Class
