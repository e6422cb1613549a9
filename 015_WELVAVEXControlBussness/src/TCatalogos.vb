' Exposes catalog operations as calls that take a connection string: branch, workshop, chain and
' supplier parameters, plus article records with their variations, child links, generated bar
' codes and equivalents. Each method checks the connection with ValidarConexion, builds one
' data-access object over the shared _Transaccion.Conexion, hands it one operation and closes that
' connection in Finally. No method keeps state of its own between calls. Calls on one instance
' share that connection, and every call closes it on exit. Most failures come back as return
' values: most text methods return an empty string or a prefixed result on success and error text
' otherwise, list and record methods return Nothing, and the three Existe methods let exceptions
' through.
Imports System.Data.SqlClient

Imports WELVAVEX.AccesoTablas

Partial Public Class TCatalogo
    Inherits TControlBusiness


    ''' <summary>
    ''' Returns the parameter value as an Integer. The value is read from oOper.MSG_Error after the
    ''' lookup, and CInt converts it. A value that isn't numeric raises InvalidCastException, which
    ''' the Catch turns into 0. So 0 comes back for an invalid connection, a failed conversion or
    ''' any other exception, as well as for a stored value of 0.
    ''' </summary>
    Public Function ObtieneParametroSucursal(ByVal pConexion As String, pEmp_id As Integer, pSuc_id As Integer, ByVal pParametro_Nombre As String) As Integer
        ObtieneParametroSucursal = 0
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oOper As New Welvavex.Parametros.TParametrosSucursal(_Transaccion.Conexion)

                Call oOper.ObtieneParametroSucursal(pEmp_id, pSuc_id, pParametro_Nombre)
                ObtieneParametroSucursal = CInt(oOper.MSG_Error)
            End If
        Catch ex As Exception
            ObtieneParametroSucursal = 0
        Finally
            ' Close runs on every exit path, including when ValidarConexion returned False; each
            ' method below ends with the same Close.
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same lookup as ObtieneParametroSucursal, but the text is returned unconverted. One string
    ''' carries every outcome: the parameter value on success, the exception message on failure, and
    ''' an empty string when the connection is not valid. Callers therefore cannot tell a value from
    ''' an error by type.
    ''' </summary>
    Public Function ObtieneParametroSucursal_PickingWeb(ByVal pConexion As String, pEmp_id As Integer, pSuc_id As Integer, ByVal pParametro_Nombre As String) As String
        ObtieneParametroSucursal_PickingWeb = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oOper As New Welvavex.Parametros.TParametrosSucursal(_Transaccion.Conexion)

                Call oOper.ObtieneParametroSucursal(pEmp_id, pSuc_id, pParametro_Nombre)
                ObtieneParametroSucursal_PickingWeb = oOper.MSG_Error
            End If
        Catch ex As Exception
            ObtieneParametroSucursal_PickingWeb = ex.Message()
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    '	//--Parametros de Taller Eventos------------------------
    Public Function ParametroTaller_Save(ByVal pConexion As String, ByVal pDatos As AccesoTablas.TRegParamTaller) As String
        ' Returns an empty string on success. A failed Save returns its MSG_Error, an invalid
        ' connection returns the fixed text "Conexion invalid!", and an exception returns its
        ' message.
        ParametroTaller_Save = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Oper As New Welvavex.Parametros.TParametrosTaller(_Transaccion.Conexion)

                ' The record is handed over through Param because Save takes no arguments, so it
                ' must be assigned before Save is called.
                Oper.Param = pDatos

                If Not Oper.Save Then
                    ParametroTaller_Save = Oper.MSG_Error
                End If
            Else
                ParametroTaller_Save = "Conexion invalid!"
            End If
        Catch ex As Exception
            ParametroTaller_Save = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the filled Param record only when Load reports success for the company and workshop.
    ''' A failed load, an invalid connection and an exception all return Nothing, so Nothing does
    ''' not say which of these happened.
    ''' </summary>
    Public Function ParametroTaller_List(ByVal pConexion As String, pEmp_id As Integer, pTaller_id As Integer) As AccesoTablas.TRegParamTaller

        ParametroTaller_List = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oOper As New Welvavex.Parametros.TParametrosTaller(_Transaccion.Conexion)
                If oOper.Load(pEmp_id, pTaller_id) Then
                    ParametroTaller_List = oOper.Param
                End If
            End If
        Catch ex As Exception
            ParametroTaller_List = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    '	//--Parametros de Cadenas Eventos-----------------------
    Public Function Parametro_Cadena_Save(ByVal pConexion As String, ByVal pDatos As AccesoTablas.TRegParamCadena) As String
        ' Same contract as ParametroTaller_Save: empty on success, MSG_Error on a failed Save, and
        ' "Conexion invalid!" or the exception message otherwise.
        Parametro_Cadena_Save = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Oper As New Welvavex.Parametros.TParametrosCadena(_Transaccion.Conexion)

                Oper.Param = pDatos

                If Not Oper.Save Then
                    Parametro_Cadena_Save = Oper.MSG_Error
                End If
            Else
                Parametro_Cadena_Save = "Conexion invalid!"
            End If
        Catch ex As Exception
            Parametro_Cadena_Save = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the chain parameter record for the company and chain only when Load returns True;
    ''' otherwise it returns Nothing.
    ''' </summary>
    Public Function Parametro_Cadena_List(ByVal pConexion As String, pEmp_id As Integer, pCadena_id As Integer) As AccesoTablas.TRegParamCadena

        Parametro_Cadena_List = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oOper As New Welvavex.Parametros.TParametrosCadena(_Transaccion.Conexion)
                If oOper.Load(pEmp_id, pCadena_id) Then
                    Parametro_Cadena_List = oOper.Param
                End If
            End If
        Catch ex As Exception
            Parametro_Cadena_List = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ' //--Parametros de proveedor-----------------------------
    Public Function ParametroProveedor_Save(ByVal pConexion As String, ByVal pDatos As AccesoTablas.TRegParamProveedor) As String
        ' Supplier parameters follow the same save contract, where an empty string means the Save
        ' succeeded.
        ParametroProveedor_Save = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Oper As New Welvavex.Parametros.TParametrosProveedor(_Transaccion.Conexion)

                Oper.Param = pDatos

                If Not Oper.Save Then
                    ParametroProveedor_Save = Oper.MSG_Error
                End If
            Else
                ParametroProveedor_Save = "Conexion invalid!"
            End If
        Catch ex As Exception
            ParametroProveedor_Save = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' The record in Param is returned only after Load returns True. A failed load, an invalid
    ''' connection or an exception returns Nothing.
    ''' </summary>
    Public Function ParametroProveedor_List(ByVal pConexion As String, pEmp_id As Integer, pProveedor_id As Integer) As AccesoTablas.TRegParamProveedor
        ParametroProveedor_List = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oOper As New Welvavex.Parametros.TParametrosProveedor(_Transaccion.Conexion)
                If oOper.Load(pEmp_id, pProveedor_id) Then
                    ParametroProveedor_List = oOper.Param
                End If
            End If
        Catch ex As Exception
            ParametroProveedor_List = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Company, branch and article are passed through the Col record of TArticuloXSucursal rather
    ''' than as method arguments, so all three Col fields are set before the list call. Nothing is
    ''' returned for an invalid connection or any exception.
    ''' </summary>
    Public Function Lista_Sugeridos_Autogestion(ByVal pConexion As String,
                                                ByVal pEmp_Id As Integer,
                                                ByVal pSuc_Id As Integer,
                                                ByVal pArticulo As String) As List(Of TRegArticuloFactAuto)
        Lista_Sugeridos_Autogestion = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oOper As New WELVAVEX.Catalogos.TArticuloXSucursal(_Transaccion.Conexion)
                With oOper
                    .Col.Emp_Id = pEmp_Id
                    .Col.Suc_Id = pSuc_Id
                    .Col.Articulo_Id = pArticulo
                    Lista_Sugeridos_Autogestion = .Lista_Sugeridos_Autogestion()
                End With
            End If
        Catch ex As Exception
            Lista_Sugeridos_Autogestion = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same inputs and failure result as Lista_Sugeridos_Autogestion; only the list method called
    ''' on TArticuloXSucursal differs.
    ''' </summary>
    Public Function Lista_Fact_Autogestion(ByVal pConexion As String,
                                                ByVal pEmp_Id As Integer,
                                                ByVal pSuc_Id As Integer,
                                                ByVal pArticulo As String) As List(Of TRegArticuloFactAuto)
        Lista_Fact_Autogestion = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oOper As New WELVAVEX.Catalogos.TArticuloXSucursal(_Transaccion.Conexion)
                With oOper
                    .Col.Emp_Id = pEmp_Id
                    .Col.Suc_Id = pSuc_Id
                    .Col.Articulo_Id = pArticulo
                    Lista_Fact_Autogestion = .Lista_Fact_Autogestion()
                End With
            End If
        Catch ex As Exception
            Lista_Fact_Autogestion = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Passes the whole filter to TArticulo without setting Col.Emp_Id first. Articulo_Lista and
    ''' Articulo_Combo, by contrast, copy pParam.Empresa into Col.Emp_Id. Nothing covers every
    ''' failure.
    ''' </summary>
    Public Function Lista_Filtros_Categorias(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegArticulo)
        Lista_Filtros_Categorias = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Oper As New WELVAVEX.Catalogos.TArticulo(_Transaccion.Conexion)
                Lista_Filtros_Categorias = Oper.Lista_Filtros_Categorias(pParam)
            End If
        Catch ex As Exception
            Lista_Filtros_Categorias = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Same shape as Lista_Filtros_Categorias: the whole ParamFilter goes to TArticulo, and Nothing
    ''' is returned on an invalid connection or exception.
    ''' </summary>
    Public Function Lista_Filtrar_Asociar_Categorias(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegArticulo)
        Lista_Filtrar_Asociar_Categorias = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Oper As New WELVAVEX.Catalogos.TArticulo(_Transaccion.Conexion)
                Lista_Filtrar_Asociar_Categorias = Oper.Lista_Filtrar_Asociar_Categorias(pParam)
            End If
        Catch ex As Exception
            Lista_Filtrar_Asociar_Categorias = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' The TArticulo method called is Lista_Filtrar_Asociar, which differs from this public name.
    ''' Returns Nothing on an invalid connection or exception.
    ''' </summary>
    Public Function Articulo_FiltrarAsociar(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegArticulo)
        Articulo_FiltrarAsociar = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Oper As New WELVAVEX.Catalogos.TArticulo(_Transaccion.Conexion)
                Articulo_FiltrarAsociar = Oper.Lista_Filtrar_Asociar(pParam)
            End If
        Catch ex As Exception
            Articulo_FiltrarAsociar = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Creates an article variation from pDatos with the given attribute list. Success returns
    ''' "ID:" followed by Col.Articulo_Id, read from Col after Insert_Variacion has run. Failure
    ''' returns error text without that prefix, so callers detect success by the "ID:" prefix.
    ''' </summary>
    Public Function Articulo_Insert_Variacion(ByVal pConexion As String,
                                               ByVal pDatos As TRegArticulo,
                                               ByVal pArticuloAtributo As List(Of TRegArticuloAtributo)) As String
        Articulo_Insert_Variacion = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oOper As New WELVAVEX.Catalogos.TArticulo(_Transaccion.Conexion)

                oOper.Col = pDatos
                If Not oOper.Insert_Variacion(pArticuloAtributo) Then
                    Articulo_Insert_Variacion = oOper.MSG_Error
                    ' The throw skips the "ID:" assignment. The Catch then sets the result to
                    ' ex.Message, which is the same MSG_Error text, so the value assigned just
                    ' above is overwritten with an equal string.
                    Throw New Exception(oOper.MSG_Error)
                End If

                Articulo_Insert_Variacion = "ID:" & oOper.Col.Articulo_Id
            Else
                Articulo_Insert_Variacion = "Conexion invalid!"
            End If
        Catch ex As Exception
            Articulo_Insert_Variacion = ex.Message()
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same flow and return strings as Articulo_Insert_Variacion, but the attribute list is taken
    ''' from the record itself (Col.Atributos after the assignment) instead of a separate argument.
    ''' </summary>
    Public Function Articulo_Insert_Todas_Variaciones(ByVal pConexion As String,
                                               ByVal pArticuloReg As TRegArticulo) As String
        Articulo_Insert_Todas_Variaciones = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oOper As New WELVAVEX.Catalogos.TArticulo(_Transaccion.Conexion)

                oOper.Col = pArticuloReg
                If Not oOper.Insert_Variacion(oOper.Col.Atributos) Then
                    Articulo_Insert_Todas_Variaciones = oOper.MSG_Error
                    Throw New Exception(oOper.MSG_Error)
                End If

                Articulo_Insert_Todas_Variaciones = "ID:" & oOper.Col.Articulo_Id
            Else
                Articulo_Insert_Todas_Variaciones = "Conexion invalid!"
            End If
        Catch ex As Exception
            Articulo_Insert_Todas_Variaciones = ex.Message()
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Identifies the variation only by the company and article id set on Col. An empty string
    ''' means Eliminar_Variacion succeeded.
    ''' </summary>
    Public Function Articulo_Eliminar_Variacion(ByVal pConexion As String,
                                                ByVal pEmp_Id As Integer,
                                                ByVal pArticulo_Id As String) As String
        Articulo_Eliminar_Variacion = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oOper As New WELVAVEX.Catalogos.TArticulo(_Transaccion.Conexion)

                oOper.Col.Emp_Id = pEmp_Id
                oOper.Col.Articulo_Id = pArticulo_Id
                If Not oOper.Eliminar_Variacion Then
                    Articulo_Eliminar_Variacion = oOper.MSG_Error
                End If
            Else
                Articulo_Eliminar_Variacion = "Conexion invalid!"
            End If
        Catch ex As Exception
            Articulo_Eliminar_Variacion = ex.Message()
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Builds the next bar code for prefix pNombre and code type pTipo. The prefix is followed by
    ''' the next sequence number, zero-padded so that prefix and number reach 11, 7, 11 or 12
    ''' digits. Those lengths are one short of the 12-, 8-, 12- and 13-digit standard codes, which
    ''' end in a check digit. Results are "CB:" plus the validated code when Validar_Codigo_Barra
    ''' accepts it, the unprefixed composed code when it doesn't, MSG_Error when no next number is
    ''' obtained, or other error text.
    ''' </summary>
    Public Function Articulo_Obtener_Siguiente_Codigo(ByVal pConexion As String,
                                                      ByVal pEmp_Id As Integer,
                                                      ByVal pNombre As String,
                                                      ByVal pTipo As String) As String
        Articulo_Obtener_Siguiente_Codigo = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oOper As New WELVAVEX.Catalogos.TArticulo(_Transaccion.Conexion)
                ' pNombre.Length throws for Nothing, and the Catch then returns the exception
                ' message.
                Dim lngNombre As Integer = pNombre.Length
                Dim i As Integer = 0
                Dim strCeros As String = ""

                oOper.Col.Emp_Id = pEmp_Id
                If Not oOper.Obtener_Siguiente_Codigo(pNombre) Then
                    Articulo_Obtener_Siguiente_Codigo = oOper.MSG_Error
                Else
                    ' CInt fails on a non-numeric Siguiente_Codigo, and that message comes back
                    ' through the Catch.
                    Dim SiguienteId As Integer = CInt(oOper.Siguiente_Codigo)
                    ' Any other pTipo leaves i at 0, so no zeros go into the pattern. A prefix
                    ' longer than the target also gives i below 1, and the loop then runs zero
                    ' times.
                    Select Case pTipo
                        Case "UPC"
                            i = 11 - lngNombre
                        Case "GTIN_8"
                            i = 7 - lngNombre
                        Case "GTIN_12"
                            i = 11 - lngNombre
                        Case "GTIN_13"
                            i = 12 - lngNombre
                    End Select
                    ' strCeros becomes a custom numeric format of i zeros. Example: pNombre
                    ' "75012" with "UPC" gives i = 11 - 5 = 6 and strCeros "000000". SiguienteId
                    ' 42 then formats as "000042", so the composed code is "75012000042", 11
                    ' digits.
                    For k As Integer = 1 To i
                        strCeros = strCeros & "0"
                    Next
                    ' The zeros set only a minimum width. A number with more digits than i is
                    ' printed in full, which makes the code longer than the target length.
                    Articulo_Obtener_Siguiente_Codigo = pNombre + Format(SiguienteId, strCeros)
                    ' When validation succeeds, the returned text uses oOper.Codigo_Validado
                    ' rather than the string composed above.
                    If oOper.Validar_Codigo_Barra(Articulo_Obtener_Siguiente_Codigo, pTipo, False) Then
                        'Actualiza el codigo de barras validado
                        Articulo_Obtener_Siguiente_Codigo = "CB:" & oOper.Codigo_Validado
                    End If
                End If
            Else
                Articulo_Obtener_Siguiente_Codigo = "Conexion invalid!"
            End If
        Catch ex As Exception
            Articulo_Obtener_Siguiente_Codigo = ex.Message()
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns "ID:" plus Col.Articulo_Id, read after a successful Insert; otherwise it returns
    ''' MSG_Error, "Conexion invalid!" or the exception message. Unlike the variation inserts, a
    ''' failed Insert is reported directly, without a rethrow.
    ''' </summary>
    Public Function Articulo_Insert(ByVal pConexion As String, ByVal pDatos As TRegArticulo) As String
        Articulo_Insert = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oOper As New WELVAVEX.Catalogos.TArticulo(_Transaccion.Conexion)

                oOper.Col = pDatos
                If Not oOper.Insert Then
                    Articulo_Insert = oOper.MSG_Error
                Else
                    Articulo_Insert = "ID:" & oOper.Col.Articulo_Id
                End If
            Else
                Articulo_Insert = "Conexion invalid!"
            End If
        Catch ex As Exception
            Articulo_Insert = ex.Message()
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Copies pParam.Empresa into Col.Emp_Id before calling Lista, so the company is set on the
    ''' object as well as in the filter passed in. Nothing is returned on any failure.
    ''' </summary>
    Public Function Articulo_Lista(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegArticulo)

        Articulo_Lista = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oOper As New WELVAVEX.Catalogos.TArticulo(_Transaccion.Conexion)
                oOper.Col.Emp_Id = pParam.Empresa
                Articulo_Lista = oOper.Lista(pParam)
            End If
        Catch ex As Exception
            Articulo_Lista = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same setup as Articulo_Lista, with the company copied to Col.Emp_Id, but it calls
    ''' Lista_Combo.
    ''' </summary>
    Public Function Articulo_Combo(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegArticulo)

        Articulo_Combo = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oOper As New WELVAVEX.Catalogos.TArticulo(_Transaccion.Conexion)
                oOper.Col.Emp_Id = pParam.Empresa
                Articulo_Combo = oOper.Lista_Combo(pParam)
            End If
        Catch ex As Exception
            Articulo_Combo = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Only the company id is supplied, through Col. Nothing is returned for an invalid connection
    ''' or an exception.
    ''' </summary>
    Public Function Lista_Articulos_Tipo_Servicio(ByVal pConexion As String, ByVal pEmp_Id As Integer) As List(Of TRegArticulo)

        Lista_Articulos_Tipo_Servicio = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oOper As New WELVAVEX.Catalogos.TArticulo(_Transaccion.Conexion)
                oOper.Col.Emp_Id = pEmp_Id
                Lista_Articulos_Tipo_Servicio = oOper.Lista_Articulos_Tipo_Servicio()
            End If
        Catch ex As Exception
            Lista_Articulos_Tipo_Servicio = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns an empty string when InsertarHijo succeeds; unlike Articulo_Insert, no id is
    ''' returned.
    ''' </summary>
    Public Function Articulo_InsertarHijo(ByVal pConexion As String, ByVal pDatos As TRegArticulo) As String
        Articulo_InsertarHijo = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oOper As New WELVAVEX.Catalogos.TArticulo(_Transaccion.Conexion)

                oOper.Col = pDatos
                If Not oOper.InsertarHijo Then
                    Articulo_InsertarHijo = oOper.MSG_Error
                End If
            Else
                Articulo_InsertarHijo = "Conexion invalid!"
            End If
        Catch ex As Exception
            Articulo_InsertarHijo = ex.Message()
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' True only when AsignadoAMenudeo reports it for the company and article set on Col. An
    ''' invalid connection or an exception also gives False, so False does not prove the article is
    ''' unassigned.
    ''' </summary>
    Public Function Articulo_AsingadoAMenudeo(ByVal pConexion As String, pEmp_id As Integer,
                                              ByVal pArticulo_id As String) As Boolean
        Articulo_AsingadoAMenudeo = False
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oOper As New WELVAVEX.Catalogos.TArticulo(_Transaccion.Conexion)

                oOper.Col.Emp_Id = pEmp_id
                oOper.Col.Articulo_Id = pArticulo_id
                Articulo_AsingadoAMenudeo = oOper.AsignadoAMenudeo
            End If
        Catch ex As Exception
            Articulo_AsingadoAMenudeo = False
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' The equivalent comes back in the same string as errors: either the value from
    ''' Determina_Equivalente, "Conexion invalid!" or an exception message. Company and article are
    ''' passed as arguments here rather than through Col.
    ''' </summary>
    Public Function Articulo_Equivalente(ByVal pConexion As String, ByVal pEmpId As Integer, ByVal pArticuloId As String) As String
        Articulo_Equivalente = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oOper As New WELVAVEX.Catalogos.TArticulo(_Transaccion.Conexion)
                Articulo_Equivalente = oOper.Determina_Equivalente(pEmpId, pArticuloId)
            Else
                Articulo_Equivalente = "Conexion invalid!"
            End If
        Catch ex As Exception
            Articulo_Equivalente = ex.Message()
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' A code is accepted as a new equivalent only when both checks return False: it is not a
    ''' normal article code and not already an equivalent. The second check runs only after the
    ''' first passes. False also covers an invalid connection and exceptions, so it does not by
    ''' itself mean the code is in use.
    ''' </summary>
    Public Function ValidarCodigoEquivalente(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pEquivalente_Id As String) As Boolean
        ValidarCodigoEquivalente = False
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oOper As New WELVAVEX.Catalogos.TArticulo(_Transaccion.Conexion)
                If Not oOper.EsCodigoNormal(pEquivalente_Id, pEmp_Id) Then
                    If Not oOper.ExisteCodigoEquivalente(pEquivalente_Id, pEmp_Id) Then
                        'Es valido el codigo a asignar como equivalente
                        ValidarCodigoEquivalente = True
                    End If
                End If
            End If
        Catch ex As Exception
            ValidarCodigoEquivalente = False
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' This method has no Catch. Exceptions from ValidarConexion or from the lookup reach the caller,
    ''' after Close runs in the Finally.
    ''' </summary>
    Public Function ExisteCodigoEquivalente(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pEquivalente_Id As String) As Boolean
        ' False is also returned when ValidarConexion returns False. False therefore means either
        ' no such equivalent or an unusable connection.
        ExisteCodigoEquivalente = False
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oOper As New WELVAVEX.Catalogos.TArticulo(_Transaccion.Conexion)
                ExisteCodigoEquivalente = oOper.ExisteCodigoEquivalente(pEquivalente_Id, pEmp_Id)
            End If
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' No Catch here, so exceptions reach the caller after Close runs in the Finally.
    ''' </summary>
    Public Function ExisteCodigoArticulo(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArticulo_Id As String) As Boolean
        ExisteCodigoArticulo = False
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oOper As New WELVAVEX.Catalogos.TArticulo(_Transaccion.Conexion)
                ' The argument order here is company then code, while ExisteCodigoEquivalente and
                ' ExisteNombreArticulo pass the code first.
                ExisteCodigoArticulo = oOper.ExisteCodigoArticulo(pEmp_Id, pArticulo_Id)
            End If
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' No Catch here, so exceptions reach the caller after Close runs in the Finally.
    ''' </summary>
    Public Function ExisteNombreArticulo(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pNombre As String) As Boolean
        ' Returns False as well when the connection is not valid, not only when the name is
        ' absent.
        ExisteNombreArticulo = False
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oOper As New WELVAVEX.Catalogos.TArticulo(_Transaccion.Conexion)
                ExisteNombreArticulo = oOper.ExisteNombreArticulo(pNombre, pEmp_Id)
            End If
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Sends the whole pDatos record to Modify through Col. An empty string means success.
    ''' </summary>
    Public Function Articulo_Update(ByVal pConexion As String, ByVal pDatos As TRegArticulo) As String
        Articulo_Update = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oOper As New WELVAVEX.Catalogos.TArticulo(_Transaccion.Conexion)

                oOper.Col = pDatos
                If Not oOper.Modify Then
                    Articulo_Update = oOper.MSG_Error
                End If
            Else
                Articulo_Update = "Conexion invalid!"
            End If
        Catch ex As Exception
            Articulo_Update = ex.Message()
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Updates a child article through ModificarHijo on the full record, with the same
    ''' empty-on-success contract.
    ''' </summary>
    Public Function Articulo_UpdateHijo(ByVal pConexion As String, ByVal pDatos As TRegArticulo) As String
        Articulo_UpdateHijo = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oOper As New WELVAVEX.Catalogos.TArticulo(_Transaccion.Conexion)

                oOper.Col = pDatos
                If Not oOper.ModificarHijo Then
                    Articulo_UpdateHijo = oOper.MSG_Error
                End If
            Else
                Articulo_UpdateHijo = "Conexion invalid!"
            End If
        Catch ex As Exception
            Articulo_UpdateHijo = ex.Message()
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Unlinks the child article described by pDatos through DesligarHijo. An empty string means
    ''' success.
    ''' </summary>
    Public Function Articulo_DesligaHijo(ByVal pConexion As String, ByVal pDatos As TRegArticulo) As String
        Articulo_DesligaHijo = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oOper As New WELVAVEX.Catalogos.TArticulo(_Transaccion.Conexion)

                oOper.Col = pDatos
                If Not oOper.DesligarHijo Then
                    Articulo_DesligaHijo = oOper.MSG_Error
                End If
            Else
                Articulo_DesligaHijo = "Conexion invalid!"
            End If
        Catch ex As Exception
            Articulo_DesligaHijo = ex.Message()
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Delete needs only the company and article id on Col. A failed Remove returns its MSG_Error.
    ''' </summary>
    Public Function Articulo_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArticulo_Id As String) As String
        Articulo_Delete = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oOper As New WELVAVEX.Catalogos.TArticulo(_Transaccion.Conexion)

                oOper.Col.Emp_Id = pEmp_Id
                oOper.Col.Articulo_Id = pArticulo_Id
                If Not oOper.Remove Then
                    Articulo_Delete = oOper.MSG_Error
                End If
            Else
                Articulo_Delete = "Conexion invalid!"
            End If
        Catch ex As Exception
            Articulo_Delete = ex.Message()
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Starts with an empty DataSet, so an invalid connection returns an empty DataSet rather than
    ''' an error one. Only Emp_Id, Articulo_Id, Categoria_Id and Nombre are copied from pDatos.
    ''' Success returns oOper.Data; a failed lookup or an exception returns the DataSet that
    ''' GenereDSError builds from the message.
    ''' </summary>
    Public Function Articulo_ListKey_Categoria(ByVal pConexion As String, ByVal pDatos As TRegArticulo, ByVal pSuc_Id As Integer) As DataSet
        Articulo_ListKey_Categoria = New DataSet
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oOper As New WELVAVEX.Catalogos.TArticulo(_Transaccion.Conexion)

                oOper.Col.Emp_Id = pDatos.Emp_Id
                oOper.Col.Articulo_Id = pDatos.Articulo_Id
                oOper.Col.Categoria_Id = pDatos.Categoria_Id
                oOper.Col.Nombre = pDatos.Nombre
                If oOper.ListKeyCategoria(pSuc_Id) Then
                    Articulo_ListKey_Categoria = oOper.Data
                Else
                    Articulo_ListKey_Categoria = GenereDSError(oOper.MSG_Error)
                End If
            End If
        Catch ex As Exception
            Articulo_ListKey_Categoria = GenereDSError(ex.Message())
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns oOper.Col after ListKey succeeds for the company and article. Nothing comes back
    ''' when ListKey fails, the connection is invalid or an exception occurs.
    ''' </summary>
    Public Function Articulo_ListKey(ByVal pConexion As String, pEmp_Id As Integer, ByVal pArticulo_Id As String) As TRegArticulo
        Articulo_ListKey = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oOper As New WELVAVEX.Catalogos.TArticulo(_Transaccion.Conexion)

                oOper.Col.Emp_Id = pEmp_Id
                oOper.Col.Articulo_Id = pArticulo_Id
                If oOper.ListKey Then
                    Articulo_ListKey = oOper.Col
                End If
            End If
        Catch ex As Exception
            Articulo_ListKey = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

End Class
