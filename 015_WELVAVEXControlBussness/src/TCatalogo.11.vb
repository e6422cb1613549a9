' Wraps the WELVAVEX.Catalogos data classes TNauca, TArticuloXSucursal and TArticuloXBodega behind
' one pattern on TCatalogo. Each method passes the caller's connection argument to
' ValidarConexion, builds a new data object on _Transaccion.Conexion, loads key fields or a whole
' record into its Col property, and then calls one operation whose Boolean result decides what is
' returned. Results are reported through the return value, since every method catches Exception.
' Write methods return an empty string on success and an error text otherwise, single-record reads
' return the filled Col or Nothing, and DataSet reads return Data, Nothing or an error DataSet
' built by GenereDSError. Every method closes _Transaccion.Conexion in its Finally block, so no
' data object or open connection carries over from one call to the next.
Imports WELVAVEX.AccesoTablas
Imports System.Data.SqlClient


Partial Public Class TCatalogo
Inherits TControlBusiness

#Region "Nauca"

    ''' <summary>
    ''' Saves changes to an existing Nauca record by handing the caller's TRegNauca to
    ''' TNauca.Modify. A non-empty result can be TNauca's MSG_Error, the fixed rejection text or an
    ''' exception message, so callers should test for an empty string rather than match the text.
    ''' </summary>
    Public Function Nauca_Update(ByVal pConexion As String, ByVal pDatos As TRegNauca) As String
        ' The empty-string default is the success value, and only a failure path replaces it.
        Nauca_Update = String.Empty
        Try
            If ValidarConexion(pConexion) Then
                ' A new TNauca is built on the shared _Transaccion connection for each call, and
                ' nothing about it survives the call.
                Dim x As New WELVAVEX.Catalogos.TNauca(_Transaccion.Conexion)
                ' Col is set to the caller's record, so Modify works on exactly the values passed
                ' in, including its key fields.
                x.Col = pDatos
                If Not x.Modify Then
                    Nauca_Update = x.MSG_Error
                End If
            Else
                ' This branch is taken when ValidarConexion returns False, before any data object
                ' exists.
                Nauca_Update = "Conexion invalid!"
            End If
        Catch ex As Exception
            Nauca_Update = ex.Message
        Finally
            ' This runs on every path, including a rejected connection and an exception, so each
            ' call ends with the shared connection closed.
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes one Nauca identified by the pair Emp_Id and Nauca_Id and returns an empty string on
    ''' success.
    ''' </summary>
    Public Function Nauca_Delete(ByVal pConexion As String, ByVal pEmp_Id As Int32, ByVal pNauca_Id As String) As String
        Nauca_Delete = String.Empty
        Try
            If ValidarConexion(pConexion) Then
                Dim x As New WELVAVEX.Catalogos.TNauca(_Transaccion.Conexion)
                ' Only the two key fields are filled before Remove is called. Other Col fields
                ' keep whatever the TNauca constructor gave them.
                x.Col.Emp_Id = pEmp_Id
                x.Col.Nauca_Id = pNauca_Id
                If Not x.Remove Then
                    Nauca_Delete = x.MSG_Error
                End If
            Else
                Nauca_Delete = "Conexion invalid!"
            End If
        Catch ex As Exception
            Nauca_Delete = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reads one Nauca by Emp_Id and Nauca_Id and returns the filled Col when ListKey reports True.
    ''' A rejected connection, a False result and an exception all give Nothing, so a missing record
    ''' cannot be told apart from an error.
    ''' </summary>
    Public Function Nauca_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Int32, ByVal pNauca_Id As String) As TRegNauca
        Nauca_ListKey = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim x As New WELVAVEX.Catalogos.TNauca(_Transaccion.Conexion)
                x.Col.Emp_Id = pEmp_Id
                x.Col.Nauca_Id = pNauca_Id
                If x.ListKey Then
                    ' Col is returned after ListKey succeeded, so it carries whatever ListKey
                    ' loaded into it.
                    Nauca_ListKey = x.Col
                End If
            End If
        Catch ex As Exception
            ' The exception text is dropped here, so unlike the string-returning methods, no error
            ' message reaches the caller.
            Nauca_ListKey = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses the same key as Nauca_ListKey but returns TNauca.Data, filled by ListKeyCalculo. A
    ''' rejected connection or a False result leaves Nothing, while an exception gives an error
    ''' DataSet, so callers must handle both Nothing and an error DataSet.
    ''' </summary>
    Public Function Nauca_ListKeyCalculo(ByVal pConexion As String, ByVal pEmp_Id As Int32, ByVal pNauca_Id As String) As DataSet
        Nauca_ListKeyCalculo = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim x As New WELVAVEX.Catalogos.TNauca(_Transaccion.Conexion)
                x.Col.Emp_Id = pEmp_Id
                x.Col.Nauca_Id = pNauca_Id
                If x.ListKeyCalculo Then
                    Nauca_ListKeyCalculo = x.Data
                End If
            End If
        Catch ex As Exception
            ' Only the exception path wraps its message in a DataSet through GenereDSError.
            Nauca_ListKeyCalculo = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function


    ''' <summary>
    ''' Works like Nauca_ListKeyCalculo but looks up by name. The pNauca argument goes into
    ''' Col.Nombre, and Col.Nauca_Id is not set before ListKeyCalculoNombre runs.
    ''' </summary>
    Public Function Nauca_ListKeyCalculoNombre(ByVal pConexion As String, ByVal pEmp_Id As Int32, ByVal pNauca As String) As DataSet
        Nauca_ListKeyCalculoNombre = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim x As New WELVAVEX.Catalogos.TNauca(_Transaccion.Conexion)
                x.Col.Emp_Id = pEmp_Id
                x.Col.Nombre = pNauca
                If x.ListKeyCalculoNombre Then
                    Nauca_ListKeyCalculoNombre = x.Data
                End If
            End If
        Catch ex As Exception
            Nauca_ListKeyCalculoNombre = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the list that TNauca.Lista builds for the filter pParam. A rejected connection and
    ''' an exception both return Nothing, so Nothing cannot be told apart from a failure.
    ''' </summary>
    Public Function Nauca_Lista(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegNauca)
        Nauca_Lista = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim x As New WELVAVEX.Catalogos.TNauca(_Transaccion.Conexion)
                Nauca_Lista = x.Lista(pParam)
            End If
        Catch ex As Exception
            Nauca_Lista = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

#End Region

#Region "ArticuloxSucursal"

    ''' <summary>
    ''' Inserts one ArticuloXSucursal record built by the caller. Success is an empty string, and
    ''' any failure returns a message.
    ''' </summary>
    Public Function AXS_Insert(ByVal pConexion As String, ByVal pDatos As TRegArticuloXSucursal) As String
        AXS_Insert = String.Empty
        Try
            If ValidarConexion(pConexion) Then
                Dim x As New WELVAVEX.Catalogos.TArticuloXSucursal(_Transaccion.Conexion)
                x.Col = pDatos
                If Not x.Insert Then
                    AXS_Insert = x.MSG_Error
                End If
            Else
                AXS_Insert = "Conexion invalid!"
            End If
        Catch ex As Exception
            AXS_Insert = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Updates one ArticuloXSucursal record through Modify, with the same empty-string-on-success
    ''' contract as AXS_Insert.
    ''' </summary>
    Public Function AXS_Update(ByVal pConexion As String, ByVal pDatos As TRegArticuloXSucursal) As String
        AXS_Update = String.Empty
        Try
            If ValidarConexion(pConexion) Then
                Dim x As New WELVAVEX.Catalogos.TArticuloXSucursal(_Transaccion.Conexion)
                x.Col = pDatos
                If Not x.Modify Then
                    AXS_Update = x.MSG_Error
                End If
            Else
                AXS_Update = "Conexion invalid!"
            End If
        Catch ex As Exception
            AXS_Update = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Here the record key has three parts, Emp_Id, Articulo_Id and Suc_Id, and all three are set
    ''' on Col before Remove.
    ''' </summary>
    Public Function AXS_Delete(ByVal pConexion As String, ByVal pEmp_Id As Int32, ByVal pArticulo_Id As String, ByVal pSuc_Id As Int32) As String
        AXS_Delete = String.Empty
        Try
            If ValidarConexion(pConexion) Then
                Dim x As New WELVAVEX.Catalogos.TArticuloXSucursal(_Transaccion.Conexion)
                x.Col.Emp_Id = pEmp_Id
                x.Col.Articulo_Id = pArticulo_Id
                x.Col.Suc_Id = pSuc_Id
                If Not x.Remove Then
                    AXS_Delete = x.MSG_Error
                End If
            Else
                ' This rejection text differs from the one in AXS_Insert and AXS_Update, so
                ' callers matching on message text would need both forms.
                AXS_Delete = "Conexión inválida"
            End If
        Catch ex As Exception
            AXS_Delete = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reads one ArticuloXSucursal by its three-part key. Nothing covers a rejected connection, a
    ''' record not loaded and an exception alike.
    ''' </summary>
    Public Function AXS_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Int32, ByVal pArticulo_Id As String, ByVal pSuc_Id As Int32) As TRegArticuloXSucursal
        AXS_ListKey = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim x As New WELVAVEX.Catalogos.TArticuloXSucursal(_Transaccion.Conexion)
                x.Col.Emp_Id = pEmp_Id
                x.Col.Articulo_Id = pArticulo_Id
                x.Col.Suc_Id = pSuc_Id
                If x.ListKey Then
                    AXS_ListKey = x.Col
                End If
            End If
        Catch ex As Exception
            AXS_ListKey = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses the same key and return contract as AXS_ListKey, but fills Col through
    ''' ListKey_AxS_Precios instead of ListKey.
    ''' </summary>
    Public Function AXS_ListKey_Precios(ByVal pConexion As String, ByVal pEmp_Id As Int32, ByVal pArticulo_Id As String, ByVal pSuc_Id As Int32) As TRegArticuloXSucursal
        AXS_ListKey_Precios = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim x As New WELVAVEX.Catalogos.TArticuloXSucursal(_Transaccion.Conexion)
                x.Col.Emp_Id = pEmp_Id
                x.Col.Articulo_Id = pArticulo_Id
                x.Col.Suc_Id = pSuc_Id
                If x.ListKey_AxS_Precios Then
                    AXS_ListKey_Precios = x.Col
                End If
            End If
        Catch ex As Exception
            AXS_ListKey_Precios = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Unlike AXS_ListKey_Precios, pSuc_Id comes before pArticulo_Id in the argument list, so
    ''' positional callers must keep this order. Col is filled through ListKey_AxS_Precios_Etiquetas
    ''' and returned only when that call reports True.
    ''' </summary>
    Public Function AXS_ListKey_Precios_Etiquetas(ByVal pConexion As String, ByVal pEmp_Id As Int32, ByVal pSuc_Id As Int32, pBodega_Id As Int32, ByVal pArticulo_Id As String) As TRegArticuloXSucursal
        AXS_ListKey_Precios_Etiquetas = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim x As New WELVAVEX.Catalogos.TArticuloXSucursal(_Transaccion.Conexion)
                x.Col.Emp_Id = pEmp_Id
                x.Col.Articulo_Id = pArticulo_Id
                x.Col.Suc_Id = pSuc_Id
                If x.ListKey_AxS_Precios_Etiquetas Then
                    AXS_ListKey_Precios_Etiquetas = x.Col
                End If
            End If
        Catch ex As Exception
            AXS_ListKey_Precios_Etiquetas = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the list from TArticuloXSucursal.Lista for pParam, or Nothing on a rejected
    ''' connection or an exception.
    ''' </summary>
    Public Function AXS_Lista(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegArticuloXSucursal)
        AXS_Lista = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim x As New WELVAVEX.Catalogos.TArticuloXSucursal(_Transaccion.Conexion)
                AXS_Lista = x.Lista(pParam)
            End If
        Catch ex As Exception
            AXS_Lista = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Unlike the key lookups, every failure path here returns an error DataSet from GenereDSError,
    ''' carrying MSG_Error, the rejection text or the exception message. Data is returned only when
    ''' ObtenerLocalizacion reports True.
    ''' </summary>
    Public Function AXS_Obtener_Localizacion(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        AXS_Obtener_Localizacion = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim x As New WELVAVEX.Catalogos.TArticuloXSucursal(_Transaccion.Conexion)
                If x.ObtenerLocalizacion(pParam) Then
                    AXS_Obtener_Localizacion = x.Data
                Else
                    AXS_Obtener_Localizacion = GenereDSError(x.MSG_Error)
                End If
            Else
                AXS_Obtener_Localizacion = GenereDSError("Conexión inválida")
            End If
        Catch ex As Exception
            AXS_Obtener_Localizacion = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Saves the price fields of one ArticuloXSucursal through ModifyPrecios_ConTransaccion and
    ''' returns an empty string on success.
    ''' </summary>
    Public Function AXS_UpdatePrecios(ByVal pConexion As String, ByVal pDatos As TRegArticuloXSucursal) As String

        AXS_UpdatePrecios = String.Empty
        Try
            If ValidarConexion(pConexion) Then
                Dim x As New WELVAVEX.Catalogos.TArticuloXSucursal(_Transaccion.Conexion)
                x.Col = pDatos
                ' A False result is turned into an exception so the Catch block returns its
                ' message. For example, if the call fails with MSG_Error "X", the thrown exception
                ' carries "X" and the method returns "X", just as a direct assignment would.
                If Not x.ModifyPrecios_ConTransaccion Then
                    Throw New Exception(x.MSG_Error)
                End If
            Else
                AXS_UpdatePrecios = "Conexion invalid!"
            End If
        Catch ex As Exception
            AXS_UpdatePrecios = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' This overload also passes pUsuario_Id to ModifyPrecios_ConTransaccion, and its error
    ''' handling matches the two-argument form.
    ''' </summary>
    Public Function AXS_UpdatePrecios(ByVal pConexion As String, ByVal pDatos As TRegArticuloXSucursal, pUsuario_Id As Int32) As String

        AXS_UpdatePrecios = String.Empty
        Try
            If ValidarConexion(pConexion) Then
                Dim x As New WELVAVEX.Catalogos.TArticuloXSucursal(_Transaccion.Conexion)
                x.Col = pDatos
                ' The throw below reaches the Catch of this same method, so a failed price update
                ' still comes back as a returned string and never reaches the caller as an
                ' exception.
                If Not x.ModifyPrecios_ConTransaccion(pUsuario_Id) Then
                    Throw New Exception(x.MSG_Error)
                End If
            Else
                AXS_UpdatePrecios = "Conexion invalid!"
            End If
        Catch ex As Exception
            AXS_UpdatePrecios = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Passes the caller's XML text and user id straight to Actualizar_Margenes_Precios, and no Col
    ''' field is set before the call. It returns an empty string on success, otherwise MSG_Error,
    ''' the rejection text or the exception message.
    ''' </summary>
    Public Function AXS_ActualizarMargenesPrecios(ByVal pConexion As String, ByVal pXml As String, pUsuario_Id As Int32) As String

        AXS_ActualizarMargenesPrecios = String.Empty
        Try
            If ValidarConexion(pConexion) Then
                Dim x As New WELVAVEX.Catalogos.TArticuloXSucursal(_Transaccion.Conexion)

                If Not x.Actualizar_Margenes_Precios(pXml, pUsuario_Id) Then
                    AXS_ActualizarMargenesPrecios = x.MSG_Error
                End If
            Else
                AXS_ActualizarMargenesPrecios = "Conexión invalida"
            End If
        Catch ex As Exception
            AXS_ActualizarMargenesPrecios = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function


    ''' <summary>
    ''' Sets Suc_Id and Emp_Id on Col, then passes the id string pArticulos_Ids to the data object's
    ''' method of the same name and returns its list. A rejected connection or an exception gives
    ''' Nothing.
    ''' </summary>
    Public Function AXS_Articulos_Utilizan_Precio_Fijo(ByVal pConexion As String, ByVal pEmp_Id As Int32, ByVal pSuc_Id As Int32, ByVal pArticulos_Ids As String) As List(Of TRegArticuloXSucursal)
        AXS_Articulos_Utilizan_Precio_Fijo = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim x As New WELVAVEX.Catalogos.TArticuloXSucursal(_Transaccion.Conexion)
                x.Col.Suc_Id = pSuc_Id
                x.Col.Emp_Id = pEmp_Id
                AXS_Articulos_Utilizan_Precio_Fijo = x.AXS_Articulos_Utilizan_Precio_Fijo(pArticulos_Ids)
            End If
        Catch ex As Exception
            AXS_Articulos_Utilizan_Precio_Fijo = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function


    ''' <summary>
    ''' Company and branch go into Col, the article string goes to AXS_Conjunto_Articulos, and that
    ''' DataSet is returned as it is. A rejected connection gives Nothing, and an exception gives an
    ''' error DataSet.
    ''' </summary>
    Public Function AxS_Datos_Articulos(ByVal pConexion As String, ByVal pEmpId As Integer, ByVal pSuc_Id As Int32, ByVal pArticulos As String) As DataSet
        AxS_Datos_Articulos = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim x As New WELVAVEX.Catalogos.TArticuloXSucursal(_Transaccion.Conexion)
                x.Col.Emp_Id = pEmpId
                x.Col.Suc_Id = pSuc_Id
                AxS_Datos_Articulos = x.AXS_Conjunto_Articulos(pArticulos)
            End If
        Catch ex As Exception
            AxS_Datos_Articulos = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Has the same shape as AxS_Datos_Articulos but delegates to the data object's method of the
    ''' same name with the article string. A rejected connection gives Nothing, and an exception
    ''' gives an error DataSet.
    ''' </summary>
    Public Function AXS_Verifica_Articulos_Ajuste_Costos(ByVal pConexion As String, ByVal pEmpId As Integer, ByVal pSuc_Id As Int32, ByVal pArticulos As String) As DataSet
        AXS_Verifica_Articulos_Ajuste_Costos = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim x As New WELVAVEX.Catalogos.TArticuloXSucursal(_Transaccion.Conexion)
                x.Col.Emp_Id = pEmpId
                x.Col.Suc_Id = pSuc_Id
                AXS_Verifica_Articulos_Ajuste_Costos = x.AXS_Verifica_Articulos_Ajuste_Costos(pArticulos)
            End If
        Catch ex As Exception
            AXS_Verifica_Articulos_Ajuste_Costos = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Only Emp_Id is set on Col. The branch string pSucursales, the factor pFactor and the filter
    ''' pParam go to Actualizar_Limite_Descuento_Masivo as arguments, and an empty string means
    ''' success.
    ''' </summary>
    Public Function AXS_Actualizar_Limite_Descuento_Masivo(ByVal pConexion As String, ByVal pEmp_Id As Int32, ByVal pSucursales As String, pArticulos As DataSet, ByVal pFactor As Double, ByVal pParam As ParamFilter) As String
        AXS_Actualizar_Limite_Descuento_Masivo = String.Empty
        Try
            If ValidarConexion(pConexion) Then
                Dim x As New WELVAVEX.Catalogos.TArticuloXSucursal(_Transaccion.Conexion)
                x.Col.Emp_Id = pEmp_Id
                If Not x.Actualizar_Limite_Descuento_Masivo(pSucursales, pFactor, pParam) Then
                    AXS_Actualizar_Limite_Descuento_Masivo = x.MSG_Error
                End If
            Else
                AXS_Actualizar_Limite_Descuento_Masivo = "Conexión inválida"
            End If
        Catch ex As Exception
            AXS_Actualizar_Limite_Descuento_Masivo = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Keyed on Emp_Id and Articulo_Id only, with no branch, and returns Data from
    ''' Lista_Precios_Costo_x_Sucursal. A rejected connection, a False result and an exception each
    ''' give an error DataSet.
    ''' </summary>
    Public Function AXS_Lista_Precios_Costo_x_Sucursal(ByVal pConexion As String, ByVal pEmp_Id As Int32, ByVal pArticulo_Id As String) As DataSet
        AXS_Lista_Precios_Costo_x_Sucursal = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim x As New WELVAVEX.Catalogos.TArticuloXSucursal(_Transaccion.Conexion)
                x.Col.Emp_Id = pEmp_Id
                x.Col.Articulo_Id = pArticulo_Id
                If x.Lista_Precios_Costo_x_Sucursal Then
                    AXS_Lista_Precios_Costo_x_Sucursal = x.Data
                Else
                    AXS_Lista_Precios_Costo_x_Sucursal = GenereDSError(x.MSG_Error)
                End If
            Else
                AXS_Lista_Precios_Costo_x_Sucursal = GenereDSError("Conexión inválida")
            End If
        Catch ex As Exception
            AXS_Lista_Precios_Costo_x_Sucursal = GenereDSError(ex.Message())
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Follows the same pattern as AXS_Lista_Precios_Costo_x_Sucursal, with the same key and error
    ''' DataSets, but loads Data through Detalle_Articulo_Hablador.
    ''' </summary>
    Public Function AXS_Detalle_Articulo_Hablador(ByVal pConexion As String, ByVal pEmp_Id As Int32, ByVal pArticulo_Id As String) As DataSet
        AXS_Detalle_Articulo_Hablador = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim x As New WELVAVEX.Catalogos.TArticuloXSucursal(_Transaccion.Conexion)
                x.Col.Emp_Id = pEmp_Id
                x.Col.Articulo_Id = pArticulo_Id
                If x.Detalle_Articulo_Hablador Then
                    AXS_Detalle_Articulo_Hablador = x.Data
                Else
                    AXS_Detalle_Articulo_Hablador = GenereDSError(x.MSG_Error)
                End If
            Else
                AXS_Detalle_Articulo_Hablador = GenereDSError("Conexión inválida")
            End If
        Catch ex As Exception
            AXS_Detalle_Articulo_Hablador = GenereDSError(ex.Message())
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function


    ''' <summary>
    ''' Looks up by a three-part key like AXS_ListKey, filling Col through ListDetalle_Articulo.
    ''' Nothing covers every failure, including an exception, whose message is dropped.
    ''' </summary>
    Public Function AXS_ListDetalle_Articulo(ByVal pConexion As String, ByVal pEmpresa_Id As Int32, ByVal pSucusal_Id As Int32, ByVal pArticulo_Id As String) As TRegArticuloXSucursal
        AXS_ListDetalle_Articulo = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim x As New WELVAVEX.Catalogos.TArticuloXSucursal(_Transaccion.Conexion)
                x.Col.Emp_Id = pEmpresa_Id
                x.Col.Suc_Id = pSucusal_Id
                x.Col.Articulo_Id = pArticulo_Id
                If x.ListDetalle_Articulo Then
                    AXS_ListDetalle_Articulo = x.Col

                End If
            End If
        Catch ex As Exception
            AXS_ListDetalle_Articulo = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function


    ''' <summary>
    ''' Company and branch go into Col, while the caller's whole DataSet goes to the data object's
    ''' Verifica_Articulos_Ajuste_Costos.
    ''' </summary>
    Public Function Verifica_Articulos_Ajuste_Costos(ByVal pConexion As String, ByVal pEmp_Id As Int32, ByVal pSuc_Id As Int32, ByVal pDsArticulos_Ajuste_Costo As DataSet) As DataSet
        Verifica_Articulos_Ajuste_Costos = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim x As New WELVAVEX.Catalogos.TArticuloXSucursal(_Transaccion.Conexion)
                x.Col.Emp_Id = pEmp_Id
                x.Col.Suc_Id = pSuc_Id
                ' When validation fails, the result is Nothing. A False result from
                ' Verifica_Articulos_Ajuste_Costos or an exception yields an error dataset.
                If x.Verifica_Articulos_Ajuste_Costos(pDsArticulos_Ajuste_Costo) Then
                    Verifica_Articulos_Ajuste_Costos = x.Data
                Else
                    Verifica_Articulos_Ajuste_Costos = GenereDSError(x.MSG_Error)
                End If
                ' Clears only the local variable. The function result already holds its own
                ' reference to x.Data, so the returned DataSet is unaffected.
                x = Nothing
            End If
        Catch ex As Exception
            Verifica_Articulos_Ajuste_Costos = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

#End Region

#Region "ArticuloxBodega"

    ''' <summary>
    ''' Inserts one ArticuloXBodega record supplied by the caller and returns an empty string on
    ''' success or a message on failure.
    ''' </summary>
    Public Function AXB_Insert(ByVal pConexion As String, ByVal pDatos As TRegArticuloXBodega) As String
        AXB_Insert = String.Empty
        Try
            If ValidarConexion(pConexion) Then
                Dim x As New WELVAVEX.Catalogos.TArticuloXBodega(_Transaccion.Conexion)
                x.Col = pDatos
                If Not x.Insert Then
                    AXB_Insert = x.MSG_Error
                End If
            Else
                AXB_Insert = "Conexion invalid!"
            End If
        Catch ex As Exception
            AXB_Insert = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Updates an ArticuloXBodega record through Modify, with the same string contract as
    ''' AXB_Insert.
    ''' </summary>
    Public Function AXB_Update(ByVal pConexion As String, ByVal pDatos As TRegArticuloXBodega) As String
        AXB_Update = String.Empty
        Try
            If ValidarConexion(pConexion) Then
                Dim x As New WELVAVEX.Catalogos.TArticuloXBodega(_Transaccion.Conexion)
                x.Col = pDatos
                If Not x.Modify Then
                    AXB_Update = x.MSG_Error
                End If
            Else
                AXB_Update = "Conexion invalid!"
            End If
        Catch ex As Exception
            AXB_Update = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' ArticuloXBodega records are keyed by four values, Emp_Id, Suc_Id, Bodega_Id and Articulo_Id,
    ''' and all four are set on Col before Remove.
    ''' </summary>
    Public Function AXB_Delete(ByVal pConexion As String, ByVal pEmp_Id As Int32, ByVal pSuc_Id As Int32, ByVal pBodega_Id As Int32, ByVal pArticulo_Id As String) As String
        AXB_Delete = String.Empty
        Try
            If ValidarConexion(pConexion) Then
                Dim x As New WELVAVEX.Catalogos.TArticuloXBodega(_Transaccion.Conexion)
                x.Col.Emp_Id = pEmp_Id
                x.Col.Suc_Id = pSuc_Id
                x.Col.Bodega_Id = pBodega_Id
                x.Col.Articulo_Id = pArticulo_Id
                If Not x.Remove Then
                    AXB_Delete = x.MSG_Error
                End If
            Else
                AXB_Delete = "Conexión inválida"
            End If
        Catch ex As Exception
            AXB_Delete = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Looks up by the four-part key and returns the loaded Col, or Nothing on a rejected
    ''' connection, a False result or an exception.
    ''' </summary>
    Public Function AXB_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Int32, ByVal pSuc_Id As Int32, ByVal pBodega_Id As Int32, ByVal pArticulo_Id As String) As TRegArticuloXBodega
        AXB_ListKey = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim x As New WELVAVEX.Catalogos.TArticuloXBodega(_Transaccion.Conexion)
                x.Col.Emp_Id = pEmp_Id
                x.Col.Suc_Id = pSuc_Id
                x.Col.Bodega_Id = pBodega_Id
                x.Col.Articulo_Id = pArticulo_Id
                If x.ListKey Then
                    AXB_ListKey = x.Col
                End If
            End If
        Catch ex As Exception
            AXB_ListKey = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the list from TArticuloXBodega.Lista for pParam, or Nothing on a rejected connection
    ''' or an exception.
    ''' </summary>
    Public Function AXB_Lista(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegArticuloXBodega)
        AXB_Lista = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim x As New WELVAVEX.Catalogos.TArticuloXBodega(_Transaccion.Conexion)
                AXB_Lista = x.Lista(pParam)
            End If
        Catch ex As Exception
            AXB_Lista = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Mirrors AXS_Obtener_Localizacion against TArticuloXBodega, with an error DataSet on each
    ''' failure path and Data only when ObtenerLocalizacion reports True.
    ''' </summary>
    Public Function AXB_Obtener_Localizacion(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        AXB_Obtener_Localizacion = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim x As New WELVAVEX.Catalogos.TArticuloXBodega(_Transaccion.Conexion)
                If x.ObtenerLocalizacion(pParam) Then
                    AXB_Obtener_Localizacion = x.Data
                Else
                    AXB_Obtener_Localizacion = GenereDSError(x.MSG_Error)
                End If
            Else
                AXB_Obtener_Localizacion = GenereDSError("Conexión inválida")
            End If
        Catch ex As Exception
            AXB_Obtener_Localizacion = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Saves locations from a caller-supplied DataSet and returns an empty string on success. Only
    ''' its first table is passed on, and any other tables are ignored.
    ''' </summary>
    Public Function AXB_Salvar_LocalizacionXArt(ByVal pConexion As String, ByVal pData As DataSet) As String
        AXB_Salvar_LocalizacionXArt = String.Empty
        Try
            If ValidarConexion(pConexion) Then
                Dim x As New WELVAVEX.Catalogos.TArticuloXBodega(_Transaccion.Conexion)
                ' If pData is Nothing or has no tables, this access throws, and the Catch returns
                ' the exception message without anything being saved.
                If Not x.SalvarLocalizacionXArticulo(pData.Tables(0)) Then
                    AXB_Salvar_LocalizacionXArt = x.MSG_Error
                End If
            Else
                AXB_Salvar_LocalizacionXArt = "Conexión inválida"
            End If
        Catch ex As Exception
            AXB_Salvar_LocalizacionXArt = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

#End Region

End Class
