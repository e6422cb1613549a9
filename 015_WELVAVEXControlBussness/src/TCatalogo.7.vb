' Wraps the article catalog operations of TArticulo as calls scoped to one connection. Each method
' validates the named connection through ValidarConexion and builds a new TArticulo on
' _Transaccion.Conexion. It passes inputs as arguments, through the Col record or through Data,
' then runs one operation and reads back Data, Col, MSG_Error or a direct return value. No
' TArticulo outlives a call, and the only shared state is _Transaccion from TControlBusiness. How
' failure is reported depends on the return type: an error DataSet or Nothing, an error string, a
' rethrown exception, -1, or a Nothing list.
Imports System.Math
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports WELVAVEX.ControlBussness.ConstantesControlBussnes

Partial Public Class TCatalogo
    Inherits TControlBusiness


    ''' <summary>
    ''' Every method in this class follows one pattern. It opens the named company database
    ''' through ValidarConexion, works on _Transaccion.Conexion, and closes that connection in
    ''' Finally. The connection is therefore closed after every call, including when validation
    ''' fails or an exception is thrown. This method returns the Col record filled by the
    ''' active-lot query, or Nothing when the connection is invalid or the query reports failure.
    ''' An exception is passed on to the caller.
    ''' </summary>
    Public Function Articulo_ListaLoteActivo(ByVal pConexion As String, ByVal pEmp_Id As Integer,
                                             ByVal pArticulo_Id As String) As TRegArticulo
        Dim _Info As TRegArticulo = Nothing
        Try
            If ValidarConexion(pConexion) = True Then
                ' A new TArticulo is built for each call on the connection ValidarConexion just
                ' opened, so no catalog state carries over from one call of this class to the
                ' next.
                Dim rArt As New WELVAVEX.Catalogos.TArticulo(_Transaccion.Conexion)
                ' Lista_Articulo_Lote_Activo takes no arguments, so the company and article keys
                ' reach it only through Col and must be set before the call.
                rArt.Col.Emp_Id = pEmp_Id
                rArt.Col.Articulo_Id = pArticulo_Id
                If rArt.Lista_Articulo_Lote_Activo() = True Then
                    ' On success the caller receives rArt.Col as the query filled it. On False,
                    ' _Info stays Nothing and MSG_Error is not passed back, so the caller never
                    ' sees why the query failed.
                    _Info = rArt.Col
                End If
            End If
        Catch ex As Exception
            ' The exception is passed on, so callers can tell it from an invalid connection
            ' or a failed query.
            _Info = Nothing
            Throw
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Info
    End Function

    Public Function Articulo_ListKey_TomaFisica(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        ' The DataSet methods here have three outcomes. Success returns Data, a failure returns an
        ' error DataSet from GenereDSError holding MSG_Error or the exception message, and Nothing
        ' is returned when ValidarConexion gives False. Callers must check for Nothing as well as
        ' for an error set.
        Dim _Ds As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) = True Then
                Dim _Rn As New WELVAVEX.Catalogos.TArticulo(_Transaccion.Conexion)
                ' ListKey_TomaFisica takes all its filters from pParam, and nothing is set on Col
                ' first.
                If _Rn.ListKey_TomaFisica(pParam) = True Then
                    _Ds = _Rn.Data
                Else
                    _Ds = GenereDSError(_Rn.MSG_Error)
                End If
            End If
        Catch ex As Exception
            ' Unlike in Articulo_ListaLoteActivo, the exception is not rethrown. Its message is
            ' wrapped by GenereDSError, so the caller still gets a DataSet.
            _Ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Ds
    End Function
    Public Function Articulo_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim _Ds As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) = True Then
                Dim _Rn As New WELVAVEX.Catalogos.TArticulo(_Transaccion.Conexion)
                ' Data is read only after List returns True. On False, the rows are replaced by
                ' the error set built from MSG_Error.
                If _Rn.List(pParam) = True Then
                    _Ds = _Rn.Data
                Else
                    _Ds = GenereDSError(_Rn.MSG_Error)
                End If
            End If
        Catch ex As Exception
            _Ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Ds
    End Function

    Public Function Articulo_List_Inventario(ByVal pConexion As String, ByVal pEmpId As Integer, ByVal pArticulo As String) As DataSet
        Dim _Ds As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) = True Then
                Dim _Rn As New WELVAVEX.Catalogos.TArticulo(_Transaccion.Conexion)
                ' Unlike the ParamFilter-based lists, the company and article go to
                ' Lista_Inventario as plain arguments.
                If _Rn.Lista_Inventario(pEmpId, pArticulo) = True Then
                    _Ds = _Rn.Data
                Else
                    _Ds = GenereDSError(_Rn.MSG_Error)
                End If
            End If
        Catch ex As Exception
            _Ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return _Ds
    End Function

    Public Function Articulo_List_Variaciones(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim _Ds As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) = True Then
                Dim _Rn As New WELVAVEX.Catalogos.TArticulo(_Transaccion.Conexion)
                ' pParam goes to the same List call that Articulo_List makes, so the only thing
                ' that shapes this result is the filters the caller puts in pParam.
                If _Rn.List(pParam) = True Then
                    _Ds = _Rn.Data
                Else
                    _Ds = GenereDSError(_Rn.MSG_Error)
                End If
            End If
        Catch ex As Exception
            _Ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Ds
    End Function


    ''' <summary>
    ''' The result is the equivalent article id on success, or an empty string when the connection
    ''' is invalid. An exception is passed on to the caller.
    ''' </summary>
    Public Function Get_Equivalente(ByVal pConexion As String, ByVal pEmpId As Integer, ByVal pArticuloId As String) As String
        Dim _ArticuloEq As String = ""
        Try
            If ValidarConexion(pConexion) = True Then
                Dim _Rn As New WELVAVEX.Catalogos.TArticulo(_Transaccion.Conexion)
                ' Whatever TArticulo.Get_Equivalente returns is passed through unchanged, and
                ' MSG_Error is not checked.
                _ArticuloEq = _Rn.Get_Equivalente(pEmpId, pArticuloId)
            End If
        Catch ex As Exception
            ' A bare Throw keeps the original stack trace of the exception for the caller.
            Throw
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _ArticuloEq
    End Function
    Public Function Articulo_ListaPrecio(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim _Ds As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) = True Then
                Dim _Rn As New WELVAVEX.Catalogos.TArticulo(_Transaccion.Conexion)
                ' ListaPrecio and ListPrecio, which Articulo_ListPrecio calls, are separate
                ' TArticulo methods. The two wrappers differ only in which one they call.
                If _Rn.ListaPrecio(pParam) = True Then
                    _Ds = _Rn.Data
                Else
                    _Ds = GenereDSError(_Rn.MSG_Error)
                End If
            End If
        Catch ex As Exception
            _Ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Ds
    End Function

    Public Function Articulo_List_TomaFisica(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim _Ds As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) = True Then
                Dim _Rn As New WELVAVEX.Catalogos.TArticulo(_Transaccion.Conexion)
                ' List_TomaFisica takes the same ParamFilter as ListKey_TomaFisica in
                ' Articulo_ListKey_TomaFisica, so the method chosen decides which result set comes
                ' back.
                If _Rn.List_TomaFisica(pParam) = True Then
                    _Ds = _Rn.Data
                Else
                    _Ds = GenereDSError(_Rn.MSG_Error)
                End If
            End If
        Catch ex As Exception
            _Ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Ds
    End Function

    Public Function Articulo_Obtener_Lista_Articulo_X_Temporada(ByVal pConexion As String, ByVal pParam As ParamFilter) As Integer
        ' -1 is the only failure value. It is kept when the connection is invalid, set when an
        ' exception is caught and forced for any negative result, while zero and positive results
        ' pass through. For example, -3 becomes -1, 0 stays 0 and 12 stays 12.
        Dim rn As Integer = -1
        Try
            If ValidarConexion(pConexion) = True Then
                Dim _Rn As New WELVAVEX.Catalogos.TArticulo(_Transaccion.Conexion)
                rn = _Rn.Obtener_Lista_Articulo_X_Temporada(pParam)
                If rn < 0 Then
                    rn = -1
                End If
            End If
        Catch ex As Exception
            ' The exception is swallowed, so the caller cannot tell it apart from an invalid
            ' connection or a negative result.
            rn = -1
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return rn
    End Function

    Public Function Articulo_Indica_Existencia(ByVal pConexion As String, ByVal pEmpId As Integer, ByVal pDatos As DataSet) As DataSet
        Dim _Ds As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) = True Then
                Dim _Rn As New WELVAVEX.Catalogos.TArticulo(_Transaccion.Conexion)
                ' The company goes on Col and the caller's DataSet goes on Data before the call,
                ' so here Data is an input, not the output. Articulo_Indica_Existencia returns its
                ' own DataSet, which is passed back without any Boolean check.
                _Rn.Col.Emp_Id = pEmpId
                _Rn.Data = pDatos
                _Ds = _Rn.Articulo_Indica_Existencia()
            End If
        Catch ex As Exception
            ' Only exceptions produce an error DataSet here. If Articulo_Indica_Existencia itself
            ' returns Nothing, that Nothing reaches the caller unchanged.
            _Ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Ds
    End Function

    Public Function Articulo_BuscarXNombre(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim _Ds As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) = True Then
                Dim _Rn As New WELVAVEX.Catalogos.TArticulo(_Transaccion.Conexion)
                ' BuscarXNombre takes its search text from pParam, while
                ' Articulo_ListNombreEmpresa sets Col.Nombre instead.
                If _Rn.BuscarXNombre(pParam) = True Then
                    _Ds = _Rn.Data
                Else
                    _Ds = GenereDSError(_Rn.MSG_Error)
                End If
            End If
        Catch ex As Exception
            _Ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Ds
    End Function

    Public Function Articulo_ListCompuestos(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim _Ds As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) = True Then
                Dim _Rn As New WELVAVEX.Catalogos.TArticulo(_Transaccion.Conexion)
                If _Rn.ListCompuestos(pParam) = True Then
                    _Ds = _Rn.Data
                Else
                    _Ds = GenereDSError(_Rn.MSG_Error)
                End If
            End If
        Catch ex As Exception
            _Ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Ds
    End Function

    Public Function Articulo_ListPrecio(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim _Ds As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) = True Then
                Dim _Rn As New WELVAVEX.Catalogos.TArticulo(_Transaccion.Conexion)
                If _Rn.ListPrecio(pParam) = True Then
                    _Ds = _Rn.Data
                Else
                    _Ds = GenereDSError(_Rn.MSG_Error)
                End If
            End If
        Catch ex As Exception
            _Ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Ds
    End Function

    Public Function Articulo_Lista_Cambio_Precio(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim _Ds As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) = True Then
                Dim _Rn As New WELVAVEX.Catalogos.TArticulo(_Transaccion.Conexion)
                ' Lista_Cambio_Precio is driven only by pParam, and its rows come back through
                ' Data like the other list wrappers.
                If _Rn.Lista_Cambio_Precio(pParam) = True Then
                    _Ds = _Rn.Data
                Else
                    _Ds = GenereDSError(_Rn.MSG_Error)
                End If
            End If
        Catch ex As Exception
            _Ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Ds
    End Function

    Public Function Articulo_ListNombreEmpresa(ByVal pConexion As String, ByVal pParam As ParamFilter, ByVal pEmp_ID As Integer, ByVal pNombre As String) As DataSet
        Dim _Ds As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) = True Then
                Dim _Rn As New WELVAVEX.Catalogos.TArticulo(_Transaccion.Conexion)
                ' ListXNombreEmpresa receives only pParam, so the company and name filters reach
                ' it through Col and must be set before the call.
                _Rn.Col.Emp_Id = pEmp_ID
                _Rn.Col.Nombre = pNombre
                If _Rn.ListXNombreEmpresa(pParam) = True Then
                    _Ds = _Rn.Data
                Else
                    _Ds = GenereDSError(_Rn.MSG_Error)
                End If
            End If
        Catch ex As Exception
            _Ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Ds
    End Function

    Public Function Articulo_ListNombreEmpresaProveedor(ByVal pConexion As String, ByVal pParam As ParamFilter, ByVal pEmp_ID As Integer, ByVal pNombre As String) As DataSet
        Dim _Ds As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) = True Then
                Dim _Rn As New WELVAVEX.Catalogos.TArticulo(_Transaccion.Conexion)
                ' The inputs match Articulo_ListNombreEmpresa. Only the TArticulo method differs:
                ' ListXNombreEmpresaProveedor instead of ListXNombreEmpresa.
                _Rn.Col.Emp_Id = pEmp_ID
                _Rn.Col.Nombre = pNombre
                If _Rn.ListXNombreEmpresaProveedor(pParam) = True Then
                    _Ds = _Rn.Data
                Else
                    _Ds = GenereDSError(_Rn.MSG_Error)
                End If
            End If
        Catch ex As Exception
            _Ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Ds
    End Function

    ''' <summary>
    ''' False covers two cases alike: the article is not composite, or the connection is invalid.
    ''' An exception is passed on to the caller.
    ''' </summary>
    Public Function Articulo_EsCompuesto(ByVal pConexion As String, ByVal pParam As ParamFilter) As Boolean
        Dim _Rn As Boolean = False
        Try
            If ValidarConexion(pConexion) = True Then
                Dim _Rd As New WELVAVEX.Catalogos.TArticulo(_Transaccion.Conexion)
                ' The Boolean from EsCompuesto is returned directly, and MSG_Error is not read.
                _Rn = _Rd.EsCompuesto(pParam)
            End If
        Catch ex As Exception
            _Rn = False
            Throw
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Rn
    End Function

    ''' <summary>
    ''' False covers two cases alike: the article is not an external service, or the connection
    ''' is invalid. An exception is passed on to the caller.
    ''' </summary>
    Public Function Articulo_EsServicioExterno(ByVal pConexion As String, ByVal pParam As ParamFilter) As Boolean
        Dim _Rn As Boolean = False
        Try
            If ValidarConexion(pConexion) = True Then
                Dim _Rd As New WELVAVEX.Catalogos.TArticulo(_Transaccion.Conexion)
                _Rn = _Rd.EsServicioExterno(pParam)
            End If
        Catch ex As Exception
            _Rn = False
            Throw
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Rn
    End Function

    ''' <summary>
    ''' False covers two cases alike: the article is not a valid child, or the connection is
    ''' invalid. An exception is passed on to the caller.
    ''' </summary>
    Public Function Articulo_EsHijoValido(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArticulo_Id As String) As Boolean
        Dim _Rn As Boolean = False
        Try
            If ValidarConexion(pConexion) = True Then
                Dim _Rd As New WELVAVEX.Catalogos.TArticulo(_Transaccion.Conexion)
                ' EsHijoValido takes no arguments, so the company and article keys must be on Col
                ' before it runs, as in Articulo_ListaLoteActivo.
                _Rd.Col.Emp_Id = pEmp_Id
                _Rd.Col.Articulo_Id = pArticulo_Id
                _Rn = _Rd.EsHijoValido()
            End If
        Catch ex As Exception
            _Rn = False
            Throw
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Rn
    End Function

    Public Function Articulo_CopiarDatos(ByVal pConexion As String, ByVal pCopiarDatos As String, ByVal pEmp_Id As Integer, ByVal pArticulo_Id As String, ByVal pNuevo_Art_Id As String) As String
        ' An empty string means success, and any other value is error text. That text is MSG_Error
        ' from CopiarDatos, the fixed invalid-connection text or an exception message, so callers
        ' test for the empty string, not for a flag.
        Dim rn As String = ""
        Try
            If ValidarConexion(pConexion) = True Then
                Dim _Rn As New WELVAVEX.Catalogos.TArticulo(_Transaccion.Conexion)
                ' The source article is keyed on Col, while pCopiarDatos and pNuevo_Art_Id go to
                ' CopiarDatos as arguments.
                _Rn.Col.Emp_Id = pEmp_Id
                _Rn.Col.Articulo_Id = pArticulo_Id
                If _Rn.CopiarDatos(pCopiarDatos, pNuevo_Art_Id) = False Then
                    rn = _Rn.MSG_Error
                End If
            Else
                ' Every String method in this class returns this same literal on an invalid
                ' connection, so callers that compare against it must match it exactly.
                rn = "Conexion invalid!"
            End If
        Catch ex As Exception
            rn = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return rn
    End Function

    Public Function Articulo_Valores_Defecto_Ficha(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pCadena_Id As Integer) As DataSet
        Dim _Ds As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) = True Then
                Dim _Rn As New WELVAVEX.Catalogos.TArticulo(_Transaccion.Conexion)
                ' Only the company is set on Col, and pCadena_Id goes to
                ' Obtener_Valor_Defecto_Ficha_Articulo as an argument.
                _Rn.Col.Emp_Id = pEmp_Id
                If _Rn.Obtener_Valor_Defecto_Ficha_Articulo(pCadena_Id) = True Then
                    _Ds = _Rn.Data
                Else
                    _Ds = GenereDSError(_Rn.MSG_Error)
                End If
            End If
        Catch ex As Exception
            _Ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Ds
    End Function

    Public Function Articulo_Actualizar_Dias_Garantia(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pProv_Id As Integer, ByVal pCategoria_Id As Integer, ByVal pSubcategoria As Integer, ByVal pArt1_Id As String, ByVal pArt2_id As String, ByVal pDias As Integer) As String
        ' Like Articulo_CopiarDatos, this returns an empty string on success and error text
        ' otherwise.
        Dim rn As String = ""
        Try
            If ValidarConexion(pConexion) = True Then
                Dim _Rn As New WELVAVEX.Catalogos.TArticulo(_Transaccion.Conexion)
                ' Company, category, subcategory and pDias travel on Col, with pDias stored in
                ' Tiempo_Garantia. pProv_Id, pArt1_Id and pArt2_id go to Actualizar_Dias_Garantia
                ' as arguments, so all four Col fields must be set before the call.
                _Rn.Col.Emp_Id = pEmp_Id
                _Rn.Col.Categoria_Id = pCategoria_Id
                _Rn.Col.SubCategoria_Id = pSubcategoria
                _Rn.Col.Tiempo_Garantia = pDias
                If _Rn.Actualizar_Dias_Garantia(pProv_Id, pArt1_Id, pArt2_id) = False Then
                    rn = _Rn.MSG_Error
                End If
            Else
                rn = "Conexion invalid!"
            End If
        Catch ex As Exception
            rn = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return rn
    End Function

    Public Function Articulo_Validar_Codigo_Barra(ByVal pConexion As String, ByVal pCodigo As String, ByVal pTipo As String, ByVal pIncluyeDigitoValidador As Boolean) As String
        ' Unlike the other String methods, success is not the empty string here. A valid code
        ' comes back with a CB: prefix, and every other result is error text without that prefix.
        Dim rn As String = ""
        Try
            If ValidarConexion(pConexion) = True Then
                Dim _Rd As New WELVAVEX.Catalogos.TArticulo(_Transaccion.Conexion)
                If _Rd.Validar_Codigo_Barra(pCodigo, pTipo, pIncluyeDigitoValidador) = False Then
                    rn = _Rd.MSG_Error
                Else
                    ' Codigo_Validado is read only after Validar_Codigo_Barra returns True. For
                    ' example, a validated code 12345 is returned as CB:12345, while a failed
                    ' validation returns MSG_Error unprefixed.
                    rn = "CB:" & _Rd.Codigo_Validado
                End If
            Else
                rn = "Conexion invalid!"
            End If
        Catch ex As Exception
            rn = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return rn
    End Function

    Public Function Articulo_Insertar_Estadisticas_Venta_Diaria(ByVal pConexion As String, ByVal pDatos As DataSet) As String
        ' Like Articulo_CopiarDatos, this returns an empty string on success and error text
        ' otherwise.
        Dim _Rn As String = ""

        Try

            If ValidarConexion(pConexion) = True Then
                Dim _Rd As New WELVAVEX.Catalogos.TArticulo(_Transaccion.Conexion)
                ' pDatos reaches TArticulo only through Data, because
                ' Insertar_Estadisticas_Venta_Diaria takes no arguments.
                _Rd.Data = pDatos
                If _Rd.Insertar_Estadisticas_Venta_Diaria() = False Then
                    _Rn = _Rd.MSG_Error
                End If
            Else
                _Rn = "Conexion invalid!"
            End If

        Catch ex As Exception
            _Rn = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return _Rn
    End Function

    Public Function Articulo_Obtener_Lista_Articulos_Lista_Precios(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pCasas As String, ByVal pCategoria_Id As Integer, ByVal pSubcategorias As String, ByVal pProveedores As String, ByVal pNombre As String) As DataSet
        Dim _Rn As DataSet = Nothing
        Try


            If ValidarConexion(pConexion) = True Then
                Dim _Rd As New WELVAVEX.Catalogos.TArticulo(_Transaccion.Conexion)
                ' pCasas, pSubcategorias and pProveedores are passed as strings, and pCategoria_Id
                ' as an Integer, unchanged to Obtener_Lista_Articulos_Lista_Precios. Any parsing
                ' of the strings happens there.
                If _Rd.Obtener_Lista_Articulos_Lista_Precios(pEmp_Id, pCasas, pCategoria_Id, pSubcategorias, pProveedores, pNombre) = True Then
                    _Rn = _Rd.Data
                Else
                    _Rn = GenereDSError(_Rd.MSG_Error)
                End If
            End If

        Catch ex As Exception
            _Rn = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Rn
    End Function

    Public Function Articulo_Consultar_Articulo_Venta_CEDI(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim _Ds As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) = True Then
                Dim _Rn As New WELVAVEX.Catalogos.TArticulo(_Transaccion.Conexion)
                ' Data is read only after Consultar_Articulo_Venta_CEDI returns True. Otherwise
                ' MSG_Error is wrapped into the error set.
                If _Rn.Consultar_Articulo_Venta_CEDI(pParam) = True Then
                    _Ds = _Rn.Data
                Else
                    _Ds = GenereDSError(_Rn.MSG_Error)
                End If
            End If
        Catch ex As Exception
            _Ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Ds
    End Function

    ''' <summary>
    ''' pConexion is checked through ValidarConexion before the query runs on the connection
    ''' _Transaccion holds, and Finally still closes that
    ''' connection.
    ''' </summary>
    Public Function Articulo_Lista_Con_Especificacion_Uno(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pValor_Busqueda As String) As DataSet
        Dim _Ds As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) = True Then
                Dim _Rn As New WELVAVEX.Catalogos.TArticulo(_Transaccion.Conexion)
                ' The three search values go straight to Lista_Con_Especificacion_Uno as
                ' arguments, and Col is not used, unlike in Articulo_Info_Etiqueta.
                If _Rn.Lista_Con_Especificacion_Uno(pEmp_Id, pSuc_Id, pValor_Busqueda) = True Then
                    _Ds = _Rn.Data
                Else
                    _Ds = GenereDSError(_Rn.MSG_Error)
                End If
            End If
        Catch ex As Exception
            _Ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Ds
    End Function

    ''' <summary>
    ''' pConexion is checked through ValidarConexion before the query runs on the connection
    ''' _Transaccion holds, and Finally still closes that
    ''' connection.
    ''' </summary>
    Public Function Articulo_Con_Especificacion_Uno(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pValor_Busqueda As String) As DataSet
        Dim _Ds As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) = True Then
                Dim _Rn As New WELVAVEX.Catalogos.TArticulo(_Transaccion.Conexion)
                ' This calls TArticulo.Articulo_Con_Especificacion_Uno, a different method from
                ' the Lista_Con_Especificacion_Uno used above, although both take the same three
                ' values.
                If _Rn.Articulo_Con_Especificacion_Uno(pEmp_Id, pSuc_Id, pValor_Busqueda) = True Then
                    _Ds = _Rn.Data
                Else
                    _Ds = GenereDSError(_Rn.MSG_Error)
                End If
            End If
        Catch ex As Exception
            _Ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Ds
    End Function

    ''' <summary>
    ''' pConexion is checked through ValidarConexion before the query runs on the connection
    ''' _Transaccion holds, and Finally still closes that
    ''' connection.
    ''' </summary>
    Public Function Lista_Con_Especificacion_Uno_Proveedor_Agencia(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pValor_Busqueda As String, ByVal pProv_Id As Integer, ByVal pAgen_Id As Integer, ByVal pBodega As Integer) As DataSet
        Dim _Ds As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) = True Then
                Dim _Rn As New WELVAVEX.Catalogos.TArticulo(_Transaccion.Conexion)
                ' The six filters are passed by position and must stay in the order pEmp_Id,
                ' pSuc_Id, pValor_Busqueda, pProv_Id, pAgen_Id, pBodega. Swapping two Integer ones
                ' would still compile.
                If _Rn.Lista_Con_Especificacion_Uno_Proveedor_Agencia(pEmp_Id, pSuc_Id, pValor_Busqueda, pProv_Id, pAgen_Id, pBodega) = True Then
                    _Ds = _Rn.Data
                Else
                    _Ds = GenereDSError(_Rn.MSG_Error)
                End If
            End If
        Catch ex As Exception
            _Ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Ds
    End Function

    Public Function Articulo_List_Categoria(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim _Ds As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) = True Then
                Dim _Rn As New WELVAVEX.Catalogos.TArticulo(_Transaccion.Conexion)
                ' List_Categoria reads its filters from pParam only.
                If _Rn.List_Categoria(pParam) = True Then
                    _Ds = _Rn.Data
                Else
                    _Ds = GenereDSError(_Rn.MSG_Error)
                End If
            End If
        Catch ex As Exception
            _Ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Ds
    End Function

    ''' <summary>
    ''' pConexion is checked through ValidarConexion before the label query runs on the
    ''' connection _Transaccion holds, using the keys set on Col below.
    ''' </summary>
    Public Function Articulo_Info_Etiqueta(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArticulo_Id As String) As DataSet
        Dim _Ds As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) = True Then
                Dim _Rd As New WELVAVEX.Catalogos.TArticulo(_Transaccion.Conexion)
                _Rd.Col.Emp_Id = pEmp_Id
                _Rd.Col.Articulo_Id = pArticulo_Id
                If _Rd.Info_Etiqueta() = True Then
                    _Ds = _Rd.Data
                Else
                    ' If Info_Etiqueta returns False, its MSG_Error is wrapped in an error
                    ' DataSet, the same as for the ParamFilter lists.
                    _Ds = GenereDSError(_Rd.MSG_Error)
                End If
            End If
        Catch ex As Exception
            _Ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Ds
    End Function

    Public Function Validar_Articulos_Tipo_Servicio(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArticulos_Ids As String) As List(Of TRegArticulo)
        ' Nothing is returned both when the connection is invalid and when an exception occurs, so
        ' callers must treat Nothing as a failure that comes with no message.
        Dim _Lista As List(Of TRegArticulo) = Nothing
        Try
            If ValidarConexion(pConexion) = True Then
                Dim rnart As New WELVAVEX.Catalogos.TArticulo(_Transaccion.Conexion)
                rnart.Col.Emp_Id = pEmp_Id
                ' Only the company is set on Col, and pArticulos_Ids is passed unchanged to
                ' Validar_Articulos_Tipo_Servicio, whose list is returned to the caller.
                _Lista = rnart.Validar_Articulos_Tipo_Servicio(pArticulos_Ids)
            End If
        Catch ex As Exception
            ' The exception is swallowed, not rethrown, unlike in the Boolean and single-record
            ' methods.
            _Lista = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Lista

    End Function

End Class
