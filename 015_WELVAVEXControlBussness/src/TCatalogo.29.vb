' Wraps catalog maintenance for price-list customers, price-list items, sellers, document types
' and banks, each method over one table-access class. Every method runs ValidarConexion on the
' connection string, builds the matching table object on _Transaccion.Conexion, loads either key
' fields or a whole record into its Col, and calls one operation on it. Results come back as
' return values rather than exceptions. String methods return an empty string on success, or "ID:"
' plus the new key for inserts, and error text otherwise. Lookups return Nothing on failure, and
' DataSet queries wrap errors with GenereDSError. Every method closes the shared
' _Transaccion.Conexion in its Finally block, so each call must pass validation again before it
' uses it.
Imports WELVAVEX.AccesoTablas.TableType
Imports WELVAVEX.Catalogos
Imports WELVAVEX.AccesoTablas
Partial Public Class TCatalogo
    Inherits TControlBusiness
#Region "Lista Precio Datos Clientes"
    ''' <summary>
    ''' Adds the customers held in pDatos to one price list. The company and list keys go into Col
    ''' first, so Agregar_Clientes runs against that list. The result is "" on success, otherwise
    ''' the table object's MSG_Error or the exception text.
    ''' </summary>
    Public Function Lista_Precios_Agregar_Clientes(pConexion As String, pEmp_Id As Integer, pLista_Id As Integer, pDatos As DataSet) As String
        Dim rCadena As String = ""
        Try
            If ValidarConexion(pConexion) Then
                ' Created only after ValidarConexion succeeds, and bound to the same
                ' _Transaccion.Conexion that the Finally block closes.
                Dim cCentro = New TListaPrecios(_Transaccion.Conexion)
                cCentro.Col.Emp_Id = pEmp_Id
                cCentro.Col.ListaP_Id = pLista_Id
                If Not cCentro.Agregar_Clientes(pDatos) Then
                    rCadena = cCentro.MSG_Error
                End If
            Else
                ' This accented text differs from the "Conexion invalid!" returned by other
                ' methods, so callers should test for a non-empty result rather than match the
                ' exact message.
                rCadena = "Conexión inválida"
            End If
        Catch ex As Exception
            ' The exception text becomes the result, so a caller sees a non-empty string just as
            ' it would for a rule failure reported through MSG_Error.
            rCadena = ex.Message
        Finally
            ' Runs after success, failure, exception and a failed validation alike, so the
            ' connection is closed before the method returns in every path that reaches it.
            _Transaccion.Conexion.Close()
        End Try
        Return rCadena
    End Function
    ''' <summary>
    ''' The list is identified through Col, but the customer argument here is a single Integer
    ''' passed straight to Remover_Clientes, unlike the DataSet used when adding.
    ''' </summary>
    Public Function Lista_Precios_Remover_Clientes(pConexion As String, pEmp_Id As Integer, pLista_Id As Integer, pDatos As Integer) As String
        Dim rCadena As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim cCentro = New TListaPrecios(_Transaccion.Conexion)
                cCentro.Col.Emp_Id = pEmp_Id
                cCentro.Col.ListaP_Id = pLista_Id
                If Not cCentro.Remover_Clientes(pDatos) Then
                    rCadena = cCentro.MSG_Error
                End If
            Else
                rCadena = "Conexión inválida"
            End If
        Catch ex As Exception
            rCadena = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return rCadena
    End Function
#End Region

#Region "Lista Precio Clientes"
    ''' <summary>
    ''' Col is replaced wholesale by the caller's record, so Modificar works from every field pDatos
    ''' carries, keys included. This table class uses Modificar where the other catalogs use Modify.
    ''' </summary>
    Public Function Lista_Precios_Update_Cliente(pConexion As String, pDatos As TRegListaPreciosCliente) As String
        Dim rCadena As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim cCentro = New TListaPreciosCliente(_Transaccion.Conexion)
                cCentro.Col = pDatos
                If Not cCentro.Modificar Then
                    rCadena = cCentro.MSG_Error
                End If
            Else
                rCadena = "Conexion invalid!"
            End If
        Catch ex As Exception
            rCadena = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return rCadena
    End Function
    ''' <summary>
    ''' The record is both placed in Col and passed explicitly to Inserta_Cliente, so both sources
    ''' describe the same customer row.
    ''' </summary>
    Public Function Lista_Precios_Agregar_Cliente_Especifico(pConexion As String, pDato As TRegListaPreciosCliente) As String
        Dim rCadena As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim cCentro = New TListaPreciosCliente(_Transaccion.Conexion)
                cCentro.Col = pDato
                If Not cCentro.Inserta_Cliente(pDato) Then
                    rCadena = cCentro.MSG_Error
                End If
            Else
                rCadena = "Conexión inválida"
            End If
        Catch ex As Exception
            rCadena = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return rCadena
    End Function
    ''' <summary>
    ''' Returns Nothing both for an invalid connection and for any exception, with no message, so a
    ''' caller cannot tell the two apart or learn the cause. On success the result is whatever Lista
    ''' built from the filter.
    ''' </summary>
    Public Function Lista_Precios_Cliente_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegListaPreciosCliente)
        Dim rLista As List(Of TRegListaPreciosCliente) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim MyCentro = New TListaPreciosCliente(_Transaccion.Conexion)
                rLista = MyCentro.Lista(pParam)
            End If
        Catch ex As Exception
            rLista = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return rLista
    End Function
    ''' <summary>
    ''' No keys are set on Col before the call, so Ejecutar_Clientes_Wizard takes everything it
    ''' needs from pParam.
    ''' </summary>
    Public Function Lista_Precios_Cliente_Wizard_Insert(pConexion As String, pParam As ParamFilter) As String
        Dim rCadena As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim cCentro = New TListaPreciosCliente(_Transaccion.Conexion)
                If Not cCentro.Ejecutar_Clientes_Wizard(pParam) Then
                    rCadena = cCentro.MSG_Error
                End If
            Else
                rCadena = "Conexion invalid!"
            End If
        Catch ex As Exception
            rCadena = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return rCadena
    End Function
#End Region
#Region "Lista Precio Detalle"
    ''' <summary>
    ''' Replaces Col with the caller's item record and runs Modify on it. Failure comes back as
    ''' MSG_Error, or as the exception text.
    ''' </summary>
    Public Function Lista_Precios_Detalle_Update(pConexion As String, pDatos As TRegListaPreciosDetalle) As String
        Dim rCadena As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim cCentro = New TListaPreciosDetalle(_Transaccion.Conexion)
                cCentro.Col = pDatos
                If Not cCentro.Modify Then
                    rCadena = cCentro.MSG_Error
                End If
            Else
                rCadena = "Conexion invalid!"
            End If
        Catch ex As Exception
            rCadena = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return rCadena
    End Function
    ''' <summary>
    ''' Item rows are keyed by company, list and article. The article key is a String, unlike the
    ''' Integer keys used by the other catalogs here.
    ''' </summary>
    Public Function Lista_Precios_Detalle_Delete(pConexion As String, pEmpresa_id As Integer, pListaPrecios_id As Integer, pArticulo_id As String) As String
        Dim rCadena As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim cCentro = New TListaPreciosDetalle(_Transaccion.Conexion)
                cCentro.Col.Emp_Id = pEmpresa_id
                cCentro.Col.ListaP_Id = pListaPrecios_id
                cCentro.Col.Articulo_Id = pArticulo_id
                If Not cCentro.Remove Then
                    rCadena = cCentro.MSG_Error
                End If
            Else
                rCadena = "Conexion invalid!"
            End If
        Catch ex As Exception
            rCadena = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return rCadena
    End Function
    ''' <summary>
    ''' Same Nothing-on-failure contract as the customer list query. The items returned are whatever
    ''' Lista selects with pParam.
    ''' </summary>
    Public Function Lista_Precios_Detalle_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegListaPreciosDetalle)
        Dim rLista As List(Of TRegListaPreciosDetalle) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim MyCentro = New TListaPreciosDetalle(_Transaccion.Conexion)
                rLista = MyCentro.Lista(pParam)
            End If
        Catch ex As Exception
            rLista = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return rLista
    End Function
    ''' <summary>
    ''' The list keys are copied from the filter before the wizard runs: Empresa becomes Emp_Id and
    ''' Id becomes ListaP_Id. The filter and the article rows are then passed to the wizard as well.
    ''' For example, pParam.Empresa = 1 and pParam.Id = 7 target list 7 of company 1.
    ''' </summary>
    Public Function Lista_Precios_Detalle_Asociar_Articulos_Wizard(pConexion As String, pParam As ParamFilter, pDatos As List(Of TRegListaPreciosDetalle)) As String
        Dim rCadena As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim cCentro = New TListaPreciosDetalle(_Transaccion.Conexion)
                cCentro.Col.Emp_Id = pParam.Empresa
                cCentro.Col.ListaP_Id = pParam.Id
                If Not cCentro.Ejecutar_Articulos_Wizard(pParam, pDatos) Then
                    rCadena = cCentro.MSG_Error
                End If
            Else
                rCadena = "Conexion invalid!"
            End If
        Catch ex As Exception
            rCadena = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return rCadena
    End Function
#End Region
#Region "Vendedor"
    ''' <summary>
    ''' On success returns "ID:" followed by Col.Vendedor_Id as read after Insert; for example, if
    ''' it is 15 at that point the result is "ID:15". On failure it returns plain error text, so
    ''' callers detect success by the "ID:" prefix rather than an empty string.
    ''' </summary>
    Public Function Vendedor_Insert(pConexion As String, pDatos As TRegVendedor) As String
        Dim rCadena As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim cCentro = New TVendedor(_Transaccion.Conexion)
                cCentro.Col = pDatos
                If Not cCentro.Insert Then
                    rCadena = cCentro.MSG_Error
                Else
                    rCadena = "ID:" & cCentro.Col.Vendedor_Id
                End If
            Else
                rCadena = "Conexion invalid!"
            End If
        Catch ex As Exception
            rCadena = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return rCadena
    End Function
    ''' <summary>
    ''' Col takes the whole seller record, keys included, and Modify updates from it. An empty
    ''' result means success.
    ''' </summary>
    Public Function Vendedor_Update(pConexion As String, pDatos As TRegVendedor) As String
        Dim rCadena As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim cCentro = New TVendedor(_Transaccion.Conexion)
                cCentro.Col = pDatos
                If Not cCentro.Modify Then
                    rCadena = cCentro.MSG_Error
                End If
            Else
                rCadena = "Conexion invalid!"
            End If
        Catch ex As Exception
            rCadena = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return rCadena
    End Function
    ''' <summary>
    ''' Deletes by the company and seller keys alone. No other Col fields are set before Remove.
    ''' </summary>
    Public Function Vendedor_Delete(pConexion As String, pEmp_Id As Integer, pVendedor_Id As Integer) As String
        Dim rCadena As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim cCentro = New TVendedor(_Transaccion.Conexion)
                cCentro.col.Emp_Id = pEmp_Id
                cCentro.Col.Vendedor_Id = pVendedor_Id
                If Not cCentro.Remove Then
                    rCadena = cCentro.MSG_Error
                End If
            Else
                rCadena = "Conexion invalid!"
            End If
        Catch ex As Exception
            rCadena = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return rCadena
    End Function
    ''' <summary>
    ''' Returns the same Col object that was keyed and handed to ListKey, so the result holds
    ''' whatever ListKey left in it. The result is Nothing when ListKey returns False, when
    ''' validation fails or when an exception occurs.
    ''' </summary>
    Public Function Vendedor_ListKey(pConexion As String, pEmp_Id As Integer, pVendedor_Id As Integer) As TRegVendedor
        Dim rDatos As TRegVendedor = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim cCentro = New TVendedor(_Transaccion.Conexion)
                cCentro.Col.Emp_Id = pEmp_Id
                cCentro.Col.Vendedor_Id = pVendedor_Id
                If cCentro.ListKey Then
                    rDatos = cCentro.Col
                End If
            End If
        Catch ex As Exception
            rDatos = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return rDatos
    End Function
    ''' <summary>
    ''' Works like ListKey but also sets Cadena_Id on Col, so ListKey_x_Cadena can match on company,
    ''' Cadena_Id and seller together.
    ''' </summary>
    Public Function Vendedor_ListKey_x_Cadena(pConexion As String, pEmp_Id As Integer, pCadena_Id As Integer, pVendedor_Id As Integer) As TRegVendedor
        Dim rDatos As TRegVendedor = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim cCentro = New TVendedor(_Transaccion.Conexion)
                cCentro.Col.Emp_Id = pEmp_Id
                cCentro.Col.Cadena_Id = pCadena_Id
                cCentro.Col.Vendedor_Id = pVendedor_Id
                If cCentro.ListKey_x_Cadena Then
                    rDatos = cCentro.Col
                End If
            End If
        Catch ex As Exception
            rDatos = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return rDatos
    End Function
    ''' <summary>
    ''' Works like ListKey but uses ListKeyActivo. Any False result, invalid connection or exception
    ''' yields Nothing.
    ''' </summary>
    Public Function Vendedor_ListKeyActivo(pConexion As String, pEmp_Id As Integer, pVendedor_Id As Integer) As TRegVendedor
        Dim rDatos As TRegVendedor = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim cCentro = New TVendedor(_Transaccion.Conexion)
                cCentro.Col.Emp_Id = pEmp_Id
                cCentro.Col.Vendedor_Id = pVendedor_Id
                If cCentro.ListKeyActivo Then
                    rDatos = cCentro.Col
                End If
            End If
        Catch ex As Exception
            rDatos = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return rDatos
    End Function
    ''' <summary>
    ''' The branch is passed as an argument to ListKey_X_Sucursal instead of being stored on Col.
    ''' Only the company and seller keys travel in Col.
    ''' </summary>
    Public Function Vendedor_ListKey_X_Sucursal(pConexion As String, pEmp_Id As Integer, pVendedor_Id As Integer, pSuc_Id As Integer) As TRegVendedor
        Dim rDatos As TRegVendedor = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim cCentro = New TVendedor(_Transaccion.Conexion)
                cCentro.Col.Emp_Id = pEmp_Id
                cCentro.Col.Vendedor_Id = pVendedor_Id
                If cCentro.ListKey_X_Sucursal(pSuc_Id) Then
                    rDatos = cCentro.Col
                End If
            End If
        Catch ex As Exception
            rDatos = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return rDatos
    End Function
    ''' <summary>
    ''' Returns the seller list for the filter, or Nothing on an invalid connection or exception.
    ''' </summary>
    Public Function Vendedor_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegVendedor)
        Dim rLista As List(Of TRegVendedor) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim MyCentro = New TVendedor(_Transaccion.Conexion)
                rLista = MyCentro.Lista(pParam)
            End If
        Catch ex As Exception
            rLista = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return rLista
    End Function
    ''' <summary>
    ''' Same contract as Vendedor_Lista but calls ListaActivos.
    ''' </summary>
    Public Function Vendedor_ListaActivos(pConexion As String, pParam As ParamFilter) As List(Of TRegVendedor)
        Dim rLista As List(Of TRegVendedor) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim MyCentro = New TVendedor(_Transaccion.Conexion)
                rLista = MyCentro.ListaActivos(pParam)
            End If
        Catch ex As Exception
            rLista = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return rLista
    End Function
    ''' <summary>
    ''' Returns the object's Data after a successful ListActivosxCadena. A False result, an invalid
    ''' connection and an exception are each turned into a GenereDSError DataSet carrying the
    ''' matching message, instead of Nothing.
    ''' </summary>
    Public Function Vendedor_ListActivosxCadena(pConexion As String, pParam As ParamFilter) As DataSet
        Dim rDatos As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim MyCentro = New TVendedor(_Transaccion.Conexion)
                If MyCentro.ListActivosxCadena(pParam) Then
                    rDatos = MyCentro.Data
                Else
                    rDatos = GenereDSError(MyCentro.MSG_Error)
                End If
            Else
                rDatos = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            rDatos = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return rDatos
    End Function
    ''' <summary>
    ''' Same DataSet contract as the previous query, but filled by List_VendedorActivoxSucursal.
    ''' </summary>
    Public Function Vendedor_ListSucursalActivo(pConexion As String, pParam As ParamFilter) As DataSet
        Dim rDatos As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim MyCentro = New TVendedor(_Transaccion.Conexion)
                If MyCentro.List_VendedorActivoxSucursal(pParam) Then
                    rDatos = MyCentro.Data
                Else
                    rDatos = GenereDSError(MyCentro.MSG_Error)
                End If
            Else
                rDatos = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            rDatos = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return rDatos
    End Function
    ''' <summary>
    ''' This overload takes the company and branch as plain Integers and uses the list-returning
    ''' form of ListVendedorxSucursal. Failures yield Nothing.
    ''' </summary>
    Public Function Vendedor_ListSucursal(pConexion As String, pEmp_Id As Integer, pSuc_ID As Integer) As List(Of TRegVendedor)
        Dim rLista As List(Of TRegVendedor) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim MyCentro = New TVendedor(_Transaccion.Conexion)
                rLista = MyCentro.ListVendedorxSucursal(pEmp_Id, pSuc_ID)
            End If
        Catch ex As Exception
            rLista = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return rLista
    End Function
    ''' <summary>
    ''' This overload takes a ParamFilter and uses the Boolean form of ListVendedorxSucursal,
    ''' reading the rows from Data afterwards. Failures are reported through GenereDSError.
    ''' </summary>
    Public Function Vendedor_ListSucursal(pConexion As String, Param As ParamFilter) As DataSet
        Dim rDatos As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim MyCentro = New TVendedor(_Transaccion.Conexion)
                If MyCentro.ListVendedorxSucursal(Param) Then
                    rDatos = MyCentro.Data
                Else
                    rDatos = GenereDSError(MyCentro.MSG_Error)
                End If
            Else
                rDatos = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            rDatos = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return rDatos
    End Function
#End Region

#Region "Tipo Documento"
    ''' <summary>
    ''' Returns "ID:" plus Col.Tipo_Id as read after Insert on success, and otherwise the error
    ''' text, mirroring Vendedor_Insert.
    ''' </summary>
    Public Function TipoDocumento_Insert(pConexion As String, pDatos As TRegTipoDocumento) As String
        Dim rCadena As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim cCentro = New TTipoDocumento(_Transaccion.Conexion)
                cCentro.Col = pDatos
                If Not cCentro.Insert Then
                    rCadena = cCentro.MSG_Error
                Else
                    rCadena = "ID:" & cCentro.Col.Tipo_Id
                End If
            Else
                rCadena = "Conexion invalid!"
            End If
        Catch ex As Exception
            rCadena = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return rCadena
    End Function
    ''' <summary>
    ''' Modify runs on the full caller record placed in Col. An empty result means success.
    ''' </summary>
    Public Function TipoDocumento_Update(pConexion As String, pDatos As TRegTipoDocumento) As String
        Dim rCadena As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim cCentro = New TTipoDocumento(_Transaccion.Conexion)
                cCentro.Col = pDatos
                If Not cCentro.Modify Then
                    rCadena = cCentro.MSG_Error
                End If
            Else
                rCadena = "Conexion invalid!"
            End If
        Catch ex As Exception
            rCadena = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return rCadena
    End Function
    ''' <summary>
    ''' Deletes by the company and document-type keys set on Col. MSG_Error explains a False from
    ''' Remove.
    ''' </summary>
    Public Function TipoDocumento_Delete(pConexion As String, pEmp_Id As Integer, pTipo_Id As Integer) As String
        Dim rCadena As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim cCentro = New TTipoDocumento(_Transaccion.Conexion)
                cCentro.Col.Emp_Id = pEmp_Id
                cCentro.col.Tipo_Id = pTipo_Id
                If Not cCentro.Remove Then
                    rCadena = cCentro.MSG_Error
                End If
            Else
                rCadena = "Conexion invalid!"
            End If
        Catch ex As Exception
            rCadena = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return rCadena
    End Function
    ''' <summary>
    ''' Returns the keyed Col after a successful ListKey. Otherwise the result is Nothing, with no
    ''' reason given.
    ''' </summary>
    Public Function TipoDocumento_ListKey(pConexion As String, pEmp_Id As Integer, pTipo_Id As Integer) As TRegTipoDocumento
        Dim rDatos As TRegTipoDocumento = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim cCentro = New TTipoDocumento(_Transaccion.Conexion)
                cCentro.Col.Emp_Id = pEmp_Id
                cCentro.Col.Tipo_Id = pTipo_Id
                If cCentro.ListKey Then
                    rDatos = cCentro.Col
                End If
            End If
        Catch ex As Exception
            rDatos = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return rDatos
    End Function
    ''' <summary>
    ''' Returns the document types selected by the filter, or Nothing on an invalid connection or
    ''' exception.
    ''' </summary>
    Public Function TipoDocumento_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegTipoDocumento)
        Dim rLista As List(Of TRegTipoDocumento) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim MyCentro = New TTipoDocumento(_Transaccion.Conexion)
                rLista = MyCentro.Lista(pParam)
            End If
        Catch ex As Exception
            rLista = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return rLista
    End Function
#End Region

#Region "Banco"
    ''' <summary>
    ''' Returns "ID:" plus Col.Banco_Id as read after Insert, so callers use the same prefix test as
    ''' for sellers and document types.
    ''' </summary>
    Public Function Banco_Insert(pConexion As String, pDatos As TRegBanco) As String
        Dim rCadena As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim cCentro = New TBanco(_Transaccion.Conexion)
                cCentro.Col = pDatos
                If Not cCentro.Insert Then
                    rCadena = cCentro.MSG_Error
                Else
                    rCadena = "ID:" & cCentro.Col.Banco_Id
                End If
            Else
                rCadena = "Conexion invalid!"
            End If
        Catch ex As Exception
            rCadena = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return rCadena
    End Function
    ''' <summary>
    ''' The whole bank record goes into Col before Modify. An empty result means success.
    ''' </summary>
    Public Function Banco_Update(pConexion As String, pDatos As TRegBanco) As String
        Dim rCadena As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim cCentro = New TBanco(_Transaccion.Conexion)
                cCentro.Col = pDatos
                If Not cCentro.Modify Then
                    rCadena = cCentro.MSG_Error
                End If
            Else
                rCadena = "Conexion invalid!"
            End If
        Catch ex As Exception
            rCadena = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return rCadena
    End Function
    ''' <summary>
    ''' Deletes by the company and bank keys on Col. A failed Remove returns MSG_Error.
    ''' </summary>
    Public Function Banco_Delete(pConexion As String, pEmp_Id As Integer, pBanco_Id As Integer) As String
        Dim rCadena As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim cCentro = New TBanco(_Transaccion.Conexion)
                cCentro.Col.Emp_Id = pEmp_Id
                cCentro.col.Banco_Id = pBanco_Id
                If Not cCentro.Remove Then
                    rCadena = cCentro.MSG_Error
                End If
            Else
                rCadena = "Conexion invalid!"
            End If
        Catch ex As Exception
            rCadena = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return rCadena
    End Function
    ''' <summary>
    ''' Returns the keyed Col after a successful ListKey, and Nothing for a missed lookup, an
    ''' invalid connection or an exception.
    ''' </summary>
    Public Function Banco_ListKey(pConexion As String, pEmp_Id As Integer, pBanco_Id As Integer) As TRegBanco
        Dim rDatos As TRegBanco = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim cCentro = New TBanco(_Transaccion.Conexion)
                cCentro.Col.Emp_Id = pEmp_Id
                cCentro.Col.Banco_Id = pBanco_Id
                If cCentro.ListKey Then
                    rDatos = cCentro.Col
                End If
            End If
        Catch ex As Exception
            rDatos = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return rDatos
    End Function
    ''' <summary>
    ''' Returns the banks selected by pParam, or Nothing when validation fails or an exception
    ''' occurs.
    ''' </summary>
    Public Function Banco_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegBanco)
        Dim rLista As List(Of TRegBanco) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim MyCentro = New TBanco(_Transaccion.Conexion)
                rLista = MyCentro.Lista(pParam)
            End If
        Catch ex As Exception
            rLista = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return rLista
    End Function
#End Region


End Class
