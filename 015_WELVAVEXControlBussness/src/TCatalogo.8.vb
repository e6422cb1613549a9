' Exposes catalog operations for articles, administrative charges (Cobro Administrativo) and units
' of measure as thin wrappers over table objects from AccesoTablas. Every method takes a
' connection string and calls ValidarConexion. It then builds a table object on a transaction's
' connection, usually fills that object's Col record with a key or a whole record, runs one
' operation and turns the outcome into a return value. String-returning methods give an empty
' string for success, an "ID:" prefix plus the new key after inserts, and otherwise an error text
' from MSG_Error, a fixed invalid-connection text or an exception message. Each method closes
' _Transaccion's connection in its Finally block, whether validation and the operation succeeded
' or not.
Imports WELVAVEX.Inventario
Imports WELVAVEX.Catalogos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Facturacion
Imports WELVAVEX.Seguridad
Imports WELVAVEX.Reportes
Imports WELVAVEX.Parametros
Imports System.Exception

Partial Public Class TCatalogo : Inherits TControlBusiness
    ''' <summary>
    ''' Returns the list that TArticulo.Validar_Articulo_NoExiste builds from the ids in
    ''' pArticulos_Ids, scoped by pEmp_Id placed in the Col record. It returns Nothing both when the
    ''' connection fails validation and when any exception is raised, so callers can't tell those
    ''' two cases apart from the result.
    ''' </summary>
    Public Function Validar_Articulo_NoExiste(ByVal pConexion As String, ByVal pEmp_Id As Integer,
                                              ByVal pArticulos_Ids As String) As List(Of WELVAVEX.AccesoTablas.TRegArticulo)
        Dim lista As List(Of TRegArticulo) = Nothing
        Try
            If ValidarConexion(pConexion) Then

                lista = New TArticulo(Me._Transaccion.Conexion) With {
                    .Col = New TRegArticulo With {
                            .Emp_Id = pEmp_Id
                        }
                }.Validar_Articulo_NoExiste(pArticulos_Ids)
            End If

        Catch ex As Exception
            lista = Nothing
        Finally
            ' Runs after success, failure and a rejected connection alike, so the connection is
            ' closed even when ValidarConexion returned False.
            Me._Transaccion.Conexion.Close()
        End Try
        Return lista
    End Function
    ''' <summary>
    ''' Answers whether the article keyed by pEmp_Id and pArticulo_Id is loose, as decided by
    ''' TArticulo.EsSuelto. An invalid connection and an exception both yield False, the same value
    ''' as a genuine no.
    ''' </summary>
    Public Function Articulo_EsSuelto(ByVal pConexion As String, ByVal pEmp_Id As Integer,
                                      ByVal pArticulo_Id As String) As Boolean
        Dim resultado As Boolean = False
        Try
            If ValidarConexion(pConexion) Then
                resultado = New TArticulo(Me._Transaccion.Conexion) With {
                    .Col = New TRegArticulo With {
                            .Emp_Id = pEmp_Id,
                            .Articulo_Id = pArticulo_Id
                        }
                }.EsSuelto()
            End If

        Catch ex As Exception
            resultado = False
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return resultado
    End Function
    ''' <summary>
    ''' Loads one price-log header by its BitacoraId and Emp_Id key. ListKey fills tabla.Col in
    ''' place, and that same object is returned. Nothing means the row wasn't found, the connection
    ''' was invalid or an exception occurred.
    ''' </summary>
    Public Function AxSBitacoraPrecio_ListKey(ByVal pConexion As String,
                                              ByVal pBitacoraId As Integer,
                                              ByVal pEmpresaId As Integer) As TRegAxSBitacoraPrecioEncabezado
        Dim registro As TRegAxSBitacoraPrecioEncabezado = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim tabla As TAXSBitacoraPrecio = New TAXSBitacoraPrecio(Me._Transaccion.Conexion)
                tabla.Col.BitacoraId = pBitacoraId
                tabla.Col.Emp_Id = pEmpresaId

                If tabla.ListKey Then
                    registro = tabla.Col
                End If
            End If

        Catch ex As Exception
            registro = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return registro
    End Function
    ''' <summary>
    ''' Applies the same bulk change, selected by opcion, to every article in pDatos, reusing one
    ''' TArticulo and swapping its Col for each item. The loop doesn't stop on a failure, and each
    ''' failure overwrites resultado, so only the last error survives. For example, with three
    ''' articles where the first and third fail, the caller sees only the third article's MSG_Error.
    ''' </summary>
    Public Function Articulo_Update_Edicion_Masiva(ByVal pConexion As String,
                                                 ByVal pDatos As List(Of TRegArticulo), ByVal opcion As Integer) As String
        Dim resultado As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim tabla As New TArticulo(Me._Transaccion.Conexion)

                ' An empty pDatos leaves resultado as "" and is reported as success. A Nothing
                ' pDatos raises on enumeration, and the catch returns the exception text.
                For Each registro As TRegArticulo In pDatos
                    tabla.Col = registro

                    If Not tabla.ModifyCaracteristicasMasivasArticulo(opcion) Then
                        resultado = tabla.MSG_Error
                    End If

                Next
            Else
                resultado = "Conexion invalid!"
            End If

        Catch ex As Exception
            resultado = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return resultado
    End Function
    ''' <summary>
    ''' Sets the text value of attribute pAtributoId for each article in pDatos. For each article, a
    ''' new TArticuloAtributo looks up the article-attribute row Id from the article, company and
    ''' attribute ids. That Id then keys the TArticuloAtributoDetalle row whose Valor becomes
    ''' pValor.
    ''' </summary>
    Public Function Articulo_Update_Edicion_Masiva_Texto(ByVal pConexion As String,
                                                 ByVal pDatos As List(Of TRegArticulo),
                                                 ByVal pAtributoId As Integer,
                                                 ByVal pValor As String) As String
        Dim resultado As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim tabla As New TArticulo(Me._Transaccion.Conexion)
                Dim Atributo As TArticuloAtributo
                Dim Atributos As New List(Of TRegArticuloAtributo)
                For Each registro As TRegArticulo In pDatos
                    Atributo = New TArticuloAtributo(Me._Transaccion.Conexion)
                    Atributo.Col.Articulo_Id = registro.Articulo_Id
                    Atributo.Col.Emp_Id = registro.Emp_Id
                    Atributo.Col.Atributo_Id = pAtributoId
                    ' When GetIdPorAtributo reports False, no detail row is modified for this
                    ' article and the loop moves on. As in the other loops, the last recorded
                    ' message is the one returned.
                    If Atributo.GetIdPorAtributo Then
                        Dim AtributoDetail As New TArticuloAtributoDetalle(Me._Transaccion.Conexion)
                        AtributoDetail.Col.Valor = pValor
                        AtributoDetail.Col.Articulo_Atributo_Id = Atributo.Col.Id
                        If Not AtributoDetail.Modify_Valor Then
                            resultado = AtributoDetail.MSG_Error
                        End If
                    Else
                        resultado = tabla.MSG_Error
                    End If

                Next
            Else
                resultado = "Conexion invalid!"
            End If

        Catch ex As Exception
            resultado = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return resultado
    End Function
    ''' <summary>
    ''' Updates an article's characteristics and then each of its attribute detail values. A failed
    ''' article update doesn't stop the detail loop. If only the article update fails, its error is
    ''' returned; if a detail update also fails, the detail's message replaces it.
    ''' </summary>
    Public Function Articulo_Update_Caracteristicas(ByVal pConexion As String,
                                                 ByVal pDatos As TRegArticulo, ByVal pArticuloAtributoDetail As List(Of TRegArticuloAtributoDetalle)) As String
        Dim resultado As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim tabla As New TArticulo(Me._Transaccion.Conexion)
                tabla.Col = pDatos
                If Not tabla.ModifyCaracteristicasArticulo Then
                    resultado = tabla.MSG_Error
                End If
                ' One detail table object is reused, and each record replaces the previous Col
                ' before Modify_Valor runs.
                Dim tablaAtributoDetail As New TArticuloAtributoDetalle(Me._Transaccion.Conexion)
                For Each registroDetalle As TRegArticuloAtributoDetalle In pArticuloAtributoDetail
                    tablaAtributoDetail.Col = registroDetalle
                    If Not tablaAtributoDetail.Modify_Valor Then
                        resultado = tablaAtributoDetail.MSG_Error
                    End If
                Next
            Else
                resultado = "Conexion invalid!"
            End If

        Catch ex As Exception
            resultado = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return resultado
    End Function
    ''' <summary>
    ''' Builds the variations matching pParam together with their attributes and each attribute's
    ''' detail values, attaching them in place to the returned records. This makes one attribute
    ''' query per article and one detail query per attribute. For example, two articles with three
    ''' attributes each cost one list query, two attribute queries and six detail queries.
    ''' </summary>
    Public Function Lista_Variaciones(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegArticulo)
        ' Starts as an empty list, so an invalid connection returns an empty list while an
        ' exception returns Nothing.
        Dim lista As List(Of TRegArticulo) = New List(Of TRegArticulo)

        Try
            Dim listaATr As New List(Of TRegArticuloAtributo)
            Dim listaATrDet As New List(Of TRegArticuloAtributoDetalle)
            If Me.ValidarConexion(pConexion) Then
                lista = New TArticulo(Me._Transaccion.Conexion).Lista_Variaciones(pParam)
                ' The attribute and detail table objects are created once and reused for every
                ' article and attribute.
                Dim tabla As New TArticuloAtributo(Me._Transaccion.Conexion)
                Dim tablaDet As New TArticuloAtributoDetalle(Me._Transaccion.Conexion)
                For Each registro In lista
                    listaATr = tabla.Lista_Atributos_Articulo(registro, pParam)
                    registro.Atributos = listaATr
                    For Each atr In listaATr
                        listaATrDet = tablaDet.Lista_AtributosDetalle_Articulo(atr)
                        atr.AtributosDetalle = listaATrDet
                    Next
                Next
            End If

        Catch ex As Exception
            lista = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return lista
    End Function
    ''' <summary>
    ''' Returns the variations that TArticulo reports as available for pParam. An invalid connection
    ''' leaves the initial empty list, and an exception gives Nothing.
    ''' </summary>
    Public Function Lista_Variaciones_Disponibles(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegVariacion)
        Dim lista As List(Of TRegVariacion) = New List(Of TRegVariacion)

        Try
            If Me.ValidarConexion(pConexion) Then
                lista = New TArticulo(Me._Transaccion.Conexion).Lista_VariacionesDisponibles(pParam)
            End If

        Catch ex As Exception
            lista = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return lista
    End Function
    ''' <summary>
    ''' Links the article pParam.Articulo in company pParam.Empresa to every variation found by the
    ''' same filter, passing pCaracteristica and pFrecuentes through to
    ''' CrearRelaciones_ArticuloVariable. Failures don't stop the loop and only the last error
    ''' message is returned. When no variations are found, the result is "".
    ''' </summary>
    Public Function Crear_Asociaciones_Variables(ByVal pConexion As String, ByVal pParam As ParamFilter, ByVal pCaracteristica As Boolean, ByVal pFrecuentes As Boolean) As String
        Dim resultado As String = ""
        Try
            Dim lista As List(Of TRegArticulo) = New List(Of TRegArticulo)
            Dim listaDet As New List(Of TRegArticuloAtributoDetalle)
            If Me.ValidarConexion(pConexion) Then
                Dim tabla As New TArticulo(Me._Transaccion.Conexion)
                lista = tabla.Lista_Variaciones(pParam)
                For Each registro In lista
                    If Not tabla.CrearRelaciones_ArticuloVariable(pParam.Empresa, pParam.Articulo, registro.Articulo_Id, pCaracteristica, pFrecuentes) Then
                        resultado = tabla.MSG_Error
                    End If
                Next
            Else
                resultado = "Conexion invalid!"
            End If

        Catch ex As Exception
            resultado = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return resultado
    End Function
    ''' <summary>
    ''' Reports Existe_RelacionArticuloSucursal for the article record pArticulo. An invalid
    ''' connection and an exception both give False, the same as a relation that doesn't exist.
    ''' </summary>
    Public Function Existe_RelacionArticuloSucursal(ByVal pConexion As String, ByVal pArticulo As TRegArticulo) As Boolean

        Dim resultado As Boolean = False
        Try

            If Me.ValidarConexion(pConexion) Then
                Dim tabla As New TArticulo(Me._Transaccion.Conexion) With {
                    .Col = pArticulo
                }
                resultado = tabla.Existe_RelacionArticuloSucursal()
            End If
        Catch hEx As Exception
            resultado = False
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return resultado
    End Function
#Region "Cobro Administrativo"
    ''' <summary>
    ''' Inserts an administrative charge. Unlike the article and unit methods, this
    ''' TMonederoCobroAdministrativo object is built on _Transaccion_Lealtad's connection. On
    ''' success the key is read back from tabla.Col.Cobro_Id after Insert, so a Cobro_Id of 42
    ''' returns "ID:42", and callers must strip the prefix.
    ''' </summary>
    Public Function MonederoCobroAdministrativo_Insert(ByVal pConexion As String, ByVal pDatos As TRegMonederoCobroAdministrativo) As String
        Dim resultado As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim tabla As TMonederoCobroAdministrativo = New TMonederoCobroAdministrativo(_Transaccion_Lealtad.Conexion)
                tabla.Col = pDatos

                If Not tabla.Insert() Then
                    resultado = tabla.MSG_Error
                Else
                    resultado = "ID:" & CStr(tabla.Col.Cobro_Id)
                End If
            Else
                resultado = "Conexion invalid!"
            End If

        Catch e As Exception
            resultado = e.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return resultado
    End Function
    ''' <summary>
    ''' Updates the charge in pDatos through Modify on the _Transaccion_Lealtad connection; "" means
    ''' success.
    ''' </summary>
    Public Function MonederoCobroAdministrativo_Update(ByVal pConexion As String, ByVal pDatos As TRegMonederoCobroAdministrativo) As String
        Dim resultado As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Tabla As TMonederoCobroAdministrativo = New TMonederoCobroAdministrativo(_Transaccion_Lealtad.Conexion)
                Tabla.Col = pDatos

                If Not Tabla.Modify Then
                    resultado = Tabla.MSG_Error
                End If
            Else
                resultado = "Conexion invalid!"
            End If

        Catch e As Exception
            resultado = e.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return resultado
    End Function
    ''' <summary>
    ''' Only the Emp_id and Cobro_Id key fields are set on Col before Remove.
    ''' </summary>
    Public Function MonederoCobroAdministrativo_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pCobro_Id As Integer) As String
        Dim resultado As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim tabla As TMonederoCobroAdministrativo = New TMonederoCobroAdministrativo(_Transaccion_Lealtad.Conexion)
                tabla.Col.Emp_id = pEmp_Id
                tabla.Col.Cobro_Id = pCobro_Id

                If Not tabla.Remove Then
                    resultado = tabla.MSG_Error
                End If
            Else
                resultado = "Conexion invalid!"
            End If

        Catch e As Exception
            resultado = e.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return resultado
    End Function
    ''' <summary>
    ''' Loads one charge by Emp_id and Cobro_Id. Nothing covers not found, an invalid connection and
    ''' exceptions alike.
    ''' </summary>
    Public Function MonederoCobroAdministrativo_ListKey(ByVal pConexion As String,
                                                        ByVal pEmp_Id As Integer,
                                                        ByVal pCobro_Id As Integer) As TRegMonederoCobroAdministrativo
        Dim resultado As TRegMonederoCobroAdministrativo = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim tabla As TMonederoCobroAdministrativo = New TMonederoCobroAdministrativo(_Transaccion_Lealtad.Conexion)

                tabla.Col.Emp_id = pEmp_Id
                tabla.Col.Cobro_Id = pCobro_Id


                If tabla.ListKey Then
                    resultado = tabla.Col
                End If
            End If
        Catch e As Exception
            resultado = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return resultado
    End Function
    ''' <summary>
    ''' Returns Nothing rather than an empty list when validation fails, unlike Lista_Variaciones.
    ''' </summary>
    Public Function MonederoCobroAdministrativo_Lista(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegMonederoCobroAdministrativo)
        Dim lista As List(Of TRegMonederoCobroAdministrativo) = Nothing

        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Tabla As TMonederoCobroAdministrativo = New TMonederoCobroAdministrativo(_Transaccion_Lealtad.Conexion)
                lista = Tabla.Lista(pParam)
            End If

        Catch ex As Exception
            lista = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return lista
    End Function
    ''' <summary>
    ''' Applies charge pCobro_Id of company pEmp_Id with a comment and the acting user id. The id in
    ''' the "ID:" success text is read from Tabla.Col.Cobro_Id after the call, not from pCobro_Id,
    ''' since this method never sets Col itself.
    ''' </summary>
    Public Function Aplicar_Cobros_Administrativos(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pCobro_Id As Integer, ByVal pComentario As String, ByVal pUsuario_Id As Integer) As String
        Dim resultado As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Tabla As TMonederoCobroAdministrativo = New TMonederoCobroAdministrativo(_Transaccion_Lealtad.Conexion)

                If Not Tabla.Aplicar_Cobros_Administrativos(pCobro_Id, pEmp_Id, pComentario, pUsuario_Id) Then
                    resultado = Tabla.MSG_Error
                Else
                    resultado = "ID:" & CStr(Tabla.Col.Cobro_Id)
                End If
            Else
                resultado = "Conexion invalid!"
            End If

        Catch e As Exception
            resultado = e.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return resultado
    End Function
#Region "Detalle"
    ''' <summary>
    ''' Lists the detail lines of one charge, taking Emp_id from pParam.Empresa and Cobro_Id from
    ''' pParam.Id and passing the same pParam to Lista. Unlike the charge header methods, the detail
    ''' methods use _Transaccion's connection.
    ''' </summary>
    Public Function MonederoCobroAdministrativoDetalle_Lista(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegMonederoCobroAdministrativoDetalle)
        Dim lista As List(Of TRegMonederoCobroAdministrativoDetalle) = Nothing

        Try
            If Me.ValidarConexion(pConexion) Then
                Dim tabla As New TMonederoCobroAdministrativoDetalle(Me._Transaccion.Conexion)
                tabla.Col.Emp_id = pParam.Empresa
                ' CInt raises when pParam.Id can't convert to an Integer or is out of range, and
                ' the catch turns that into a Nothing result.
                tabla.Col.Cobro_Id = CInt(pParam.Id)
                lista = tabla.Lista(pParam)

            End If
        Catch e As Exception
            lista = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return lista
    End Function
    ''' <summary>
    ''' Inserts a detail line. The success text carries Col.Consecutivo as read after Insert rather
    ''' than Cobro_Id, for example "ID:3" when Consecutivo is 3.
    ''' </summary>
    Public Function MonederoCobroAdministrativoDetalle_Insert(ByVal pConexion As String, ByVal pDatos As TRegMonederoCobroAdministrativoDetalle) As String
        Dim resultado As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim tabla As New TMonederoCobroAdministrativoDetalle(Me._Transaccion.Conexion)
                tabla.Col = pDatos
                If Not tabla.Insert Then
                    resultado = tabla.MSG_Error
                Else
                    resultado = "ID:" & CStr(tabla.Col.Consecutivo)
                End If
            Else
                resultado = "Conexion invalid!"
            End If
        Catch e As Exception
            resultado = e.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return resultado
    End Function
    ''' <summary>
    ''' Removes the detail line keyed by Emp_id, Cobro_Id and Monedero_Id; all three must be set on
    ''' Col before Remove.
    ''' </summary>
    Public Function MonederoCobroAdministrativoDetalle_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, pCobro_Id As Integer, pMonedero_Id As Integer) As String
        Dim resultado As String = ""

        Try
            If Me.ValidarConexion(pConexion) Then
                Dim tabla As New TMonederoCobroAdministrativoDetalle(Me._Transaccion.Conexion)
                tabla.Col.Emp_id = pEmp_Id
                tabla.Col.Cobro_Id = pCobro_Id
                tabla.Col.Monedero_Id = pMonedero_Id
                If Not tabla.Remove() Then
                    resultado = tabla.MSG_Error
                End If
            Else
                ' This invalid-connection text differs from the "Conexion invalid!" used
                ' elsewhere, so callers that match on the text must accept both.
                resultado = "Conexión inválida"
            End If
        Catch e As Exception
            resultado = e.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return resultado
    End Function
#End Region
#End Region
#Region "TUnidad"
    ''' <summary>
    ''' Inserts a unit and returns "ID:" plus Col.Unidad_Id as read after Insert, for example
    ''' "ID:7".
    ''' </summary>
    Public Function Unidad_Insert(ByVal pConexion As String, ByVal pDatos As TRegUnidad) As String
        Dim resultado As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim tabla As TUnidad = New TUnidad(Me._Transaccion.Conexion)
                tabla.Col = pDatos
                If Not tabla.Insert() Then
                    resultado = tabla.MSG_Error
                Else
                    resultado = "ID:" & CStr(tabla.Col.Unidad_Id)
                End If
            Else
                resultado = "Conexion invalid!"
            End If
        Catch e As Exception
            resultado = e.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return resultado
    End Function
    ''' <summary>
    ''' Updates the unit in pDatos. "" means success; any other text is MSG_Error, the
    ''' invalid-connection text or an exception message.
    ''' </summary>
    Public Function Unidad_Update(ByVal pConexion As String, ByVal pDatos As TRegUnidad) As String
        Dim resultado As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim tabla As TUnidad = New TUnidad(Me._Transaccion.Conexion)
                tabla.Col = pDatos
                If Not tabla.Modify Then
                    resultado = tabla.MSG_Error
                End If
            Else
                resultado = "Conexion invalid!"
            End If

        Catch e As Exception
            resultado = e.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return resultado
    End Function
    ''' <summary>
    ''' Removes the unit keyed by Emp_Id and Unidad_Id; no other Col fields are set.
    ''' </summary>
    Public Function Unidad_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pUnidad_Id As Integer) As String
        Dim resultado As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim tabla As TUnidad = New TUnidad(Me._Transaccion.Conexion)
                tabla.Col.Emp_Id = pEmp_Id
                tabla.Col.Unidad_Id = pUnidad_Id
                If Not tabla.Remove Then
                    resultado = tabla.MSG_Error
                End If
            Else
                resultado = "Conexion invalid!"
            End If

        Catch e As Exception
            resultado = e.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return resultado
    End Function
    ''' <summary>
    ''' Returns the unit record that ListKey loads into tabla.Col, or Nothing when it's not found,
    ''' the connection is invalid or an exception occurs.
    ''' </summary>
    Public Function Unidad_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pUnidad_Id As Integer) As TRegUnidad
        Dim resultado As TRegUnidad = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim tabla As TUnidad = New TUnidad(Me._Transaccion.Conexion)
                tabla.Col.Emp_Id = pEmp_Id
                tabla.Col.Unidad_Id = pUnidad_Id

                If tabla.ListKey Then
                    resultado = tabla.Col
                End If
            End If
        Catch e As Exception
            resultado = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return resultado
    End Function
    ''' <summary>
    ''' Gives Nothing for an invalid connection or an exception, and otherwise whatever
    ''' TUnidad.Lista returns for pParam.
    ''' </summary>
    Public Function Unidad_Lista(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegUnidad)
        Dim lista As List(Of TRegUnidad) = Nothing

        Try
            If Me.ValidarConexion(pConexion) Then
                Dim tabla As TUnidad = New TUnidad(Me._Transaccion.Conexion)
                lista = tabla.Lista(pParam)

            End If
        Catch ex As Exception
            lista = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return lista
    End Function
    ''' <summary>
    ''' Returns the record that Obtener_Default loads into Tabla.Col for pParam, or Nothing when it
    ''' reports False.
    ''' </summary>
    Public Function Unidad_Obtener_Default(ByVal pConexion As String, ByVal pParam As ParamFilter) As TRegUnidad
        Dim resultado As TRegUnidad = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Tabla As TUnidad = New TUnidad(Me._Transaccion.Conexion)
                If Tabla.Obtener_Default(pParam) Then
                    resultado = Tabla.Col
                End If
            End If

        Catch e As Exception
            resultado = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return resultado
    End Function
    ''' <summary>
    ''' Returns the name of the default unit of type pTipo for company pEmp_Id. No default gives "",
    ''' but an exception's message comes back in the same string, so a non-empty result isn't always
    ''' a unit name.
    ''' </summary>
    Public Function Unidad_Obtener_Nombre_Default(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pTipo As TTipo_Unidad_Medida) As String
        Dim resultado As String = ""

        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Tabla As TUnidad = New TUnidad(Me._Transaccion.Conexion)
                Tabla.Col.Emp_Id = pEmp_Id
                Tabla.Col.Tipo = pTipo
                If Tabla.Obtener_Nombre_Unidad_Default Then
                    resultado = Tabla.Col.Nombre
                End If
            End If

        Catch e As Exception
            resultado = e.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return resultado
    End Function
    ''' <summary>
    ''' Returns TUnidad.Data after Obtener_Lista_Unidades_x_Tipo runs for the given company, type
    ''' and unit id. The table object is created before validation, so its constructor receives
    ''' _Transaccion.Conexion even when the connection string is then rejected. A rejected
    ''' connection or an exception produces a DataSet from GenereDSError, while a False from the
    ''' query returns Nothing.
    ''' </summary>
    Public Function Unidad_Obtener_Lista_Unidades_x_Tipo(ByVal pConexion As String,
                                                ByVal pEmp_Id As Integer,
                                                ByVal pTipo As TTipo_Unidad_Medida,
                                                ByVal pUnidad_Id As Integer) As DataSet
        Dim ds As DataSet = Nothing

        Try
            Dim Tabla As TUnidad = New TUnidad(Me._Transaccion.Conexion)
            If Me.ValidarConexion(pConexion) Then

                Tabla.Col.Emp_Id = pEmp_Id
                Tabla.Col.Tipo = pTipo
                Tabla.Col.Unidad_Id = pUnidad_Id

                If Tabla.Obtener_Lista_Unidades_x_Tipo Then
                    ds = Tabla.Data
                End If
            Else
                ' The message comes from a table object that hasn't run any operation yet.
                ds = GenereDSError(Tabla.MSG_Error)
            End If
        Catch ex As Exception
            ds = GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return ds
    End Function


#End Region

End Class
