' Exposes business-layer entry points for invoice and layaway dispatch queues, inventory valuation
' statistics and their summary, message logging, and commission definitions and payment-method
' rules. Almost every method follows one pattern: ValidarConexion checks the given connection
' string, a data-access object is built on the connection held by _Transaccion, request values are
' copied into its Col record, and one data operation runs. Results come back in three shapes: a
' DataSet (or an error DataSet from GenereDSError), a message string that is empty on success, or
' a record that is Nothing on any failure. Every method closes the shared connection in its
' Finally block, so no call can rely on a connection left open by another.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports WELVAVEX.MENSAJES

Partial Public Class TCatalogo
    Inherits TControlBusiness

#Region "Apartados (Despachos)"

    ''' <summary>
    ''' Loads the detail of one invoice to be handed over, keyed by company, branch, register and
    ''' invoice id. The caller never receives Nothing from the normal paths: a failed query, an
    ''' invalid connection or an exception each produce a DataSet from GenereDSError, so callers
    ''' must inspect the returned DataSet rather than test it for Nothing.
    ''' </summary>
    Public Function Detalle_Factura_Entregar(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Integer) As DataSet
        Dim ds As DataSet = Nothing
        Try
            ' The check runs before any data object exists, so when it fails no query is attempted
            ' and only the fixed message is wrapped as an error DataSet.
            If ValidarConexion(pConexion) Then
                ' The second constructor argument is False here and in the other two TFactura
                ' calls in this region, while TApartado below is built from the connection alone.
                Dim oDatos As New WELVAVEX.Facturacion.TFactura(Me._Transaccion.Conexion, False)
                oDatos.Col.Emp_Id = pEmp_Id
                oDatos.Col.Suc_Id = pSuc_Id
                oDatos.Col.Caja_Id = pCaja_Id
                oDatos.Col.Factura_Id = pFactura_Id
                ' The Boolean result decides which DataSet is returned; the data object's own Data
                ' is passed through unchanged on success.
                If oDatos.Detalle_Factura_Entregar() Then
                    ds = oDatos.Data
                Else
                    ' MSG_Error is read from the same object whose call just failed, so the text
                    ' describes that specific query.
                    ds = GenereDSError(oDatos.MSG_Error)
                End If
            Else
                ds = GenereDSError("Conexión inválida")
            End If
        Catch ex As Exception
            ' An exception anywhere in the block, including inside ValidarConexion or the
            ' constructor, is turned into an error DataSet rather than rethrown.
            ds = GenereDSError(ex.Message)
        Finally
            ' Runs on every path, including the invalid-connection branch and after an exception,
            ' so the next call into this class starts from a closed connection.
            Me._Transaccion.Conexion.Close()
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' Lists invoices queued for dispatch for one company and branch; pFecha is passed unchanged
    ''' into Col.Fecha, time part included, and how it is matched is left to TFactura.
    ''' </summary>
    Public Function Lista_Facturas_Cola_Despacho(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pFecha As Date) As DataSet
        Dim ds As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim oDatos As New WELVAVEX.Facturacion.TFactura(Me._Transaccion.Conexion, False)
                oDatos.Col.Emp_Id = pEmp_Id
                oDatos.Col.Suc_Id = pSuc_Id
                oDatos.Col.Fecha = pFecha
                ' Only company, branch and date are set on Col before the query, so any other Col
                ' fields keep whatever defaults the new TFactura has.
                If oDatos.Lista_Facturas_Cola_Despacho() Then
                    ds = oDatos.Data
                Else
                    ds = GenereDSError(oDatos.MSG_Error)
                End If
            Else
                ds = GenereDSError("Conexión inválida")
            End If
        Catch ex As Exception
            ds = GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' Removes one queued entry identified only by its consecutive number, which is passed as an
    ''' argument instead of through Col, so no company or branch values are supplied at this layer.
    ''' </summary>
    Public Function Eliminar_Factura_Cola_Despacho(pConexion As String, pConsecutivo As Long) As String
        Dim msg As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim oDatos As New WELVAVEX.Facturacion.TFactura(Me._Transaccion.Conexion, False)
                ' Not inverts the success flag: msg stays empty when the removal succeeds, and any
                ' non-empty result is the data object's error, the invalid-connection text or an
                ' exception message.
                If Not oDatos.Eliminar_Factura_Cola_Despacho(pConsecutivo) Then
                    msg = oDatos.MSG_Error
                End If
            Else
                msg = "Conexión inválida"
            End If
        Catch ex As Exception
            msg = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return msg
    End Function

    ''' <summary>
    ''' Lista de Apartados Confirmados y listos para ser Entregados
    ''' </summary>
    Public Function Lista_Apartados_Despacho(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pFechaInicio As DateTime,
                                             pFechaFinal As DateTime) As DataSet
        ' Company and branch travel in Col while the date range goes as arguments to
        ' Lista_Apartados_Despacho; both DateTime values keep their time parts.
        Dim ds As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                ' TApartado takes only the connection, unlike the TFactura calls above, which pass
                ' a second argument.
                Dim oDatos As New WELVAVEX.Facturacion.TApartado(Me._Transaccion.Conexion)
                oDatos.Col.Emp_Id = pEmp_Id
                oDatos.Col.Suc_Id = pSuc_Id
                If oDatos.Lista_Apartados_Despacho(pFechaInicio, pFechaFinal) Then
                    ds = oDatos.Data
                Else
                    ds = GenereDSError(oDatos.MSG_Error)
                End If
            Else
                ds = GenereDSError("Conexión inválida")
            End If
        Catch ex As Exception
            ds = GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' Fetches the data for printing one layaway dispatch; pFactura_Id is a Long here, whereas
    ''' Detalle_Factura_Entregar takes an Integer, so an id such as 3,000,000,000, above
    ''' Integer.MaxValue of 2,147,483,647, can only pass through the layaway methods.
    ''' </summary>
    Public Function Apartado_Despacho_Imprimir(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Long) As DataSet
        Dim ds As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim oDatos As New WELVAVEX.Facturacion.TApartado(Me._Transaccion.Conexion)
                oDatos.Col.Emp_Id = pEmp_Id
                oDatos.Col.Suc_Id = pSuc_Id
                oDatos.Col.Caja_Id = pCaja_Id
                oDatos.Col.Factura_Id = pFactura_Id
                ' Same four-part key as Apartado_Despacho_EstadoImpreso, set field by field on a
                ' fresh TApartado.
                If oDatos.Imprimir_Apartados_Despacho() Then
                    ds = oDatos.Data
                Else
                    ds = GenereDSError(oDatos.MSG_Error)
                End If
            Else
                ds = GenereDSError("Conexión inválida")
            End If
        Catch ex As Exception
            ds = GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' Updates the printed status of a layaway using the same key as Apartado_Despacho_Imprimir;
    ''' the two methods share no state, each builds its own TApartado and closes the connection, so
    ''' nothing ties printing and the status change into one unit.
    ''' </summary>
    Public Function Apartado_Despacho_EstadoImpreso(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Long) As String
        Dim msg As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim oDatos As New WELVAVEX.Facturacion.TApartado(Me._Transaccion.Conexion)
                oDatos.Col.Emp_Id = pEmp_Id
                oDatos.Col.Suc_Id = pSuc_Id
                oDatos.Col.Caja_Id = pCaja_Id
                oDatos.Col.Factura_Id = pFactura_Id
                ' An empty return means the status update reported success.
                If Not oDatos.EstadoImpreso_Apartado() Then
                    msg = oDatos.MSG_Error
                End If
            Else
                msg = "Conexión inválida"
            End If
        Catch ex As Exception
            msg = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return msg
    End Function


#End Region

#Region "ESTADISTICA VALUACION INVENTARIO"

    ''' <summary>
    ''' Inserts one inventory valuation row; the caller's record replaces Col entirely, so every key
    ''' and value field must already be filled by the caller.
    ''' </summary>
    Public Function Estadistica_Valuacion_Inventario_Insert(pConexion As String, pDatos As TRegValuacion_Inventario) As String
        Dim msg As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim obj As New TValuacion_Inventario(Me._Transaccion.Conexion)
                obj.Col = pDatos
                ' Insert's Boolean result is the only signal checked; on False the data object's
                ' error text becomes the return value.
                If Not obj.Insert Then msg = obj.MSG_Error
            Else
                ' This region reports an invalid connection as "Conexion invalid!", not the
                ' "Conexión inválida" used in the dispatch region, so callers comparing message
                ' text must expect both.
                msg = "Conexion invalid!"
            End If
        Catch ex As Exception
            msg = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return msg
    End Function

    ''' <summary>
    ''' Same flow as the insert but calls Modify on the supplied record; an empty string means
    ''' Modify returned True.
    ''' </summary>
    Public Function Estadistica_Valuacion_Inventario_Update(pConexion As String, pDatos As TRegValuacion_Inventario) As String
        Dim msg As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim obj As New TValuacion_Inventario(Me._Transaccion.Conexion)
                obj.Col = pDatos
                If Not obj.Modify Then msg = obj.MSG_Error
            Else
                msg = "Conexion invalid!"
            End If
        Catch ex As Exception
            msg = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return msg
    End Function

    ''' <summary>
    ''' Company, period, branch, article and warehouse are the five values this class sets on Col
    ''' before both Remove and ListKey; period and article are strings, the other three integers.
    ''' </summary>
    Public Function Estadistica_Valuacion_Inventario_Delete(pConexion As String, pEmp_id As Integer, pPeriodo_id As String, pSuc_id As Integer, pArticulo_id As String, pBodega_id As Integer) As String
        Dim msg As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim obj As New TValuacion_Inventario(Me._Transaccion.Conexion)
                obj.Col.Emp_id = pEmp_id
                obj.Col.Periodo_id = pPeriodo_id
                obj.Col.Suc_id = pSuc_id
                obj.Col.Articulo_id = pArticulo_id
                obj.Col.Bodega_id = pBodega_id
                ' Only these five fields are set on a new object, so Remove sees no other values
                ' from the caller.
                If Not obj.Remove() Then msg = obj.MSG_Error
            Else
                msg = "Conexion invalid!"
            End If
        Catch ex As Exception
            msg = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return msg
    End Function

    ''' <summary>
    ''' Returns the Col record filled by ListKey, or Nothing when the connection is invalid, ListKey
    ''' returns False or an exception occurs.
    ''' </summary>
    Public Function Estadistica_Valuacion_Inventario_ListKey(pConexion As String, pEmp_id As Integer, pPeriodo_id As String, pSuc_id As Integer, pArticulo_id As String, pBodega_id As Integer) As TRegValuacion_Inventario
        Dim obj As TRegValuacion_Inventario = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oDatos As New TValuacion_Inventario(Me._Transaccion.Conexion)
                oDatos.Col.Emp_id = pEmp_id
                oDatos.Col.Periodo_id = pPeriodo_id
                oDatos.Col.Suc_id = pSuc_id
                oDatos.Col.Articulo_id = pArticulo_id
                oDatos.Col.Bodega_id = pBodega_id
                ' The record is returned only after ListKey succeeds; the caller cannot tell a
                ' missing row from a connection or database failure, because all of them yield
                ' Nothing.
                If oDatos.ListKey Then
                    obj = oDatos.Col
                End If
            End If
        Catch ex As Exception
            ' The exception message is discarded here, unlike the string- and DataSet-returning
            ' methods, which pass it back.
            obj = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return obj
    End Function

    ''' <summary>
    ''' Filtering is fully delegated to List through pParam; this method adds no conditions of its
    ''' own.
    ''' </summary>
    Public Function Estadistica_Valuacion_Inventario_List(pConexion As String, pParam As ParamFilter) As DataSet
        Dim ds As DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oQuery As New TValuacion_Inventario(Me._Transaccion.Conexion)
                ' On success the DataSet filled by List is returned; otherwise the error text is
                ' wrapped by GenereDSError, so the result is never Nothing on the handled paths.
                If oQuery.List(pParam) Then
                    ds = oQuery.Data
                Else
                    ds = Me.GenereDSError(oQuery.MSG_Error)
                End If
            Else
                ds = Me.GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            ds = Me.GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return ds
    End Function


#End Region

#Region "ESTADISTICA VALUACION INVENTARIO (RESUMEN)"

    ''' <summary>
    ''' The summary region mirrors the detailed valuation region method for method, using
    ''' TValuacion_Inventario_Resumen and its record type with the same five-part key.
    ''' </summary>
    Public Function Valuacion_Inventario_Resumen_Insert(pConexion As String, pDatos As TRegValuacion_Inventario_Resumen) As String
        Dim msg As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim obj As New TValuacion_Inventario_Resumen(Me._Transaccion.Conexion)
                obj.Col = pDatos
                ' As in the detailed insert, an empty string means Insert returned True.
                If Not obj.Insert Then msg = obj.MSG_Error
            Else
                msg = "Conexion invalid!"
            End If
        Catch ex As Exception
            msg = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return msg
    End Function

    ''' <summary>
    ''' Modify runs against the whole record supplied by the caller.
    ''' </summary>
    Public Function Valuacion_Inventario_Resumen_Update(pConexion As String, pDatos As TRegValuacion_Inventario_Resumen) As String
        Dim msg As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim obj As New TValuacion_Inventario_Resumen(Me._Transaccion.Conexion)
                obj.Col = pDatos
                If Not obj.Modify Then msg = obj.MSG_Error
            Else
                msg = "Conexion invalid!"
            End If
        Catch ex As Exception
            msg = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return msg
    End Function

    ''' <summary>
    ''' The same five key fields as the detailed delete are set before Remove.
    ''' </summary>
    Public Function Valuacion_Inventario_Resumen_Delete(pConexion As String, pEmp_id As Integer, pPeriodo_id As String, pSuc_id As Integer, pArticulo_id As String, pBodega_id As Integer) As String
        Dim msg As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim obj As New TValuacion_Inventario_Resumen(Me._Transaccion.Conexion)
                obj.Col.Emp_id = pEmp_id
                obj.Col.Periodo_id = pPeriodo_id
                obj.Col.Suc_id = pSuc_id
                obj.Col.Articulo_id = pArticulo_id
                obj.Col.Bodega_id = pBodega_id
                If Not obj.Remove() Then msg = obj.MSG_Error
            Else
                msg = "Conexion invalid!"
            End If
        Catch ex As Exception
            msg = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return msg
    End Function

    ''' <summary>
    ''' As in the detailed version, Nothing covers an invalid connection, ListKey returning False
    ''' and any exception alike.
    ''' </summary>
    Public Function Valuacion_Inventario_Resumen_ListKey(pConexion As String, pEmp_id As Integer, pPeriodo_id As String, pSuc_id As Integer, pArticulo_id As String, pBodega_id As Integer) As TRegValuacion_Inventario_Resumen
        Dim obj As TRegValuacion_Inventario_Resumen = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oDatos As New TValuacion_Inventario_Resumen(Me._Transaccion.Conexion)
                oDatos.Col.Emp_id = pEmp_id
                oDatos.Col.Periodo_id = pPeriodo_id
                oDatos.Col.Suc_id = pSuc_id
                oDatos.Col.Articulo_id = pArticulo_id
                oDatos.Col.Bodega_id = pBodega_id
                If oDatos.ListKey Then
                    obj = oDatos.Col
                End If
            End If
        Catch ex As Exception
            obj = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return obj
    End Function

    ''' <summary>
    ''' Same contract as Estadistica_Valuacion_Inventario_List: the filter goes straight to List and
    ''' failures come back as an error DataSet.
    ''' </summary>
    Public Function Valuacion_Inventario_Resumen_List(pConexion As String, pParam As ParamFilter) As DataSet
        Dim ds As DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oQuery As New TValuacion_Inventario_Resumen(Me._Transaccion.Conexion)
                If oQuery.List(pParam) Then
                    ds = oQuery.Data
                Else
                    ds = Me.GenereDSError(oQuery.MSG_Error)
                End If
            Else
                ds = Me.GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            ds = Me.GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return ds
    End Function


#End Region

#Region "MENSAJES"

    ''' <summary>
    ''' Records a message through Metodos.Save_Msg on the transaction's connection without calling
    ''' ValidarConexion, so it works with whatever state that connection already has.
    ''' </summary>
    Public Function Msg_Message_Save(pEmp_ID As Integer, pSuc_ID As Integer, pCaja_ID As Integer, pModulo_Id As Integer,
                     pFecha As Date, pCodigo As String, pDescripcion As String,
                     pDescripcion_Full As String) As String
        Dim msg As String = ""
        Try
            ' Any value Save_Msg might return in this overload is not used; only an exception
            ' makes the result non-empty.
            Metodos.Save_Msg(Me._Transaccion.Conexion, pEmp_ID, pSuc_ID, pCaja_ID, pModulo_Id, pFecha, pCodigo, pDescripcion, pDescripcion_Full)
        Catch ex As Exception
            msg = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return msg
    End Function



    ''' <summary>
    ''' Unlike the overload above, this one returns whatever Save_Msg gives back for the exception,
    ''' so a non-empty result does not by itself mean that saving the message failed.
    ''' </summary>
    Public Function Msg_Message_Save(pExcepcion As Exception) As String
        Dim msg As String = ""
        Try
            msg = Metodos.Save_Msg(pExcepcion)
        Catch ex As Exception
            msg = ex.Message
        Finally
            ' The connection is closed here even though this overload never passes it to Save_Msg.
            Me._Transaccion.Conexion.Close()
        End Try
        Return msg
    End Function

#End Region

#Region "COMISION_DEFINICION"


    ''' <summary>
    ''' Commission definitions are removed and read by company id alone, as Delete and ListKey set
    ''' only Emp_Id.
    ''' </summary>
    Public Function Comision_Definicion_Insert(pConexion As String, pDatos As TRegComisionDefinicion) As String
        Dim msg As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim obj As New TComisionDefinicion(Me._Transaccion.Conexion)
                obj.Col = pDatos
                ' An empty string means Insert returned True; otherwise the data object's error
                ' text is returned.
                If Not obj.Insert Then msg = obj.MSG_Error
            Else
                msg = "Conexion invalid!"
            End If
        Catch ex As Exception
            msg = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return msg
    End Function

    Public Function Comision_Definicion_Update(pConexion As String, pDatos As TRegComisionDefinicion) As String
        Dim msg As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim obj As New TComisionDefinicion(Me._Transaccion.Conexion)
                obj.Col = pDatos
                ' Modify works on the full record the caller passed in.
                If Not obj.Modify Then msg = obj.MSG_Error
            Else
                msg = "Conexion invalid!"
            End If
        Catch ex As Exception
            msg = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return msg
    End Function

    ''' <summary>
    ''' Only Emp_Id is set, so the removal targets whatever TComisionDefinicion keys by company.
    ''' </summary>
    Public Function Comision_Definicion_Delete(pConexion As String, pEmp_Id As Integer) As String
        Dim msg As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim obj As New TComisionDefinicion(Me._Transaccion.Conexion)
                obj.Col.Emp_Id = pEmp_Id
                If Not obj.Remove() Then msg = obj.MSG_Error
            Else
                msg = "Conexion invalid!"
            End If
        Catch ex As Exception
            msg = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return msg
    End Function

    Public Function Comision_Definicion_ListKey(pConexion As String, pEmp_Id As Integer) As TRegComisionDefinicion
        Dim obj As TRegComisionDefinicion = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oDatos As New TComisionDefinicion(Me._Transaccion.Conexion)
                oDatos.Col.Emp_Id = pEmp_Id
                ' Nothing is returned for an invalid connection, a False from ListKey or an
                ' exception, with no error text.
                If oDatos.ListKey Then
                    obj = oDatos.Col
                End If
            End If
        Catch ex As Exception
            obj = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return obj
    End Function

    Public Function Comision_Definicion_List(pConexion As String, pParam As ParamFilter) As DataSet
        Dim ds As DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oQuery As New TComisionDefinicion(Me._Transaccion.Conexion)
                ' Failures are embedded in the returned DataSet through GenereDSError rather than
                ' returned as Nothing.
                If oQuery.List(pParam) Then
                    ds = oQuery.Data
                Else
                    ds = Me.GenereDSError(oQuery.MSG_Error)
                End If
            Else
                ds = Me.GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            ds = Me.GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return ds
    End Function


#End Region

#Region "COMISION_FORMA_PAGO"

    ''' <summary>
    ''' Unlike the other inserts, this one takes a whole DataSet: the company id goes into
    ''' Col.Emp_Id and the rows are assigned to obj.Data before Insert runs, so the rows written
    ''' depend on the DataSet's contents.
    ''' </summary>
    Public Function Comision_Forma_Pago_Insert(pConexion As String, pEmp_Id As Integer, pDatos As System.Data.DataSet) As String
        Dim msg As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim obj As New TComisionFormaPago(Me._Transaccion.Conexion)
                obj.Col.Emp_Id = pEmp_Id
                obj.Data = pDatos
                If Not obj.Insert Then msg = obj.MSG_Error
            Else
                msg = "Conexion invalid!"
            End If
        Catch ex As Exception
            msg = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return msg
    End Function

    ''' <summary>
    ''' Updates a single payment-method rule from a record; Delete and ListKey show the key is
    ''' company plus payment-method id.
    ''' </summary>
    Public Function Comision_Forma_Pago_Update(pConexion As String, pDatos As TRegComisionFormaPago) As String
        Dim msg As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim obj As New TComisionFormaPago(Me._Transaccion.Conexion)
                obj.Col = pDatos
                If Not obj.Modify Then msg = obj.MSG_Error
            Else
                msg = "Conexion invalid!"
            End If
        Catch ex As Exception
            msg = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return msg
    End Function

    ''' <summary>
    ''' Both key fields must be set, since Remove receives nothing else from this method.
    ''' </summary>
    Public Function Comision_Forma_Pago_Delete(pConexion As String, pEmp_Id As Integer, pFP_Id As Integer) As String
        Dim msg As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim obj As New TComisionFormaPago(Me._Transaccion.Conexion)
                obj.Col.Emp_Id = pEmp_Id
                obj.Col.FP_Id = pFP_Id
                If Not obj.Remove() Then msg = obj.MSG_Error
            Else
                msg = "Conexion invalid!"
            End If
        Catch ex As Exception
            msg = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return msg
    End Function

    ''' <summary>
    ''' Nothing is returned for an invalid connection, a False from ListKey or an exception.
    ''' </summary>
    Public Function Comision_Forma_Pago_ListKey(pConexion As String, pEmp_Id As Integer, pFP_Id As Integer) As TRegComisionFormaPago
        Dim obj As TRegComisionFormaPago = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oDatos As New TComisionFormaPago(Me._Transaccion.Conexion)
                oDatos.Col.Emp_Id = pEmp_Id
                oDatos.Col.FP_Id = pFP_Id
                If oDatos.ListKey Then
                    obj = oDatos.Col
                End If
            End If
        Catch ex As Exception
            obj = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return obj
    End Function

    Public Function Comision_Forma_Pago_List(pConexion As String, pParam As ParamFilter) As DataSet
        Dim ds As DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oQuery As New TComisionFormaPago(Me._Transaccion.Conexion)
                ' Same error contract as the other List methods: an error DataSet, never Nothing,
                ' on the handled paths.
                If oQuery.List(pParam) Then
                    ds = oQuery.Data
                Else
                    ds = Me.GenereDSError(oQuery.MSG_Error)
                End If
            Else
                ds = Me.GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            ds = Me.GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' A second bulk path: the company id is set once on Col and the typed list is passed unchanged
    ''' to InsertaLista, whose Boolean result decides between an empty string and MSG_Error.
    ''' </summary>
    Public Function Comision_Forma_Pago_Insert_List(pConexion As String, pEmp_Id As Integer, pDatos As List(Of TRegComisionFormaPago)) As String
        Dim msg As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim obj As New TComisionFormaPago(Me._Transaccion.Conexion)
                obj.Col.Emp_Id = pEmp_Id
                If Not obj.InsertaLista(pDatos) Then msg = obj.MSG_Error
            Else
                msg = "Conexion invalid!"
            End If
        Catch ex As Exception
            msg = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return msg
    End Function

    ''' <summary>
    ''' Returns the typed list built by Lista for the filter, or Nothing when the connection is
    ''' invalid or an exception occurs; unlike Comision_Forma_Pago_List, which takes the same filter
    ''' type, no error text reaches the caller.
    ''' </summary>
    Public Function Comision_Forma_Pago_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegComisionFormaPago)
        Dim listaForma As List(Of TRegComisionFormaPago) = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim TComFP As New TComisionFormaPago(Me._Transaccion.Conexion)
                ' Lista is called without a Boolean result, so whatever it returns, including
                ' Nothing, is passed straight to the caller.
                listaForma = TComFP.Lista(pParam)
            End If
        Catch ex As Exception
            listaForma = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return listaForma
    End Function

#End Region

End Class
