' Looks up one delivery order's header, keyed by company, call center and order id, and returns it
' as a TRegExp_Orden_Encabezado_Par record. Depending on pEsPar, it reads either the paired header
' table directly or the regular header table, whose loaded values it copies field by field into a
' new paired record. Both table objects are built on _Transaccion.Conexion after ValidarConexion
' accepts pConexion. The Finally block closes that same connection on every path, including after
' an error.
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.EXPRESS

Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Dashboard
Imports WELVAVEX.FacturacionElectronica
Imports WELVAVEX.Inventario
Imports WELVAVEX.Seguridad
Imports WELVAVEX.Compras
Imports WELVAVEX.Comunicacion
Imports WELVAVEX.CuentasXCobrar
Imports WELVAVEX.CentroDistribucion
Imports WELVAVEX.Facturacion
Imports WELVAVEX.PlanLealtad
Imports WELVAVEX.InterfazConta
Imports WELVAVEX.Catalogos

Imports WELVAVEX.RECURSOS

Imports WELVAVEX.Configuracion

Imports WELVAVEX.InterfazCedi
Imports WELVAVEX.SAP
Imports WELVAVEX.MENSAJES


Partial Public Class TExpress
    Inherits TControlBusiness


#Region "videoPanel"
   
#Region "ENCABEZADO_PAR_DETALLE VideoPanel"

    ''' <exclude></exclude>  
    Public Function Exp_Orden_Encabezado_Par_Detalle_Gen(ByVal pConexion As String, ByVal pEmpresa As Integer, ByVal pCallcenter As Integer, ByVal pOrden As Int64, ByVal pEsPar As Boolean) As TRegExp_Orden_Encabezado_Par
        ' Nothing is the result for every path that does not find an order: a connection that
        ' fails validation or a key with no match. An error is passed on to the caller.
        Exp_Orden_Encabezado_Par_Detalle_Gen = Nothing
        Try
            If ValidarConexion(pConexion) Then
                ' pEsPar picks the source table. For example, pEsPar = False with company 1, call
                ' center 2 and order 1001 reads the regular header keyed (1, 2, 1001). If that
                ' order is found, the caller still gets a paired-type record carrying those same
                ' three keys.
                If pEsPar Then
                    Dim _Orden_Encabezado_Par As New TExp_Orden_Encabezado_Par(_Transaccion.Conexion)
                    ' The three key values go on Col before ListKey runs. The lookup therefore
                    ' searches by company, call center and order together, not by order id alone.
                    _Orden_Encabezado_Par.Col.Emp_Id = pEmpresa
                    _Orden_Encabezado_Par.Col.CC_Id = pCallcenter
                    _Orden_Encabezado_Par.Col.Orden_Id = pOrden
                    Dim _RegExp_Orden_Encabezado_Par As New TRegExp_Orden_Encabezado_Par
                    ' The record is returned only when ListKey reports True. Otherwise the result
                    ' stays at the Nothing set at the top.
                    If _Orden_Encabezado_Par.ListKey Then
                        Exp_Orden_Encabezado_Par_Detalle_Gen = _Orden_Encabezado_Par.Col
                    End If

                Else
                    ' This branch reads the regular header through the same transaction connection
                    ' as the paired branch, so the Finally block closes it the same way.
                    Dim _Orden_Encabezado As New TExp_Orden_Encabezado(_Transaccion.Conexion)
                    _Orden_Encabezado.Col.Emp_Id = pEmpresa
                    _Orden_Encabezado.Col.CC_Id = pCallcenter
                    _Orden_Encabezado.Col.Orden_Id = pOrden
                    Dim _RegExp_Orden_Encabezado As New TRegExp_Orden_Encabezado
                    If _Orden_Encabezado.ListKey Then

                        ' Every field is copied by hand. A field added to the regular header
                        ' reaches callers of this branch only if a matching assignment is added
                        ' below. Anything not assigned keeps the default of a new
                        ' TRegExp_Orden_Encabezado_Par.
                        Exp_Orden_Encabezado_Par_Detalle_Gen = New TRegExp_Orden_Encabezado_Par
                        With Exp_Orden_Encabezado_Par_Detalle_Gen
                            ' The key fields are copied first, so the returned record identifies
                            ' the same order the caller asked for.
                            .Emp_Id = _Orden_Encabezado.Col.Emp_Id
                            .CC_Id = _Orden_Encabezado.Col.CC_Id

                            .Orden_Id = _Orden_Encabezado.Col.Orden_Id
                            .Ubicacion_Id = _Orden_Encabezado.Col.Ubicacion_Id
                            .Cliente_Id = _Orden_Encabezado.Col.Cliente_Id
                            .Zona_Id = _Orden_Encabezado.Col.Zona_Id
                            .Repartidor_Id = _Orden_Encabezado.Col.Repartidor_Id
                            ' The raw status id and its display name, EstatusNombre, are copied
                            ' separately. Changing one here does not update the other.
                            .Estatus_id = _Orden_Encabezado.Col.Estatus_id
                            .Inicio_Registro = _Orden_Encabezado.Col.Inicio_Registro
                            .Fin_Registro = _Orden_Encabezado.Col.Fin_Registro
                            .Fec_Activar = _Orden_Encabezado.Col.Fec_Activar
                            .Fec_Despacho = _Orden_Encabezado.Col.Fec_Despacho
                            .Fec_Factura = _Orden_Encabezado.Col.Fec_Factura
                            .Fec_Ruta = _Orden_Encabezado.Col.Fec_Ruta
                            .Fec_Borrado = _Orden_Encabezado.Col.Fec_Borrado
                            .Fec_Terminada = _Orden_Encabezado.Col.Fec_Terminada
                            .Fec_Pospuesto = _Orden_Encabezado.Col.Fec_Pospuesto
                            .Fec_Modificado = _Orden_Encabezado.Col.Fec_Modificado
                            .Usuario_Registro = _Orden_Encabezado.Col.Usuario_Registro
                            .Usuario_Borrado = _Orden_Encabezado.Col.Usuario_Borrado
                            .Usuario_Modificado = _Orden_Encabezado.Col.Usuario_Modificado
                            ' Totals, rounding, change and discount amounts are copied as stored,
                            ' with no recalculation, so they match the regular header exactly.
                            .Total = _Orden_Encabezado.Col.Total
                            .Num_SubOrdenes = _Orden_Encabezado.Col.Num_SubOrdenes
                            .Suc_Factura = _Orden_Encabezado.Col.Suc_Factura
                            .Req_Factura = _Orden_Encabezado.Col.Req_Factura
                            .MonederoTarj_id = _Orden_Encabezado.Col.MonederoTarj_id
                            .Observaciones = _Orden_Encabezado.Col.Observaciones
                            .Reparto = _Orden_Encabezado.Col.Reparto
                            .Fec_Ruta_Prom = _Orden_Encabezado.Col.Fec_Ruta_Prom
                            .CF_Id = _Orden_Encabezado.Col.CF_Id
                            .CF_Tarjeta_Id = _Orden_Encabezado.Col.CF_Tarjeta_Id
                            .Redondeo = _Orden_Encabezado.Col.Redondeo
                            .Cambio_Efectivo = _Orden_Encabezado.Col.Cambio_Efectivo
                            .Descuento_Total = _Orden_Encabezado.Col.Descuento_Total
                            .Descuento_Exento = _Orden_Encabezado.Col.Descuento_Exento
                            .Descuento_Gravado = _Orden_Encabezado.Col.Descuento_Gravado
                            .Porc_Desc_Global = _Orden_Encabezado.Col.Porc_Desc_Global
                            ' Document type, customer and note texts come across unchanged,
                            ' alongside the location names and address fields that follow.
                            .TipoDoc = _Orden_Encabezado.Col.TipoDoc
                            .Cliente = _Orden_Encabezado.Col.Cliente
                            .Nota_Encabezado = _Orden_Encabezado.Col.Nota_Encabezado
                            .Nota_Pie = _Orden_Encabezado.Col.Nota_Pie
                            .Ubicacion_Nombre = _Orden_Encabezado.Col.Ubicacion_Nombre
                            .Nivel1_Nombre = _Orden_Encabezado.Col.Nivel1_Nombre
                            .Nivel2_Nombre = _Orden_Encabezado.Col.Nivel2_Nombre
                            .Nivel3_Nombre = _Orden_Encabezado.Col.Nivel3_Nombre
                            .Nivel4_Nombre = _Orden_Encabezado.Col.Nivel4_Nombre
                            .Ubicacion_Referencia = _Orden_Encabezado.Col.Ubicacion_Referencia
                            .Ubicacion_Direccion = _Orden_Encabezado.Col.Ubicacion_Direccion
                            .Ubicacion_Localidad = _Orden_Encabezado.Col.Ubicacion_Localidad
                            .Ubicacion_Num_Localidad = _Orden_Encabezado.Col.Ubicacion_Num_Localidad
                            .Color_Nombre = _Orden_Encabezado.Col.Color_Nombre
                            .Ubicacion_Lado = _Orden_Encabezado.Col.Ubicacion_Lado
                            .Ecommerce = _Orden_Encabezado.Col.Ecommerce
                            .Fec_Imprime = _Orden_Encabezado.Col.Fec_Imprime
                            .Identificacion_Id = _Orden_Encabezado.Col.Identificacion_Id
                            .Orden_SubDoc_Id = _Orden_Encabezado.Col.Orden_SubDoc_Id
                            .Eco_Venta_Id = _Orden_Encabezado.Col.Eco_Venta_Id

                            .Suc_Id_eCommerce = _Orden_Encabezado.Col.Suc_Id_eCommerce

                            ' Delivery type, card validity and driver and invoicing-branch names
                            ' are copied as stored values.
                            .Tipo_Entrega = _Orden_Encabezado.Col.Tipo_Entrega
                            .Tarjeta_Valida = _Orden_Encabezado.Col.Tarjeta_Valida
                            .Repartidor_Nombre = _Orden_Encabezado.Col.Repartidor_Nombre
                            .Suc_NombreFact = _Orden_Encabezado.Col.Suc_NombreFact
                            .EstatusNombre = _Orden_Encabezado.Col.EstatusNombre
                            ' Each stage (dispatch, invoice, order, route) has its own time,
                            ' change time and maximum time. All three are copied per stage, so the
                            ' returned record keeps the same per-stage values as the regular
                            ' header.
                            .Tiempo_Despacho = _Orden_Encabezado.Col.Tiempo_Despacho
                            .Tiempo_Cambio_Despacho = _Orden_Encabezado.Col.Tiempo_Cambio_Despacho
                            .Tiempo_Maximo_Despacho = _Orden_Encabezado.Col.Tiempo_Maximo_Despacho
                            .Tiempo_Factura = _Orden_Encabezado.Col.Tiempo_Factura
                            .Tiempo_Cambio_Factura = _Orden_Encabezado.Col.Tiempo_Cambio_Factura
                            .Tiempo_Maximo_Factura = _Orden_Encabezado.Col.Tiempo_Maximo_Factura
                            .Tiempo_Orden = _Orden_Encabezado.Col.Tiempo_Orden
                            .Tiempo_Cambio_Orden = _Orden_Encabezado.Col.Tiempo_Cambio_Orden
                            .Tiempo_Maximo_Orden = _Orden_Encabezado.Col.Tiempo_Maximo_Orden
                            .Tiempo_Ruta = _Orden_Encabezado.Col.Tiempo_Ruta
                            .Tiempo_Cambio_Ruta = _Orden_Encabezado.Col.Tiempo_Cambio_Ruta
                            .Tiempo_Maximo_Ruta = _Orden_Encabezado.Col.Tiempo_Maximo_Ruta

                            ' The delay and estimated times, along with Tipo_Trancurrido, are
                            ' copied as stored values and are not derived here.
                            .Tiempo_Retraso = _Orden_Encabezado.Col.Tiempo_Retraso
                            .Tiempo_Estimado = _Orden_Encabezado.Col.Tiempo_Estimado

                            .Tipo_Trancurrido = _Orden_Encabezado.Col.Tipo_Trancurrido


                            ' Coordinates and phone are copied unchanged, so a caller mapping the
                            ' order sees the same position stored on the regular header.
                            .Latitud = _Orden_Encabezado.Col.Latitud
                            .Longitud = _Orden_Encabezado.Col.Longitud
                            .Telefono = _Orden_Encabezado.Col.Telefono
                            ' The settlement flag and the settling user end the copy. The record
                            ' is complete only once the With block finishes.
                            .Liquidada = _Orden_Encabezado.Col.Liquidada
                            .Usuario_Liquida = _Orden_Encabezado.Col.Usuario_Liquida
                        End With

                    End If

                End If
            End If
        Catch ex As Exception
            ' Any exception from validation, lookup or copying is passed on to the caller, so a
            ' failed lookup is not mistaken for an order that does not exist.
            Exp_Orden_Encabezado_Par_Detalle_Gen = Nothing
            ' Throw without an argument rethrows the original exception with its stack trace
            ' intact.
            Throw
        Finally
            ' Closing here, even after a successful lookup, means callers cannot keep using this
            ' connection after the call returns.
            _Transaccion.Conexion.Close()
        End Try
    End Function


#End Region
#End Region


End Class
