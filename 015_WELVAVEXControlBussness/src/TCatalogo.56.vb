' Exposes catalog operations for favorite items, item info, attributes, attribute details and
' item-attribute links, each as a one-call wrapper over a WELVAVEX.Catalogos table class. Every
' method first calls ValidarConexion with the caller's connection argument. Only when that returns
' True does it build the table object on the shared Me._Transaccion.Conexion, fill its Col keys or
' record, and run one operation. Failures come back as return values instead of exceptions:
' command methods return an empty string or a message, lookups return Nothing, and table methods
' return a table from GenereDSError. Every Finally closes the shared connection, so it is closed
' when each call ends, whatever the outcome.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos

Partial Public Class TCatalogo
    Inherits TControlBusiness

#Region "Articulos Favoritos"
    ''' <summary>
    ''' Removes one favorite identified by the three-part key of company, category and item. Remove
    ''' takes no arguments, so all three Col fields must be set before it runs. The result is
    ''' String.Empty on success. On failure it is the table object's MSG_Error when Remove returns
    ''' False, the fixed text "Conexión inválida!" when validation fails, or the exception message.
    ''' Callers should therefore treat any non-empty string as an error instead of looking for a
    ''' success text.
    ''' </summary>
    Public Function ArticuloFavoritos_Delete(pConexion As String, pEmp_Id As Integer, pCategoria_Id As Integer,
                                             pArticulo_Id As String) As String
        ArticuloFavoritos_Delete = String.Empty
        Try
            ' The Finally block runs even when this check fails, so the shared connection is also
            ' closed on the invalid-connection branch and after a caught exception.
            If Me.ValidarConexion(pConexion) Then
                Dim Favorito As New WELVAVEX.Catalogos.TArticuloFavoritos(Me._Transaccion.Conexion)
                Favorito.Col.Emp_Id = pEmp_Id
                Favorito.Col.Categoria_Id = pCategoria_Id
                Favorito.Col.Articulo_Id = pArticulo_Id
                If Not Favorito.Remove Then
                    ArticuloFavoritos_Delete = Favorito.MSG_Error
                End If
                Favorito = Nothing
            Else
                ArticuloFavoritos_Delete = "Conexión inválida!"
            End If
        Catch ex As Exception
            ArticuloFavoritos_Delete = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Looks up one favorite by the same three-part key and returns the Col record that ListKey
    ''' filled in. Nothing comes back in three cases the caller cannot tell apart: a failed
    ''' connection check, ListKey returning False for no match, or any exception, which is caught
    ''' and discarded.
    ''' </summary>
    Public Function ArticuloFavoritos_ListKey(pConexion As String, pEmp_Id As Integer, pCategoria_Id As Integer,
                                              pArticulo_Id As String) As TRegArticuloFavoritos
        ArticuloFavoritos_ListKey = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Favorito As New WELVAVEX.Catalogos.TArticuloFavoritos(Me._Transaccion.Conexion)
                Favorito.Col.Emp_Id = pEmp_Id
                Favorito.Col.Categoria_Id = pCategoria_Id
                Favorito.Col.Articulo_Id = pArticulo_Id
                If Favorito.ListKey Then
                    ArticuloFavoritos_ListKey = Favorito.Col
                End If
                Favorito = Nothing
            End If
        Catch ex As Exception
            ArticuloFavoritos_ListKey = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the first table of the DataSet that List(pParam) loads into Data, filtered by
    ''' pParam. When List returns False or validation fails, the caller still gets a DataTable,
    ''' built by GenereDSError from the message. A non-Nothing result is therefore not proof of
    ''' success; in this method only an exception yields Nothing.
    ''' </summary>
    Public Function ArticuloFavoritos_List(pConexion As String, pParam As ParamFilter) As Data.DataTable
        ArticuloFavoritos_List = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Favorito As New WELVAVEX.Catalogos.TArticuloFavoritos(Me._Transaccion.Conexion)
                If Favorito.List(pParam) Then
                    ' Tables(0) assumes List placed at least one table in Data whenever it
                    ' returned True.
                    ArticuloFavoritos_List = Favorito.Data.Tables(0)
                Else
                    ArticuloFavoritos_List = Me.GenereDSError(Favorito.MSG_Error).Tables(0)
                End If
                Favorito = Nothing
            Else
                ArticuloFavoritos_List = Me.GenereDSError("Conexión inválida!").Tables(0)
            End If
        Catch ex As Exception
            ArticuloFavoritos_List = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Typed-list counterpart of ArticuloFavoritos_List that returns whatever Lista(pParam)
    ''' produces. It has no message path, so a failed validation and an exception both yield
    ''' Nothing.
    ''' </summary>
    Public Function ArticuloFavoritos_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegArticuloFavoritos)
        ArticuloFavoritos_Lista = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Favorito As New WELVAVEX.Catalogos.TArticuloFavoritos(Me._Transaccion.Conexion)
                ArticuloFavoritos_Lista = Favorito.Lista(pParam)
            End If
        Catch ex As Exception
            ArticuloFavoritos_Lista = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Bulk-adds favorites from a DataTable in a single Agrega_Todos call. The columns expected in
    ''' pDtArticulosaAsociar are defined by Agrega_Todos, not here. Success is signalled only by the
    ''' empty string, and any failure is reported through MSG_Error, the validation text or the
    ''' exception message.
    ''' </summary>
    Public Function ArticuloFavoritos_Insert_All(pConexion As String, pDtArticulosaAsociar As Data.DataTable) As String
        ArticuloFavoritos_Insert_All = String.Empty
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Favorito As New WELVAVEX.Catalogos.TArticuloFavoritos(Me._Transaccion.Conexion)
                If Not Favorito.Agrega_Todos(pDtArticulosaAsociar) Then
                    ArticuloFavoritos_Insert_All = Favorito.MSG_Error
                End If
                Favorito = Nothing
            Else
                ArticuloFavoritos_Insert_All = "Conexión inválida!"
            End If
        Catch ex As Exception
            ArticuloFavoritos_Insert_All = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Clears favorites for one company and category through Elimina_Todos. Only Emp_Id and
    ''' Categoria_Id are set on Col, so the item key keeps the new object's default. Result contract
    ''' as in ArticuloFavoritos_Delete.
    ''' </summary>
    Public Function ArticuloFavoritos_Remove_All(pConexion As String, pEmp_Id As Integer, pCategoria_Id As Integer) As String
        ArticuloFavoritos_Remove_All = String.Empty
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Favorito As New WELVAVEX.Catalogos.TArticuloFavoritos(Me._Transaccion.Conexion)
                Favorito.Col.Emp_Id = pEmp_Id
                Favorito.Col.Categoria_Id = pCategoria_Id
                If Not Favorito.Elimina_Todos Then
                    ArticuloFavoritos_Remove_All = Favorito.MSG_Error
                End If
                Favorito = Nothing
            Else
                ArticuloFavoritos_Remove_All = "Conexión inválida!"
            End If
        Catch ex As Exception
            ArticuloFavoritos_Remove_All = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' This method and the three that follow, SubirInicio, BajarFinal and BajarNivel, share one
    ''' shape. Each sets the full three-part key on a fresh object and calls a different
    ''' parameterless method, here Subir_Nivel, which does all of the work. Each returns an empty
    ''' string on success or a message on failure.
    ''' </summary>
    Public Function ArticuloFavoritos_SubirNivel(pConexion As String, pEmp_Id As Integer, pCategoria_Id As Integer,
                                                 pArticulo_Id As String) As String
        ArticuloFavoritos_SubirNivel = String.Empty
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Favorito As New WELVAVEX.Catalogos.TArticuloFavoritos(Me._Transaccion.Conexion)
                Favorito.Col.Emp_Id = pEmp_Id
                Favorito.Col.Categoria_Id = pCategoria_Id
                Favorito.Col.Articulo_Id = pArticulo_Id
                If Not Favorito.Subir_Nivel Then
                    ArticuloFavoritos_SubirNivel = Favorito.MSG_Error
                End If
                Favorito = Nothing
            Else
                ArticuloFavoritos_SubirNivel = "Conexión inválida!"
            End If
        Catch ex As Exception
            ArticuloFavoritos_SubirNivel = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same key setup and result contract as ArticuloFavoritos_SubirNivel, but calls Subir_Inicio.
    ''' Each call builds a new object, so consecutive moves share no in-memory object.
    ''' </summary>
    Public Function ArticuloFavoritos_SubirInicio(pConexion As String, pEmp_Id As Integer, pCategoria_Id As Integer,
                                                  pArticulo_Id As String) As String
        ArticuloFavoritos_SubirInicio = String.Empty
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Favorito As New WELVAVEX.Catalogos.TArticuloFavoritos(Me._Transaccion.Conexion)
                Favorito.Col.Emp_Id = pEmp_Id
                Favorito.Col.Categoria_Id = pCategoria_Id
                Favorito.Col.Articulo_Id = pArticulo_Id
                If Not Favorito.Subir_Inicio Then
                    ArticuloFavoritos_SubirInicio = Favorito.MSG_Error
                End If
                Favorito = Nothing
            Else
                ArticuloFavoritos_SubirInicio = "Conexión inválida!"
            End If
        Catch ex As Exception
            ArticuloFavoritos_SubirInicio = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same key setup and result contract as ArticuloFavoritos_SubirNivel, but calls Bajar_Final.
    ''' </summary>
    Public Function ArticuloFavoritos_BajarFinal(pConexion As String, pEmp_Id As Integer, pCategoria_Id As Integer,
                                                 pArticulo_Id As String) As String
        ArticuloFavoritos_BajarFinal = String.Empty
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Favorito As New WELVAVEX.Catalogos.TArticuloFavoritos(Me._Transaccion.Conexion)
                Favorito.Col.Emp_Id = pEmp_Id
                Favorito.Col.Categoria_Id = pCategoria_Id
                Favorito.Col.Articulo_Id = pArticulo_Id
                If Not Favorito.Bajar_Final Then
                    ArticuloFavoritos_BajarFinal = Favorito.MSG_Error
                End If
                Favorito = Nothing
            Else
                ArticuloFavoritos_BajarFinal = "Conexión inválida!"
            End If
        Catch ex As Exception
            ArticuloFavoritos_BajarFinal = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same key setup and result contract as ArticuloFavoritos_SubirNivel, but calls Bajar_Nivel.
    ''' </summary>
    Public Function ArticuloFavoritos_BajarNivel(pConexion As String, pEmp_Id As Integer, pCategoria_Id As Integer,
                                                 pArticulo_Id As String) As String
        ArticuloFavoritos_BajarNivel = String.Empty
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Favorito As New WELVAVEX.Catalogos.TArticuloFavoritos(Me._Transaccion.Conexion)
                Favorito.Col.Emp_Id = pEmp_Id
                Favorito.Col.Categoria_Id = pCategoria_Id
                Favorito.Col.Articulo_Id = pArticulo_Id
                If Not Favorito.Bajar_Nivel Then
                    ArticuloFavoritos_BajarNivel = Favorito.MSG_Error
                End If
                Favorito = Nothing
            Else
                ArticuloFavoritos_BajarNivel = "Conexión inválida!"
            End If
        Catch ex As Exception
            ArticuloFavoritos_BajarNivel = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Hands the whole list to Insert_Lista in one call. How it treats individual records, and what
    ''' happens to records already written when a later one fails, is decided inside Insert_Lista;
    ''' this wrapper only reports MSG_Error.
    ''' </summary>
    Public Function ArticuloFavoritos_Insert_Lista(pConexion As String, pDatos As List(Of TRegArticuloFavoritos)) As String
        ArticuloFavoritos_Insert_Lista = String.Empty
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Favoritos As New WELVAVEX.Catalogos.TArticuloFavoritos(Me._Transaccion.Conexion)
                If Not Favoritos.Insert_Lista(pDatos) Then
                    ArticuloFavoritos_Insert_Lista = Favoritos.MSG_Error
                End If
                Favoritos = Nothing
            Else
                ArticuloFavoritos_Insert_Lista = "Conexión inválida!"
            End If
        Catch ex As Exception
            ArticuloFavoritos_Insert_Lista = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Mirror of ArticuloFavoritos_Insert_Lista that sends the list to Remove_Lista, with the same
    ''' result contract.
    ''' </summary>
    Public Function ArticuloFavoritos_Delete_Lista(pConexion As String, pDatos As List(Of TRegArticuloFavoritos)) As String
        ArticuloFavoritos_Delete_Lista = String.Empty
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Favoritos As New WELVAVEX.Catalogos.TArticuloFavoritos(Me._Transaccion.Conexion)
                If Not Favoritos.Remove_Lista(pDatos) Then
                    ArticuloFavoritos_Delete_Lista = Favoritos.MSG_Error
                End If
                Favoritos = Nothing
            Else
                ArticuloFavoritos_Delete_Lista = "Conexión inválida!"
            End If
        Catch ex As Exception
            ArticuloFavoritos_Delete_Lista = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Forwards the eight arguments after pConexion to Precio_Articulo unchanged and in the same
    ''' order, so any change to that method's signature must be matched here.
    ''' pDescuento_Maximo_Venta stays a String and is not parsed or checked in this method. Nothing
    ''' means validation failed or an exception occurred; otherwise the caller gets
    ''' Precio_Articulo's list as is.
    ''' </summary>
    Public Function ArticuloFavoritos_PrecioArticulo(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer,
                                                     pCliente_Id As Integer, pCategoria_Id As Integer, pTipo_Cliente_Id As Integer,
                                                     pCliente_Precio As Integer,
                                                     pDescuento_Maximo_Venta As String) As List(Of TConsultaPrecioArticulo)
        ArticuloFavoritos_PrecioArticulo = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Favoritos As New WELVAVEX.Catalogos.TArticuloFavoritos(Me._Transaccion.Conexion)
                ArticuloFavoritos_PrecioArticulo = Favoritos.Precio_Articulo(pEmp_Id, pSuc_Id, pBodega_Id, pCliente_Id, pCategoria_Id,
                                                                             pTipo_Cliente_Id, pCliente_Precio, pDescuento_Maximo_Venta)
            End If
        Catch ex As Exception
            ArticuloFavoritos_PrecioArticulo = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same contract as ArticuloFavoritos_List but runs HayDefinidos(pParam). On success the caller
    ''' reads the first table of Data. On failure it reads a GenereDSError table, which it must tell
    ''' apart by content, since both are non-Nothing.
    ''' </summary>
    Public Function ArticuloFavoritos_HayDefinidos(pConexion As String, pParam As ParamFilter) As Data.DataTable
        ArticuloFavoritos_HayDefinidos = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Favorito As New WELVAVEX.Catalogos.TArticuloFavoritos(Me._Transaccion.Conexion)
                If Favorito.HayDefinidos(pParam) Then
                    ArticuloFavoritos_HayDefinidos = Favorito.Data.Tables(0)
                Else
                    ArticuloFavoritos_HayDefinidos = Me.GenereDSError(Favorito.MSG_Error).Tables(0)
                End If
                Favorito = Nothing
            Else
                ArticuloFavoritos_HayDefinidos = Me.GenereDSError("Conexión inválida!").Tables(0)
            End If
        Catch ex As Exception
            ArticuloFavoritos_HayDefinidos = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

#End Region

#Region "ArticuloInfo"
    ''' <summary>
    ''' Looks up item info by the two-part key of company and item. It returns the filled Col, or
    ''' Nothing when validation fails, no row matches, or an exception is caught.
    ''' </summary>
    Public Function ArticuloInfo_ListKey(pConexion As String, pEmp_Id As Integer, pArticulo_Id As String) As TRegArticuloInfo
        ArticuloInfo_ListKey = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim ArticuloInfo As New WELVAVEX.Catalogos.TArticuloInfo(Me._Transaccion.Conexion)
                ArticuloInfo.Col.Emp_Id = pEmp_Id
                ArticuloInfo.Col.Articulo_Id = pArticulo_Id
                If ArticuloInfo.ListKey Then
                    ArticuloInfo_ListKey = ArticuloInfo.Col
                End If
                ArticuloInfo = Nothing
            End If
        Catch ex As Exception
            ArticuloInfo_ListKey = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns ArticuloInfo.Lista(pParam), or Nothing when validation fails or an exception is
    ''' caught.
    ''' </summary>
    Public Function ArticuloInfo_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegArticuloInfo)
        ArticuloInfo_Lista = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim ArticuloInfo As New WELVAVEX.Catalogos.TArticuloInfo(Me._Transaccion.Conexion)
                ArticuloInfo_Lista = ArticuloInfo.Lista(pParam)
            End If
        Catch ex As Exception
            ArticuloInfo_Lista = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function
#End Region

#Region "Atributo"

    ''' <summary>
    ''' Inserts the attribute held in pDatos. On success it returns "ID:" followed by art.Col.Id as
    ''' read after Insert; for example, an attribute stored with Id 15 yields "ID:15", and callers
    ''' strip the three-character prefix to get the number. Any other non-empty text is an error.
    ''' The validation failure text here is "Conexion invalid!", spelled unlike the favorites
    ''' methods, so code that matches literal messages must handle both forms.
    ''' </summary>
    Public Function Atributo_Insert(pConexion As String, pDatos As TRegAtributo) As String

        Atributo_Insert = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim art As New WELVAVEX.Catalogos.TAtributo(Me._Transaccion.Conexion)
                art.Col = pDatos
                If Not art.Insert Then
                    Atributo_Insert = art.MSG_Error
                Else
                    ' The Id is read from art.Col after Insert, not from pDatos, so it reflects
                    ' whatever Insert left in the object's record.
                    Atributo_Insert = "ID:" & art.Col.Id
                End If
            Else
                Atributo_Insert = "Conexion invalid!"
            End If
        Catch ex As Exception
            Atributo_Insert = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

    End Function

    ''' <summary>
    ''' Updates an attribute through Modify, which takes no arguments. Everything it needs,
    ''' including the key, must therefore already be in pDatos. Returns an empty string on success.
    ''' </summary>
    Public Function Atributo_Update(pConexion As String, pDatos As TRegAtributo) As String

        Atributo_Update = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim art As New WELVAVEX.Catalogos.TAtributo(Me._Transaccion.Conexion)
                art.Col = pDatos
                If Not art.Modify Then
                    Atributo_Update = art.MSG_Error
                End If
            Else
                Atributo_Update = "Conexion invalid!"
            End If
        Catch ex As Exception
            Atributo_Update = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

    End Function

    ''' <summary>
    ''' Deletion is guarded. With only Col.Id set, ExisteAtributoAsociadoArticulo runs first; when
    ''' it returns True, Remove is never called and a fixed Spanish refusal message is returned. The
    ''' check must stay ahead of Remove, because reversing the order would delete before the link
    ''' test runs.
    ''' </summary>
    Public Function Atributo_Delete(pConexion As String, pAtributo_Id As Integer) As String

        Atributo_Delete = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim art As New WELVAVEX.Catalogos.TAtributo(Me._Transaccion.Conexion)
                art.Col.Id = pAtributo_Id
                If Not art.ExisteAtributoAsociadoArticulo() Then
                    If Not art.Remove Then
                        Atributo_Delete = art.MSG_Error
                    End If
                Else
                    Atributo_Delete = "El atributo no puede ser eliminado debido a que está relacionado o cuenta con transacciones enlazadas."
                End If
            Else
                Atributo_Delete = "Conexion invalid!"
            End If
        Catch ex As Exception
            Atributo_Delete = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

    End Function

    ''' <summary>
    ''' Fetches one attribute by Id and returns the filled Col, or Nothing when validation fails,
    ''' ListKey returns False, or an exception is caught.
    ''' </summary>
    Public Function Atributo_ListKey(pConexion As String, pAtributo_Id As Integer) As TRegAtributo

        Atributo_ListKey = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim art As New WELVAVEX.Catalogos.TAtributo(Me._Transaccion.Conexion)
                art.Col.Id = pAtributo_Id
                If art.ListKey Then
                    Atributo_ListKey = art.Col
                End If
            End If
        Catch ex As Exception
            Atributo_ListKey = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

    End Function

    ''' <summary>
    ''' Returns art.Lista(pParam), or Nothing when validation fails or an exception is caught.
    ''' </summary>
    Public Function Atributo_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegAtributo)

        Atributo_Lista = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim art As New WELVAVEX.Catalogos.TAtributo(Me._Transaccion.Conexion)
                Atributo_Lista = art.Lista(pParam)
            End If
        Catch ex As Exception
            Atributo_Lista = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

#End Region

#Region "Atributo Detalle"

    ''' <summary>
    ''' Same contract as Atributo_Insert for an attribute detail. Success returns "ID:" plus
    ''' det.Col.Id read after Insert, for example "ID:3". Failure returns MSG_Error, "Conexion
    ''' invalid!" or the exception message.
    ''' </summary>
    Public Function AtributoDetalle_Insert(pConexion As String, pDatos As TRegAtributoDetalle) As String

        AtributoDetalle_Insert = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim det As New WELVAVEX.Catalogos.TAtributoDetalle(Me._Transaccion.Conexion)
                det.Col = pDatos

                If Not det.Insert Then
                    AtributoDetalle_Insert = det.MSG_Error
                Else
                    AtributoDetalle_Insert = "ID:" & det.Col.Id
                End If
            Else
                AtributoDetalle_Insert = "Conexion invalid!"
            End If
        Catch ex As Exception
            AtributoDetalle_Insert = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

    End Function

    ''' <summary>
    ''' Updates a detail through the parameterless Modify, so pDatos must carry the key and all
    ''' values. Returns an empty string on success.
    ''' </summary>
    Public Function AtributoDetalle_Update(pConexion As String, pDatos As TRegAtributoDetalle) As String
        AtributoDetalle_Update = ""

        Try
            If Me.ValidarConexion(pConexion) Then
                Dim det As New WELVAVEX.Catalogos.TAtributoDetalle(Me._Transaccion.Conexion)
                det.Col = pDatos

                If Not det.Modify Then
                    AtributoDetalle_Update = det.MSG_Error
                End If
            Else
                AtributoDetalle_Update = "Conexion invalid!"
            End If
        Catch ex As Exception
            AtributoDetalle_Update = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Unlike Atributo_Delete, no linked-data check runs before Remove, so any refusal must come
    ''' from Remove itself through MSG_Error.
    ''' </summary>
    Public Function AtributoDetalle_Delete(pConexion As String, pAtributoDetalle_Id As Integer) As String

        AtributoDetalle_Delete = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim det As New WELVAVEX.Catalogos.TAtributoDetalle(Me._Transaccion.Conexion)
                det.Col.Id = pAtributoDetalle_Id
                If Not det.Remove Then
                    AtributoDetalle_Delete = det.MSG_Error
                End If
            Else
                AtributoDetalle_Delete = "Conexion invalid!"
            End If
        Catch ex As Exception
            AtributoDetalle_Delete = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

    End Function

    ''' <summary>
    ''' Although the parameter is named pAtributo_Id, its value is written to the detail's own
    ''' Col.Id before ListKey runs. Returns the filled Col or Nothing.
    ''' </summary>
    Public Function AtributoDetalle_ListKey(pConexion As String, pAtributo_Id As Integer) As TRegAtributoDetalle

        AtributoDetalle_ListKey = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim det As New WELVAVEX.Catalogos.TAtributoDetalle(Me._Transaccion.Conexion)
                det.Col.Id = pAtributo_Id
                If det.ListKey Then
                    AtributoDetalle_ListKey = det.Col
                End If
            End If
        Catch ex As Exception
            AtributoDetalle_ListKey = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

    End Function

    ''' <summary>
    ''' Returns the whole DataSet, not its first table. Unlike the favorites list methods, an
    ''' exception here also becomes an error DataSet through GenereDSError, so every branch assigns
    ''' a DataSet.
    ''' </summary>
    Public Function AtributoDetalle_List(pConexion As String, pParam As ParamFilter) As Data.DataSet
        AtributoDetalle_List = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim det As New WELVAVEX.Catalogos.TAtributoDetalle(Me._Transaccion.Conexion)
                If det.List(pParam) Then
                    AtributoDetalle_List = det.Data
                Else
                    AtributoDetalle_List = Me.GenereDSError(det.MSG_Error)
                End If
            Else
                AtributoDetalle_List = Me.GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            AtributoDetalle_List = Me.GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns whatever Det.Lista(pParam) produces when validation succeeds. A failed validation or
    ''' a caught exception sets the result to Nothing.
    ''' </summary>
    Public Function AtributoDetalle_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegAtributoDetalle)
        AtributoDetalle_Lista = New List(Of TRegAtributoDetalle)
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Det As New WELVAVEX.Catalogos.TAtributoDetalle(Me._Transaccion.Conexion)
                AtributoDetalle_Lista = Det.Lista(pParam)
            Else
                AtributoDetalle_Lista = Nothing
            End If
        Catch ex As Exception
            AtributoDetalle_Lista = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

#End Region

#Region "Articulo Atributo"
    ''' <summary>
    ''' Creates an item-attribute link and its detail rows in three ordered steps. First the link
    ''' record is inserted, then ModificarArticuloVariable is called with the item's Articulo_Id,
    ''' and finally pDatos is inserted through ArticuloAtributoDetalle_Insert under the link's Id.
    ''' Each step runs only if the one before it succeeded, and a failure returns that step's
    ''' MSG_Error. Steps that already succeeded are not reversed by anything in this method.
    ''' </summary>
    Public Function ArticuloAtributo_Insert(pConexion As String, pArticuloAtributo As TRegArticuloAtributo,
                                            pDatos As List(Of TRegArticuloAtributoDetalle), pArticulo As TRegArticulo) As String

        ArticuloAtributo_Insert = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim det As New WELVAVEX.Catalogos.TArticuloAtributo(Me._Transaccion.Conexion)
                Dim artic As New Catalogos.TArticulo(Me._Transaccion.Conexion)
                det.Col = pArticuloAtributo
                ' artic.Col receives pArticulo so that ModificarArticuloVariable can be passed
                ' artic.Col.Articulo_Id on the next step.
                artic.Col = pArticulo

                If Not det.Insert Then
                    ArticuloAtributo_Insert = det.MSG_Error
                ElseIf Not artic.ModificarArticuloVariable(artic.Col.Articulo_Id) Then
                    ArticuloAtributo_Insert = artic.MSG_Error
                Else
                    ' The result is set to "ID:" plus the link Id, for example "ID:7", before the
                    ' detail insert runs. It stays only if the detail insert succeeds; otherwise
                    ' detd.MSG_Error replaces it.
                    ArticuloAtributo_Insert = "ID:" & det.Col.Id
                    Dim detd As New Catalogos.TArticuloAtributoDetalle(Me._Transaccion.Conexion)
                    ' det.Col.Id, read after the link insert, becomes the parent key passed with
                    ' every detail row, so the link insert must have filled it in.
                    If Not detd.ArticuloAtributoDetalle_Insert(pDatos, det.Col.Id) Then
                        ArticuloAtributo_Insert = detd.MSG_Error
                    Else
                        ArticuloAtributo_Insert = ArticuloAtributo_Insert
                    End If
                End If
            Else
                ArticuloAtributo_Insert = "Conexion invalid!"
            End If
        Catch ex As Exception
            ArticuloAtributo_Insert = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Repeats the link-plus-details insert for each record, taking the detail rows from each
    ''' element's own AtributosDetalle. Unlike ArticuloAtributo_Insert, it does not call
    ''' ModificarArticuloVariable. An empty pDatos leaves the result as the empty string.
    ''' </summary>
    Public Function ArticuloAtributo_InsertExisteVariacion(pConexion As String, pDatos As List(Of TRegArticuloAtributo)) As String
        ArticuloAtributo_InsertExisteVariacion = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim det As New WELVAVEX.Catalogos.TArticuloAtributo(Me._Transaccion.Conexion)
                ' One det object is reused across passes, with its Col replaced by each element.
                ' The result string is reassigned on every pass, and the loop carries on with the
                ' next element after a failed insert.
                For Each di As TRegArticuloAtributo In pDatos
                    det.Col = di

                    If Not det.Insert Then
                        ArticuloAtributo_InsertExisteVariacion = det.MSG_Error
                    Else
                        ArticuloAtributo_InsertExisteVariacion = "ID:" & det.Col.Id
                        ' A new detail object is created for each element, and its insert uses the
                        ' Id that det.Col holds right after this element's link insert.
                        Dim detd As New WELVAVEX.Catalogos.TArticuloAtributoDetalle(Me._Transaccion.Conexion)
                        If Not detd.ArticuloAtributoDetalle_Insert(di.AtributosDetalle, det.Col.Id) Then
                            ArticuloAtributo_InsertExisteVariacion = detd.MSG_Error
                        Else
                            ArticuloAtributo_InsertExisteVariacion = ArticuloAtributo_InsertExisteVariacion
                        End If
                    End If
                Next di
            Else
                ArticuloAtributo_InsertExisteVariacion = "Conexion invalid!"
            End If
        Catch ex As Exception
            ArticuloAtributo_InsertExisteVariacion = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

#End Region

End Class
