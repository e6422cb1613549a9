' Exposes inventory receipt, branch-operation and cash-register actions as thin wrappers that all
' follow one pattern. Each one checks the caller's connection string with ValidarConexion, builds
' a business object on the shared Me._Transaccion.Conexion, loads it with keys or a
' caller-supplied record or DataSet, runs one operation and translates the Boolean result. Every
' method closes that shared connection in its Finally block, so each call stands alone and nothing
' is kept open between calls. Results come back in three shapes: a status string ("" or "ID:" plus
' a key on success, error text otherwise), a DataSet that is either the object's Data or one built
' by GenereDSError, or a record or Boolean where failures collapse to Nothing or False. Callers
' must be ready for both Nothing and error DataSets, because the methods differ in which one they
' use for a failed validation or lookup.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Compras
Imports WELVAVEX.Comunicacion
Imports WELVAVEX.EXPRESS
Imports WELVAVEX.Facturacion
Imports WELVAVEX.FacturacionElectronica
Imports WELVAVEX.InterfazCedi
Imports WELVAVEX.InterfazConta
Imports WELVAVEX.Inventario
Imports WELVAVEX.RECURSOS
Imports WELVAVEX.Seguridad


Partial Public Class TInventario
    Inherits TControlBusiness
#Region "INVENTARIO"
#Region "BOLETA LOCAL"
    ''' <summary>
    ''' Updates one lot line of a local receipt. The caller's record becomes Cols_Lote and
    ''' Modificar_Detalle_Lote does the write. The result is "" on success, otherwise MSG_Error, the
    ''' invalid-connection text or the exception message.
    ''' </summary>
    Public Function Boleta_Local_Detalle_Lote_Update(ByVal pConexion As String, ByVal pDatos As TRegBoletaLocalDetalleLote) As String
        Dim str As String = ""
        Try
            If (Me.ValidarConexion(pConexion) = True) Then
                ' A fresh TBoletaLocal is created per call on the shared connection, so no state
                ' from an earlier call carries over.
                Dim tBoleta As TBoletaLocal = New TBoletaLocal(Me._Transaccion.Conexion) With {.Cols_Lote = pDatos}
                If Not tBoleta.Modificar_Detalle_Lote Then
                    str = tBoleta.MSG_Error
                End If
            Else
                ' This text is spelled differently from the "Conexión inválida!" used by the rest
                ' of the class, so callers matching on the message must accept both forms.
                str = "Conexion invalid!"
            End If
        Catch ex As System.Exception
            str = ex.Message
        Finally
            ' Close runs on every path, including a failed validation and a caught exception, so
            ' the shared connection is released however the call ends.
            Me._Transaccion.Conexion.Close()
        End Try
        Return str
    End Function
    ''' <summary>
    ''' Deletes one lot line with the same record-driven flow as the update. pDatos is handed over
    ''' whole as Cols_Lote, so it must carry whatever Eliminar_Detalle_Lote uses to find the row.
    ''' </summary>
    Public Function Boleta_Local_Detalle_Lote_Delete(ByVal pConexion As String, ByVal pDatos As TRegBoletaLocalDetalleLote) As String
        Dim str As String = ""
        Try
            If (Me.ValidarConexion(pConexion) = True) Then
                Dim tBoleta As TBoletaLocal = New TBoletaLocal(Me._Transaccion.Conexion) With {.Cols_Lote = pDatos}
                If Not tBoleta.Eliminar_Detalle_Lote Then
                    str = tBoleta.MSG_Error
                End If
            Else
                str = "Conexion invalid!"
            End If
        Catch ex As System.Exception
            str = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return str
    End Function
#End Region
#Region "BOLETA EXTERIOR"
    ''' <summary>
    ''' Inserts an external receipt from a caller-built DataSet. On success the reply is "ID:"
    ''' followed by Col.Boleta_Id as read after Insert, so if that field holds 57 the caller gets
    ''' "ID:57". Failures return MSG_Error, the invalid-connection text or the exception message.
    ''' </summary>
    Public Function Boleta_Exterior_Insert(ByVal pConexion As String, ByVal pDatos As System.Data.DataSet) As String
        Dim str As String = ""
        Try
            If (Me.ValidarConexion(pConexion) = True) Then
                Dim tBoleta As TBoletaExterior = New TBoletaExterior(Me._Transaccion.Conexion) With {
                    .Data = pDatos
                }
                If (Not tBoleta.Insert) Then
                    str = tBoleta.MSG_Error
                Else
                    str = "ID:" & tBoleta.Col.Boleta_Id
                End If
            Else
                str = "Conexión inválida!"
            End If
        Catch ex As System.Exception
            str = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return str
    End Function
    ''' <summary>
    ''' Modify uses the same DataSet input as Insert, but on success it returns "" rather than an
    ''' id.
    ''' </summary>
    Public Function Boleta_Exterior_Update(ByVal pConexion As String, ByVal pDatos As System.Data.DataSet) As String
        Dim str As String = ""
        Try
            If (Me.ValidarConexion(pConexion) = True) Then
                Dim tBoleta As TBoletaExterior = New TBoletaExterior(Me._Transaccion.Conexion) With {
                    .Data = pDatos
                }
                If (Not tBoleta.Modify) Then
                    str = tBoleta.MSG_Error
                End If
            Else
                str = "Conexión inválida!"
            End If
        Catch ex As System.Exception
            str = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return str
    End Function
    ''' <summary>
    ''' Delete needs only the four key values. Emp_Id, Suc_Id, Bodega_Id and Boleta_Id are all
    ''' placed in Col before Remove runs, and Remove reads them from there.
    ''' </summary>
    Public Function Boleta_Exterior_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pBodega_Id As Integer, ByVal pBoleta_Id As Integer) As String
        Dim str As String = ""
        Try
            If (Me.ValidarConexion(pConexion) = True) Then
                Dim tBoleta As TBoletaExterior = New TBoletaExterior(Me._Transaccion.Conexion)
                tBoleta.Col.Emp_Id = pEmp_Id
                tBoleta.Col.Suc_Id = pSuc_Id
                tBoleta.Col.Bodega_Id = pBodega_Id
                tBoleta.Col.Boleta_Id = pBoleta_Id
                If (Not tBoleta.Remove) Then
                    str = tBoleta.MSG_Error
                End If
            Else
                str = "Conexión inválida!"
            End If
        Catch ex As System.Exception
            str = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return str
    End Function
    ''' <summary>
    ''' Reads one receipt by the same four keys. A failed validation or a False from ListKey returns
    ''' Nothing rather than an error DataSet; only an exception produces a GenereDSError result.
    ''' </summary>
    Public Function Boleta_Exterior_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pBodega_Id As Integer, ByVal pBoleta_Id As Integer) As System.Data.DataSet
        Dim dataSet As System.Data.DataSet = Nothing
        Try
            If (Me.ValidarConexion(pConexion) = True) Then
                Dim tBoleta As TBoletaExterior = New TBoletaExterior(Me._Transaccion.Conexion)
                tBoleta.Col.Emp_Id = pEmp_Id
                tBoleta.Col.Suc_Id = pSuc_Id
                tBoleta.Col.Bodega_Id = pBodega_Id
                tBoleta.Col.Boleta_Id = pBoleta_Id
                If tBoleta.ListKey Then
                    dataSet = tBoleta.Data
                End If
            End If
        Catch ex As System.Exception
            dataSet = Me.GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return dataSet
    End Function
    ''' <summary>
    ''' Takes the same key set as ListKey but runs Lista_Boleta_Exterior. Failures other than
    ''' exceptions again return Nothing.
    ''' </summary>
    Public Function Boleta_Exterior_Lista(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pBodega_Id As Integer,
                                          ByVal pBoleta_Id As Integer) As System.Data.DataSet
        Dim dataSet As System.Data.DataSet = Nothing
        Try
            If (Me.ValidarConexion(pConexion) = True) Then
                Dim tBoleta As TBoletaExterior = New TBoletaExterior(Me._Transaccion.Conexion)
                tBoleta.Col.Emp_Id = pEmp_Id
                tBoleta.Col.Suc_Id = pSuc_Id
                tBoleta.Col.Bodega_Id = pBodega_Id
                tBoleta.Col.Boleta_Id = pBoleta_Id
                If tBoleta.Lista_Boleta_Exterior Then
                    dataSet = tBoleta.Data
                End If
            End If
        Catch ex As System.Exception
            dataSet = Me.GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return dataSet
    End Function
    ''' <summary>
    ''' Filtered listing driven by ParamFilter. Unlike the key lookups above, a bad connection, a
    ''' False from List and an exception all come back as a GenereDSError DataSet carrying the
    ''' message.
    ''' </summary>
    Public Function Boleta_Exterior_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As System.Data.DataSet
        Dim dataSet As System.Data.DataSet = Nothing
        Try
            If (Me.ValidarConexion(pConexion) = True) Then
                Dim tBoleta As TBoletaExterior = New TBoletaExterior(Me._Transaccion.Conexion)
                If (Not tBoleta.List(pParam)) Then
                    dataSet = Me.GenereDSError(tBoleta.MSG_Error)
                Else
                    dataSet = tBoleta.Data
                End If
            Else
                dataSet = Me.GenereDSError("Conexión inválida!")
            End If
        Catch ex As System.Exception
            dataSet = Me.GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return dataSet
    End Function
    ''' <summary>
    ''' Date-range listing. Emp_Id, Suc_Id and Estado go into Col and the two dates go in as
    ''' arguments; Bodega_Id is not set here and keeps whatever the new object holds. Every failure
    ''' is returned as a GenereDSError DataSet.
    ''' </summary>
    Public Function Boleta_Exterior_ListXFechas(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer,
                                                ByVal pEstado As String, ByVal pFecha_Inicial As Date, ByVal pFecha_Final As Date) As System.Data.DataSet
        Dim dataSet As System.Data.DataSet = Nothing
        Try
            If (Me.ValidarConexion(pConexion) = True) Then
                Dim tBoleta As TBoletaExterior = New TBoletaExterior(Me._Transaccion.Conexion)
                tBoleta.Col.Emp_Id = pEmp_Id
                tBoleta.Col.Suc_Id = pSuc_Id
                tBoleta.Col.Estado = pEstado
                If tBoleta.ListXFechas(pFecha_Inicial, pFecha_Final) Then
                    dataSet = tBoleta.Data
                Else
                    dataSet = Me.GenereDSError(tBoleta.MSG_Error)
                End If
            Else
                dataSet = Me.GenereDSError("Conexión inválida!")
            End If
        Catch ex As System.Exception
            dataSet = Me.GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return dataSet
    End Function
    ''' <summary>
    ''' Applies the receipt held in the caller's DataSet. Both flags pass unchanged to Aplicar, and
    ''' this wrapper makes no checks of its own on them.
    ''' </summary>
    Public Function Boleta_Exterior_Aplicar(ByVal pConexion As String, ByVal pDatos As System.Data.DataSet, ByVal pEsConsignacion As Boolean, ByVal pMantenerTransito As Boolean) As String
        Dim str As String = ""
        Try
            If (Me.ValidarConexion(pConexion) = True) Then
                Dim tboletaExterior As TBoletaExterior = New TBoletaExterior(Me._Transaccion.Conexion) With {
                    .Data = pDatos
                }
                If (Not tboletaExterior.Aplicar(pEsConsignacion, pMantenerTransito)) Then
                    str = tboletaExterior.MSG_Error
                End If
            Else
                str = "Conexión inválida!"
            End If
        Catch ex As System.Exception
            str = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return str
    End Function
    ''' <summary>
    ''' Calcular runs against the caller's DataSet, but the method hands back only the status string
    ''' and never returns tboletaExterior.Data.
    ''' </summary>
    Public Function Boleta_Exterior_Calcular(ByVal pConexion As String, ByVal pDatos As System.Data.DataSet) As String
        Dim str As String = ""
        Try
            If (Me.ValidarConexion(pConexion) = True) Then
                Dim tboletaExterior As TBoletaExterior = New TBoletaExterior(Me._Transaccion.Conexion) With {
                    .Data = pDatos
                }
                If (Not tboletaExterior.Calcular) Then
                    str = tboletaExterior.MSG_Error
                End If
            Else
                str = "Conexión inválida!"
            End If
        Catch ex As System.Exception
            str = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return str
    End Function
    ''' <summary>
    ''' Anular keeps the same status-string contract: "" on success, otherwise MSG_Error, "Conexión
    ''' inválida!" or the exception text.
    ''' </summary>
    Public Function Boleta_Exterior_Anular(ByVal pConexion As String, ByVal pDatos As System.Data.DataSet) As String
        Dim str As String = ""
        Try
            If (Me.ValidarConexion(pConexion) = True) Then
                Dim tboletaExterior As TBoletaExterior = New TBoletaExterior(Me._Transaccion.Conexion) With {
                    .Data = pDatos
                }
                If (Not tboletaExterior.Anular) Then
                    str = tboletaExterior.MSG_Error
                End If
            Else
                str = "Conexión inválida!"
            End If
        Catch ex As System.Exception
            str = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return str
    End Function
    ''' <summary>
    ''' Looks up one scanned article against a receipt calculation and returns the filled detail
    ''' record, or Nothing.
    ''' </summary>
    Public Function Boleta_Exterior_Scaneo(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pCalculo_Id As Integer,
                                           ByVal pArticulo_Id As String, ByVal pConsolidado_Id As Integer, ByVal pOrden_Id As Integer) As TRegBoletaExteriorDetalle
        Dim objView As TRegBoletaExteriorDetalle = Nothing
        Try
            If (Me.ValidarConexion(pConexion) = True) Then
                Dim tboletaExterior As TBoletaExterior = New TBoletaExterior(Me._Transaccion.Conexion)
                ' The warehouse passed to Scaneo comes from the branch parameters for pEmp_Id and
                ' pSuc_Id, not from the caller. Load must therefore run before
                ' Param.Bodega_Recepcion_Mercaderia is read.
                Dim parametrosSucursal As WELVAVEX.Parametros.TParametrosSucursal = New WELVAVEX.Parametros.TParametrosSucursal(Me._Transaccion.Conexion)
                parametrosSucursal.Load(pEmp_Id, pSuc_Id)
                Dim bodegaId As Integer = parametrosSucursal.Param.Bodega_Recepcion_Mercaderia
                ' Header keys go into Col, while the article and consolidation ids go into the
                ' detail record Cols. Cols is also what gets returned.
                tboletaExterior.Col.Emp_Id = pEmp_Id
                tboletaExterior.Col.Suc_Id = pSuc_Id
                tboletaExterior.Col.Calculo_Id = pCalculo_Id
                tboletaExterior.Cols.Articulo_Id = pArticulo_Id
                tboletaExterior.Cols.Consolidado_Id = pConsolidado_Id
                If (tboletaExterior.Scaneo(bodegaId, pOrden_Id) = True) Then
                    objView = tboletaExterior.Cols
                End If
            End If
        Catch ex As System.Exception
            ' The exception is swallowed here, so a Nothing result may mean no match, an invalid
            ' connection or an error.
            objView = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return objView
    End Function
    ''' <summary>
    ''' Same result shape as Boleta_Exterior_List: the object's Data on success, and a GenereDSError
    ''' DataSet for a bad connection, a False from CosultaBoletasArticulos or an exception.
    ''' </summary>
    Public Function Boleta_Exterior_ConsultaBoletasArt(ByVal pConexion As String, ByVal pParam As ParamFilter) As System.Data.DataSet
        Dim dataSet As System.Data.DataSet = Nothing
        Try
            If (Me.ValidarConexion(pConexion) = True) Then
                Dim tBoleta As TBoletaExterior = New TBoletaExterior(Me._Transaccion.Conexion)
                If (Not tBoleta.CosultaBoletasArticulos(pParam)) Then
                    dataSet = Me.GenereDSError(tBoleta.MSG_Error)
                Else
                    dataSet = tBoleta.Data
                End If
            Else
                dataSet = Me.GenereDSError("Conexión inválida!")
            End If
        Catch ex As System.Exception
            dataSet = Me.GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return dataSet
    End Function
    ''' <summary>
    ''' Fetches the print data for one receipt by its four keys. Every failure is returned as a
    ''' GenereDSError DataSet rather than Nothing.
    ''' </summary>
    Public Function Boleta_Exterior_Imprimir(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pBodega_Id As Integer, ByVal pBoleta_Id As Integer) As System.Data.DataSet
        Dim dataSet As System.Data.DataSet = Nothing
        Try
            If (Me.ValidarConexion(pConexion) = True) Then
                Dim tBoleta As TBoletaExterior = New TBoletaExterior(Me._Transaccion.Conexion)
                tBoleta.Col.Emp_Id = pEmp_Id
                tBoleta.Col.Suc_Id = pSuc_Id
                tBoleta.Col.Bodega_Id = pBodega_Id
                tBoleta.Col.Boleta_Id = pBoleta_Id
                If tBoleta.Imprimir Then
                    dataSet = tBoleta.Data
                Else
                    dataSet = Me.GenereDSError(tBoleta.MSG_Error)
                End If
            Else
                dataSet = Me.GenereDSError("Conexión inválida!")
            End If
        Catch ex As System.Exception
            dataSet = Me.GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return dataSet
    End Function
    ''' <summary>
    ''' Same as Boleta_Exterior_Imprimir except that Estado is also placed in Col before
    ''' Imprimir_Diferencias runs.
    ''' </summary>
    Public Function Boleta_Exterior_Imprimir_Diferencias(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pBodega_Id As Integer, ByVal pBoleta_Id As Integer, ByVal pEstado As String) As System.Data.DataSet
        Dim dataSet As System.Data.DataSet = Nothing
        Try
            If (Me.ValidarConexion(pConexion) = True) Then
                Dim tBoleta As TBoletaExterior = New TBoletaExterior(Me._Transaccion.Conexion)
                tBoleta.Col.Emp_Id = pEmp_Id
                tBoleta.Col.Suc_Id = pSuc_Id
                tBoleta.Col.Bodega_Id = pBodega_Id
                tBoleta.Col.Boleta_Id = pBoleta_Id
                tBoleta.Col.Estado = pEstado
                If tBoleta.Imprimir_Diferencias Then
                    dataSet = tBoleta.Data
                Else
                    dataSet = Me.GenereDSError(tBoleta.MSG_Error)
                End If
            Else
                dataSet = Me.GenereDSError("Conexión inválida!")
            End If
        Catch ex As System.Exception
            dataSet = Me.GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return dataSet
    End Function
#End Region
#End Region

#Region "OPERACION SUCURSAL"

    ''' <summary>
    ''' Returns the lookup result directly. The Return inside Try still passes through Finally, so
    ''' the connection is closed before the value reaches the caller. An invalid connection or an
    ''' exception also gives False, which a caller cannot tell apart from "not open".
    ''' </summary>
    Public Function OperacionSucursalAbierta(ByVal pConexion As String, pEmpID As Integer, pSucID As Integer) As Boolean
        Try
            If (Me.ValidarConexion(pConexion) = True) Then
                Dim mBoperacion = New WELVAVEX.Facturacion.TOperacionSucursal(Me._Transaccion.Conexion)
                Return mBoperacion.OperacionSucursalAbierta(pEmpID, pSucID)
            End If
        Catch ex As Exception
            Return False
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return False
    End Function


    ''' <summary>
    ''' The caller's record becomes Col and Insert does the work. Only a Boolean comes back, so
    ''' MSG_Error is dropped and the caller never learns why a failure happened; ret is used only on
    ''' the invalid-connection path.
    ''' </summary>
    Public Function OperacionSucursalAbrir(ByVal pConexion As String, pData As WELVAVEX.AccesoTablas.TRegOperacionSucursal) As Boolean
        Dim ret As Boolean = False
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mOperacion As New WELVAVEX.Facturacion.TOperacionSucursal(Me._Transaccion.Conexion) With {.Col = pData}

                If mOperacion.Insert Then
                    Return True
                Else
                    Return False
                End If
            Else
                ret = False
            End If
        Catch ex As Exception
            Return False
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Cierra sucursal
    ''' </summary>
    Public Function OperacionSucursalCerrar(ByVal pConexion As String, pData As WELVAVEX.AccesoTablas.TRegOperacionSucursal) As String
        ' The caller's record becomes Col and Cerrar runs on it. An empty string means success;
        ' otherwise the text is MSG_Error, "Conexión inválida!" or the exception message. The
        ' early Returns inside Try still run the Finally close.
        Dim ret As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mOperacion As New WELVAVEX.Facturacion.TOperacionSucursal(Me._Transaccion.Conexion) With {.Col = pData}

                If mOperacion.Cerrar Then
                    Return ""
                Else
                    Return mOperacion.MSG_Error
                End If
            Else
                ret = "Conexión inválida!"
            End If
        Catch ex As Exception
            ret = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return ret
    End Function


    ''' <summary>
    ''' Unlike OperacionSucursalAbierta, this returns a record: mOperacion.Col as it stands after a
    ''' True lookup. A False lookup, an invalid connection or an exception all give Nothing.
    ''' </summary>
    Public Function OperacionSucursal_Abierta(ByVal pConexion As String, ByVal pEmp_ID As Integer, pSuc_ID As Integer) As TRegOperacionSucursal
        Dim objView As TRegOperacionSucursal = Nothing
        Try
            If (Me.ValidarConexion(pConexion) = True) Then
                Dim mOperacion As New WELVAVEX.Facturacion.TOperacionSucursal(Me._Transaccion.Conexion)
                If (mOperacion.OperacionSucursalAbierta(pEmp_ID, pSuc_ID) = True) Then
                    objView = mOperacion.Col
                End If
            End If
        Catch ex As Exception
            objView = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return objView
    End Function

#End Region

#Region "OPERACION CAJA"

    ''' <summary>
    ''' Gets card payments for one withdrawal, keyed by Emp_id, Suc_id, Caja_id, Cierre_id and
    ''' Retiro_id. The constructor's second argument is the one OperacionCaja_Retiro fills from
    ''' pModulo_Id; here it is fixed at 2. The result of obtenerPagoXTarjeta is not checked, so Data
    ''' is returned whatever it holds. An invalid connection gives Nothing.
    ''' </summary>
    Public Function obtenerPagoXTarjeta(ByVal pConexion As String, pEmpID As Integer, pSucID As Integer, pCajaId As Integer, pCierreId As Integer, pRetiroId As Integer) As DataSet
        Dim ds As DataSet = Nothing
        Try
            If (Me.ValidarConexion(pConexion) = True) Then
                Dim mRetiro = New WELVAVEX.Facturacion.TRetiroCaja(Me._Transaccion.Conexion, 2)
                mRetiro.Col.Emp_id = pEmpID
                mRetiro.Col.Suc_id = pSucID
                mRetiro.Col.Caja_id = pCajaId
                mRetiro.Col.Cierre_id = pCierreId
                mRetiro.Col.Retiro_id = pRetiroId
                mRetiro.obtenerPagoXTarjeta()
                ds = mRetiro.Data
            End If
        Catch ex As Exception
            ds = Me.GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' This opens a register with the closing record supplied by the caller. Error text comes from
    ''' Apertura, "Conexión inválida!" or an exception.
    ''' </summary>
    Public Function OperacionCaja_Apertura(ByVal pConexion As String, pCajaCierre As WELVAVEX.AccesoTablas.TRegCajaCierre) As String
        Dim str As String = ""
        Try
            If (Me.ValidarConexion(pConexion) = True) Then

                ' Col is the caller's record exactly as given; no field is set or checked here
                ' before Apertura runs.
                Dim caja As New TOperacionCaja(Me._Transaccion.Conexion) With {.Col = pCajaCierre}

                If Not caja.Apertura() Then _
                    str = caja.MSG_Error
            Else
                str = "Conexión inválida!"
            End If
        Catch ex As System.Exception
            str = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return str
    End Function

    ''' <summary>
    ''' Checks for an open register matching all four of Emp_id, Suc_id, Caja_id and Usuario_id. It
    ''' returns caja.Col after a True result from Abierta_operacion, and Nothing for a False result,
    ''' an invalid connection or an exception.
    ''' </summary>
    Public Function OperacionCaja_Abierta(ByVal pConexion As String, ByVal pEmp_id As Integer, pSuc_id As Integer, pCaja_id As Integer, pUsuario_id As Integer) As TRegCajaCierre
        Dim objView As TRegCajaCierre = Nothing
        Try
            If (Me.ValidarConexion(pConexion) = True) Then
                Dim caja As New TOperacionCaja(Me._Transaccion.Conexion)
                caja.Col.Emp_id = pEmp_id
                caja.Col.Suc_id = pSuc_id
                caja.Col.Caja_id = pCaja_id
                caja.Col.Usuario_id = pUsuario_id

                If caja.Abierta_operacion Then
                    objView = caja.Col
                End If
            End If
        Catch ex As Exception
            objView = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return objView
    End Function
    ''' <summary>
    ''' Informa si hay cajas abiertas para efectos de cierre
    ''' </summary>
    Public Function OperacionCaja_CajasAbiertas(ByVal pConexion As String, pEmpID As Integer, pSucID As Integer) As Boolean
        ' False is also returned on an invalid connection, so a False result does not by itself
        ' prove that every register is closed. A failed lookup or an exception returns True so
        ' closing is held back.
        Try
            If (Me.ValidarConexion(pConexion) = True) Then
                Dim mCaja = New WELVAVEX.Facturacion.TOperacionCaja(Me._Transaccion.Conexion)
                ' OrElse short-circuits, so Eof is read only when CajasAbiertas returns False.
                ' Even then, a result that is not at end of data counts as open: CajasAbiertas
                ' False with Eof False yields True.
                Return mCaja.CajasAbiertas(pEmpID, pSucID) OrElse Not mCaja.Eof
            Else
                Return False
            End If
        Catch ex As Exception
            Return True
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

    End Function

    ''' <summary>
    ''' Returns Nothing when validation fails or List returns False, and the MSG_Error is dropped.
    ''' Only an exception produces a GenereDSError DataSet.
    ''' </summary>
    Public Function OperacionCaja_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim dts As DataSet = Nothing
        Try
            If (Me.ValidarConexion(pConexion) = True) Then
                Dim tCaja As TOperacionCaja = New TOperacionCaja(Me._Transaccion.Conexion)

                If tCaja.List(pParam) Then
                    dts = tCaja.Data
                Else
                    dts = Nothing
                End If
            Else
                dts = Nothing
            End If
        Catch ex As System.Exception
            dts = Me.GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return dts
    End Function

    ''' <summary>
    ''' Same Nothing-versus-error-DataSet contract as OperacionCaja_List, but the rows come from
    ''' ListOpenHold.
    ''' </summary>
    Public Function OperacionCaja_ListOpenHold(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim dts As DataSet = Nothing
        Try
            If (Me.ValidarConexion(pConexion) = True) Then
                Dim tCaja As TOperacionCaja = New TOperacionCaja(Me._Transaccion.Conexion)

                If tCaja.ListOpenHold(pParam) Then
                    dts = tCaja.Data
                Else
                    dts = Nothing
                End If
            Else
                dts = Nothing
            End If
        Catch ex As System.Exception
            dts = Me.GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return dts
    End Function

    ''' <summary>
    ''' Closes a register using the caller's record as Col. The result is "" on success, otherwise
    ''' MSG_Error, "Conexión inválida!" or the exception text.
    ''' </summary>
    Public Function OperacionCaja_Cerrar(ByVal pConexion As String, pCajaCierre As WELVAVEX.AccesoTablas.TRegCajaCierre) As String
        Dim str As String = ""
        Try
            If (Me.ValidarConexion(pConexion) = True) Then

                Dim caja As New TOperacionCaja(Me._Transaccion.Conexion) With {.Col = pCajaCierre}

                If Not caja.CerrarOperacion() Then _
                    str = caja.MSG_Error
            Else
                str = "Conexión inválida!"
            End If
        Catch ex As System.Exception
            str = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return str
    End Function

    ''' <summary>
    ''' The shortfall and the allowed shortfall pass unchanged to CerrarOperacion_Faltante. This
    ''' wrapper does not compare them or validate them itself.
    ''' </summary>
    Public Function OperacionCaja_CerrarFaltante(ByVal pConexion As String, pCajaCierre As WELVAVEX.AccesoTablas.TRegCajaCierre, ByVal pFaltante As Double, pFaltante_Permitido As Double) As String
        Dim str As String = ""
        Try
            If (Me.ValidarConexion(pConexion) = True) Then

                Dim caja As New TOperacionCaja(Me._Transaccion.Conexion) With {.Col = pCajaCierre}

                If Not caja.CerrarOperacion_Faltante(pFaltante, pFaltante_Permitido) Then _
                    str = caja.MSG_Error
            Else
                str = "Conexión inválida!"
            End If
        Catch ex As System.Exception
            str = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return str
    End Function

    'Almacena caja con faltante pero no cierra la operación
    Public Function OperacionCaja_Almacenar_Caja_Faltante(ByVal pConexion As String, pCajaCierre As WELVAVEX.AccesoTablas.TRegCajaCierre, ByVal pFaltante As Double, pFaltante_Permitido As Double) As String
        Dim str As String = ""
        Try
            If (Me.ValidarConexion(pConexion) = True) Then

                Dim caja As New TOperacionCaja(Me._Transaccion.Conexion) With {.Col = pCajaCierre}

                ' Takes the same two amounts as OperacionCaja_CerrarFaltante but calls
                ' Almacenar_Cierre_Faltante, with the same status-string result.
                If Not caja.Almacenar_Cierre_Faltante(pFaltante, pFaltante_Permitido) Then _
                    str = caja.MSG_Error
            Else
                str = "Conexión inválida!"
            End If
        Catch ex As System.Exception
            str = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return str
    End Function

    ''' <summary>
    ''' Records a cash withdrawal. pModulo_Id goes to the TRetiroCaja constructor and the caller's
    ''' record becomes Col.
    ''' </summary>
    Public Function OperacionCaja_Retiro(ByVal pConexion As String, pDatos As TRegCajaRetiro, pModulo_Id As Integer) As String
        Dim str As String = ""
        Try
            If (Me.ValidarConexion(pConexion) = True) Then

                Dim retiro As New TRetiroCaja(Me._Transaccion.Conexion, pModulo_Id) With {.Col = pDatos}

                If retiro.Insert Then
                    ' On success pDatos.Retiro_id is set to the new id and the reply is "ID:" plus
                    ' that id, so an id of 12 gives "ID:12". A failed insert sets it to 0, while
                    ' an exception leaves it as it was.
                    pDatos.Retiro_id = retiro.Col.Retiro_id
                    str = "ID:" & retiro.Col.Retiro_id
                Else
                    pDatos.Retiro_id = 0
                    str = retiro.MSG_Error
                End If
            Else
                str = "Conexión inválida!"
            End If
        Catch ex As System.Exception
            str = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return str
    End Function

#End Region

End Class
