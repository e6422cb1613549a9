' Exposes inventory operations on foreign orders, directed purchases, cost calculations and local
' receipts (boletas) by wrapping the WELVAVEX.Inventario business objects. Each method validates
' the connection string with ValidarConexion and builds a business object on the shared
' _Transaccion.Conexion. It then loads the inputs onto that object (through Data, Col or direct
' arguments) and makes one call. Write methods return an empty string on success or error text,
' reads return a DataSet or one built by GenereDSError, and scan or lookup methods return a record
' or Nothing. Every method closes _Transaccion.Conexion in Finally, so no call leaves the shared
' connection open for the next one.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Inventario
Partial Public Class TInventario
    Inherits TControlBusiness
    ''' <summary>
    ''' Hands the caller's detail record to TOrdenDetalle, runs Scanea(False) and returns the record
    ''' the object holds afterward. An invalid connection and an exception both yield Nothing, so
    ''' the caller gets no error text in either case.
    ''' </summary>
    Public Function Orden_Exterior_Scanea(ByVal pConexion As String, ByVal pRegDetalle As WELVAVEX.AccesoTablas.TRegOrdenDetalle) As WELVAVEX.AccesoTablas.TRegOrdenDetalle
        Dim RegActualizado As WELVAVEX.AccesoTablas.TRegOrdenDetalle = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim CSolicitado As New WELVAVEX.Inventario.TOrdenDetalle(_Transaccion.Conexion)
                ' The record goes in through Col before Scanea and is read back from Col after it,
                ' so the result reflects whatever Scanea left on that property.
                CSolicitado.Col = pRegDetalle
                CSolicitado.Scanea(False)
                RegActualizado = CSolicitado.Col
            End If
        Catch ex As Exception
            ' The exception message is dropped here; callers see the same Nothing as for an
            ' invalid connection.
            RegActualizado = Nothing
        Finally
            ' Runs on every path, including when ValidarConexion returned False and no business
            ' object was created.
            _Transaccion.Conexion.Close()
        End Try
        Return RegActualizado
    End Function

    ''' <summary>
    ''' Same scan pattern as Orden_Exterior_Scanea, but on TCompraDirigida. The record travels
    ''' through the _Det field, and Scanea takes no argument.
    ''' </summary>
    Public Function Compra_Dirigida_Scanea(ByVal pConexion As String, ByVal pRegDetalle As WELVAVEX.AccesoTablas.TRegCompraDirigidaDetalle) As WELVAVEX.AccesoTablas.TRegCompraDirigidaDetalle
        Dim RegActualizado As WELVAVEX.AccesoTablas.TRegCompraDirigidaDetalle = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim CSolicitado As New WELVAVEX.Inventario.TCompraDirigida(_Transaccion.Conexion)
                CSolicitado._Det = pRegDetalle
                CSolicitado.Scanea()
                RegActualizado = CSolicitado._Det
            End If
        Catch ex As Exception
            RegActualizado = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return RegActualizado
    End Function

    ''' <summary>
    ''' All three outcomes share one String return: the equivalent from TBoletaLocal, the text
    ''' "Conexión inválida!" or an exception message. Callers can only tell them apart by content.
    ''' </summary>
    Public Function Determina_Equivalente(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pArt_id As String) As String
        Dim Equivalente As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim Col As New WELVAVEX.Inventario.TBoletaLocal(_Transaccion.Conexion)
                Equivalente = Col.Determina_Equivalente(pEmp_id, pArt_id)
            Else
                Equivalente = "Conexión inválida!"
            End If
        Catch ex As Exception
            Equivalente = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Equivalente
    End Function
    ''' <summary>
    ''' Returns the suggested-articles DataSet on success and an error DataSet when SugerirArticulos
    ''' fails or throws. When the connection is invalid, no branch assigns Resultado, so the result
    ''' is Nothing rather than an error DataSet.
    ''' </summary>
    Public Function Orden_Exterior_SugerirArticulos(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim Resultado As DataSet = Nothing

        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Col As New TOrdenExterior(_Transaccion.Conexion)
                If Col.SugerirArticulos(pParam) Then
                    Resultado = Col.Data
                Else
                    Resultado = GenereDSError(Col.MSG_Error)
                End If
            End If
        Catch ex As Exception
            Resultado = GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return Resultado
    End Function
    ''' <summary>
    ''' An empty string means the order was sent; otherwise the text is the error message.
    ''' </summary>
    Public Function Orden_Exterior_EnviarOrden(ByVal pConexion As String, ByVal pParam As ParamFilter, ByVal pDatos As DataSet) As String
        ' Starts empty because the success path assigns nothing. That keeps the
        ' empty-string-means-sent rule in the summary above.
        Dim Resultado As String = ""

        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Col As New TOrdenExterior(_Transaccion.Conexion)
                ' The order content travels in the DataSet, so Data must be set before EnviarOrden
                ' runs; pParam is passed separately as its argument.
                Col.Data = pDatos
                If Not Col.EnviarOrden(pParam) Then
                    Resultado = Col.MSG_Error
                End If
            Else
                Resultado = "Conexión inválida!"
            End If
        Catch ex As Exception
            Resultado = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return Resultado
    End Function
    ''' <summary>
    ''' Returns an empty string when Enviar_AlmacenFiscal succeeds, otherwise MSG_Error, "Conexión
    ''' inválida!" or the exception message.
    ''' </summary>
    Public Function Orden_Exterior_Enviar_AlmacenFiscal(ByVal pConexion As String, ByVal pDatos As DataSet, ByVal pUsuario_Id As Integer) As String
        Dim Resultado As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Col As New TOrdenExterior(_Transaccion.Conexion)
                Col.Data = pDatos
                ' The applying user is not read from pDatos. It is written onto Col.Col after Data
                ' is assigned and before Enviar_AlmacenFiscal runs.
                Col.Col.Usuario_Aplica = pUsuario_Id
                If Not Col.Enviar_AlmacenFiscal() Then
                    Resultado = Col.MSG_Error
                End If
            Else
                Resultado = "Conexión inválida!"
            End If
        Catch ex As Exception
            Resultado = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return Resultado
    End Function

    ''' <summary>
    ''' On success returns the new calculation id as text rather than an empty string. For example,
    ''' Calculo_Id 57 gives "57", while a failure returns MSG_Error, the invalid-connection text or
    ''' an exception message.
    ''' </summary>
    Public Function Calculo_Insert(ByVal pConexion As String, ByVal pDatos As DataSet) As String
        Dim Resultado As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim Col As New TOrdenCalculo(_Transaccion.Conexion)
                Col.Data = pDatos
                If Not Col.Insert() Then
                    Resultado = Col.MSG_Error
                Else
                    ' Calculo_Id is read only after Insert returns True, so the id is whatever
                    ' Insert left on Col.Col.
                    Resultado = CStr(Col.Col.Calculo_Id)
                End If
            Else
                Resultado = "Conexión inválida!"
            End If
        Catch ex As Exception
            Resultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Resultado
    End Function
    ''' <summary>
    ''' Saves changes to a calculation from pDatos through Modify; an empty string means success.
    ''' </summary>
    Public Function Calculo_Update(ByVal pConexion As String, ByVal pDatos As DataSet) As String
        Dim Resultado As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim Col As New TOrdenCalculo(_Transaccion.Conexion)
                Col.Data = pDatos
                If Not Col.Modify() Then
                    Resultado = Col.MSG_Error
                End If
            Else
                Resultado = "Conexión inválida!"
            End If
        Catch ex As Exception
            Resultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Resultado
    End Function
    ''' <summary>
    ''' Identifies the calculation only by the Emp_Id, Suc_Id and Calculo_Id key set on Col.Col
    ''' before Remove. No DataSet is involved.
    ''' </summary>
    Public Function Calculo_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer,
                                   ByVal pCalculo_Id As Integer) As String
        Dim Resultado As String = ""

        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Col As New TOrdenCalculo(_Transaccion.Conexion)
                Col.Col.Emp_Id = pEmp_Id
                Col.Col.Suc_Id = pSuc_Id
                Col.Col.Calculo_Id = pCalculo_Id
                If Not Col.Remove() Then
                    Resultado = Col.MSG_Error
                End If
            Else
                Resultado = "Conexión inválida!"
            End If
        Catch ex As Exception
            Resultado = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return Resultado
    End Function
    ''' <summary>
    ''' Loads one calculation by key. Both an invalid connection and ListKey returning False give
    ''' Nothing; only an exception produces an error DataSet.
    ''' </summary>
    Public Function Calculo_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer,
                                    ByVal pCalculo_Id As Integer) As DataSet
        Dim resultado As DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim col As New TOrdenCalculo(_Transaccion.Conexion)
                col.Col.Emp_Id = pEmp_Id
                col.Col.Suc_Id = pSuc_Id
                col.Col.Calculo_Id = pCalculo_Id
                If col.ListKey() Then
                    resultado = col.Data
                End If
            End If
        Catch ex As Exception
            resultado = GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return resultado
    End Function

    ''' <summary>
    ''' Every failure path here (List returning False, invalid connection, exception) returns an
    ''' error DataSet, so callers always get a DataSet back.
    ''' </summary>
    Public Function Calculo_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim Resultado As DataSet = Nothing

        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Col As New TOrdenCalculo(_Transaccion.Conexion)
                If Col.List(pParam) Then
                    Resultado = Col.Data
                Else
                    Resultado = GenereDSError(Col.MSG_Error)
                End If
            Else
                Resultado = GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            Resultado = GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return Resultado
    End Function
    ''' <summary>
    ''' Lists calculations for a branch, state and date range, limited to the branch's
    ''' goods-receiving warehouse, which is read from the branch parameters.
    ''' </summary>
    Public Function Calculo_ListxFechas(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer,
                                        ByVal pEstado As String, ByVal pFechaInicial As Date, ByVal pFechaFinal As Date) As DataSet
        Dim Resultado As DataSet = Nothing

        Try
            If Me.ValidarConexion(pConexion) Then
                Dim param As Welvavex.Parametros.TParametrosSucursal
                param = New Welvavex.Parametros.TParametrosSucursal(_Transaccion.Conexion)
                ' Load must run before Param.Bodega_Recepcion_Mercaderia is read below, since the
                ' warehouse comes from the loaded branch parameters.
                param.Load(pEmp_Id, pSuc_Id)
                Dim Col As New TOrdenCalculo(_Transaccion.Conexion)
                Dim pBodega_Recepcion_Mercaderia As Integer = param.Param.Bodega_Recepcion_Mercaderia
                Col.Col.Emp_Id = pEmp_Id
                Col.Col.Suc_Id = pSuc_Id
                ' Company, branch and state go on Col.Col, while the dates and warehouse are
                ' passed as ListXFechas arguments.
                Col.Col.Estado = pEstado

                If Col.ListXFechas(pFechaInicial, pFechaFinal, pBodega_Recepcion_Mercaderia) Then
                    Resultado = Col.Data
                Else
                    Resultado = GenereDSError(Col.MSG_Error)
                End If
            Else
                Resultado = GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            Resultado = GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return Resultado
    End Function

    ''' <summary>
    ''' Builds the print data from six keys set on Col.Col: company, branch, order, calculation,
    ''' supplier and warehouse. Any failure returns an error DataSet.
    ''' </summary>
    Public Function Calculo_Imprimir(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer,
                                     ByVal pOrden_Id As Integer, ByVal pCalculo_Id As Integer,
                                     ByVal pProveedor_Id As Integer, ByVal pBodega_Id As Integer) As DataSet
        Dim resultado As DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim col As New TOrdenCalculo(_Transaccion.Conexion)
                col.Col.Emp_Id = pEmp_Id
                col.Col.Suc_Id = pSuc_Id
                col.Col.Orden_Id = pOrden_Id
                col.Col.Calculo_Id = pCalculo_Id
                col.Col.Prov_Id = pProveedor_Id
                col.Col.Bodega_Id = pBodega_Id
                If col.Imprimir() Then
                    resultado = col.Data
                Else
                    resultado = GenereDSError(col.MSG_Error)
                End If
            Else
                resultado = GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            resultado = GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return resultado
    End Function
    ''' <summary>
    ''' Sends the calculation in pDatos to Autorizar; an empty string means it was authorized.
    ''' </summary>
    Public Function Calculo_Autorizar(ByVal pConexion As String, ByVal pDatos As DataSet) As String
        Dim Resultado As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim Col As New TOrdenCalculo(_Transaccion.Conexion)
                Col.Data = pDatos
                If Not Col.Autorizar() Then
                    Resultado = Col.MSG_Error
                End If
            Else
                Resultado = "Conexión inválida!"
            End If
        Catch ex As Exception
            Resultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Resultado
    End Function
    ''' <summary>
    ''' The order keys go on Col and the article id on ColsDetalle, but the result is read from a
    ''' third record, ColsOrdenExtDet. An invalid connection, Scaneo returning False and an
    ''' exception all yield Nothing.
    ''' </summary>
    Public Function Calculo_Scaneo(ByVal pConexion As String, ByVal pEmp_Id As Integer,
                                   ByVal pSuc_Id As Integer, ByVal pArticulo_Id As String,
                                   ByVal pOrden_Id As Integer) As WELVAVEX.AccesoTablas.TRegOrdenExteriorDetalle
        Dim resultado As WELVAVEX.AccesoTablas.TRegOrdenExteriorDetalle = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim col As New WELVAVEX.Inventario.TOrdenCalculo(_Transaccion.Conexion)
                col.Col.Emp_Id = pEmp_Id
                col.Col.Suc_Id = pSuc_Id
                col.Col.Orden_Id = pOrden_Id
                col.ColsDetalle.Articulo_id = pArticulo_Id
                If col.Scaneo Then
                    resultado = col.ColsOrdenExtDet
                End If
            End If
        Catch ex As Exception
            resultado = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return resultado
    End Function
    ''' <summary>
    ''' Company goes on Col and the Nauca code on ColsDetalle; ConsultarNauca then fills ColsNauca.
    ''' An invalid connection, a False result and an exception all return Nothing.
    ''' </summary>
    Public Function Calculo_Valores_Nauca(ByVal pConexion As String, ByVal pEmp_Id As Integer,
                                            ByVal pNauca_Id As String) As WELVAVEX.AccesoTablas.TRegNauca
        Dim RegNauca As WELVAVEX.AccesoTablas.TRegNauca = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Col As New WELVAVEX.Inventario.TOrdenCalculo(_Transaccion.Conexion)
                Col.Col.Emp_Id = pEmp_Id
                Col.ColsDetalle.Nauca_Id = pNauca_Id
                If Col.ConsultarNauca Then
                    RegNauca = Col.ColsNauca
                End If
            End If
        Catch ex As Exception
            RegNauca = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return RegNauca
    End Function
    ''' <summary>
    ''' Applies the Nauca values in pDatos through ModificarValoresNauca; an empty string means
    ''' success.
    ''' </summary>
    Public Function Calculo_ModificarNauca(ByVal pConexion As String, ByVal pDatos As DataSet) As String
        Dim Resultado As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim Col As New TOrdenCalculo(_Transaccion.Conexion)
                Col.Data = pDatos
                If Not Col.ModificarValoresNauca() Then
                    Resultado = Col.MSG_Error
                End If
            Else
                Resultado = "Conexión inválida!"
            End If
        Catch ex As Exception
            Resultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Resultado
    End Function

#Region "BOLETA LOCAL"
    ''' <summary>
    ''' Maps the filter's Empresa, Sucursal and Id onto Emp_Id, Suc_Id and Orden_Id and passes
    ''' Articulo as the argument. The DataSet from ObtenerDescuentos is returned as is, with no
    ''' success flag checked.
    ''' </summary>
    Public Function ObtenerDescuentos(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim Resultado As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim Col As New WELVAVEX.Inventario.TBoletaLocal(_Transaccion.Conexion)
                Col.Col.Emp_Id = pParam.Empresa
                Col.Col.Suc_Id = pParam.Sucursal
                Col.Col.Orden_Id = pParam.Id
                Resultado = Col.ObtenerDescuentos(pParam.Articulo)
            Else
                Resultado = GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            Resultado = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Resultado
    End Function
    ''' <summary>
    ''' On success returns "ID:" followed by the receipt id; for example, Boleta_Id 42 gives
    ''' "ID:42". Error text carries no such prefix, so callers check for it before parsing the id.
    ''' </summary>
    Public Function Boleta_Local_Insert(ByVal pConexion As String, ByVal pDatos As DataSet) As String
        Dim Resultado As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Col As New TBoletaLocal(_Transaccion.Conexion)
                Col.Data = pDatos
                If Not Col.Insert Then
                    Resultado = Col.MSG_Error
                Else
                    ' Boleta_Id is read after Insert returns True, so it is the id Insert left on
                    ' Col.Col.
                    Resultado = "ID:" & Col.Col.Boleta_Id
                End If
            Else
                Resultado = "Conexión inválida!"
            End If
        Catch ex As Exception
            Resultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Resultado
    End Function
    ''' <summary>
    ''' Adds a line from pDatos and uses the same "ID:" success convention as Boleta_Local_Insert,
    ''' returning the receipt id held on Col.Col after Insert_Linea.
    ''' </summary>
    Public Function Boleta_Local_Insert_Linea(ByVal pConexion As String, ByVal pDatos As DataSet) As String
        Dim Resultado As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Col As New TBoletaLocal(_Transaccion.Conexion)
                Col.Data = pDatos
                If Not Col.Insert_Linea Then
                    Resultado = Col.MSG_Error
                Else
                    Resultado = "ID:" & Col.Col.Boleta_Id
                End If
            Else
                Resultado = "Conexión inválida!"
            End If
        Catch ex As Exception
            Resultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Resultado
    End Function
    ''' <summary>
    ''' Saves receipt changes from pDatos through Modify; an empty string means success.
    ''' </summary>
    Public Function Boleta_Local_Update(ByVal pConexion As String, ByVal pDatos As DataSet) As String
        Dim Resultado As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Col As New TBoletaLocal(_Transaccion.Conexion)
                Col.Data = pDatos
                If Not Col.Modify Then
                    Resultado = Col.MSG_Error
                End If
            Else
                Resultado = "Conexión inválida!"
            End If
        Catch ex As Exception
            Resultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Resultado
    End Function

    ''' <summary>
    ''' Updates the invoice data of the receipt in pDatos through Modificar_Facturas; an empty
    ''' string means success.
    ''' </summary>
    Public Function Boleta_Local_Modificar_Fact(ByVal pConexion As String, ByVal pDatos As DataSet) As String
        Dim Resultado As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Col As New TBoletaLocal(_Transaccion.Conexion)
                Col.Data = pDatos

                If Not Col.Modificar_Facturas Then
                    Resultado = Col.MSG_Error
                End If
            Else
                Resultado = "Conexión inválida!"
            End If
        Catch ex As Exception
            Resultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Resultado
    End Function

    ''' <summary>
    ''' Removes a receipt identified by seven key fields on Col.Col. When the linked local order has
    ''' a positive type, it also fills the count fields before Remove.
    ''' </summary>
    Public Function Boleta_Local_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pBodega_Id As Integer, ByVal pBoleta_Id As Integer, ByVal pProv_Id As Integer, ByVal pAgencia_id As Integer, ByVal pOrden_id As Integer) As String
        Dim Resultado As String = String.Empty
        Try
            Dim TipoC As Integer = 0
            If ValidarConexion(pConexion) Then
                Dim Col As New TBoletaLocal(_Transaccion.Conexion)
                Col.Col.Emp_Id = pEmp_Id
                Col.Col.Suc_Id = pSuc_Id
                Col.Col.Bodega_Id = pBodega_Id
                Col.Col.Boleta_Id = pBoleta_Id
                Col.Col.Prov_Id = pProv_Id
                Col.Col.Agencia_Id = pAgencia_id
                Col.Col.Orden_Id = pOrden_id

                ' The order type is looked up with the same connection string and order id before
                ' Remove. The lookup comes first because its result must be on Col.Col when Remove
                ' runs.
                TipoC = Orden_Local_ObtenerTipo(pConexion, pEmp_Id, pSuc_Id, pOrden_id)
                ' For example, TipoC 7 sets Conteo_Tipo to 1 and both Pedido_Id and
                ' Conteo_Documento to 7. For 0 or below, these fields stay as the new TBoletaLocal
                ' left them.
                If TipoC > 0 Then
                    Col.Col.Conteo_Tipo = 1
                    Col.Col.Pedido_Id = TipoC
                    Col.Col.Conteo_Documento = TipoC
                End If

                If Not Col.Remove Then
                    Resultado = Col.MSG_Error
                End If
            Else
                Resultado = "Conexión inválida!"
            End If
        Catch ex As Exception
            Resultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Resultado
    End Function
    ''' <summary>
    ''' Unlike the other receipt methods, the key is passed as arguments to
    ''' Boleta_Local_Borrar_Linea, and nothing is set on Col.Col. An empty string means the line was
    ''' removed.
    ''' </summary>
    Public Function Boleta_Local_Borrar_Linea(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pBodega_Id As Integer, ByVal pBoleta_Id As Integer, ByVal pArticulo_Id As String) As String
        Dim Resultado As String = String.Empty
        Try
            If ValidarConexion(pConexion) Then
                Dim Col As New TBoletaLocal(_Transaccion.Conexion)
                If Not Col.Boleta_Local_Borrar_Linea(pEmp_Id, pSuc_Id, pBodega_Id, pBoleta_Id, pArticulo_Id) Then
                    Resultado = Col.MSG_Error
                End If
            Else
                Resultado = "Conexión inválida!"
            End If
        Catch ex As Exception
            Resultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Resultado
    End Function
    ''' <summary>
    ''' Loads one receipt by company, branch, warehouse and receipt id. An invalid connection or
    ''' ListKey returning False gives Nothing; only an exception gives an error DataSet.
    ''' </summary>
    Public Function Boleta_Local_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer,
                                         ByVal pSuc_Id As Integer, ByVal pBodega_Id As Integer,
                                         ByVal pBoleta_Id As Integer) As DataSet
        Dim resultado As DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim col As New TBoletaLocal(_Transaccion.Conexion)
                col.Col.Emp_Id = pEmp_Id
                col.Col.Suc_Id = pSuc_Id
                col.Col.Bodega_Id = pBodega_Id
                col.Col.Boleta_Id = pBoleta_Id
                If col.ListKey() Then
                    resultado = col.Data
                End If
            End If
        Catch ex As Exception
            resultado = GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return resultado
    End Function

    ''' <summary>
    ''' Takes the same four keys as Boleta_Local_ListKey but calls Lista_Boleta_Local, with the same
    ''' Nothing-or-error-DataSet outcomes.
    ''' </summary>
    Public Function Boleta_Local_Lista(ByVal pConexion As String, ByVal pEmp_Id As Integer,
                                         ByVal pSuc_Id As Integer, ByVal pBodega_Id As Integer,
                                         ByVal pBoleta_Id As Integer) As DataSet
        Dim resultado As DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim col As New TBoletaLocal(_Transaccion.Conexion)
                col.Col.Emp_Id = pEmp_Id
                col.Col.Suc_Id = pSuc_Id
                col.Col.Bodega_Id = pBodega_Id
                col.Col.Boleta_Id = pBoleta_Id
                If col.Lista_Boleta_Local() Then
                    resultado = col.Data
                End If
            End If
        Catch ex As Exception
            resultado = GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return resultado
    End Function

    ''' <summary>
    ''' Passes supplier, company, branch, invoice number and receipt straight to
    ''' Listar_Boletas_Factura. An invalid connection or a False result gives Nothing.
    ''' </summary>
    Public Function Listar_Boletas_Factura(ByVal pConexion As String, ByVal pProv_Id As Integer, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pNum_Factura As String, pBoleta As Integer) As DataSet
        Dim resultado As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim col As New TBoletaLocal(_Transaccion.Conexion)
                If col.Listar_Boletas_Factura(pProv_Id, pEmp_Id, pSuc_Id, pNum_Factura, pBoleta) Then
                    resultado = col.Data
                End If
            End If
        Catch ex As Exception
            resultado = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return resultado
    End Function


    ''' <summary>
    ''' Every failure path returns an error DataSet, matching Calculo_List.
    ''' </summary>
    Public Function Boleta_Local_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim Resultado As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim Col As New TBoletaLocal(_Transaccion.Conexion)
                If Col.List(pParam) Then
                    Resultado = Col.Data
                Else
                    Resultado = GenereDSError(Col.MSG_Error)
                End If
            Else
                Resultado = GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            Resultado = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Resultado
    End Function
    ''' <summary>
    ''' Unlike Calculo_ListxFechas, no branch parameters are loaded. Only company, branch and state
    ''' go on Col.Col, and the two dates go to ListXFechas.
    ''' </summary>
    Public Function Boleta_Local_ListXFechas(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer,
                                             ByVal pEstado As String, ByVal pFecha_Inicial As Date,
                                             ByVal pFecha_Final As Date) As DataSet
        Dim Resultado As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim Col As New TBoletaLocal(_Transaccion.Conexion)
                Col.Col.Emp_Id = pEmp_Id
                Col.Col.Suc_Id = pSuc_Id
                Col.Col.Estado = pEstado
                If Col.ListXFechas(pFecha_Inicial, pFecha_Final) Then
                    Resultado = Col.Data
                Else
                    Resultado = GenereDSError(Col.MSG_Error)
                End If
            Else
                Resultado = GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            Resultado = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Resultado
    End Function
#End Region

End Class
