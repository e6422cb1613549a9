' Writes the line-level records of a return: each detail row, tax row, discount row and service
' row goes into its Ticket_Detalle table under the return's own number _Dev_Id, and each detail
' row also queues inventory movements. Each method walks one table of _Data, numbers rows from 1
' where the target has a Detalle_Id, and runs its inserts on the shared _Transaccion.Conexion.
' _Dev_Id, _TipoDoc_Id, _Cols.Fecha and the _Data tables must be filled before these run. Each
' method stops at the first failed insert, leaves the message in _MsgError and returns False,
' without undoing rows already written.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Parametros
Imports WELVAVEX.CuentasXCobrar
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Seguridad
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.Inventario
Imports System.Xml.Serialization
Imports System.Drawing.Imaging
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports NReco.PdfGenerator
Imports Neodynamic.WinControls.BarcodeProfessional
Imports System.Net.Mail
Imports System.Security.Cryptography
Imports WELVAVEX.Asientos
Imports WELVAVEX.InterfazConta

Partial Public Class TDevolucion : Inherits WELVAVEX.AccesoTablas.TManagerTable
#Region "Campos"

#End Region

#Region "Funciones"

    ''' <summary>
    ''' Inserts one Ticket_Detalle row for each Detalle row, followed by a queue entry that returns
    ''' the goods to that row's bodega. When the header's TipoDoc_Factura is 2, a second entry goes
    ''' to bodega 2, and apartados on the invoice may be cancelled. DRCabDoc is the first row of
    ''' Devolucion, so an empty table throws and ends in the Catch with False.
    ''' </summary>
    Protected Function Insertar_Detalle() As Boolean
        Try
            Dim DRCabDoc As DataRow = _Data.Tables("Devolucion").Rows(0)
            _ParamSuc = New Welvavex.Parametros.TParametrosSucursal(_Transaccion.Conexion)
            ' The counter is local, so line numbers restart at 1 on every call and follow the
            ' order of the Detalle rows.
            Dim Detalle_Id As Integer = 0
            Dim Insert As New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)
            Dim Update As New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)
            Dim ColaInventario As New WELVAVEX.Inventario.TColaInventario(_Transaccion.Conexion)
            For Each dr As DataRow In _Data.Tables("Detalle").Rows
                Insert.Clear()
                Detalle_Id = Detalle_Id + 1
                Insert.Table = "Ticket_Detalle"
                Insert.Into("Emp_Id", dr("Emp_Id"))
                Insert.Into("TipoDoc_id", _TipoDoc_Id)
                Insert.Into("Suc_Id", dr("Suc_Id"))
                Insert.Into("Caja_Id", dr("Caja_Id"))
                Insert.Into("Factura_Id", _Dev_Id)
                Insert.Into("Detalle_Id", Detalle_Id)
                Insert.Into("Articulo_Id", dr("Articulo_Id"))
                Insert.Into("Bodega_Id", dr("Bodega_Id"))
                Insert.Into("Detalle_Fecha", _Cols.Fecha)
                ' When the row's Factura_Id is -1 the quantity comes from Cantidad_Dev, otherwise
                ' from Cantidad; either way it is stored negated, so 3 returned units are written
                ' as -3.
                If dr("Factura_Id") = -1 Then
                    Insert.Into("Detalle_Cantidad", dr("Cantidad_Dev") * -1)
                Else
                    Insert.Into("Detalle_Cantidad", dr("Cantidad") * -1)
                End If
                Insert.Into("Detalle_Saldo", 0)
                Insert.Into("Detalle_Costo_Unitario", dr("Costo_Unitario"))
                Insert.Into("Detalle_Precio_Unitario", dr("Precio_Unitario"))
                Insert.Into("Detalle_Descuento_Monto", dr("Descuento_Monto"))
                Insert.Into("Detalle_Descuento_Porc", dr("Descuento_Porc"))
                Insert.Into("Detalle_Impuesto_Monto", dr("Impuesto_Monto"))
                Insert.Into("Detalle_Impuesto_Porc", dr("Impuesto_Porc"))
                Insert.Into("Detalle_Gasto_Monto", dr("Gasto_Monto"))
                Insert.Into("Detalle_Puntaje", dr("Puntaje"))
                Insert.Into("Detalle_Total", dr("Total"))
                Insert.Into("Detalle_AcumMonedero", dr("AcumMonedero"))
                Insert.Into("Detalle_PorcMonedero", dr("PorcMonedero"))
                Insert.Into("Detalle_Regalo", dr("Regalo"))

                Insert.Into("Detalle_Costo_Unitario_Dolar", dr("Costo_Unitario_Dolar"))
                Insert.Into("Detalle_Tipo_Cambio", dr("Tipo_Cambio"))
                Insert.Into("Detalle_Articulo_Nombre", dr("Articulo_Nombre"))

                Insert.Into("Detalle_Unidad_Simbolo", dr("Unidad_Simbolo"))
                Insert.Into("Detalle_Peso_Total", dr("Peso_Total"))


                'Nuevos campos de detalle
                Insert.Into("Detalle_Manejo_Costo", dr("Manejo_Costo"))
                Insert.Into("Detalle_Costo_Fact", dr("Costo_Fact"))
                Insert.Into("Detalle_Desc_Financiero_Porc", dr("Desc_Financiero_Porc"))
                Insert.Into("Detalle_Desc_Financiero_Monto", dr("Desc_Financiero_Monto"))
                Insert.Into("Detalle_Comision_Adm_Seguro", dr("Comision_Adm_Seguro"))

                Insert.Into("Detalle_Venta_Extraordinaria", dr("Venta_Extraordinaria"))

                ' On failure the message includes the generated SQL, and no queue entry is created
                ' for that row.
                If Not Insert.Execute() Then
                    _MsgError = "Detalle " + Insert.MSG_Error + " " + Insert.SQL
                    Return False
                End If
                ' Col is reused across rows and is reset with Initialize before it is refilled.
                ColaInventario.Col.Initialize()
                ColaInventario.Col.Emp_id = dr("Emp_Id")
                ColaInventario.Col.Suc_id = dr("Suc_Id")
                ColaInventario.Col.Caja_id = dr("Caja_Id")
                ColaInventario.Col.Bodega_id = dr("Bodega_Id")
                ColaInventario.Col.Articulo_id = dr("Articulo_Id")
                ColaInventario.Col.Operacion = WELVAVEX.AccesoTablas.TTipo_Operacion.DevolucionIngresoInventario
                If dr("Factura_Id") = -1 Then
                    ' Math.Abs makes the queued quantity positive whatever sign the column holds:
                    ' a Cantidad of 3 or -3 both queue 3, while the detail row above stores -3 or
                    ' 3.
                    ColaInventario.Col.Cantidad = Math.Abs(dr("Cantidad_Dev"))
                Else
                    ColaInventario.Col.Cantidad = Math.Abs(dr("Cantidad"))
                End If
                ' Gross and net cost both take the unit cost, so this entry carries no difference
                ' between them.
                ColaInventario.Col.Costo_Bruto = dr("Costo_Unitario")
                ColaInventario.Col.Costo_Neto = dr("Costo_Unitario")
                ColaInventario.Col.Documento_Tipo = TipoFactura
                ColaInventario.Col.Documento_id = _Dev_Id
                ' Example: Precio_Unitario 100 and Descuento_Monto 15 give 85.
                ColaInventario.Col.Precio_con_Descuento = dr("Precio_Unitario") - dr("Descuento_Monto")
                ' The user comes from the Encabezado table, which is a different table from the
                ' Devolucion header held in DRCabDoc.
                ColaInventario.Col.Usuario_Id_Aplica = _Data.Tables("Encabezado").Rows(0).Item("Usuario_Id")

                If Not ColaInventario.Insert Then
                    _MsgError = "Insertar en cola " + ColaInventario.MSG_Error
                    Return False
                Else
                    ' This runs only after the first queue insert succeeds, and only when the
                    ' header's TipoDoc_Factura equals 2.
                    If (DRCabDoc.Item("TipoDoc_Factura") = 2) Then
                        'En la bodega 2, comienzo vacio y los apartados disponibles, varian según las devoluciones que retornan a Existencia segun el número de devolucion
                        ColaInventario.Clear()
                        ColaInventario.Col.Emp_id = dr("Emp_Id")
                        ColaInventario.Col.Suc_id = dr("Suc_Id")
                        ColaInventario.Col.Bodega_id = 2
                        ColaInventario.Col.Articulo_id = dr("Articulo_Id")
                        ColaInventario.Col.Operacion = TTipo_Operacion.DevolucionIngresoExistencia
                        If dr("Factura_Id") = -1 Then
                            ' The quantity is negated and keeps its fraction:
                            ' 2.5 gives -2.5, as the first entry keeps 2.5.
                            ColaInventario.Col.Cantidad = CDec(dr("Cantidad_Dev")) * -1
                        Else
                            ColaInventario.Col.Cantidad = CDec(dr("Cantidad")) * -1
                        End If
                        ColaInventario.Col.Documento_Tipo = TipoFactura
                        ColaInventario.Col.Documento_id = _Dev_Id
                        ColaInventario.Col.Precio_con_Descuento = dr("Precio_Unitario") - dr("Descuento_Monto")
                        ColaInventario.Col.Usuario_Id_Aplica = _Data.Tables("Encabezado").Rows(0).Item("Usuario_Id")

                        If Not ColaInventario.Insert Then
                            _MsgError = "Insertar en cola " + ColaInventario.MSG_Error
                            Return False
                        End If

                        'Liberación de apartados asociados a la devolución
                        If Sincronizacion Then
                            Dim Apartado As New TApartadoEncabezado(_Transaccion.Conexion)
                            Apartado.Col.Emp_Id = dr("Emp_Id")
                            Apartado.Col.TipoDoc_id = DRCabDoc.Item("TipoDoc_Factura")
                            Apartado.Col.Suc_Id = DRCabDoc.Item("Suc_Factura")
                            Apartado.Col.Caja_Id = DRCabDoc.Item("Caja_Factura")
                            Apartado.Col.Factura_Id = DRCabDoc.Item("Factura_Id")
                            ' A failed cancellation ends the loop and passes on the apartado's
                            ' message; rows and queue entries already inserted stay in place.
                            If Not Apartado.Anulacion(False) Then
                                _MsgError = Apartado.MSG_Error
                                Return False
                            End If
                        End If
                    End If

                End If
            Next
            Return True
        Catch ex As Exception
            ' Any exception, including a table or column missing from _Data, is logged through
            ' Save_Msg and turned into a False result.
            WELVAVEX.MENSAJES.Metodos.Save_Msg(ex)
            _MsgError = "Detalle " + ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes one Ticket_Detalle_Impuestos row for each Impuestos row, under _Dev_Id and
    ''' _TipoDoc_Id. Its Detalle_Id counts tax rows on their own, so it can differ from the article
    ''' line's Detalle_Id when an article carries several taxes; Articulo_Id is stored alongside.
    ''' </summary>
    Protected Function Insertar_Detalle_Impuestos() As Boolean
        Try
            Dim Detalle_Id As Integer = 0
            Dim Insert As New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)
            For Each dr As DataRow In _Data.Tables("Impuestos").Rows
                Insert.Clear()
                Detalle_Id = Detalle_Id + 1
                Insert.Table = "Ticket_Detalle_Impuestos"
                Insert.Into("Emp_Id", dr("Emp_Id"))
                Insert.Into("TipoDoc_id", _TipoDoc_Id)
                Insert.Into("Suc_Id", dr("Suc_Id"))
                Insert.Into("Caja_Id", dr("Caja_Id"))
                Insert.Into("Factura_Id", _Dev_Id)
                Insert.Into("Detalle_Id", Detalle_Id)
                Insert.Into("Articulo_Id", dr("Articulo_Id"))
                Insert.Into("Impuesto_Id", dr("Impuesto_Id"))
                Insert.Into("Impuesto_Porc", dr("Porc"))
                ' The inner Catch discards any error from these four fields. If a column such as
                ' Porc_Original is absent, the fields added before it stay, and the insert still
                ' runs without the rest.
                Try
                    Insert.Into("Impuesto_Cant", dr("Cant"))
                    ' The price is negated like the detail quantity, while Cant is copied as it
                    ' is.
                    Insert.Into("Impuesto_Precio", dr("Precio") * -1)
                    Insert.Into("Impuesto_Porc_Original", dr("Porc_Original"))
                    Insert.Into("Impuesto_Porc_Exoneracion", dr("Porc_Exoneracion"))
                Catch : End Try

                If Not Insert.Execute() Then
                    _MsgError = "Impuestos " + Insert.MSG_Error + " " + Insert.SQL
                    Return False
                End If
            Next
            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(ex)
            _MsgError = "impuestos " + ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes one Ticket_Detalle_Descuento row for each Descuento row. TipoDoc_id comes from each
    ''' row rather than from _TipoDoc_Id as in the detail and tax inserts, while Factura_Id is still
    ''' _Dev_Id.
    ''' </summary>
    Protected Function Insertar_Detalle_Descuento() As Boolean
        Try
            Dim Detalle_Id As Integer = 0
            Dim Insert As New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)
            For Each dr As DataRow In _Data.Tables("Descuento").Rows
                Insert.Clear()
                Detalle_Id = Detalle_Id + 1
                Insert.Table = "Ticket_Detalle_Descuento"
                Insert.Into("Emp_Id", dr("Emp_Id"))
                Insert.Into("TipoDoc_id", dr("TipoDoc_id"))
                Insert.Into("Suc_Id", dr("Suc_Id"))
                Insert.Into("Caja_Id", dr("Caja_Id"))
                Insert.Into("Factura_Id", _Dev_Id)
                Insert.Into("Detalle_Id", Detalle_Id)
                Insert.Into("Articulo_Id", dr("Articulo_Id"))
                Insert.Into("Descuento_Id", dr("Descuento_Id"))
                Insert.Into("Descuento_Nombre", dr("Nombre"))
                ' Example: a Monto of 12.5 is stored as -12.5, and Porcentaje keeps its sign.
                Insert.Into("Descuento_Monto", dr("Monto") * -1)
                Insert.Into("Descuento_Porcentaje", dr("Porcentaje"))
                Insert.Into("Descuento_Origen", dr("Origen"))
                If Not Insert.Execute() Then
                    _MsgError = "Descuentos " + Insert.MSG_Error + " " + Insert.SQL
                    Return False
                End If
            Next
            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(ex)
            _MsgError = "Descuento " + ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes one Ticket_Detalle_Servicio row for each row of an optional Servicios table; without
    ''' that table it writes nothing and returns True. These rows carry no Detalle_Id, and Monto,
    ''' impuesto and Total are stored without a sign change.
    ''' </summary>
    Protected Function Insertar_Detalle_Servicio() As Boolean
        Try
            Dim Detalle_Id As Integer = 0
            Dim Insert As New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)
            If _Data.Tables.Contains("Servicios") Then
                For Each dr As DataRow In _Data.Tables("Servicios").Rows
                    Insert.Clear()
                    Detalle_Id = Detalle_Id + 1
                    Insert.Table = "Ticket_Detalle_Servicio"
                    Insert.Into("Emp_Id", dr("Emp_Id"))
                    Insert.Into("TipoDoc_id", dr("TipoDoc_id"))
                    Insert.Into("Suc_Id", dr("Suc_Id"))
                    Insert.Into("Caja_Id", dr("Caja_Id"))
                    Insert.Into("Factura_Id", _Dev_Id)
                    Insert.Into("Servicio_Id", dr("Servicio_Id"))
                    Insert.Into("Detalle_Monto", dr("Monto"))
                    Insert.Into("Detalle_Impuesto", dr("impuesto"))
                    Insert.Into("Detalle_Total", dr("Total"))

                    If Not Insert.Execute() Then
                        _MsgError = "Servicios " + Insert.MSG_Error + " " + Insert.SQL
                        Return False
                    End If
                Next
            End If
            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(ex)
            _MsgError = "Servicios " + ex.Message
            Return False
        End Try
    End Function

#End Region

End Class
