' Exposes catalog operations for article attributes and their detail rows, article gallery images,
' general parameters, DataMatrix lookups and dashboard lists. Each method builds a table object
' over the shared _Transaccion.Conexion, runs one or two of its operations, and turns the outcome
' into a return value. Write methods return an empty string on success or an error message. Read
' methods return a record, a list or Nothing, or a DataSet that GenereDSError builds from the
' message on failure. Methods that take pConexion call ValidarConexion before touching the
' connection, and every method closes that connection once its work ends, so no connection stays
' open between calls.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports WELVAVEX.RECURSOS
Imports Welvavex.Parametros
Imports Newtonsoft.Json


Partial Public Class TCatalogo
    Inherits TControlBusiness



#Region " Articulos "


#Region " Articulo Atributo "

    ''' <summary>
    ''' Saves the attribute header with Modify first and writes the detail rows only after that
    ''' succeeds. If Modify fails, no detail rows are written and the header's error message is
    ''' returned. An empty result means both steps succeeded. Both table objects work on the same
    ''' _Transaccion.Conexion.
    ''' </summary>
    Public Function ArticuloAtributoDetalle_Update(pConexion As String, pDatos As List(Of TRegArticuloAtributoDetalle), pArticuloAtributo As TRegArticuloAtributo) As String
        Dim MSG As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New TArticuloAtributo(_Transaccion.Conexion)
                Obj.Col = pArticuloAtributo

                If Obj.Modify Then
                    Dim ArticuloDet As New TArticuloAtributoDetalle(_Transaccion.Conexion)

                    ' The detail rows are tied to pArticuloAtributo.Id, so the caller must pass a
                    ' header whose Id is already set.
                    If ArticuloDet.ArticuloAtributoDetalle_Insert(pDatos, pArticuloAtributo.Id) = False Then
                        MSG = ArticuloDet.MSG_Error
                    Else
                        MSG = MSG + ""
                    End If
                Else
                    MSG = Obj.MSG_Error
                End If
            Else
                MSG = "Conexion invalid!"
            End If
        Catch ex As Exception
            ' Any exception raised inside the Try block, including one from ValidarConexion or
            ' either table object, becomes the returned message instead of reaching the caller.
            MSG = ex.Message
        Finally
            ' This runs after success, failure and exception alike, so each call leaves the shared
            ' connection closed.
            _Transaccion.Conexion.Close()
        End Try
        Return MSG
    End Function

    ''' <summary>
    ''' This overload updates only the detail rows, through ArticuloAtributoDetalle_Update, and
    ''' leaves the attribute header untouched. It returns "" on success or the table object's error
    ''' message.
    ''' </summary>
    Public Function ArticuloAtributo_Update(pConexion As String, pDatos As List(Of TRegArticuloAtributoDetalle)) As String
        Dim MSG As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New TArticuloAtributoDetalle(_Transaccion.Conexion)
                If Obj.ArticuloAtributoDetalle_Update(pDatos) = False Then
                    MSG = Obj.MSG_Error
                Else
                    MSG = MSG + ""
                End If
            Else
                MSG = "Conexion invalid!"
            End If
        Catch ex As Exception
            MSG = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return MSG
    End Function

    ''' <summary>
    ''' This overload modifies only the attribute header. Overload resolution picks it when the
    ''' second argument is a single TRegArticuloAtributo rather than a list of detail rows.
    ''' </summary>
    Public Function ArticuloAtributo_Update(pConexion As String, pDatos As TRegArticuloAtributo) As String
        Dim MSG As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New TArticuloAtributo(_Transaccion.Conexion)
                Obj.Col = pDatos

                If Obj.Modify = False Then
                    MSG = Obj.MSG_Error
                End If
            Else
                MSG = "Conexion invalid!"
            End If
        Catch ex As Exception
            MSG = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return MSG
    End Function

    ''' <summary>
    ''' Deletes child rows before the parent: first the detail rows of attribute pAtributo_Id, then
    ''' the attribute row itself. If removing the details fails, the header is never touched. When
    ''' pVariable is True and both removals succeed, the article's variable data is rewritten from
    ''' pArticuloVariable. An empty result means every step that ran succeeded.
    ''' </summary>
    Public Function ArticuloAtributo_Delete(pConexion As String, pAtributo_Id As Integer, pArticulo As TRegArticulo, pVariable As Boolean, pArticuloVariable As String) As String
        Dim MSG As String = ""
        Dim Obj As TArticuloAtributo

        Try
            If ValidarConexion(pConexion) Then
                Dim ObjDet As New TArticuloAtributoDetalle(_Transaccion.Conexion)

                ' Only the parent attribute id is set on the detail record, so Remove works from
                ' that key rather than from a detail row's own Id.
                ObjDet.Col.Articulo_Atributo_Id = pAtributo_Id

                If ObjDet.Remove = False Then
                    MSG = ObjDet.MSG_Error
                Else
                    Obj = New TArticuloAtributo(_Transaccion.Conexion)
                    ' The header record carries both its own Id and its owning article id before
                    ' Remove runs.
                    Obj.Col.Id = pAtributo_Id
                    Obj.Col.Articulo_Id = pArticulo.Articulo_Id

                    If Obj.Remove Then
                        If pVariable Then
                            ' Only Articulo_Id, Emp_Id and Variable are copied from pArticulo. The
                            ' other fields of this new record keep their defaults when
                            ' ModificarArticuloVariable runs.
                            Dim Obj_A As New TArticulo(_Transaccion.Conexion)
                            Obj_A.Col.Articulo_Id = pArticulo.Articulo_Id
                            Obj_A.Col.Emp_Id = pArticulo.Emp_Id
                            Obj_A.Col.Variable = pArticulo.Variable
                            If Obj_A.ModificarArticuloVariable(pArticuloVariable) = False Then
                                MSG = Obj_A.MSG_Error
                            Else
                                MSG = ""
                            End If
                        Else
                            MSG = ""
                        End If
                    Else
                        MSG = Obj.MSG_Error
                    End If
                End If
            Else
                MSG = "Conexion invalid!"
            End If
        Catch ex As Exception
            MSG = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return MSG
    End Function

    ''' <summary>
    ''' Returns the attribute read by key. It returns Nothing when the connection is invalid, when
    ''' ListKey returns False, or when an exception occurs, and callers cannot tell these cases
    ''' apart.
    ''' </summary>
    Public Function ArticuloAtributo_ListKey(pConexion As String, pAtributo_Id As Integer) As TRegArticuloAtributo
        Dim Resultado As TRegArticuloAtributo = Nothing
        Dim Obj As TArticuloAtributo

        Try
            If ValidarConexion(pConexion) Then
                Obj = New TArticuloAtributo(_Transaccion.Conexion)
                Obj.Col.Id = pAtributo_Id

                If Obj.ListKey Then
                    ' The record returned is the table object's Col, which ListKey fills.
                    Resultado = Obj.Col
                End If
            End If
        Catch ex As Exception
            Resultado = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Resultado
    End Function

    ''' <summary>
    ''' On success this returns the DataSet the table object filled. A failed List, an invalid
    ''' connection or an exception all yield a DataSet built by GenereDSError, never Nothing, so
    ''' callers must check the DataSet itself for an error.
    ''' </summary>
    Public Function ArticuloAtributo_List(pConexion As String, pParam As ParamFilter) As DataSet
        Dim Resultado As DataSet = Nothing
        Dim Obj As TArticuloAtributo
        Try
            If ValidarConexion(pConexion) Then
                Obj = New TArticuloAtributo(_Transaccion.Conexion)

                If Obj.List(pParam) Then
                    Resultado = Obj.Data
                Else
                    Resultado = GenereDSError(Obj.MSG_Error)
                End If
            Else
                Resultado = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            Resultado = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Resultado
    End Function

    ''' <summary>
    ''' Returns Nothing for an invalid connection or an exception. Otherwise the list from
    ''' Lista_DetalleTipoText is returned as given.
    ''' </summary>
    Public Function ArticuloAtributo_Lista_DetalleTipoText(pConexion As String, pParam As ParamFilter) As List(Of TRegArticuloAtributo)

        Dim Resultado As New List(Of TRegArticuloAtributo)
        Dim ObjTabla As TArticuloAtributo

        Try
            If ValidarConexion(pConexion) Then
                ObjTabla = New TArticuloAtributo(_Transaccion.Conexion)
                Resultado = ObjTabla.Lista_DetalleTipoText(pParam)
            Else
                Resultado = Nothing
            End If
        Catch ex As Exception
            Resultado = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Resultado
    End Function

    ''' <summary>
    ''' Same shape as ArticuloAtributo_Lista_DetalleTipoText, but the rows come from Lista_Articulo.
    ''' </summary>
    Public Function ArticuloAtributo_Lista_Articulo(pConexion As String, pParam As ParamFilter) As List(Of TRegArticuloAtributo)

        Dim Resultado As New List(Of TRegArticuloAtributo)
        Dim ObjTabla As TArticuloAtributo

        Try
            If ValidarConexion(pConexion) Then
                ObjTabla = New TArticuloAtributo(_Transaccion.Conexion)
                Resultado = ObjTabla.Lista_Articulo(pParam)
            Else
                Resultado = Nothing
            End If
        Catch ex As Exception
            Resultado = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Resultado
    End Function

    ''' <summary>
    ''' Same shape again, using the general Lista query. Nothing signals an invalid connection or an
    ''' exception.
    ''' </summary>
    Public Function ArticuloAtributo_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegArticuloAtributo)
        Dim Resultado As New List(Of TRegArticuloAtributo)
        Dim Obj As TArticuloAtributo

        Try
            If ValidarConexion(pConexion) Then
                Obj = New TArticuloAtributo(_Transaccion.Conexion)
                Resultado = Obj.Lista(pParam)
            Else
                Resultado = Nothing
            End If
        Catch ex As Exception
            Resultado = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Resultado
    End Function

    ''' <summary>
    ''' Follows the DataSet pattern of ArticuloAtributo_List, with Lista_DetalleArticulo filling
    ''' Data. Errors come back as a GenereDSError DataSet.
    ''' </summary>
    Public Function ArticuloAtributo_DetallexArticulo(pConexion As String, pParam As ParamFilter) As DataSet
        Dim Resultado As DataSet = Nothing
        Dim Obj As TArticuloAtributo
        Try
            If ValidarConexion(pConexion) Then
                Obj = New TArticuloAtributo(_Transaccion.Conexion)

                If Obj.Lista_DetalleArticulo(pParam) Then
                    Resultado = Obj.Data
                Else
                    Resultado = GenereDSError(Obj.MSG_Error)
                End If
            Else
                Resultado = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            Resultado = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Resultado
    End Function


#End Region

#Region " Articulo Atributo Detalle "

    ''' <summary>
    ''' Reads one detail row by its own key. The value of pAtributo_Id goes into Col.Id, not into
    ''' Col.Articulo_Atributo_Id. Returns Nothing when the row is not found, the connection is
    ''' invalid or an exception occurs.
    ''' </summary>
    Public Function ArticuloAtributoDetalle_ListKey(pConexion As String, pAtributo_Id As Integer) As TRegArticuloAtributoDetalle
        Dim Resultado As TRegArticuloAtributoDetalle = Nothing
        Dim Obj As TArticuloAtributoDetalle

        Try
            If ValidarConexion(pConexion) Then
                Obj = New TArticuloAtributoDetalle(_Transaccion.Conexion)
                Obj.Col.Id = pAtributo_Id

                If Obj.ListKey Then
                    Resultado = Obj.Col
                End If
            End If
        Catch ex As Exception
            Resultado = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Resultado
    End Function

    ''' <summary>
    ''' Returns the filtered detail list, or Nothing for an invalid connection or an exception.
    ''' </summary>
    Public Function ArticuloAtributoDetalle_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegArticuloAtributoDetalle)
        Dim Resultado As New List(Of TRegArticuloAtributoDetalle)
        Dim Obj As TArticuloAtributoDetalle

        Try
            If ValidarConexion(pConexion) Then
                Obj = New TArticuloAtributoDetalle(_Transaccion.Conexion)
                Resultado = Obj.Lista(pParam)
            Else
                Resultado = Nothing
            End If
        Catch ex As Exception
            Resultado = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Resultado
    End Function


    ''' <summary>
    ''' Uses the same two-step flow as ArticuloAtributoDetalle_Update, with the parameters in a
    ''' different order. The header is saved with Modify, and the detail rows are inserted under
    ''' pArticuloAtributo.Id only if that succeeds. MSG stays "" when both steps pass.
    ''' </summary>
    Public Function ArticuloAtributoDetalle_Insert(pConexion As String, pArticuloAtributo As TRegArticuloAtributo, pDatos As List(Of TRegArticuloAtributoDetalle)) As String
        Dim MSG As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New TArticuloAtributo(_Transaccion.Conexion)
                Obj.Col = pArticuloAtributo
                If Obj.Modify = False Then
                    MSG = Obj.MSG_Error
                Else
                    Dim ArticuloDet As New TArticuloAtributoDetalle(_Transaccion.Conexion)

                    If ArticuloDet.ArticuloAtributoDetalle_Insert(pDatos, pArticuloAtributo.Id) = False Then
                        MSG = ArticuloDet.MSG_Error
                    End If
                End If
            Else
                MSG = "Conexion invalid!"
            End If
        Catch ex As Exception
            MSG = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return MSG
    End Function

    ''' <summary>
    ''' Passes the whole list to Inserta_Descripcion in one call. Returns "" on success, the table
    ''' object's error otherwise, or the exception message.
    ''' </summary>
    Public Function ArticuloAtributoDetalle_InsertaDescripcion(pConexion As String, pDatos As List(Of TRegArticuloAtributoDetalle)) As String
        Dim MSG As String = ""
        Dim Obj As TArticuloAtributoDetalle

        Try
            If ValidarConexion(pConexion) Then
                Obj = New TArticuloAtributoDetalle(_Transaccion.Conexion)
                If Obj.Inserta_Descripcion(pDatos) = False Then
                    MSG = Obj.MSG_Error
                End If
            Else
                MSG = "Conexion invalid!"
            End If
        Catch ex As Exception
            MSG = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return MSG
    End Function

    ''' <summary>
    ''' ListaxArticuloAtributo takes no arguments and reads the parent key from Col.
    ''' Articulo_Atributo_Id must therefore be set before the call, or the query would run with the
    ''' record's default key.
    ''' </summary>
    Public Function ArticuloAtributoDetalle_ListaxArticuloAtributo(pConexion As String, pAtributo_Id As Integer) As List(Of TRegArticuloAtributoDetalle)
        Dim Resultado As New List(Of TRegArticuloAtributoDetalle)
        Dim Obj As TArticuloAtributoDetalle

        Try
            If ValidarConexion(pConexion) Then
                Obj = New TArticuloAtributoDetalle(_Transaccion.Conexion)
                Obj.Col.Articulo_Atributo_Id = pAtributo_Id
                Resultado = Obj.ListaxArticuloAtributo()
            Else
                Resultado = Nothing
            End If
        Catch ex As Exception
            Resultado = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Resultado
    End Function


#End Region

#End Region

#Region " Articulo Galeria "
    ''' <summary>
    ''' On success this returns "Nombre:" followed by the image name, not an empty string as the
    ''' other write methods do. So an empty result never signals success here, and failures return
    ''' the table object's error or the exception message.
    ''' </summary>
    Public Function Articulo_Galeria_Insert(pConexion As String, pDatos As TRegArticuloGaleria) As String
        Dim MSG As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New TArticuloGaleria(_Transaccion.Conexion)
                Obj.Col = pDatos
                If Obj.Insert() = False Then
                    MSG = Obj.MSG_Error
                Else
                    ' Nombre is read from Col after Insert, so any value Insert writes back into
                    ' the record is what gets reported.
                    MSG = "Nombre:" + Obj.Col.Nombre
                End If
            Else
                MSG = "Conexion invalid!"
            End If
        Catch ex As Exception
            MSG = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return MSG

    End Function

    Public Function Articulo_Galeria_Update(pConexion As String, pDatos As TRegArticuloGaleria) As String
        Dim MSG As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New TArticuloGaleria(_Transaccion.Conexion)
                Obj.Col = pDatos

                If Obj.Modify = False Then
                    MSG = Obj.MSG_Error
                End If
            Else
                MSG = "Conexion invalid!"
            End If
        Catch ex As Exception
            MSG = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return MSG
    End Function

    ''' <summary>
    ''' Removes a gallery image by its Id alone. Returns "" on success.
    ''' </summary>
    Public Function Articulo_Galeria_Delete(pConexion As String, pId As Integer) As String
        Dim MSG As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New TArticuloGaleria(_Transaccion.Conexion)
                Obj.Col.Id = pId
                If Obj.Remove = False Then
                    MSG = Obj.MSG_Error
                End If
            Else
                MSG = "Conexion invalid!"
            End If
        Catch ex As Exception
            MSG = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return MSG
    End Function

    ''' <summary>
    ''' Returns the gallery record filled by ListKey. It returns Nothing when the record is not
    ''' found, the connection is invalid or an exception occurs.
    ''' </summary>
    Public Function Articulo_Galeria_ListKey(pConexion As String, pId As Integer) As TRegArticuloGaleria
        Dim Resultado As TRegArticuloGaleria = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New TArticuloGaleria(_Transaccion.Conexion)
                Obj.Col.Id = pId
                If Obj.ListKey Then
                    Resultado = Obj.Col
                End If
            End If
        Catch ex As Exception
            Resultado = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Resultado
    End Function


    ''' <summary>
    ''' Resultado starts as Nothing, so an invalid connection leaves it Nothing without needing an
    ''' Else branch. An exception also yields Nothing.
    ''' </summary>
    Public Function Articulo_Galeria_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegArticuloGaleria)
        Dim Resultado As List(Of TRegArticuloGaleria) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New TArticuloGaleria(_Transaccion.Conexion)
                Resultado = Obj.Lista(pParam)
            End If
        Catch ex As Exception
            Resultado = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Resultado
    End Function

    ''' <summary>
    ''' Same shape as Articulo_Galeria_Lista, with the rows coming from Lista_ImagenActiva.
    ''' </summary>
    Public Function Articulo_Galeria_ListaImagenActiva(pConexion As String, pParam As ParamFilter) As List(Of TRegArticuloGaleria)
        Dim Resultado As List(Of TRegArticuloGaleria) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New TArticuloGaleria(_Transaccion.Conexion)
                Resultado = Obj.Lista_ImagenActiva(pParam)
            End If
        Catch ex As Exception
            Resultado = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Resultado
    End Function

    ''' <summary>
    ''' Passes the chosen principal image id, the article and the image list to
    ''' Asociar_ImagenesyPrincipal in a single call. Linking the images and marking the principal
    ''' are done there. Returns "" on success or the error text.
    ''' </summary>
    Public Function Articulo_Galeria_Asociar_ImagenesyPrincipal(pConexion As String, pId_Principal As Integer, pArticulo As TRegArticulo, pLista As List(Of TRegArticuloGaleria)) As String
        Dim MSG As String = ""
        Dim Obj As TArticuloGaleria
        Try
            If ValidarConexion(pConexion) Then
                Obj = New TArticuloGaleria(_Transaccion.Conexion)
                If Obj.Asociar_ImagenesyPrincipal(pId_Principal, pArticulo, pLista) = False Then
                    MSG = Obj.MSG_Error
                End If
            Else
                MSG = "Conexion invalid!"
            End If
        Catch ex As Exception
            MSG = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return MSG
    End Function


#End Region

#Region "-- Parámetros "
    ''' <summary>
    ''' Takes no connection string and skips ValidarConexion, so it runs on _Transaccion.Conexion
    ''' exactly as this instance already holds it. Returns the loaded Param, or Nothing when Load
    ''' returns False or throws, and then closes the connection like the other methods.
    ''' </summary>
    Public Function ParametroGeneral_List_Dashboard_App() As TRegParamGenerales
        Dim Obj As Welvavex.Parametros.TParametrosGeneral
        Dim Resultado As TRegParamGenerales = Nothing

        Try
            Obj = New Welvavex.Parametros.TParametrosGeneral(_Transaccion.Conexion)
            If Obj.Load Then
                Resultado = Obj.Param
            End If
        Catch ex As Exception
            Resultado = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Resultado
    End Function

#End Region

#Region " DataMatrix "
    ''' <summary>
    ''' The Try block has no Catch, so an exception from the check or the lookup reaches the caller.
    ''' An invalid connection returns Nothing, while a failed lookup returns an error dataset,
    ''' so callers must handle both.
    ''' </summary>
    Public Function Obtener_Serie_Datamatrix(pConexion As String, pEmpId As Integer, pId_Articulo As String, pLote As String) As DataSet
        Dim Resultado As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) = True Then
                Dim Obj As New TArticulo(_Transaccion.Conexion)
                ' Data holds the series rows only when this lookup returns True. Otherwise the
                ' table object's message is wrapped into an error DataSet.
                If Obj.Obtener_Serie_Datamatrix(pEmpId, pId_Articulo, pLote) Then
                    Resultado = Obj.Data
                Else
                    Resultado = GenereDSError(Obj.MSG_Error)
                End If
            End If
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Resultado
    End Function

    ''' <summary>
    ''' Returns 1 January 1900 when the connection check fails, so that date means no lookup was
    ''' made, not an expiry. With no Catch block, an exception from the check or the lookup
    ''' reaches the caller.
    ''' </summary>
    Public Function Buscar_Lote_Fecha_Vencimiento(pConexion As String, pEmp_Id As Integer, pArticulo_Id As String, pLote As String) As Date

        ' Result is assigned only in the two branches below, so when an exception escapes, this
        ' method returns no value at all.
        Dim Result As DateTime
        Dim Resul_ As New DateTime(1900, 1, 1)

        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New TDataMatrix(_Transaccion.Conexion)
                Obj.Col.Articulo_Id = pArticulo_Id
                Obj.Col.Lote = pLote

                ' The article and lot travel on Col while the company id is passed as an argument.
                ' Whatever date the lookup returns is handed back unchanged.
                Result = Obj.Buscar_Lote_Fecha_Vencimiento(pEmp_Id)
            Else
                Result = Resul_
            End If
        Finally
            _Transaccion.Conexion.Close()
        End Try


        Return Result
    End Function
#End Region

#Region "Dashboard"

#Region "---Empresa"


    ''' <summary>
    ''' The dashboard lists take no connection string and skip ValidarConexion, working on
    ''' _Transaccion.Conexion as already set on this instance. Each returns the list from its table
    ''' object, or Nothing when an exception occurs, and closes the connection afterwards.
    ''' </summary>
    Public Function Empresa_ListaDashboard() As List(Of TRegEmpresaDash)
        Dim Resultado As New List(Of TRegEmpresaDash)
        Dim Obj As TEmpresaDash

        Try
            Obj = New TEmpresaDash(_Transaccion.Conexion)
            Resultado = Obj.Empresa_ListaDashboard()
        Catch ex As Exception
            Resultado = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Resultado
    End Function

#End Region


#Region "---Zona"
    ''' <summary>
    ''' Same pattern as Empresa_ListaDashboard, reading through TZonaDash.
    ''' </summary>
    Public Function Zona_ListaDashboard() As List(Of TRegZonaDash)
        Dim Resultado As New List(Of TRegZonaDash)
        Dim Obj As TZonaDash

        Try
            Obj = New TZonaDash(_Transaccion.Conexion)
            Resultado = Obj.Zona_ListaDashboard()
        Catch ex As Exception
            Resultado = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Resultado
    End Function

#End Region

#Region "---Nivel 1"
    ''' <summary>
    ''' Same pattern as Empresa_ListaDashboard, reading through TNivel1Dash.
    ''' </summary>
    Public Function Nivel1_ListaDashboard() As List(Of TRegNivel1Dash)
        Dim Resultado As New List(Of TRegNivel1Dash)
        Dim Obj As TNivel1Dash

        Try
            Obj = New TNivel1Dash(_Transaccion.Conexion)
            Resultado = Obj.Nivel1_ListaDashboard()
        Catch ex As Exception
            Resultado = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Resultado
    End Function
#End Region

#Region "-- Nivel 2 "
    ''' <summary>
    ''' Same pattern as the other dashboard lists, reading through TNivel2Dash, except that the
    ''' connection is closed after the Try block rather than in a Finally clause.
    ''' </summary>
    Public Function Nivel2_ListaDashboard() As List(Of TRegNivel2Dash)
        Dim Resultado As New List(Of TRegNivel2Dash)
        Dim Obj As TNivel2Dash

        Try
            Obj = New TNivel2Dash(_Transaccion.Conexion)
            Resultado = Obj.Nivel2_ListaDashboard()
        Catch ex As Exception
            Resultado = Nothing
        End Try

        ' Catch handles every Exception, so this Close is still reached after a failure inside the
        ' Try block.
        _Transaccion.Conexion.Close()

        Return Resultado
    End Function
#End Region

#Region "-- Nivel 3 "
    ''' <summary>
    ''' Same pattern as Empresa_ListaDashboard, reading through TNivel3Dash. Nothing means an
    ''' exception occurred.
    ''' </summary>
    Public Function Nivel3_ListaDashboard() As List(Of TRegNivel3Dash)
        Dim Resultado As New List(Of TRegNivel3Dash)
        Dim Obj As TNivel3Dash

        Try
            Obj = New TNivel3Dash(_Transaccion.Conexion)
            Resultado = Obj.Nivel3_ListaDashboard()
        Catch ex As Exception
            Resultado = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Resultado
    End Function
#End Region

#Region "-- Tipo Sucursal"
    ''' <summary>
    ''' Same pattern as Empresa_ListaDashboard, reading through TTipoSucursalDash.
    ''' </summary>
    Public Function TipoSucursal_ListaDashboard() As List(Of TRegTipoSucursalDash)
        Dim Resultado As New List(Of TRegTipoSucursalDash)
        Dim Obj As TTipoSucursalDash

        Try
            Obj = New TTipoSucursalDash(_Transaccion.Conexion)
            Resultado = Obj.TipoSucursal_ListaDashboard()
        Catch ex As Exception
            Resultado = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Resultado
    End Function
#End Region

#Region "-- Sucursal "
    ''' <summary>
    ''' Same pattern as Empresa_ListaDashboard, reading through TSucursalDash, with the connection
    ''' closed in Finally on every path.
    ''' </summary>
    Public Function Sucursal_ListaDashboard() As List(Of TRegSucursalDash)
        Dim Resultado As New List(Of TRegSucursalDash)
        Dim Obj As TSucursalDash

        Try
            Obj = New TSucursalDash(_Transaccion.Conexion)
            Resultado = Obj.Sucursal_ListaDashboard()
        Catch ex As Exception
            Resultado = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Resultado
    End Function
#End Region

#End Region
End Class
