' Exposes inventory operations as thin wrappers around business objects:
' CentroDistribucion.TDistribucion, Inventario.TDevolucionProveedor,
' Inventario.TProduccion_Detalle_Composicion and CentroDistribucion.TDespachoTiempo. Each public
' function first checks pConexion with ValidarConexion, builds its business object over the shared
' Me._Transaccion.Conexion, loads the object's Col record or passes a ParamFilter, and calls one
' operation. Results come back in three shapes: a DataSet (the object's Data, or one built by
' GenereDSError from a message), a String, or the filled Col record, which is Nothing on failure.
' Every function closes the shared connection in its Finally block, so no call leaves it open for
' the next. Option Strict Off allows implicit narrowing and late binding in this class part.
Option Strict Off
Imports System.Data.SqlClient

Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Comunicacion.GestorComunicacion

Imports WELVAVEX.RECURSOS

Imports WELVAVEX.Indicadores.Reportes
Imports WELVAVEX.CuentasXCobrar.Reportes
Imports WELVAVEX.Contabilidad.Reportes
Imports WELVAVEX.Compras.Reportes
Imports WELVAVEX.Facturacion.Reportes
Imports WELVAVEX.EXPRESS.Reportes
Imports WELVAVEX.SEGURIDAD.Reportes

Imports WELVAVEX.INV.Reportes


Imports WELVAVEX.ASI.Reportes

Imports WELVAVEX.CDI.Reportes


Imports WELVAVEX.Catalogos.Reportes
Imports WELVAVEX.CDI
Imports WELVAVEX.Seguridad
Imports WELVAVEX.Inventario

Imports WELVAVEX.Contabilidad
Imports WELVAVEX.Comunicacion
Imports WELVAVEX.FacturacionElectronica
Imports WELVAVEX.InterfazConta
Imports WELVAVEX.EXPRESS
Imports WELVAVEX.Precio
Imports WELVAVEX.Compras
Imports WELVAVEX.Facturacion
Imports WELVAVEX.CuentasXCobrar
Imports WELVAVEX.CDI.Reportes.ReportesRestaurante
Imports WELVAVEX.Catalogos


Partial Public Class TInventario
    Inherits TControlBusiness


    ''' <summary>
    ''' Looks up one distribution by the four key values copied into Col. Unlike Distribucion_List,
    ''' a failed connection check or a False from ListKey returns Nothing rather than an error
    ''' DataSet. Callers therefore must test for Nothing before reading tables.
    ''' </summary>
    Public Function Distribucion_ListKey(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pDist_id As Integer, ByVal pBodega_Id As Integer) As DataSet
        ' Stays Nothing unless ListKey succeeds or an exception is turned into an error DataSet.
        Dim DsResult As DataSet = Nothing

        Try
            ' The business object is only built after the connection check passes, because it is
            ' constructed over Me._Transaccion.Conexion.
            If ValidarConexion(pConexion) Then

                Dim CntNegocio As New CentroDistribucion.TDistribucion(Me._Transaccion.Conexion)
                ' These four assignments form the lookup key ListKey reads from Col; any key field
                ' left unset keeps whatever default Col was created with.
                CntNegocio.Col.Emp_id = pEmp_id
                CntNegocio.Col.Suc_id = pSuc_id
                CntNegocio.Col.Dist_id = pDist_id
                CntNegocio.Col.Bodega_id = pBodega_Id

                ' ListKey reports success through its Boolean result and leaves the rows in Data;
                ' nothing here reads MSG_Error, so a lookup failure is silent.
                If CntNegocio.ListKey() Then
                    DsResult = CntNegocio.Data

                End If
            End If

        Catch ex As Exception
            ' An exception is not rethrown; the message is wrapped by GenereDSError so the caller
            ' still receives a DataSet.
            DsResult = GenereDSError(ex.Message)
        Finally
            ' Runs on every path, including a failed ValidarConexion, so the shared connection is
            ' closed even when no business object was created.
            Me._Transaccion.Conexion.Close()
        End Try
        Return DsResult
    End Function

    ''' <summary>
    ''' Returns the rows matching pParam, or an error DataSet when the connection check fails, when
    ''' List returns False (carrying MSG_Error), or when an exception occurs. Callers never receive
    ''' Nothing here unless GenereDSError itself returns it.
    ''' </summary>
    Public Function Distribucion_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim DsResult As DataSet = Nothing


        Try

            If ValidarConexion(pConexion) Then
                Dim CntNegocio As New CentroDistribucion.TDistribucion(Me._Transaccion.Conexion)
                ' The filter object goes straight to List; this wrapper adds no validation of its
                ' own to pParam.
                If CntNegocio.List(pParam) Then
                    DsResult = CntNegocio.Data
                Else
                    DsResult = GenereDSError(CntNegocio.MSG_Error)
                End If
            Else
                ' The fixed text marks a rejected connection string, as distinct from a database
                ' or business error.
                DsResult = GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            DsResult = GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try


        Return DsResult
    End Function

    ''' <summary>
    ''' Same wrap-and-report pattern as Distribucion_List, but the business call is Cargar_Boletas,
    ''' so the returned DataSet comes from that operation.
    ''' </summary>
    Public Function Distribucion_Cargar_Boleta(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim DsResult As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim Cnt_Negocio As New CentroDistribucion.TDistribucion(Me._Transaccion.Conexion)
                ' On False, the business object's MSG_Error becomes the single message in the
                ' error DataSet built just below.
                If Cnt_Negocio.Cargar_Boletas(pParam) Then
                    DsResult = Cnt_Negocio.Data
                Else
                    DsResult = GenereDSError(Cnt_Negocio.MSG_Error)
                End If
            Else
                DsResult = GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            DsResult = GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return DsResult
    End Function

    ''' <summary>
    ''' Loads data through Cargar_Distribucion using pParam; the success, failure and exception
    ''' paths mirror Distribucion_Cargar_Boleta.
    ''' </summary>
    Public Function Distribucion_Cargar(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim DsResult As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim Cnt_Negocio As New CentroDistribucion.TDistribucion(Me._Transaccion.Conexion)
                If Cnt_Negocio.Cargar_Distribucion(pParam) Then
                    DsResult = Cnt_Negocio.Data
                Else
                    DsResult = GenereDSError(Cnt_Negocio.MSG_Error)
                End If
            Else
                DsResult = GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            DsResult = GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return DsResult
    End Function

    ''' <summary>
    ''' Passes both the filter and a caller-supplied DataSet of articles to
    ''' Verifica_Articulos_Excel; the verification outcome is whatever that method leaves in Data.
    ''' </summary>
    Public Function Distribucion_Verifica_Articulos_Excel(ByVal pConexion As String, ByVal pParam As ParamFilter, ByVal pDsArticulos As DataSet) As DataSet
        Dim DsResult As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim Cnt_Negocio As New CentroDistribucion.TDistribucion(Me._Transaccion.Conexion)
                ' pDsArticulos is handed over as is; this wrapper neither checks it for Nothing
                ' nor checks whether it is empty.
                If Cnt_Negocio.Verifica_Articulos_Excel(pParam, pDsArticulos) Then
                    DsResult = Cnt_Negocio.Data
                Else
                    DsResult = GenereDSError(Cnt_Negocio.MSG_Error)
                End If
            Else
                DsResult = GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            DsResult = GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return DsResult
    End Function

    ''' <summary>
    ''' Checks availability for the record in pDatos, which replaces the business object's Col
    ''' wholesale instead of having key fields copied one by one.
    ''' </summary>
    Public Function Distribucion_ValidarDisponibleCEDI(ByVal pConexion As String, pDatos As TRegDistribucion) As DataSet
        ' Starts as an empty DataSet, but every branch below reassigns it, so the initial value is
        ' never what is returned.
        Dim DsResult As DataSet = New System.Data.DataSet()
        Try


            If ValidarConexion(pConexion) Then

                Dim CntNegocio As New CentroDistribucion.TDistribucion(Me._Transaccion.Conexion)
                CntNegocio.Col = pDatos
                ' ValidarDisponibleCEDI works only on the Col just assigned; a False result is
                ' reported through MSG_Error.
                If CntNegocio.ValidarDisponibleCEDI Then
                    DsResult = CntNegocio.Data
                Else
                    DsResult = GenereDSError(CntNegocio.MSG_Error)
                End If
            Else
                DsResult = GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            DsResult = GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try


        Return DsResult
    End Function

    ' ----------------------------------------------------------------------DEVOLUCIONES DE PROVEEDOR ------------------------------------------------------------------
    Public Function Dev_Proveedor_Insert(ByVal pConexion As String, pDatos As TRegDevolucionProveedor) As String

        ' Result reports the outcome as text: "ID:" plus the new key on success, otherwise an
        ' error text.
        Dim Result As String = ""

        Try

            If ValidarConexion(pConexion) Then

                Dim CntNegocio As New Inventario.TDevolucionProveedor(Me._Transaccion.Conexion)
                CntNegocio.Col = pDatos
                If CntNegocio.Insert() Then
                    ' The prefix lets callers tell success from an error message; for example a
                    ' Devolucion_Id of 57 produces "ID:57". The value is read from Col after
                    ' Insert, so it is the key Insert left there.
                    Result = "ID:" & CntNegocio.Col.Devolucion_Id
                Else
                    Result = CntNegocio.MSG_Error
                End If
            Else
                ' A rejected connection returns this literal, so callers comparing strings must
                ' treat it as an error like any MSG_Error text.
                Result = "Conexion invalid!"
            End If
        Catch ex As Exception
            Result = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Unlike Dev_Proveedor_Insert, success returns an empty string; only failures fill Result.
    ''' </summary>
    Public Function Dev_Proveedor_Update(ByVal pConexion As String, pDatos As TRegDevolucionProveedor) As String

        Dim Result As String = ""

        Try

            If ValidarConexion(pConexion) Then

                Dim CntNegocio As New Inventario.TDevolucionProveedor(Me._Transaccion.Conexion)
                CntNegocio.Col = pDatos
                ' Modify runs against the whole record passed in, so every field of pDatos is
                ' handed to the update.
                If Not CntNegocio.Modify() Then
                    Result = CntNegocio.MSG_Error
                End If
            Else
                Result = "Conexion invalid!"
            End If
        Catch ex As Exception
            Result = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Deletes by the four-part key built here; an empty string means Remove reported success.
    ''' </summary>
    Public Function Dev_Proveedor_Delete(ByVal pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pDevolucion_Id As Long) As String

        Dim Result As String = ""

        Try

            If ValidarConexion(pConexion) Then

                Dim CntNegocio As New Inventario.TDevolucionProveedor(Me._Transaccion.Conexion)
                CntNegocio.Col.Emp_Id = pEmp_Id
                CntNegocio.Col.Suc_Id = pSuc_Id
                CntNegocio.Col.Bodega_Id = pBodega_Id
                CntNegocio.Col.Devolucion_Id = pDevolucion_Id

                ' Remove reads only the key fields just set on Col; its error text is returned
                ' unchanged.
                If Not CntNegocio.Remove() Then
                    Result = CntNegocio.MSG_Error
                End If
            Else
                Result = "Conexion invalid!"
            End If
        Catch ex As Exception
            Result = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Fetches one record by the same four-part key used by Dev_Proveedor_Delete. Every failure,
    ''' whether from the connection check, a False from ListKey or an exception, collapses into
    ''' Nothing, so the cause is not passed back.
    ''' </summary>
    Public Function Dev_Proveedor_ListKey(ByVal pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pDevolucion_Id As Long) As TRegDevolucionProveedor

        Dim ICol As TRegDevolucionProveedor = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim CntNegocio As New Inventario.TDevolucionProveedor(Me._Transaccion.Conexion)
                CntNegocio.Col.Emp_Id = pEmp_Id
                CntNegocio.Col.Suc_Id = pSuc_Id
                CntNegocio.Col.Bodega_Id = pBodega_Id
                CntNegocio.Col.Devolucion_Id = pDevolucion_Id
                If CntNegocio.ListKey() Then
                    ' Returns the business object's Col after ListKey, which is where the lookup
                    ' leaves the loaded values.
                    ICol = CntNegocio.Col
                End If
            End If
        Catch ex As Exception
            ' The exception text is discarded here, unlike the DataSet-returning methods that pass
            ' it through GenereDSError.
            ICol = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return ICol
    End Function
    ''' <summary>
    ''' Runs refrescarExistencias on the record supplied and returns the record the business object
    ''' holds afterwards. Nothing signals any failure, including an exception.
    ''' </summary>
    Public Function Dev_Proveedor_refrescarExistencias(ByVal pConexion As String, pDev As TRegDevolucionProveedor) As TRegDevolucionProveedor

        Dim ICol As TRegDevolucionProveedor = Nothing

        Try

            If ValidarConexion(pConexion) Then
                Dim CntNegocio As New Inventario.TDevolucionProveedor(Me._Transaccion.Conexion)

                ' pDev is assigned as Col before the call, so refrescarExistencias works on the
                ' caller's values.
                CntNegocio.Col = pDev
                If CntNegocio.refrescarExistencias() Then
                    ICol = CntNegocio.Col
                End If


            End If
        Catch ex As Exception
            ICol = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return ICol
    End Function
    ''' <summary>
    ''' Lists records through a ParamFilter with the same error-DataSet conventions as
    ''' Distribucion_List; only the message text for a bad connection differs.
    ''' </summary>
    Public Function Dev_Proveedor_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim DsResult As DataSet = Nothing


        Try

            If ValidarConexion(pConexion) Then
                Dim CntNegocio As New Inventario.TDevolucionProveedor(Me._Transaccion.Conexion)
                If CntNegocio.List(pParam) Then
                    DsResult = CntNegocio.Data
                Else
                    DsResult = GenereDSError(CntNegocio.MSG_Error)
                End If
            Else
                DsResult = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            DsResult = GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try


        Return DsResult
    End Function
    ''' <summary>
    ''' Runs Aplicar on the full record; as with Update, an empty string means success and any text
    ''' is an error.
    ''' </summary>
    Public Function Dev_Proveedor_Aplicar(ByVal pConexion As String, pDatos As TRegDevolucionProveedor) As String

        Dim Result As String = ""

        Try

            If ValidarConexion(pConexion) Then

                Dim CntNegocio As New Inventario.TDevolucionProveedor(Me._Transaccion.Conexion)
                CntNegocio.Col = pDatos
                If Not CntNegocio.Aplicar() Then
                    Result = CntNegocio.MSG_Error
                End If
            Else
                Result = "Conexion invalid!"
            End If
        Catch ex As Exception
            Result = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Builds print data for one record. pDev_Id is an Integer while the other methods take Long
    ''' for this key, and it widens without loss when assigned to Devolucion_Id.
    ''' </summary>
    Public Function Dev_Proveedor_Imprimir(ByVal pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pDev_Id As Integer) As DataSet
        Dim DsResult As DataSet = Nothing

        Try

            If ValidarConexion(pConexion) Then
                Dim CntNegocio As New Inventario.TDevolucionProveedor(Me._Transaccion.Conexion)
                CntNegocio.Col.Emp_Id = pEmp_Id
                CntNegocio.Col.Suc_Id = pSuc_Id
                CntNegocio.Col.Bodega_Id = pBodega_Id
                CntNegocio.Col.Devolucion_Id = pDev_Id
                ' A False from Imprimir turns MSG_Error into an error DataSet, so the caller
                ' always gets a DataSet unless an exception path differs.
                If CntNegocio.Imprimir() Then
                    DsResult = CntNegocio.Data
                Else
                    DsResult = GenereDSError(CntNegocio.MSG_Error)
                End If
            Else
                DsResult = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            DsResult = GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return DsResult
    End Function
    ''' <summary>
    ''' Looks up a scanned article against Boleta_Id, not Devolucion_Id. A failed connection check
    ''' or a False from Scaneo returns Nothing; only exceptions produce an error DataSet.
    ''' </summary>
    Public Function Dev_Proveedor_Scaneo(ByVal pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pBoleta_Id As Integer, pArticulo_Id As String) As DataSet
        Dim DsResult As DataSet = Nothing

        Try

            If ValidarConexion(pConexion) Then
                Dim CntNegocio As New Inventario.TDevolucionProveedor(Me._Transaccion.Conexion)
                CntNegocio.Col.Emp_Id = pEmp_Id
                CntNegocio.Col.Suc_Id = pSuc_Id
                CntNegocio.Col.Bodega_Id = pBodega_Id
                CntNegocio.Col.Boleta_Id = pBoleta_Id
                ' The article code goes in as an argument instead of through Col, so Col carries
                ' only the context fields set above.
                If CntNegocio.Scaneo(pArticulo_Id) Then
                    DsResult = CntNegocio.Data
                End If
            End If
        Catch ex As Exception
            DsResult = GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return DsResult
    End Function

    ' ----------------------------------------------------------------------AJUSTE DE PRODUCCION DETALLE DE COMPOSICION ------------------------------------------------------------------
    Public Function Ajuste_Produccion_Detalle_Composicion_Insert(ByVal pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pAjuste As Double, ByVal pDatos As System.Data.DataSet) As String

        ' Empty on success; otherwise it holds MSG_Error or an exception message.
        Dim Result As String = ""

        Try

            If ValidarConexion(pConexion) Then

                Dim CntNegocio As New Inventario.TProduccion_Detalle_Composicion(Me._Transaccion.Conexion)
                ' pAjuste arrives as a Double and CInt rounds half to even, so 2.5 becomes 2 and
                ' 3.5 becomes 4. A value outside the Integer range throws OverflowException, which
                ' is caught below and returned as its message.
                CntNegocio.Col.Ajuste_Id = CInt(pAjuste)
                CntNegocio.Col.Emp_Id = pEmp_Id
                CntNegocio.Col.Suc_Id = pSuc_Id

                ' Insert_DS receives the caller's DataSet along with the Emp_Id, Suc_Id and
                ' Ajuste_Id context already placed on Col.
                If Not CntNegocio.Insert_DS(pDatos, Nothing, False) Then
                    Result = CntNegocio.MSG_Error
                End If
            Else
                Result = "Conexion invalid!"
            End If

        Catch ex As Exception
            Result = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Like the composition insert, but it also sets Bodega_Id and Articulo_Id on Col and passes
    ''' pUsuario_Id to Insert_DS_Composicion_Lote.
    ''' </summary>
    Public Function Ajuste_Produccion_Detalle_Composicion_Lotes_Insert(ByVal pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pArticulo_Id As String, pUsuario_Id As Integer, pAjuste As Double, ByVal pDatos As System.Data.DataSet) As String

        Dim Result As String = ""

        Try

            If ValidarConexion(pConexion) Then

                Dim CntNegocio As New Inventario.TProduccion_Detalle_Composicion(Me._Transaccion.Conexion)
                ' The same CInt rounding and overflow behaviour as in the composition insert
                ' applies to this adjustment number.
                CntNegocio.Col.Ajuste_Id = CInt(pAjuste)
                CntNegocio.Col.Emp_Id = pEmp_Id
                CntNegocio.Col.Suc_Id = pSuc_Id
                CntNegocio.Col.Bodega_Id = pBodega_Id
                CntNegocio.Col.Articulo_Id = pArticulo_Id

                If Not CntNegocio.Insert_DS_Composicion_Lote(pDatos, pUsuario_Id, Nothing, False) Then
                    Result = CntNegocio.MSG_Error
                End If
            Else
                Result = "Conexion invalid!"
            End If

        Catch ex As Exception
            Result = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return Result
    End Function
    ''' <summary>
    ''' Updates from a complete record; success is an empty string.
    ''' </summary>
    Public Function Ajuste_Produccion_Detalle_Composicion_Update(ByVal pConexion As String, pDatos As TRegAjuste_Prod_Detalle_Comp) As String

        Dim Result As String = ""

        Try

            If ValidarConexion(pConexion) Then

                Dim CntNegocio As New Inventario.TProduccion_Detalle_Composicion(Me._Transaccion.Conexion)
                CntNegocio.Col = pDatos
                If Not CntNegocio.Modify() Then
                    Result = CntNegocio.MSG_Error
                End If
            Else
                Result = "Conexion invalid!"
            End If
        Catch ex As Exception
            Result = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Removes by company, article, primary article and adjustment. pAjuste_Id is a Long, but CInt
    ''' narrows it, so a value above 2147483647 throws; the exception is caught and its message is
    ''' returned.
    ''' </summary>
    Public Function Ajuste_Produccion_Detalle_Composicion_Delete(ByVal pConexion As String, pEmp_Id As Integer, pArticulo_Id As String, pPrimario_Id As String, pAjuste_Id As Long) As String

        Dim Result As String = ""

        Try

            If ValidarConexion(pConexion) Then

                Dim CntNegocio As New Inventario.TProduccion_Detalle_Composicion(Me._Transaccion.Conexion)
                CntNegocio.Col.Emp_Id = pEmp_Id
                CntNegocio.Col.Articulo_Id = pArticulo_Id
                CntNegocio.Col.Articulo_Id_Primario = pPrimario_Id
                CntNegocio.Col.Ajuste_Id = CInt(pAjuste_Id)

                If Not CntNegocio.Remove() Then
                    Result = CntNegocio.MSG_Error
                End If
            Else
                Result = "Conexion invalid!"
            End If
        Catch ex As Exception
            Result = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Unlike the List variants, the key set on Col is only Emp_Id and Ajuste_Id, with no Suc_Id;
    ''' any failure yields Nothing.
    ''' </summary>
    Public Function Ajuste_Produccion_Detalle_Composicion_ListKey(ByVal pConexion As String, pEmp_Id As Integer, pAjuste_Id As Long) As TRegAjuste_Prod_Detalle_Comp

        Dim ICol As TRegAjuste_Prod_Detalle_Comp = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim CntNegocio As New Inventario.TProduccion_Detalle_Composicion(Me._Transaccion.Conexion)
                CntNegocio.Col.Emp_Id = pEmp_Id
                ' Narrowing the Long key with CInt throws on overflow, and the Catch turns that
                ' into a Nothing result.
                CntNegocio.Col.Ajuste_Id = CInt(pAjuste_Id)

                If CntNegocio.ListKey() Then
                    ICol = CntNegocio.Col
                End If
            End If
        Catch ex As Exception
            ICol = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return ICol
    End Function

    ''' <summary>
    ''' Filters by the values placed on Col, not by a ParamFilter; List receives Nothing, so Emp_Id,
    ''' Ajuste_Id and Suc_Id are the only criteria passed from here.
    ''' </summary>
    Public Function Ajuste_Produccion_Detalle_Composicion_List(ByVal pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pAjuste_Id As Long) As DataSet
        Dim DsResult As DataSet = Nothing


        Try
            If ValidarConexion(pConexion) Then
                Dim CntNegocio As New Inventario.TProduccion_Detalle_Composicion(Me._Transaccion.Conexion)
                CntNegocio.Col.Emp_Id = pEmp_Id
                CntNegocio.Col.Ajuste_Id = CInt(pAjuste_Id)
                CntNegocio.Col.Suc_Id = pSuc_Id
                If CntNegocio.List(Nothing) Then
                    DsResult = CntNegocio.Data
                Else
                    DsResult = GenereDSError(CntNegocio.MSG_Error)
                End If
            Else
                DsResult = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            DsResult = GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try


        Return DsResult
    End Function
    ''' <summary>
    ''' Same Col-based criteria as the composition list, but ListaLotes returns the lot rows instead
    ''' of the composition rows.
    ''' </summary>
    Public Function Ajuste_Produccion_Detalle_Composicion_Lotes_List(ByVal pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pAjuste_Id As Long) As DataSet
        Dim DsResult As DataSet = Nothing


        Try
            If ValidarConexion(pConexion) Then
                Dim CntNegocio As New Inventario.TProduccion_Detalle_Composicion(Me._Transaccion.Conexion)
                CntNegocio.Col.Emp_Id = pEmp_Id
                CntNegocio.Col.Ajuste_Id = CInt(pAjuste_Id)
                CntNegocio.Col.Suc_Id = pSuc_Id
                If CntNegocio.ListaLotes(Nothing) Then
                    DsResult = CntNegocio.Data
                Else
                    DsResult = GenereDSError(CntNegocio.MSG_Error)
                End If
            Else
                DsResult = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            DsResult = GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try


        Return DsResult
    End Function

    ' ----------------------------------------------------------------------DESPACHO TIEMPO ------------------------------------------------------------------
    Public Function Inv_Despacho_Tiempo_Insert(ByVal pConexion As String, pDatos As TRegDespachoTiempo) As String

        ' Holds whatever text the business insert returns; this wrapper does not read MSG_Error
        ' for either insert variant.
        Dim Result As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim CntNegocio As New CentroDistribucion.TDespachoTiempo(Me._Transaccion.Conexion)
                CntNegocio.Col = pDatos
                ' The return value of Insertar_Estado is passed straight to the caller, so its
                ' meaning, including how success and failure look, is defined by that method.
                Result = CntNegocio.Insertar_Estado()
            Else
                Result = "Conexion invalid!"
            End If

        Catch ex As Exception
            Result = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return Result
    End Function
    ''' <summary>
    ''' Identical to Inv_Despacho_Tiempo_Insert apart from calling Insertar_Estado_Sin_Autenticar;
    ''' the connection check and cleanup are the same.
    ''' </summary>
    Public Function Inv_Despacho_Tiempo_Insert_Sin_Autenticar(ByVal pConexion As String, pDatos As TRegDespachoTiempo) As String

        Dim Result As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim CntNegocio As New CentroDistribucion.TDespachoTiempo(Me._Transaccion.Conexion)
                CntNegocio.Col = pDatos
                Result = CntNegocio.Insertar_Estado_Sin_Autenticar()
            Else
                Result = "Conexion invalid!"
            End If

        Catch ex As Exception
            Result = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return Result
    End Function
    ''' <summary>
    ''' Modifies from the full record; an empty string means success.
    ''' </summary>
    Public Function Inv_Despacho_Tiempo_Update(ByVal pConexion As String, pDatos As TRegDespachoTiempo) As String

        Dim Result As String = ""

        Try

            If ValidarConexion(pConexion) Then

                Dim CntNegocio As New CentroDistribucion.TDespachoTiempo(Me._Transaccion.Conexion)
                CntNegocio.Col = pDatos
                If Not CntNegocio.Modify() Then
                    Result = CntNegocio.MSG_Error
                End If
            Else
                Result = "Conexion invalid!"
            End If
        Catch ex As Exception
            Result = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Deletes by a six-part key; all six values must match the record, since Remove receives only
    ''' Col.
    ''' </summary>
    Public Function Inv_Despacho_Tiempo_Delete(ByVal pConexion As String, pEmp_Id As Integer, pCEDI_Id As Integer, pSuc_Id As Integer, pPedido_Id As Long, pSubPedido_Id As Long, pDetalle_Id As Long) As String

        Dim Result As String = ""

        Try

            If ValidarConexion(pConexion) Then

                Dim CntNegocio As New CentroDistribucion.TDespachoTiempo(Me._Transaccion.Conexion)
                CntNegocio.Col.Emp_Id = pEmp_Id
                CntNegocio.Col.CEDI_Id = pCEDI_Id
                CntNegocio.Col.Suc_Id = pSuc_Id
                CntNegocio.Col.Pedido_Id = pPedido_Id
                CntNegocio.Col.SubPedido_Id = pSubPedido_Id
                CntNegocio.Col.Detalle_Id = pDetalle_Id

                If Not CntNegocio.Remove() Then
                    Result = CntNegocio.MSG_Error
                End If
            Else
                Result = "Conexion invalid!"
            End If
        Catch ex As Exception
            Result = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Fetches by the same six-part key as Inv_Despacho_Tiempo_Delete; every failure returns
    ''' Nothing with no message.
    ''' </summary>
    Public Function Inv_Despacho_Tiempo_ListKey(ByVal pConexion As String, pEmp_Id As Integer, pCEDI_Id As Integer, pSuc_Id As Integer, pPedido_Id As Long, pSubPedido_Id As Long, pDetalle_Id As Long) As TRegDespachoTiempo

        Dim ICol As TRegDespachoTiempo = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim CntNegocio As New CentroDistribucion.TDespachoTiempo(Me._Transaccion.Conexion)
                CntNegocio.Col.Emp_Id = pEmp_Id
                CntNegocio.Col.CEDI_Id = pCEDI_Id
                CntNegocio.Col.Suc_Id = pSuc_Id
                CntNegocio.Col.Pedido_Id = pPedido_Id
                CntNegocio.Col.SubPedido_Id = pSubPedido_Id
                CntNegocio.Col.Detalle_Id = pDetalle_Id
                If CntNegocio.ListKey() Then
                    ICol = CntNegocio.Col
                End If
            End If
        Catch ex As Exception
            ICol = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return ICol
    End Function

    ''' <summary>
    ''' Lists records through a ParamFilter; each failure comes back as a single-message DataSet
    ''' from GenereDSError.
    ''' </summary>
    Public Function Inv_Despacho_Tiempo_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim DsResult As DataSet = Nothing

        Try

            If ValidarConexion(pConexion) Then
                Dim CntNegocio As New CentroDistribucion.TDespachoTiempo(Me._Transaccion.Conexion)
                If CntNegocio.List(pParam) Then
                    DsResult = CntNegocio.Data
                Else
                    DsResult = GenereDSError(CntNegocio.MSG_Error)
                End If
            Else
                DsResult = GenereDSError("Conexion invalid!")
            End If

        Catch ex As Exception
            DsResult = GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try


        Return DsResult
    End Function

End Class
