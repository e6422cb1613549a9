' Writes the child rows of a prefactura or proforma into detail tables, one insert per row of the
' matching DataTable in _Data. Each method builds a TInsert on the connection of _Transaccion. It
' sets the keys Emp_Id and Suc_Id from _Cols, adds the document key, then copies that row's
' values. Most methods number rows with a Detalle_Id counter that starts at 1 on each call. When
' Execute fails, the method throws the insert's error text. All except Insertar_Patrocinador catch
' it, store the message in _MsgError and return False. Because _Transaccion, _Data and _Cols are
' shared, they must be set before any of these is called.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Comunicacion
Imports WELVAVEX.Parametros
Imports WELVAVEX.Seguridad
Imports WELVAVEX.Inventario
Imports WELVAVEX.Facturacion
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.FacturacionElectronica
Imports WELVAVEX.Catalogos
Imports System.Xml.Serialization
Imports System.ServiceModel
Imports Ld.CLiente
Imports WELVAVEX.MENSAJES
Imports System.Data.SqlClient


Partial Public Class TPrefacProforma
    Inherits TManagerTable

    ''' <summary>
    ''' Inserts only discount rows whose Porcentaje is above 0. vDetalle grows only for inserted
    ''' rows, so Detalle_Id has no gaps: rows with percentages 5, 0 and 10 get Detalle_Id 1 and 2.
    ''' </summary>
    Protected Function Insertar_Descuentos() As Boolean
        Try
            Dim Inserta As New TInsert(Me._Transaccion.Conexion)
            Dim oDr As DataRow = Nothing
            Dim vDetalle As Integer = 0
            For Each oDr In Me._Data.Tables("Descuentos").Rows
                If oDr("Porcentaje") > 0 Then
                    vDetalle = vDetalle + 1
                    ' Clearing at the top of each pass gives every row an empty column list, so
                    ' values from the previous row cannot carry over.
                    Inserta.Clear()
                    ' The table name comes from the enum member's name, so Tipo Prefactura targets
                    ' PV_Prefactura_Detalle_Descuento. Renaming an enum member changes the table
                    ' that is written.
                    Inserta.Table = "PV_" & _Cols.Tipo.ToString & "_Detalle_Descuento"
                    Inserta.Into("Emp_Id", _Cols.Emp_Id)
                    Inserta.Into("Suc_Id", _Cols.Suc_Id)
                    If _Cols.Tipo = tipoFactura.Prefactura Then
                        Inserta.Into("Prefactura_Id", _Cols.Prefactura_Id)
                    Else
                        ' For any Tipo other than Prefactura, the same _Cols.Prefactura_Id value
                        ' is stored in the Proforma_Id column.
                        Inserta.Into("Proforma_Id", _Cols.Prefactura_Id)
                    End If
                    Inserta.Into("Detalle_Id", vDetalle)
                    Inserta.Into("Articulo_Id", oDr("Articulo_Id"))
                    Inserta.Into("Descuento_Id", oDr("Descuento_Id"))
                    Inserta.Into("Descuento_Nombre", oDr("Nombre"))
                    Inserta.Into("Descuento_Monto", oDr("Monto"))
                    Inserta.Into("Descuento_Porcentaje", oDr("Porcentaje"))
                    If Inserta.Execute Then
                        Inserta.Clear()
                    Else
                        ' Throwing jumps to the Catch and ends the loop. Rows already executed in
                        ' this call are not removed here.
                        Throw New Exception(Inserta.MSG_Error)
                    End If
                End If
            Next
            Return True
        Catch Ex As Exception
            Me._MsgError = Ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Every tax row is inserted with no filter, so Detalle_Id is simply the row's position: 1 to n
    ''' in table order.
    ''' </summary>
    Protected Function Insertar_Impuestos() As Boolean
        Try
            Dim Inserta As New TInsert(Me._Transaccion.Conexion)
            Dim oDr As DataRow = Nothing
            Dim vDetalle As Integer = 0
            For Each oDr In Me._Data.Tables("Impuestos").Rows
                vDetalle = vDetalle + 1
                Inserta.Clear()
                Inserta.Table = "PV_" & _Cols.Tipo.ToString & "_Detalle_Impuestos"
                Inserta.Into("Emp_Id", _Cols.Emp_Id)
                Inserta.Into("Suc_Id", _Cols.Suc_Id)
                If _Cols.Tipo = tipoFactura.Prefactura Then
                    Inserta.Into("Prefactura_Id", _Cols.Prefactura_Id)
                Else
                    Inserta.Into("Proforma_Id", _Cols.Prefactura_Id)
                End If
                Inserta.Into("Detalle_Id", vDetalle)
                Inserta.Into("Articulo_Id", oDr("Articulo_Id"))
                Inserta.Into("Impuesto_Id", oDr("Impuesto_Id"))
                ' The current, original and exoneration percentages are copied as they are;
                ' nothing is computed here.
                Inserta.Into("Impuesto_Porc", oDr("Porc"))
                Inserta.Into("Impuesto_Porc_Original", oDr("Porc_Original"))
                Inserta.Into("Impuesto_Porc_Exoneracion", oDr("Porc_Exoneracion"))
                If Inserta.Execute Then
                    Inserta.Clear()
                Else
                    Throw New Exception(Inserta.MSG_Error)
                End If
            Next
            Return True
        Catch Ex As Exception
            Me._MsgError = Ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes the expense lines for each article. Tax percent and tax amount are always stored as
    ''' 0, and Detalle_Total is copied from the row's Total rather than recomputed from quantity and
    ''' unit price.
    ''' </summary>
    Protected Function Insertar_Articulo_Gasto() As Boolean
        Try
            Dim Inserta As New TInsert(Me._Transaccion.Conexion)
            Dim oDr As DataRow = Nothing
            Dim vDetalle As Integer = 0
            For Each oDr In Me._Data.Tables("Articulo_Gasto").Rows
                vDetalle = vDetalle + 1
                Inserta.Clear()
                Inserta.Table = "PV_" & _Cols.Tipo.ToString & "_Detalle_Gasto_Articulo"
                Inserta.Into("Emp_Id", _Cols.Emp_Id)
                Inserta.Into("Suc_Id", _Cols.Suc_Id)
                If _Cols.Tipo = tipoFactura.Prefactura Then
                    Inserta.Into("Prefactura_Id", _Cols.Prefactura_Id)
                Else
                    Inserta.Into("Proforma_Id", _Cols.Prefactura_Id)
                End If
                Inserta.Into("Detalle_Id", vDetalle)
                Inserta.Into("Articulo_Id", oDr("Articulo_Id"))
                ' The source column is read as Gasto_ID while the target column is Gasto_Id.
                Inserta.Into("Gasto_Id", oDr("Gasto_ID"))
                Inserta.Into("Detalle_Cantidad", oDr("Cantidad"))
                Inserta.Into("Detalle_Precio_Unitario", oDr("Precio_Unitario"))
                Inserta.Into("Detalle_Impuesto_Porc", 0)
                Inserta.Into("Detalle_Impuesto_Monto", 0)
                Inserta.Into("Detalle_Total", oDr("Total"))
                If Inserta.Execute Then
                    Inserta.Clear()
                Else
                    Throw New Exception(Inserta.MSG_Error)
                End If
            Next
            Return True
        Catch Ex As Exception
            Me._MsgError = Ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The target table is PV_&lt;Tipo&gt;_Gasto, without the Detalle part used by the other
    ''' tables. Valor, Monto, Impuesto and Total are copied straight from each row.
    ''' </summary>
    Protected Function Insertar_Gasto() As Boolean
        Try
            Dim Inserta As New TInsert(Me._Transaccion.Conexion)
            Dim oDr As DataRow = Nothing
            Dim vDetalle As Integer = 0
            For Each oDr In Me._Data.Tables("Gasto").Rows
                vDetalle = vDetalle + 1
                Inserta.Clear()
                Inserta.Table = "PV_" & _Cols.Tipo.ToString & "_Gasto"
                Inserta.Into("Emp_Id", _Cols.Emp_Id)
                Inserta.Into("Suc_Id", _Cols.Suc_Id)
                If _Cols.Tipo = tipoFactura.Prefactura Then
                    Inserta.Into("Prefactura_Id", _Cols.Prefactura_Id)
                Else
                    Inserta.Into("Proforma_Id", _Cols.Prefactura_Id)
                End If
                Inserta.Into("Detalle_Id", vDetalle)
                Inserta.Into("Articulo_Id", oDr("Articulo_Id"))
                Inserta.Into("Gasto_Id", oDr("Gasto_ID"))
                Inserta.Into("Gasto_Valor", oDr("Valor"))
                Inserta.Into("Gasto_Monto", oDr("Monto"))
                Inserta.Into("Gasto_Impuesto", oDr("Impuesto"))
                Inserta.Into("Gasto_Total", oDr("Total"))
                If Inserta.Execute Then
                    Inserta.Clear()
                Else
                    Throw New Exception(Inserta.MSG_Error)
                End If
            Next
            Return True
        Catch Ex As Exception
            Me._MsgError = Ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserts every promotion row with a sequential Detalle_Id. Tipo, Id, Nombre and Precio are
    ''' copied into Promocion_ columns.
    ''' </summary>
    Protected Function Insertar_Promociones() As Boolean
        Try
            Dim Inserta As New TInsert(Me._Transaccion.Conexion)
            Dim oDr As DataRow = Nothing
            Dim vDetalle As Integer = 0
            For Each oDr In Me._Data.Tables("Promociones").Rows
                vDetalle = vDetalle + 1
                Inserta.Clear()
                Inserta.Table = "PV_" & _Cols.Tipo.ToString & "_Detalle_Promocion"
                Inserta.Into("Emp_Id", _Cols.Emp_Id)
                Inserta.Into("Suc_Id", _Cols.Suc_Id)
                If _Cols.Tipo = TipoFactura.Prefactura Then
                    Inserta.Into("Prefactura_Id", _Cols.Prefactura_Id)
                Else
                    Inserta.Into("Proforma_Id", _Cols.Prefactura_Id)
                End If
                Inserta.Into("Detalle_Id", vDetalle)
                Inserta.Into("Articulo_Id", oDr("Articulo_Id"))
                ' The source column Tipo belongs to the promotion row and is unrelated to
                ' _Cols.Tipo, which chooses the table.
                Inserta.Into("Promocion_Tipo", oDr("Tipo"))
                Inserta.Into("Promocion_Id", oDr("Promocion_Id"))
                Inserta.Into("Promocion_Nombre", oDr("Nombre"))
                Inserta.Into("Promocion_Precio", oDr("Precio"))
                If Inserta.Execute Then
                    Inserta.Clear()
                Else
                    Throw New Exception(Inserta.MSG_Error)
                End If
            Next
            Return True
        Catch Ex As Exception
            Me._MsgError = Ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes service lines. There is no Detalle_Id; each row is keyed by its own Servicio_Id.
    ''' </summary>
    Protected Function Insertar_Servicios() As Boolean
        Try
            Dim Inserta As New TInsert(Me._Transaccion.Conexion)
            Dim oDr As DataRow = Nothing
            ' When _Data has no Servicio table, nothing is inserted and the method still returns
            ' True.
            If _Data.Tables.Contains("Servicio") Then
                For Each oDr In Me._Data.Tables("Servicio").Rows
                    ' Only services with a positive Servicio_Monto are stored.
                    ' Insertar_Servicio_Impuesto applies the same test, so taxes are kept only for
                    ' services that were written.
                    If oDr("Servicio_Monto") > 0 Then
                        Inserta.Clear()
                        Inserta.Table = "PV_" & _Cols.Tipo.ToString & "_Detalle_Servicio"
                        Inserta.Into("Emp_Id", _Cols.Emp_Id)
                        Inserta.Into("Suc_Id", _Cols.Suc_Id)
                        Inserta.Into("Prefactura_Id", _Cols.Prefactura_Id)
                        Inserta.Into("Servicio_Id", oDr("Servicio_Id"))
                        Inserta.Into("Detalle_Monto", oDr("Servicio_Monto"))
                        Inserta.Into("Detalle_Impuesto", oDr("Servicio_Impuesto"))
                        Inserta.Into("Detalle_Total", oDr("Servicio_Total"))
                        If Inserta.Execute Then
                            Inserta.Clear()
                        Else
                            Throw New Exception(Inserta.MSG_Error)
                        End If
                    End If
                Next
            End If
            Return True
        Catch Ex As Exception
            Me._MsgError = Ex.Message
            Return False
        End Try
    End Function

    Protected Function Insertar_Servicio_Impuesto() As Boolean
        Try
            Dim Inserta As New TInsert(Me._Transaccion.Conexion)
            Dim oDr As DataRow = Nothing
            ' When the Servicio_Impuesto table is absent, the method returns True without
            ' inserting.
            If _Data.Tables.Contains("Servicio_Impuesto") Then
                For Each oDr In Me._Data.Tables("Servicio_Impuesto").Rows
                    ' Builds a filter by joining strings. For Servicio_Id 3 it reads "Servicio_Id
                    ' = 3 and Servicio_Monto > 0", and a tax row is inserted only if that service
                    ' has a positive amount. If _Data has no Servicio table, the lookup returns
                    ' Nothing and the resulting exception ends the call with False and the message
                    ' in _MsgError.
                    If _Data.Tables("Servicio").Select("Servicio_Id = " & oDr("Servicio_Id") & " and Servicio_Monto > 0").Length > 0 Then
                        Inserta.Clear()
                        Inserta.Table = "PV_" & _Cols.Tipo.ToString & "_Detalle_Servicio_Impuesto"
                        Inserta.Into("Emp_Id", _Cols.Emp_Id)
                        Inserta.Into("Suc_Id", _Cols.Suc_Id)
                        Inserta.Into("Prefactura_Id", _Cols.Prefactura_Id)
                        Inserta.Into("Servicio_Id", oDr("Servicio_Id"))
                        Inserta.Into("Impuesto_Id", oDr("Impuesto_Id"))
                        Inserta.Into("Impuesto_Porc", oDr("Impuesto_Porc"))
                        ' Unlike the article tax rows in Insertar_Impuestos, service taxes also
                        ' store a computed Impuesto_Monto taken from the row.
                        Inserta.Into("Impuesto_Monto", oDr("Impuesto_Monto"))
                        Inserta.Into("Impuesto_Porc_Original", oDr("Impuesto_Porc_Original"))
                        Inserta.Into("Impuesto_Porc_Exoneracion", oDr("Impuesto_Porc_Exoneracion"))
                        If Inserta.Execute Then
                            Inserta.Clear()
                        Else
                            Throw New Exception(Inserta.MSG_Error)
                        End If
                    End If
                Next
            End If
            Return True
        Catch Ex As Exception
            Me._MsgError = Ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Public, and always writes to PV_Prefactura_Patrocinador whatever the Tipo. It does nothing
    ''' when the Patrocinador table is absent. It does not clear before the first row: it relies on
    ''' the new TInsert starting empty and on the Clear after each successful Execute.
    ''' </summary>
    Public Function Insertar_Patrocinador() As Boolean
        Try
            Dim Inserta As New TInsert(Me._Transaccion.Conexion)
            Dim oDr As DataRow = Nothing
            Dim vDetalle As Integer = 0
            If _Data.Tables.Contains("Patrocinador") Then
                For Each oDr In Me._Data.Tables("Patrocinador").Rows
                    vDetalle = vDetalle + 1
                    Inserta.Table = "PV_Prefactura_Patrocinador"
                    Inserta.Into("Emp_Id", _Cols.Emp_Id)
                    Inserta.Into("Suc_Id", _Cols.Suc_Id)
                    Inserta.Into("Prefactura_Id", _Cols.Prefactura_Id)
                    Inserta.Into("Detalle_Id", vDetalle)
                    Inserta.Into("Promocion_Id", oDr("Promocion_Id"))
                    Inserta.Into("Promocion_Cant_Cupones", oDr("Promocion_Cant_Cupones"))
                    Inserta.Into("Promocion_Cant_Patrocinadores", oDr("Promocion_Cant_Patrocinadores"))
                    Inserta.Into("Promocion_Limite_Cupones", oDr("Promocion_Limite_Cupones"))
                    ' Now is read separately for each row, so rows in one call can get slightly
                    ' different local timestamps.
                    Inserta.Into("Promocion_Fec_Actualizacion", Now)
                    If Inserta.Execute Then
                        Inserta.Clear()
                    Else
                        Throw New Exception(Inserta.MSG_Error)
                    End If
                Next
            End If
            Return True
        Catch ex As Exception
            ' Failures reach the caller as an exception carrying only the message, not as False.
            ' _MsgError is left unchanged, and the original exception type and stack are not kept.
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
