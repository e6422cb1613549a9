' Exposes catalog reads and writes through one facade: each public method builds a
' WELVAVEX.Catalogos object over the shared Me._Transaccion.Conexion, delegates a single query or
' write to it, and turns the outcome into a plain return value. The connection is closed in
' Finally whatever happened. Methods taking pConexion pass it to ValidarConexion first and touch
' the database only when it returns True; the dashboard and e-commerce list methods skip that
' check. Exceptions raised inside each Try are caught: DataSet methods return a GenereDSError set,
' String methods return message text (empty means success, "ID:" plus key after an insert), and
' list or record methods return Nothing.
Imports System.Data
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Parametros

Partial Public Class TCatalogo
    Inherits TControlBusiness

    Public Function ParametrosSeguridad_ListaDashboard() As List(Of TRegParamSeguridadDash)
        ' The function name serves as the return variable; this empty list is always replaced, by
        ' the catalog result or by Nothing if the call throws.
        ParametrosSeguridad_ListaDashboard = New List(Of TRegParamSeguridadDash)
        Try
            ' The catalog object receives the shared connection and is used for this one call
            ' only.
            ParametrosSeguridad_ListaDashboard = (New WELVAVEX.Catalogos.TParametrosSeguridadDash(Me._Transaccion.Conexion)).ParametrosSeguridad_ListaDashboard()
        Catch ex As Exception
            ' The exception text is dropped here, so callers see only Nothing and cannot tell why
            ' the list failed.
            ParametrosSeguridad_ListaDashboard = Nothing
        Finally
            ' Closing in Finally runs on success and failure alike, so no method in this class
            ' leaves the shared connection open after it returns.
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Each branch of the Try assigns a DataSet, either the catalog's Data or an error set, so
    ''' callers inspect the DataSet contents rather than test for Nothing.
    ''' </summary>
    Public Function Articulo_ListaEcommerceDesasociar(pConexion As String, pEmp_Id As Integer) As DataSet
        Dim salida As DataSet = Nothing
        Try
            ' The catalog object is built only after ValidarConexion accepts pConexion, so a
            ' rejected value never reaches the database.
            If Me.ValidarConexion(pConexion) Then
                Dim Obj As New WELVAVEX.Catalogos.TArticulo(Me._Transaccion.Conexion)
                If Obj.Articulo_ListaEcommerceDesasociar(pEmp_Id) Then
                    ' Obj.Data is read only after the call returned True; on False it is ignored
                    ' and MSG_Error supplies the text instead.
                    salida = Obj.Data
                Else
                    salida = GenereDSError(Obj.MSG_Error)
                End If
            Else
                salida = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            ' Exceptions are wrapped in the same error DataSet shape as catalog failures, so
            ' callers handle both the same way.
            salida = GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return salida
    End Function

    ''' <summary>
    ''' An empty string means the article was unlinked; any other value is the catalog's MSG_Error,
    ''' the invalid-connection text or an exception message.
    ''' </summary>
    Public Function Articulo_EcommerceDesasociar(pConexion As String, pEmp_Id As Integer, pArticulo_Id As String) As String
        Dim salida As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Obj As New WELVAVEX.Catalogos.TArticulo(Me._Transaccion.Conexion)
                ' Only the failure path assigns salida, which is why it starts as an empty string:
                ' a successful call returns "" unchanged.
                If Not Obj.Articulo_EcommerceDesasociar(pEmp_Id, pArticulo_Id) Then
                    salida = Obj.MSG_Error
                End If

            Else
                salida = "Conexion invalid!"
            End If
        Catch ex As Exception
            salida = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return salida
    End Function

    ''' <summary>
    ''' This and the other *_ListaEcommerce methods below take no pConexion and never call
    ''' ValidarConexion; they use Me._Transaccion.Conexion in whatever state it is already in.
    ''' </summary>
    Public Function Articulo_ListaEcommerce(pEmp_Id As Integer) As List(Of TRegArticulo)

        ' The initial empty list is overwritten below, so callers receive the catalog's list on
        ' success and Nothing when anything throws; Nothing means failure, not an empty result.
        Dim salida As New List(Of TRegArticulo)
        Try
            Dim Obj As New WELVAVEX.Catalogos.TArticulo(Me._Transaccion.Conexion)
            salida = Obj.Articulo_ListaEcommerce(pEmp_Id)
        Catch ex As Exception
            salida = Nothing
        Finally
            ' The connection is closed here although this method never opens it, so the next call
            ' on this instance starts with it closed.
            Me._Transaccion.Conexion.Close()
        End Try
        Return salida
    End Function

    ''' <summary>
    ''' Takes no company filter and returns the companies exactly as the catalog's
    ''' Empresa_ListaEcommerce supplies them.
    ''' </summary>
    Public Function Empresa_ListaEcommerce() As List(Of TRegEmpresa)
        Dim salida As New List(Of TRegEmpresa)
        Try
            Dim Obj As New WELVAVEX.Catalogos.TEmpresa(Me._Transaccion.Conexion)
            salida = Obj.Empresa_ListaEcommerce()
        Catch ex As Exception
            salida = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return salida
    End Function

    ''' <summary>
    ''' pEmp_Id is the only argument passed to the catalog call; no other filtering happens in this
    ''' layer.
    ''' </summary>
    Public Function Nivel1_ListaEcommerce(pEmp_Id As Integer) As List(Of TRegNivel1)

        Dim salida As New List(Of TRegNivel1)
        Try
            Dim Obj As New WELVAVEX.Catalogos.TNivel1(Me._Transaccion.Conexion)
            salida = Obj.Nivel1_ListaEcommerce(pEmp_Id)
        Catch ex As Exception
            salida = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return salida
    End Function

    Public Function Nivel2_ListaEcommerce(pEmp_Id As Integer) As List(Of TRegNivel2)

        Dim salida As New List(Of TRegNivel2)
        Try
            Dim Obj As New WELVAVEX.Catalogos.TNivel2(Me._Transaccion.Conexion)
            salida = Obj.Nivel2_ListaEcommerce(pEmp_Id)
        Catch ex As Exception
            salida = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return salida
    End Function

    Public Function Sucursal_ListaEcommerce(pEmp_Id As Integer) As List(Of TRegSucursal)

        Dim salida As New List(Of TRegSucursal)
        Try
            Dim Obj As New WELVAVEX.Catalogos.TSucursal(Me._Transaccion.Conexion)
            salida = Obj.Sucursal_ListaEcommerce(pEmp_Id)
        Catch ex As Exception
            salida = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return salida
    End Function

    Public Function Marca_ListaEcommerce(pEmp_Id As Integer) As List(Of TRegMarca)

        Dim salida As New List(Of TRegMarca)
        Try
            Dim Obj As New WELVAVEX.Catalogos.TMarca(Me._Transaccion.Conexion)
            salida = Obj.Marca_ListaEcommerce(pEmp_Id)
        Catch ex As Exception
            salida = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return salida
    End Function

    Public Function Casa_ListaEcommerce(pEmp_Id As Integer) As List(Of TRegCasa)

        Dim salida As New List(Of TRegCasa)
        Try
            Dim Obj As New WELVAVEX.Catalogos.TCasa(Me._Transaccion.Conexion)
            salida = Obj.Casa_ListaEcommerce(pEmp_Id)
        Catch ex As Exception
            salida = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return salida
    End Function

    ''' <summary>
    ''' The returned list is the catalog object's own instance, passed back without copying or
    ''' checking in this method.
    ''' </summary>
    Public Function Departamento_ListaEcommerce(pEmp_Id As Integer) As List(Of TRegDepartamento)

        Dim salida As New List(Of TRegDepartamento)
        Try
            Dim Obj As New WELVAVEX.Catalogos.TDepartamento(Me._Transaccion.Conexion)
            salida = Obj.Departamento_ListaEcommerce(pEmp_Id)
        Catch ex As Exception
            salida = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return salida
    End Function
    Public Function CategoriaArticulo_ListaEcommerce(pEmp_Id As Integer) As List(Of TRegCategoriaArticulo)

        Dim salida As New List(Of TRegCategoriaArticulo)
        Try
            Dim Obj As New WELVAVEX.Catalogos.TCategoriaArticulo(Me._Transaccion.Conexion)
            salida = Obj.CategoriaArticulo_ListaEcommerce(pEmp_Id)
        Catch ex As Exception
            salida = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return salida
    End Function

    Public Function ArticuloCaracteristicas_ListaEcommerce(pEmp_Id As Integer) As List(Of TRegArticuloCaracteristicas)

        Dim salida As New List(Of TRegArticuloCaracteristicas)
        Try
            Dim Obj As New WELVAVEX.Catalogos.TArticuloCaracteristicas(Me._Transaccion.Conexion)
            ' The catalog method is named ArticuloCaracateristica_ListaEcommerce while this
            ' wrapper is ArticuloCaracteristicas_ListaEcommerce, so a search for one name will not
            ' find the other.
            salida = Obj.ArticuloCaracateristica_ListaEcommerce(pEmp_Id)
        Catch ex As Exception
            salida = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return salida
    End Function

    Public Function ArticuloPregFrecuentes_ListaEcommerce(pEmp_Id As Integer) As List(Of TRegArticuloPregFrecuentes)

        Dim salida As New List(Of TRegArticuloPregFrecuentes)
        Try
            Dim Obj As New WELVAVEX.Catalogos.TArticuloPregFrecuentes(Me._Transaccion.Conexion)
            salida = Obj.ArticuloPregFrecuentes_ListaEcommerce(pEmp_Id)
        Catch ex As Exception
            salida = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return salida
    End Function

    Public Function ArticuloImagen_ListaEcommerce(pEmp_Id As Integer) As List(Of TRegArticuloImagen)

        Dim salida As New List(Of TRegArticuloImagen)
        Try
            Dim Obj As New WELVAVEX.Catalogos.TArticuloImagen(Me._Transaccion.Conexion)
            salida = Obj.ArticuloImagen_ListaEcommerce(pEmp_Id)
        Catch ex As Exception
            salida = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return salida
    End Function

    Public Function ArticuloSugerido_ListaEcommerce(pEmp_Id As Integer) As List(Of TRegArticuloSugerido)

        Dim salida As New List(Of TRegArticuloSugerido)
        Try
            Dim Obj As New WELVAVEX.Catalogos.TArticuloSugerido(Me._Transaccion.Conexion)
            salida = Obj.ArticuloSugerido_ListaEcommerce(pEmp_Id)
        Catch ex As Exception
            salida = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return salida
    End Function

    ''' <summary>
    ''' The wrapper is named ArticuloXScursal_ListaEcommerce but calls
    ''' ArticuloXSucursal_ListaEcommerce on TArticuloXSucursal; callers must use the wrapper's
    ''' spelling.
    ''' </summary>
    Public Function ArticuloXScursal_ListaEcommerce(pEmp_Id As Integer) As List(Of TRegArticuloXSucursal)

        Dim salida As New List(Of TRegArticuloXSucursal)
        Try
            Dim Obj As New WELVAVEX.Catalogos.TArticuloXSucursal(Me._Transaccion.Conexion)
            salida = Obj.ArticuloXSucursal_ListaEcommerce(pEmp_Id)
        Catch ex As Exception
            salida = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return salida
    End Function

    ''' <summary>
    ''' On success returns "ID:" followed by Categoria_Id, for example a key of 15 gives "ID:15"; on
    ''' failure returns MSG_Error. Callers tell the two apart by the "ID:" prefix.
    ''' </summary>
    Public Function CategoriaArticuloEcommerce_Insert(pConexion As String, pDatos As TRegCategoriaArticuloEcommerce) As String
        Dim salida As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Obj As New WELVAVEX.Catalogos.TCategoriaArticuloEcommerce(Me._Transaccion.Conexion)
                ' The whole record is handed to the catalog object before Insert runs; the key
                ' reported afterwards is whatever Obj.Col holds once Insert returns True.
                Obj.Col = pDatos
                If Not Obj.Insert() Then
                    salida = Obj.MSG_Error
                Else
                    salida = "ID:" & Obj.Col.Categoria_Id
                End If
            Else
                salida = "Conexion invalid!"
            End If
        Catch ex As Exception
            salida = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return salida
    End Function

    ''' <summary>
    ''' Returns "" when Modify succeeds; unlike Insert, no key is echoed back because the caller
    ''' already supplied it in pDatos.
    ''' </summary>
    Public Function CategoriaArticuloEcommerce_Update(pConexion As String, pDatos As TRegCategoriaArticuloEcommerce) As String
        Dim salida As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Obj As New WELVAVEX.Catalogos.TCategoriaArticuloEcommerce(Me._Transaccion.Conexion)
                Obj.Col = pDatos
                If Not Obj.Modify() Then
                    salida = Obj.MSG_Error
                End If
            Else
                salida = "Conexion invalid!"
            End If
        Catch ex As Exception
            salida = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return salida
    End Function

    ''' <summary>
    ''' Only Emp_Id and Categoria_Id are set on Obj.Col before Remove, so this pair is the key the
    ''' delete works from; other fields of Col keep whatever values the constructor left.
    ''' </summary>
    Public Function CategoriaArticuloEcommerce_Delete(pConexion As String, pEmp_Id As Integer, pCategoria_Id As Integer) As String
        Dim salida As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Obj As New WELVAVEX.Catalogos.TCategoriaArticuloEcommerce(Me._Transaccion.Conexion)
                Obj.Col.Emp_Id = pEmp_Id
                Obj.Col.Categoria_Id = pCategoria_Id
                If Not Obj.Remove() Then
                    salida = Obj.MSG_Error
                End If
            Else
                salida = "Conexion invalid!"
            End If
        Catch ex As Exception
            salida = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return salida
    End Function

    ''' <summary>
    ''' Returns the record found for the (pEmp_Id, pCategoria_Id) pair. A rejected connection, no
    ''' match and an exception all return Nothing, so the caller cannot tell these cases apart.
    ''' </summary>
    Public Function CategoriaArticuloEcommerce_ListKey(pConexion As String, pEmp_Id As Integer, pCategoria_Id As Integer) As TRegCategoriaArticuloEcommerce
        Dim salida As TRegCategoriaArticuloEcommerce = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Obj As New WELVAVEX.Catalogos.TCategoriaArticuloEcommerce(Me._Transaccion.Conexion)
                Obj.Col.Emp_Id = pEmp_Id
                Obj.Col.Categoria_Id = pCategoria_Id
                ' Obj.Col is handed out only when ListKey reports True; on False salida keeps its
                ' initial Nothing.
                If Obj.ListKey() Then
                    salida = Obj.Col
                End If
            End If
        Catch ex As Exception
            salida = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return salida
    End Function

    ''' <summary>
    ''' pParam passes through unchanged, so any filtering it carries is applied by the catalog's
    ''' List and not here.
    ''' </summary>
    Public Function CategoriaArticuloEcommerce_List(pConexion As String, pParam As ParamFilter) As DataSet
        Dim salida As DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Obj As New WELVAVEX.Catalogos.TCategoriaArticuloEcommerce(Me._Transaccion.Conexion)
                If Obj.List(pParam) Then
                    salida = Obj.Data
                Else
                    salida = GenereDSError(Obj.MSG_Error)
                End If
            Else
                ' The invalid-connection text arrives in the same error DataSet shape as catalog
                ' and exception failures.
                salida = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            salida = GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return salida
    End Function

    ''' <summary>
    ''' Follows the same insert contract as CategoriaArticuloEcommerce_Insert; here the reported key
    ''' is Clasificacion_Id, so a key of 3 returns "ID:3".
    ''' </summary>
    Public Function ProveedorClasificacion_Insert(pConexion As String, pDatos As TRegProveedorClasificacion) As String
        Dim salida As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Obj As New WELVAVEX.Catalogos.TProveedorClasificacion(Me._Transaccion.Conexion)
                Obj.Col = pDatos
                If Not Obj.Insert() Then
                    salida = Obj.MSG_Error
                Else
                    salida = "ID:" & Obj.Col.Clasificacion_Id
                End If
            Else
                salida = "Conexion invalid!"
            End If
        Catch ex As Exception
            salida = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return salida
    End Function

    ''' <summary>
    ''' The Update, Delete, ListKey and Lista methods for this catalog are spelled
    ''' ProveeedorClasificacion, while the Insert is ProveedorClasificacion; callers must use each
    ''' name exactly as written.
    ''' </summary>
    Public Function ProveeedorClasificacion_Update(pConexion As String, pDatos As TRegProveedorClasificacion) As String
        Dim salida As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Obj As New WELVAVEX.Catalogos.TProveedorClasificacion(Me._Transaccion.Conexion)
                Obj.Col = pDatos
                If Not Obj.Modify() Then
                    salida = Obj.MSG_Error
                End If
            Else
                salida = "Conexion invalid!"
            End If
        Catch ex As Exception
            salida = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return salida
    End Function

    Public Function ProveeedorClasificacion_Delete(pConexion As String, pEmp_Id As Integer, pClasificacion_Id As Integer) As String
        Dim salida As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                ' Emp_Id together with Clasificacion_Id identifies the row that Remove acts on; no
                ' other field of Col is set.
                Dim Obj As New WELVAVEX.Catalogos.TProveedorClasificacion(Me._Transaccion.Conexion)
                Obj.Col.Emp_Id = pEmp_Id
                Obj.Col.Clasificacion_Id = pClasificacion_Id
                If Not Obj.Remove() Then
                    salida = Obj.MSG_Error
                End If
            Else
                salida = "Conexion invalid!"
            End If
        Catch ex As Exception
            salida = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return salida
    End Function

    Public Function ProveeedorClasificacion_ListKey(pConexion As String, pEmp_Id As Integer, pProveeedorClasificacion_Id As Integer) As TRegProveedorClasificacion
        Dim salida As TRegProveedorClasificacion = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Obj As New WELVAVEX.Catalogos.TProveedorClasificacion(Me._Transaccion.Conexion)
                Obj.Col.Emp_Id = pEmp_Id
                ' pProveeedorClasificacion_Id fills Clasificacion_Id, the same key field that
                ' Insert reports and Delete sets.
                Obj.Col.Clasificacion_Id = pProveeedorClasificacion_Id
                If Obj.ListKey() Then
                    salida = Obj.Col
                End If
            End If
        Catch ex As Exception
            salida = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return salida
    End Function

    ''' <summary>
    ''' Returns a typed list from Obj.Lista instead of a DataSet. An invalid connection leaves
    ''' salida at Nothing, as an exception does, and neither case gives the caller any error text.
    ''' </summary>
    Public Function ProveeedorClasificacion_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegProveedorClasificacion)
        Dim salida As List(Of TRegProveedorClasificacion) = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Obj As New WELVAVEX.Catalogos.TProveedorClasificacion(Me._Transaccion.Conexion)
                salida = Obj.Lista(pParam)
            End If
        Catch ex As Exception
            salida = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return salida
    End Function

    ''' <summary>
    ''' The competitor key is Comp_Id: an insert that leaves 7 in Obj.Col.Comp_Id returns "ID:7".
    ''' </summary>
    Public Function Competidor_Insert(pConexion As String, pDatos As TRegCompetidor) As String
        Dim salida As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Obj As New WELVAVEX.Catalogos.TCompetidor(Me._Transaccion.Conexion)
                Obj.Col = pDatos
                If Not Obj.Insert() Then
                    salida = Obj.MSG_Error
                Else
                    salida = "ID:" & Obj.Col.Comp_Id
                End If
            Else
                salida = "Conexion invalid!"
            End If
        Catch ex As Exception
            salida = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return salida
    End Function

    ''' <summary>
    ''' Like the other updates, the key fields inside pDatos tell Modify which competitor to change,
    ''' and success returns an empty string.
    ''' </summary>
    Public Function Competidor_Update(pConexion As String, pDatos As TRegCompetidor) As String
        Dim salida As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Obj As New WELVAVEX.Catalogos.TCompetidor(Me._Transaccion.Conexion)
                Obj.Col = pDatos
                If Not Obj.Modify() Then
                    salida = Obj.MSG_Error
                End If
            Else
                salida = "Conexion invalid!"
            End If
        Catch ex As Exception
            salida = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return salida
    End Function

    ''' <summary>
    ''' pCompetidor_Id is stored in Comp_Id, the field Insert reports and ListKey matches on, so ids
    ''' round-trip between these methods.
    ''' </summary>
    Public Function Competidor_Delete(pConexion As String, pEmp_Id As Integer, pCompetidor_Id As Integer) As String
        Dim salida As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Obj As New WELVAVEX.Catalogos.TCompetidor(Me._Transaccion.Conexion)
                Obj.Col.Emp_Id = pEmp_Id
                Obj.Col.Comp_Id = pCompetidor_Id
                If Not Obj.Remove() Then
                    salida = Obj.MSG_Error
                End If
            Else
                salida = "Conexion invalid!"
            End If
        Catch ex As Exception
            salida = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return salida
    End Function

    ''' <summary>
    ''' Nothing comes back when the connection is rejected, when no competitor matches, or when an
    ''' exception occurs.
    ''' </summary>
    Public Function Competidor_ListKey(pConexion As String, pEmp_Id As Integer, pCompetidor_Id As Integer) As TRegCompetidor
        Dim salida As TRegCompetidor = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Obj As New WELVAVEX.Catalogos.TCompetidor(Me._Transaccion.Conexion)
                Obj.Col.Emp_Id = pEmp_Id
                Obj.Col.Comp_Id = pCompetidor_Id
                If Obj.ListKey() Then
                    salida = Obj.Col
                End If
            End If
        Catch ex As Exception
            salida = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return salida
    End Function

    ''' <summary>
    ''' Follows the same Nothing-on-failure contract as ProveeedorClasificacion_Lista; a successful
    ''' query with no rows yields whatever Lista returns for that case.
    ''' </summary>
    Public Function Competidor_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegCompetidor)
        Dim salida As List(Of TRegCompetidor) = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Obj As New WELVAVEX.Catalogos.TCompetidor(Me._Transaccion.Conexion)
                salida = Obj.Lista(pParam)
            End If
        Catch ex As Exception
            salida = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return salida
    End Function

    ''' <summary>
    ''' DataSet counterpart of CargaXTabla_List. pBD_Id is placed on Obj.Col before List so the
    ''' catalog object holds it when the query runs alongside pParam.
    ''' </summary>
    Public Function CargaXTabla_List2(pConexion As String, pBD_Id As Integer, pParam As ParamFilter) As DataSet
        Dim salida As DataSet = Nothing
        Try
            ' This If has no Else, so a rejected pConexion returns Nothing instead of an error
            ' DataSet, unlike CategoriaArticuloEcommerce_List; callers must check for Nothing as
            ' well as for error contents.
            If Me.ValidarConexion(pConexion) Then
                Dim Obj As New WELVAVEX.Catalogos.TCargaXTabla(Me._Transaccion.Conexion)
                Obj.Col.BD_Id = pBD_Id
                If Obj.List(pParam) Then
                    salida = Obj.Data
                Else
                    salida = GenereDSError(Obj.MSG_Error)
                End If
            End If
        Catch ex As Exception
            salida = GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return salida
    End Function

    ''' <summary>
    ''' Same setup as CargaXTabla_List2, with BD_Id set before the query, but returns typed
    ''' TRegCXTabla items from Lista; a rejected connection or an exception yields Nothing.
    ''' </summary>
    Public Function CargaXTabla_List(pConexion As String, pBD_Id As Integer, pParam As ParamFilter) As List(Of TRegCXTabla)
        Dim salida As List(Of TRegCXTabla) = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Obj As New WELVAVEX.Catalogos.TCargaXTabla(Me._Transaccion.Conexion)
                Obj.Col.BD_Id = pBD_Id
                salida = Obj.Lista(pParam)
            End If
        Catch ex As Exception
            salida = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return salida
    End Function
End Class
