' Exposes inventory operations on local receiving slips as entry points that validate a connection
' string and hand the work to an Inventario.TBoletaLocal object, or a TOrdenLocal for one lookup.
' Each method builds that object over the shared _Transaccion.Conexion and copies its arguments
' into the Col, Cols or Cols_Lote records or into Data. It then calls one TBoletaLocal method that
' reports success as a Boolean and leaves its result in Data or its error text in MSG_Error.
' Queries return Data or a DataSet built by GenereDSError, and actions return an empty string on
' success or the error text. Every method closes the shared connection in its Finally block, so
' each call stands alone and nothing stays open between calls.
Imports WELVAVEX.InterfazCedi
Imports WELVAVEX.ASIENTOSLDCOM
Imports WELVAVEX.Dashboard
Imports WELVAVEX.SAP
Imports WELVAVEX.FacturacionElectronica


Partial Public Class TInventario
    Inherits TControlBusiness

#Region "Boleta Local"

    ''' <summary>
    ''' Returns slip rows filtered by company, branch and state. On True the rows come from
    ''' tMT.Data, and on False the error DataSet carries MSG_Error, so a DataSet always comes back
    ''' even when the connection is rejected.
    ''' </summary>
    Public Function Boleta_Local_ListaDashboardInvWeb(ByVal pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pEstado As String) As DataSet
        Dim tMT As Inventario.TBoletaLocal
        Dim R As DataSet = Nothing

        Try

            If ValidarConexion(pConexion) = True Then
                tMT = New Inventario.TBoletaLocal(_Transaccion.Conexion)

                ' ListaDashboardInvWeb takes no arguments, so its filter has to be in Col before
                ' the call. Leaving a field unset would query with that field's default value.
                tMT.Col.Emp_Id = pEmp_Id
                tMT.Col.Suc_Id = pSuc_Id
                tMT.Col.Estado = pEstado

                If tMT.ListaDashboardInvWeb() = True Then
                    R = tMT.Data
                Else
                    R = GenereDSError(tMT.MSG_Error)
                End If

            Else
                R = GenereDSError("Conexión inválida!")
            End If

        Catch ex As Exception
            R = GenereDSError(ex.Message)
        Finally
            ' Runs on every exit path, including a rejected connection and a caught exception, so
            ' the shared connection is released before the result is returned.
            _Transaccion.Conexion.Close()
        End Try
        Return R
    End Function

    ''' <summary>
    ''' The arguments go straight to TOrdenLocal instead of through Col. A rejected connection or a
    ''' False result leaves R as Nothing, and only an exception produces an error DataSet, so
    ''' callers must test for Nothing as well as for the error shape.
    ''' </summary>
    Public Function List_Boletas_X_Orden_Local(ByVal pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pOrden_Id As String) As DataSet
        Dim tMT As Inventario.TOrdenLocal
        Dim R As DataSet = Nothing

        Try

            If ValidarConexion(pConexion) = True Then

                tMT = New Inventario.TOrdenLocal(_Transaccion.Conexion)

                If tMT.List_Boletas_X_Orden_Local(pEmp_Id, pSuc_Id, pOrden_Id) = True Then
                    R = tMT.Data
                End If

            End If

        Catch ex As Exception
            R = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return R
    End Function

    ''' <summary>
    ''' Company, branch and state go through Col, while the date range and supplier are passed as
    ''' arguments to ListXFechasProveedor. Both sets must be supplied together for the filter to
    ''' apply.
    ''' </summary>
    Public Function Boleta_Local_ListXFechas_Proveedor(ByVal pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer,
                             pEstado As String, pFecha_Inicial As DateTime, pFecha_Final As DateTime, pProveedor As String) As DataSet
        Dim tMT As Inventario.TBoletaLocal
        Dim R As DataSet = Nothing

        Try

            If ValidarConexion(pConexion) = True Then

                tMT = New Inventario.TBoletaLocal(_Transaccion.Conexion)

                tMT.Col.Emp_Id = pEmp_Id
                tMT.Col.Suc_Id = pSuc_Id
                tMT.Col.Estado = pEstado

                If tMT.ListXFechasProveedor(pFecha_Inicial, pFecha_Final, pProveedor) = True Then
                    R = tMT.Data
                Else
                    R = GenereDSError(tMT.MSG_Error)
                End If

            Else
                R = GenereDSError("Conexión inválida!")
            End If

        Catch ex As Exception
            R = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return R
    End Function

    ''' <summary>
    ''' Maps the ParamFilter onto Col: Empresa to Emp_Id, Sucursal to Suc_Id, Id to Boleta_Id and
    ''' Bodega to Bodega_Id. For example, Empresa 1, Sucursal 3, Id 540 and Bodega 2 select slip 540
    ''' of warehouse 2 in branch 3.
    ''' </summary>
    Public Function Boleta_Local_Obtener_Facturas(ByVal pConexion As String, pParam As AccesoTablas.ParamFilter) As DataSet
        Dim tMT As Inventario.TBoletaLocal
        Dim R As DataSet = Nothing

        Try

            If ValidarConexion(pConexion) = True Then

                tMT = New Inventario.TBoletaLocal(_Transaccion.Conexion)

                tMT.Col.Emp_Id = pParam.Empresa
                tMT.Col.Suc_Id = pParam.Sucursal
                tMT.Col.Boleta_Id = pParam.Id
                tMT.Col.Bodega_Id = pParam.Bodega

                If tMT.ObtenerFacturasBoletaLocal() = True Then
                    R = tMT.Data
                Else
                    R = GenereDSError(tMT.MSG_Error)
                End If

            Else
                R = GenereDSError("Conexión inválida!")
            End If

        Catch ex As Exception
            R = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return R
    End Function

    ''' <summary>
    ''' Uses the same ParamFilter-to-Col mapping as Boleta_Local_Obtener_Facturas and differs only
    ''' in calling ObtenerFacturasBoletaLocalEntradaInventario. A change to the mapping should be
    ''' made in both methods.
    ''' </summary>
    Public Function Boleta_Local_Obtener_Facturas_Entrada_Inventario(ByVal pConexion As String, pParam As AccesoTablas.ParamFilter) As DataSet
        Dim tMT As Inventario.TBoletaLocal
        Dim R As DataSet = Nothing

        Try

            If ValidarConexion(pConexion) = True Then

                tMT = New Inventario.TBoletaLocal(_Transaccion.Conexion)

                tMT.Col.Emp_Id = pParam.Empresa
                tMT.Col.Suc_Id = pParam.Sucursal
                tMT.Col.Boleta_Id = pParam.Id
                tMT.Col.Bodega_Id = pParam.Bodega

                If tMT.ObtenerFacturasBoletaLocalEntradaInventario() = True Then
                    R = tMT.Data
                Else
                    R = GenereDSError(tMT.MSG_Error)
                End If

            Else
                R = GenereDSError("Conexión inválida!")
            End If

        Catch ex As Exception
            R = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return R
    End Function

    ''' <summary>
    ''' Only Emp_Id is set before ObtenerListaImpuestos, so the returned list depends on the company
    ''' alone.
    ''' </summary>
    Public Function ObtenerListaImpuestos(ByVal pConexion As String, pEmp_Id As Integer) As DataSet
        Dim tMT As Inventario.TBoletaLocal
        Dim R As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) = True Then

                tMT = New Inventario.TBoletaLocal(_Transaccion.Conexion)

                tMT.Col.Emp_Id = pEmp_Id

                If tMT.ObtenerListaImpuestos() Then
                    R = tMT.Data
                Else
                    R = GenereDSError(tMT.MSG_Error)
                End If
            Else
                R = GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            R = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return R
    End Function

    ''' <summary>
    ''' Returns a String rather than a DataSet. It holds whatever Obtiene_Estado returns, "Error en
    ''' la conexión" when the connection is rejected, or the exception message, so the same value
    ''' carries either a state or an error text.
    ''' </summary>
    Public Function Boleta_Local_Obtiene_Estado(ByVal pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pId As Integer) As String  'REVISADO
        Dim tMT As Inventario.TBoletaLocal
        Dim R As String = ""

        Try
            If ValidarConexion(pConexion) = True Then
                tMT = New Inventario.TBoletaLocal(_Transaccion.Conexion)
                R = tMT.Obtiene_Estado(pEmp_id, pSuc_id, pId)
            Else
                R = "Error en la conexión"
            End If
        Catch ex As Exception
            R = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return R
    End Function

    ''' <summary>
    ''' Applies a slip. The header keys and the applying user go into Col, the detail rows go in as
    ''' Data, and pMantenerTransito is passed straight to Aplicar. An empty return string means
    ''' success.
    ''' </summary>
    Public Function Boleta_Local_Aplicar(ByVal pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer,
                                         pBoleta_Id As Integer, pOrden_Id As Integer, pProv_Id As Integer, pAgencia_Id As Integer,
                                         pUsuario_Aplica As Integer, pMantenerTransito As Boolean, pDatos As DataSet) As String
        Dim tMT As Inventario.TBoletaLocal
        Dim tMsg As String = ""

        Try
            If ValidarConexion(pConexion) = True Then

                tMT = New Inventario.TBoletaLocal(_Transaccion.Conexion)

                tMT.Col.Emp_Id = pEmp_Id
                tMT.Col.Suc_Id = pSuc_Id
                tMT.Col.Bodega_Id = pBodega_Id
                tMT.Col.Boleta_Id = pBoleta_Id
                tMT.Col.Orden_Id = pOrden_Id
                tMT.Col.Prov_Id = pProv_Id
                tMT.Col.Agencia_Id = pAgencia_Id
                tMT.Col.Usuario_Aplica = pUsuario_Aplica

                ' Aplicar reads both the Col header and these rows, so both must be set before the
                ' call.
                tMT.Data = pDatos

                If tMT.Aplicar(pMantenerTransito) = False Then
                    tMsg = tMT.MSG_Error
                End If

            Else
                tMsg = "Conexión inválida"
            End If
        Catch ex As Exception
            tMsg = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return tMsg
    End Function

    ''' <summary>
    ''' Sets up the same header and Data as Boleta_Local_Aplicar, without the transit flag, and
    ''' calls AplicarPendienteDistribucion. It likewise returns an empty string on success and
    ''' MSG_Error on failure.
    ''' </summary>
    Public Function Boleta_Local_Aplicar_Pendiente_Distribucion(ByVal pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer,
                                                                pBoleta_Id As Integer, pOrden_Id As Integer, pProv_Id As Integer, pAgencia_Id As Integer,
                                                                pUsuario_Aplica As Integer, pDatos As DataSet) As String
        Dim tMT As Inventario.TBoletaLocal
        Dim tMsg As String = ""

        Try
            If ValidarConexion(pConexion) = True Then

                tMT = New Inventario.TBoletaLocal(_Transaccion.Conexion)

                tMT.Col.Emp_Id = pEmp_Id
                tMT.Col.Suc_Id = pSuc_Id
                tMT.Col.Bodega_Id = pBodega_Id
                tMT.Col.Boleta_Id = pBoleta_Id
                tMT.Col.Orden_Id = pOrden_Id
                tMT.Col.Prov_Id = pProv_Id
                tMT.Col.Agencia_Id = pAgencia_Id
                tMT.Col.Usuario_Aplica = pUsuario_Aplica

                tMT.Data = pDatos

                If tMT.AplicarPendienteDistribucion() = False Then
                    tMsg = tMT.MSG_Error
                End If

            Else
                tMsg = "Conexión inválida"
            End If
        Catch ex As Exception
            tMsg = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return tMsg
    End Function

    ''' <summary>
    ''' Sends the caller's DataSet in as Data and returns tMT.Data as it stands after Calcular runs.
    ''' No key fields are set, so everything Calcular needs must already be in pDatos.
    ''' </summary>
    Public Function Boleta_Local_Calcular(ByVal pConexion As String, pDatos As DataSet) As DataSet
        Dim tMT As Inventario.TBoletaLocal
        Dim R As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) = True Then
                tMT = New Inventario.TBoletaLocal(_Transaccion.Conexion)
                tMT.Data = pDatos

                If tMT.Calcular() Then
                    R = tMT.Data
                Else
                    R = GenereDSError(tMT.MSG_Error)
                End If
            Else
                R = GenereDSError("Conexión inválida")
            End If
        Catch ex As Exception
            R = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return R
    End Function


    'Consulta de facturas duplicadas por proveedor
    Public Function Verifica_Facturas_Duplicadas_Proveedor(ByVal pConexion As String, pProv_id As Integer, pFactura As String) As DataSet
        ' Supplier id and invoice text go straight to the check. A True result returns tMT.Data,
        ' while a False result or an exception yields an error DataSet.
        Dim tMT As Inventario.TBoletaLocal
        Dim R As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) = True Then
                tMT = New Inventario.TBoletaLocal(_Transaccion.Conexion)

                If tMT.Verifica_Facturas_Duplicadas_Proveedor(pProv_id, pFactura) Then
                    R = tMT.Data
                Else
                    R = GenereDSError(tMT.MSG_Error)
                End If
            Else
                R = GenereDSError("Conexión inválida")
            End If
        Catch ex As Exception
            R = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return R
    End Function

    ''' <summary>
    ''' No Col fields are set; the rows in pDatos are all that Actualizar_Fecha_Facturas receives.
    ''' An empty return string means the update succeeded.
    ''' </summary>
    Public Function Boleta_Local_Actualizar_Fechas(ByVal pConexion As String, pDatos As DataSet) As String  'REVISADO
        Dim tMSG As String = ""

        Try
            If ValidarConexion(pConexion) = True Then
                Dim tMT = New Inventario.TBoletaLocal(_Transaccion.Conexion)
                tMT.Data = pDatos

                If tMT.Actualizar_Fecha_Facturas() = False Then
                    tMSG = tMT.MSG_Error
                End If
            Else
                tMSG = "Conexión inválida!"
            End If
        Catch ex As Exception
            tMSG = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return tMSG
    End Function

    ''' <summary>
    ''' Follows the same pattern as Boleta_Local_Actualizar_Fechas but calls
    ''' Modificar_Facturas_Datos_Proveedor. Which invoices change depends only on the rows in
    ''' pDatos.
    ''' </summary>
    Public Function Boleta_Local_Actualizar_Datos_Factura_Proveedor(ByVal pConexion As String, pDatos As DataSet) As String  'REVISADO
        Dim tMSG As String = ""

        Try
            If ValidarConexion(pConexion) = True Then
                Dim tMT = New Inventario.TBoletaLocal(_Transaccion.Conexion)
                tMT.Data = pDatos

                If tMT.Modificar_Facturas_Datos_Proveedor() = False Then
                    tMSG = tMT.MSG_Error
                End If
            Else
                tMSG = "Conexión inválida!"
            End If
        Catch ex As Exception
            tMSG = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return tMSG
    End Function


    ''' <summary>
    ''' The slip to void is identified only by the rows in pDatos, since no Col keys are set. It
    ''' returns an empty string on success, MSG_Error on a False result, or the exception message.
    ''' </summary>
    Public Function Boleta_Local_Anular(ByVal pConexion As String, pDatos As DataSet) As String  'REVISADO
        Dim tMSG As String = ""

        Try
            If ValidarConexion(pConexion) = True Then
                Dim tMT = New Inventario.TBoletaLocal(_Transaccion.Conexion)
                tMT.Data = pDatos

                If tMT.Anular() = False Then
                    tMSG = tMT.MSG_Error
                End If
            Else
                tMSG = "Conexión inválida!"
            End If
        Catch ex As Exception
            tMSG = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return tMSG
    End Function

    ''' <summary>
    ''' Looks up one scanned article against an order for a given supplier and agency. The result is
    ''' the Cols detail record as it stands after Scaneo, not a DataSet.
    ''' </summary>
    Public Function Boleta_Local_Scaneo(ByVal pConexion As String,
                                        pEmp_Id As Integer, pSuc_Id As Integer,
                                        pOrden_Id As Integer,
                                        pArticulo_Id As String,
                                        pProveedor_Id As Integer,
                                        pAgencia_Id As Integer) As AccesoTablas.TRegBoletaLocalDetalle
        Dim tMT As Inventario.TBoletaLocal
        Dim R As AccesoTablas.TRegBoletaLocalDetalle = Nothing

        Try
            If ValidarConexion(pConexion) = True Then
                tMT = New Inventario.TBoletaLocal(_Transaccion.Conexion)
                tMT.Col.Emp_Id = pEmp_Id
                tMT.Col.Suc_Id = pSuc_Id
                tMT.Col.Orden_Id = pOrden_Id
                ' The article id goes into the detail record Cols, while the order, supplier and
                ' agency keys go into the header record Col. Scaneo reads both records.
                tMT.Cols.Articulo_Id = pArticulo_Id
                tMT.Col.Prov_Id = pProveedor_Id
                tMT.Col.Agencia_Id = pAgencia_Id
                If tMT.Scaneo() Then
                    R = tMT.Cols
                End If
            End If

        Catch ex As Exception
            ' An exception, a rejected connection and a False result from Scaneo all yield Nothing
            ' with no message, so a caller cannot tell these cases apart.
            R = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return R
    End Function

    ''' <summary>
    ''' Passes the whole ParamFilter to CosultaBoletasArticulos instead of mapping it onto Col, so
    ''' the meaning of its fields is decided there.
    ''' </summary>
    Public Function Boleta_Local_ConsultaBoletasArt(ByVal pConexion As String, pParam As AccesoTablas.ParamFilter) As DataSet
        Dim tMT As Inventario.TBoletaLocal
        Dim R As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) = True Then
                tMT = New Inventario.TBoletaLocal(_Transaccion.Conexion)
                If tMT.CosultaBoletasArticulos(pParam) = True Then
                    R = tMT.Data
                Else
                    R = GenereDSError(tMT.MSG_Error)
                End If
            Else
                R = GenereDSError("Conexión inválida!")
            End If

        Catch ex As Exception
            R = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return R
    End Function

    ''' <summary>
    ''' Fills the four keys that identify one slip in one warehouse before Imprimir runs. Its print
    ''' data is returned from Data.
    ''' </summary>
    Public Function Boleta_Local_Imprimir(ByVal pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer,
                                    pBodega_Id As Integer, pBoleta_Id As Integer) As DataSet
        Dim tMT As Inventario.TBoletaLocal
        Dim R As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) = True Then
                tMT = New Inventario.TBoletaLocal(_Transaccion.Conexion)

                tMT.Col.Emp_Id = pEmp_Id
                tMT.Col.Suc_Id = pSuc_Id
                tMT.Col.Bodega_Id = pBodega_Id
                tMT.Col.Boleta_Id = pBoleta_Id

                If tMT.Imprimir = True Then
                    R = tMT.Data
                Else
                    R = GenereDSError(tMT.MSG_Error)
                End If
            Else
                R = GenereDSError("Conexión inválida!")
            End If

        Catch ex As Exception
            R = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return R
    End Function

    ''' <summary>
    ''' Adds Orden_Id and Estado to the slip keys used by Boleta_Local_Imprimir before calling
    ''' Imprimir_Facturas.
    ''' </summary>
    Public Function Boleta_Local_Imprimir_Facturas(ByVal pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer,
                                    pBodega_Id As Integer, pBoleta_Id As Integer, pOrden_Id As Integer, pEstado As String) As DataSet
        Dim tMT As Inventario.TBoletaLocal
        Dim R As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) = True Then
                tMT = New Inventario.TBoletaLocal(_Transaccion.Conexion)

                tMT.Col.Emp_Id = pEmp_Id
                tMT.Col.Suc_Id = pSuc_Id
                tMT.Col.Bodega_Id = pBodega_Id
                tMT.Col.Boleta_Id = pBoleta_Id
                tMT.Col.Orden_Id = pOrden_Id
                tMT.Col.Estado = pEstado

                If tMT.Imprimir_Facturas = True Then
                    R = tMT.Data
                Else
                    R = GenereDSError(tMT.MSG_Error)
                End If
            Else
                R = GenereDSError("Conexión inválida!")
            End If

        Catch ex As Exception
            R = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return R
    End Function

    ''' <summary>
    ''' Uses the slip keys plus Estado and calls Imprimir_Diferencias. Orden_Id is not set here,
    ''' unlike in Boleta_Local_Imprimir_Facturas.
    ''' </summary>
    Public Function Boleta_Local_Imprimir_Diferencias(ByVal pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer,
                                    pBodega_Id As Integer, pBoleta_Id As Integer, pEstado As String) As DataSet
        Dim tMT As Inventario.TBoletaLocal
        Dim R As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) = True Then
                tMT = New Inventario.TBoletaLocal(_Transaccion.Conexion)

                tMT.Col.Emp_Id = pEmp_Id
                tMT.Col.Suc_Id = pSuc_Id
                tMT.Col.Bodega_Id = pBodega_Id
                tMT.Col.Boleta_Id = pBoleta_Id
                tMT.Col.Estado = pEstado

                If tMT.Imprimir_Diferencias = True Then
                    R = tMT.Data
                Else
                    R = GenereDSError(tMT.MSG_Error)
                End If
            Else
                R = GenereDSError("Conexión inválida!")
            End If

        Catch ex As Exception
            R = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return R
    End Function

    ''' <summary>
    ''' Sets the same Col fields as Boleta_Local_Imprimir_Diferencias but calls
    ''' Imprimir_Diferencias_Facturas.
    ''' </summary>
    Public Function Boleta_Local_Imprimir_Diferencias_Facturas(ByVal pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer,
                                    pBodega_Id As Integer, pBoleta_Id As Integer, pEstado As String) As DataSet
        Dim tMT As Inventario.TBoletaLocal
        Dim R As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) = True Then
                tMT = New Inventario.TBoletaLocal(_Transaccion.Conexion)

                tMT.Col.Emp_Id = pEmp_Id
                tMT.Col.Suc_Id = pSuc_Id
                tMT.Col.Bodega_Id = pBodega_Id
                tMT.Col.Boleta_Id = pBoleta_Id
                tMT.Col.Estado = pEstado

                If tMT.Imprimir_Diferencias_Facturas = True Then
                    R = tMT.Data
                Else
                    R = GenereDSError(tMT.MSG_Error)
                End If
            Else
                R = GenereDSError("Conexión inválida!")
            End If

        Catch ex As Exception
            R = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return R
    End Function

    ''' <summary>
    ''' Passes company and branch directly to ConsultarFacturasCEDI. A rejected connection or a
    ''' False result returns Nothing, and only an exception returns an error DataSet.
    ''' </summary>
    Public Function Boleta_Local_ConsultaCEDI(ByVal pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer) As DataSet
        Dim tMT As Inventario.TBoletaLocal
        Dim R As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) = True Then
                tMT = New Inventario.TBoletaLocal(_Transaccion.Conexion)
                If tMT.ConsultarFacturasCEDI(pEmp_Id, pSuc_Id) = True Then
                    R = tMT.Data
                End If
            End If
        Catch ex As Exception
            R = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return R
    End Function

    ''' <summary>
    ''' R starts as the invalid-connection text, so that text is returned when ValidarConexion
    ''' rejects the connection without any other assignment.
    ''' </summary>
    Public Function Boleta_Local_Crea_Orden_CEDI(ByVal pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pPedido As Long, pUsuario_Id As Long) As String
        Dim tMT As Inventario.TBoletaLocal
        Dim R As String = "Conexión inválida!"

        Try
            If ValidarConexion(pConexion) = True Then
                tMT = New Inventario.TBoletaLocal(_Transaccion.Conexion)
                If tMT.CreaOrdenCEDI(pEmp_Id, pSuc_Id, pPedido, pUsuario_Id) = True Then
                    ' The text is built from Col.Orden_Id as it stands after CreaOrdenCEDI; for
                    ' example, an Orden_Id of 125 returns "Orden ID: 125". A failure returns
                    ' MSG_Error instead, so callers tell the outcomes apart by the text.
                    R = "Orden ID: " & tMT.Col.Orden_Id.ToString
                Else
                    R = tMT.MSG_Error
                End If
            End If
        Catch ex As Exception
            R = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return R
    End Function


    ''' <summary>
    ''' Like Boleta_Local_Crea_Orden_CEDI, R defaults to the invalid-connection text and is cleared
    ''' to an empty string only when Actualizar_Valores_Factura_Proveedor returns True.
    ''' </summary>
    Public Function Boleta_Local_Actualizar_Valores_Factura_Proveedor(ByVal pConexion As String, pDatos As DataSet) As String
        Dim tMT As Inventario.TBoletaLocal
        Dim R As String = "Conexión inválida!"

        Try
            If ValidarConexion(pConexion) = True Then
                tMT = New Inventario.TBoletaLocal(_Transaccion.Conexion)
                tMT.Data = pDatos
                If tMT.Actualizar_Valores_Factura_Proveedor() = True Then
                    R = ""
                Else
                    R = tMT.MSG_Error
                End If
            End If
        Catch ex As Exception
            R = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return R
    End Function

    ''' <summary>
    ''' Passes the filter, slip id and the applied-state flag straight to ListDetalle_ArticuloLote.
    ''' A rejected connection returns Nothing, while a False result returns an error DataSet.
    ''' </summary>
    Public Function Boleta_Local_ListDetalle_ArticuloLote(ByVal pConexion As String, pParam As AccesoTablas.ParamFilter, pBoleta_Id As Integer, pEstadoBoletaAplicada As Boolean) As DataSet
        Dim tMT As Inventario.TBoletaLocal
        Dim R As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) = True Then
                tMT = New Inventario.TBoletaLocal(_Transaccion.Conexion)

                If tMT.ListDetalle_ArticuloLote(pParam, pBoleta_Id, pEstadoBoletaAplicada) = True Then
                    R = tMT.Data
                Else
                    R = GenereDSError(tMT.MSG_Error)
                End If
            End If

        Catch ex As Exception
            R = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return R
    End Function

    Public Function Boleta_Local_Detalle_Lote_ListKey(ByVal pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer,
                                                pBoleta_id As Integer, pArticulo_Id As String, pNumeroLote As String) As Boolean
        ' False covers a rejected connection and a lot that is not there. A failed lookup
        ' or an exception propagates to the caller.
        Dim Key As Boolean = False
        Dim tMT As Inventario.TBoletaLocal

        Try
            If ValidarConexion(pConexion) = True Then
                tMT = New Inventario.TBoletaLocal(_Transaccion.Conexion)

                ' The lot lookup key is written into Cols_Lote, which ListDetalle_Lote reads. All
                ' six fields form the key for a single lot row.
                With tMT.Cols_Lote
                    .Emp_Id = pEmp_Id
                    .Suc_Id = pSuc_Id
                    .Bodega_Id = pBodega_Id
                    .Boleta_Id = pBoleta_id
                    .Articulo_Id = pArticulo_Id
                    .Numero_Lote = pNumeroLote
                End With

                Key = tMT.ListDetalle_Lote()
                ' A False result with an empty MSG_Error is treated as "not found" and returned as
                ' False. A False result with text in MSG_Error is raised as an exception instead.
                If Not Key AndAlso tMT.MSG_Error <> "" Then Throw New Exception(tMT.MSG_Error)
            End If

        Catch ex As Exception
            ' The rethrow keeps the original exception, and the Finally block still closes the
            ' connection before it reaches the caller.
            Throw
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Key
    End Function

    ''' <summary>
    ''' The caller's lot record replaces Cols_Lote whole, so every field Insertar_Detalle_Lote needs
    ''' must already be filled. An empty return string means the insert succeeded.
    ''' </summary>
    Public Function Boleta_Local_Detalle_Lote_Insert(ByVal pConexion As String, pDatos As AccesoTablas.TRegBoletaLocalDetalleLote) As String
        Dim Msj As String = ""
        Dim tMT As Inventario.TBoletaLocal

        Try
            If ValidarConexion(pConexion) = True Then
                tMT = New Inventario.TBoletaLocal(_Transaccion.Conexion)

                tMT.Cols_Lote = pDatos

                If tMT.Insertar_Detalle_Lote() = False Then
                    Msj = tMT.MSG_Error
                Else
                    Msj = ""
                End If
            Else
                Msj = "Conexion invalid!"
            End If
        Catch ex As Exception
            Msj = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Msj
    End Function

#End Region

End Class
