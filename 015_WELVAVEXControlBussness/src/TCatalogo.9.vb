' Exposes flat calls that maintain Unidad, Casa, CategoriaArticulo, SubCategoriaArt and
' SubCategoriaArtNivel2 records, each call being one short unit of work. Every public method
' checks pConexion with ValidarConexion, builds one data object (TUnidad, TCasa,
' TCategoriaArticulo, TSubCategoriaArt or TSubCategoriaArtNivel2) on the shared
' _Transaccion.Conexion, seeds its Col record or Data, and runs a single operation on it. Most
' methods turn failures into values. String results are "" on success, "ID:" plus the new id for
' inserts, or an error text. Lookups and lists yield Nothing, and DataSet calls yield a
' GenereDSError result. Every method closes _Transaccion.Conexion in its Finally block, so each
' call ends with that shared connection closed.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Precio
Imports WELVAVEX.Inventario
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Compras
Imports WELVAVEX.Reportes
Imports WELVAVEX.Parametros
Imports WELVAVEX.CentroDistribucion
Imports WELVAVEX.SAP
Imports WELVAVEX.FacturacionElectronica
Imports Newtonsoft.Json
Imports WELVAVEX.PlanLealtad




Partial Public Class TCatalogo : Inherits TControlBusiness


#Region "Unidad"         

    ''' <summary>
    ''' Saves the conversions of one unit. The key pair Emp_Id/Unidad_Id goes into Col, the
    ''' conversion rows travel in pDatos through the Data property, and Guardar_Conversion works
    ''' from both. The result is "" on success, otherwise MSG_Error, "Conexion invalid!" or the
    ''' exception text.
    ''' </summary>
    Public Function Unidad_Guardar_Conversion(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pUnidad_Id As Integer, ByVal pDatos As DataSet) As String
        Dim mReturn As String = ""
        Try
            If ValidarConexion(pConexion) Then
                ' The data object is bound to _Transaccion.Conexion, the same connection the
                ' Finally block closes, so all of its work has to finish inside this Try.
                Dim mU As New TUnidad(_Transaccion.Conexion)
                mU.Col.Emp_Id = pEmp_Id
                mU.Col.Unidad_Id = pUnidad_Id
                mU.Data = pDatos
                ' When Guardar_Conversion returns False, the reason is read from MSG_Error. This
                ' string is the only failure signal the caller gets, because the Catch below keeps
                ' exceptions from leaving the method.
                If Not mU.Guardar_Conversion Then
                    mReturn = mU.MSG_Error
                End If
            Else
                mReturn = "Conexion invalid!"
            End If
        Catch ex As Exception
            mReturn = ex.Message
        Finally
            ' Runs after every branch, including the invalid-connection branch and the Catch, so
            ' the shared connection is closed whichever path was taken.
            _Transaccion.Conexion.Close()
        End Try
        Return mReturn
    End Function


#End Region


#Region "Casa"
    ''' <summary>
    ''' Returns "ID:" followed by the Casa_Id found in mU.Col after Insert, for example "ID:15" when
    ''' the new row got 15. Failures return plain message text, so callers tell success from failure
    ''' by the "ID:" prefix.
    ''' </summary>
    Public Function Casa_Insert(pConexion As String, ByVal pDatos As TRegCasa) As String

        Dim mReturn As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim mU As New TCasa(_Transaccion.Conexion)
                ' The caller's whole record becomes Col, so every field of pDatos, the key fields
                ' included, is what Insert works from.
                mU.Col = pDatos
                If Not mU.Insert Then
                    mReturn = mU.MSG_Error
                Else
                    ' Casa_Id is read after Insert runs, so the returned id is whatever Insert
                    ' leaves in Col, not necessarily the value the caller sent in.
                    mReturn = "ID:" & mU.Col.Casa_Id
                End If
            Else
                mReturn = "Conexion invalid!"
            End If
        Catch ex As Exception
            mReturn = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mReturn
    End Function
    ''' <summary>
    ''' Unlike Casa_Insert, success here is an empty string. Any non-empty result is an error text
    ''' from Modify, the connection check or an exception.
    ''' </summary>
    Public Function Casa_Update(ByVal pConexion As String, ByVal pDatos As TRegCasa) As String

        Dim mReturn As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim mU As New TCasa(_Transaccion.Conexion)
                mU.Col = pDatos
                If Not mU.Modify Then
                    mReturn = mU.MSG_Error
                End If
            Else
                mReturn = "Conexion invalid!"
            End If
        Catch ex As Exception
            mReturn = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mReturn
    End Function
    ''' <summary>
    ''' Only Emp_Id and Casa_Id are set on a fresh Col, so Remove works from the key alone and the
    ''' other fields keep their defaults.
    ''' </summary>
    Public Function Casa_Delete(pConexion As String, ByVal pEmp_Id As Integer, ByVal pCasa_Id As Integer) As String

        Dim mReturn As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim mU As New TCasa(_Transaccion.Conexion)
                mU.Col.Emp_Id = pEmp_Id
                mU.Col.Casa_Id = pCasa_Id

                If Not mU.Remove Then
                    mReturn = mU.MSG_Error
                End If
            Else
                mReturn = "Conexion invalid!"
            End If
        Catch ex As Exception
            mReturn = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mReturn
    End Function
    ''' <summary>
    ''' Returns Nothing for an invalid connection, a missing row and an exception alike, so a
    ''' Nothing result does not tell the caller which of these happened.
    ''' </summary>
    Public Function Casa_ListKey(pConexion As String, ByVal pEmp_Id As Integer, ByVal pCasa_Id As Integer) As TRegCasa
        Dim mReturn As TRegCasa = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim mU As New TCasa(_Transaccion.Conexion)
                mU.Col.Emp_Id = pEmp_Id
                mU.Col.Casa_Id = pCasa_Id

                ' Col was seeded with the key. When ListKey reports True, that same Col object is
                ' handed back as the found record.
                If mU.ListKey Then
                    mReturn = mU.Col
                End If
            End If
        Catch ex As Exception
            mReturn = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mReturn
    End Function
    ''' <summary>
    ''' Passes pParam straight to TCasa.Lista and returns whatever list it produces. Nothing
    ''' replaces the list when the connection check fails or an exception is raised.
    ''' </summary>
    Public Function Casa_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegCasa)
        Dim mReturn As List(Of TRegCasa) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim mU As New TCasa(_Transaccion.Conexion)
                mReturn = mU.Lista(pParam)
            End If
        Catch ex As Exception
            mReturn = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mReturn
    End Function
#End Region

#Region "CategoriaArticulo"
    ''' <summary>
    ''' Same flow as Casa_Lista, but the rows come from TCategoriaArticulo.ListaSubNiveles for the
    ''' given filter. Nothing comes back on an invalid connection or an exception.
    ''' </summary>
    Public Function CategoriaArticulo_ListaSubNiveles(pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegCategoriaArticulo)
        Dim mReturn As List(Of TRegCategoriaArticulo) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim mU As New TCategoriaArticulo(_Transaccion.Conexion)
                mReturn = mU.ListaSubNiveles(pParam)
            End If
        Catch ex As Exception
            mReturn = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mReturn
    End Function
    ''' <summary>
    ''' Same contract as Casa_Insert, with Categoria_Id as the returned id. A category stored as 7
    ''' yields "ID:7", and any other text is an error message.
    ''' </summary>
    Public Function CategoriaArticulo_Insert(pConexion As String, ByVal pDatos As TRegCategoriaArticulo) As String

        Dim mReturn As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim mU As New TCategoriaArticulo(_Transaccion.Conexion)
                mU.Col = pDatos
                If Not mU.Insert Then
                    mReturn = mU.MSG_Error
                Else
                    mReturn = "ID:" & mU.Col.Categoria_Id
                End If
            Else
                mReturn = "Conexion invalid!"
            End If
        Catch ex As Exception
            mReturn = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mReturn
    End Function
    ''' <summary>
    ''' Sends the full caller record through Modify. The result is "" on success, otherwise
    ''' MSG_Error, "Conexion invalid!" or the exception text.
    ''' </summary>
    Public Function CategoriaArticulo_Update(pConexion As String, ByVal pDatos As TRegCategoriaArticulo) As String
        Dim mReturn As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim mU As New TCategoriaArticulo(_Transaccion.Conexion)
                mU.Col = pDatos
                If Not mU.Modify Then
                    mReturn = mU.MSG_Error
                End If
            Else
                mReturn = "Conexion invalid!"
            End If
        Catch ex As Exception
            mReturn = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mReturn
    End Function
    ''' <summary>
    ''' A category is addressed by Emp_Id and Categoria_Id. Only these two are set on Col before
    ''' Remove.
    ''' </summary>
    Public Function CategoriaArticulo_Delete(pConexion As String, ByVal pEmp_Id As Integer, ByVal pCategoria_Id As Integer) As String
        Dim mReturn As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim mU As New TCategoriaArticulo(_Transaccion.Conexion)
                mU.Col.Emp_Id = pEmp_Id
                mU.Col.Categoria_Id = pCategoria_Id
                If Not mU.Remove Then
                    mReturn = mU.MSG_Error
                End If
            Else
                mReturn = "Conexion invalid!"
            End If
        Catch ex As Exception
            mReturn = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mReturn
    End Function
    ''' <summary>
    ''' Lookup by the pair Emp_Id/Categoria_Id. Nothing stands for a missing row, an invalid
    ''' connection or a caught exception, with no way to tell them apart.
    ''' </summary>
    Public Function CategoriaArticulo_ListKey(pConexion As String, ByVal pEmp_Id As Integer, ByVal pCategoria_Id As Integer) As TRegCategoriaArticulo
        Dim mReturn As TRegCategoriaArticulo = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim mU As New TCategoriaArticulo(_Transaccion.Conexion)
                mU.Col.Emp_Id = pEmp_Id
                mU.Col.Categoria_Id = pCategoria_Id

                If mU.ListKey Then
                    mReturn = mU.Col
                End If
            End If
        Catch ex As Exception
            mReturn = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mReturn
    End Function
    ''' <summary>
    ''' Unlike the other lookups here, there is no Catch block. An exception from ValidarConexion
    ''' or ListKeyByNombre reaches the caller instead of becoming a Nothing result. Nothing
    ''' comes back only when the connection check fails or no category matches pNombre for this
    ''' Emp_Id.
    ''' </summary>
    Public Function CategoriaArticulo_ListKeyByNombre(pConexion As String, ByVal pEmp_Id As Integer, pNombre As String) As TRegCategoriaArticulo
        Dim mReturn As TRegCategoriaArticulo = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim mU As New TCategoriaArticulo(_Transaccion.Conexion)
                mU.Col.Emp_Id = pEmp_Id
                ' Categoria_Id is not set here, so the search input is Emp_Id plus Nombre.
                mU.Col.Nombre = pNombre

                If mU.ListKeyByNombre Then
                    mReturn = mU.Col
                End If
            End If
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mReturn
    End Function
    ''' <summary>
    ''' Returns the list from TCategoriaArticulo.Lista for pParam, or Nothing when the connection
    ''' check fails or an exception is caught.
    ''' </summary>
    Public Function CategoriaArticulo_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegCategoriaArticulo)
        Dim mReturn As List(Of TRegCategoriaArticulo) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim mU As New TCategoriaArticulo(_Transaccion.Conexion)
                mReturn = mU.Lista(pParam)
            End If
        Catch ex As Exception
            mReturn = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mReturn
    End Function
    ''' <summary>
    ''' Same flow as CategoriaArticulo_Lista, but it calls List_Categoria_Existencias. The rows come
    ''' from that query while the record type stays TRegCategoriaArticulo.
    ''' </summary>
    Public Function CategoriaExistencias_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegCategoriaArticulo)
        Dim mReturn As List(Of TRegCategoriaArticulo) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim mU As New TCategoriaArticulo(_Transaccion.Conexion)
                mReturn = mU.List_Categoria_Existencias(pParam)
            End If
        Catch ex As Exception
            mReturn = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mReturn
    End Function
    ''' <summary>
    ''' Calls Modify_Imagenes instead of Modify on the same full record, so only the operation
    ''' differs from CategoriaArticulo_Update. An empty string still means success.
    ''' </summary>
    Public Function CategoriaArticulo_Update_Imagenes(pConexion As String, ByVal pDatos As TRegCategoriaArticulo) As String
        Dim mReturn As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim mU As New TCategoriaArticulo(_Transaccion.Conexion)
                mU.Col = pDatos
                If Not mU.Modify_Imagenes Then
                    mReturn = mU.MSG_Error
                End If
            Else
                mReturn = "Conexion invalid!"
            End If
        Catch ex As Exception
            mReturn = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mReturn
    End Function
#End Region

#Region "SubCategoriaArt"         
    ''' <summary>
    ''' Same contract as the other inserts, with the result "ID:" plus SubCategoria_Id, for example
    ''' "ID:4". The text carries only SubCategoria_Id, so the caller must keep the Emp_Id and
    ''' Categoria_Id it sent to address the row later.
    ''' </summary>
    Public Function SubCategoriaArt_Insert(pConexion As String, ByVal pDatos As TRegSubCategoriaArt) As String

        Dim mReturn As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim mU As New TSubCategoriaArt(_Transaccion.Conexion)
                mU.Col = pDatos
                If Not mU.Insert Then
                    mReturn = mU.MSG_Error
                Else
                    mReturn = "ID:" & mU.Col.SubCategoria_Id
                End If
            Else
                mReturn = "Conexion invalid!"
            End If
        Catch ex As Exception
            mReturn = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mReturn
    End Function
    ''' <summary>
    ''' Sends the whole TRegSubCategoriaArt through Modify. The result is "" on success, otherwise
    ''' an error text.
    ''' </summary>
    Public Function SubCategoriaArt_Update(pConexion As String, ByVal pDatos As TRegSubCategoriaArt) As String

        Dim mReturn As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim mU As New TSubCategoriaArt(_Transaccion.Conexion)
                mU.Col = pDatos
                If Not mU.Modify Then
                    mReturn = mU.MSG_Error
                End If
            Else
                mReturn = "Conexion invalid!"
            End If
        Catch ex As Exception
            mReturn = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mReturn
    End Function
    ''' <summary>
    ''' A subcategory is addressed by three values, Emp_Id, Categoria_Id and SubCategoria_Id, and
    ''' all three must be set on Col before Remove. Setting only the subcategory id would leave the
    ''' other two at their defaults.
    ''' </summary>
    Public Function SubCategoriaArt_Delete(pConexion As String, ByVal pEmp_Id As Integer, ByVal pCategoria_Id As Integer, ByVal pSubCategoria_Id As Integer) As String
        Dim mReturn As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim mU As New TSubCategoriaArt(_Transaccion.Conexion)
                mU.Col.Emp_Id = pEmp_Id
                mU.Col.Categoria_Id = pCategoria_Id
                mU.Col.SubCategoria_Id = pSubCategoria_Id
                If Not mU.Remove Then
                    mReturn = mU.MSG_Error
                End If
            Else
                mReturn = "Conexion invalid!"
            End If
        Catch ex As Exception
            mReturn = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mReturn
    End Function
    ''' <summary>
    ''' Lookup by the three-part key. On a hit the seeded Col is returned as the record. On a miss,
    ''' an invalid connection or an exception the result is Nothing.
    ''' </summary>
    Public Function SubCategoriaArt_ListKey(pConexion As String, ByVal pEmp_Id As Integer, ByVal pCategoria_Id As Integer, ByVal pSubCategoria_Id As Integer) As TRegSubCategoriaArt
        Dim mReturn As TRegSubCategoriaArt = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim mU As New TSubCategoriaArt(_Transaccion.Conexion)
                mU.Col.Emp_Id = pEmp_Id
                mU.Col.Categoria_Id = pCategoria_Id
                mU.Col.SubCategoria_Id = pSubCategoria_Id

                If mU.ListKey Then
                    mReturn = mU.Col
                End If
            End If
        Catch ex As Exception
            mReturn = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mReturn
    End Function
    ''' <summary>
    ''' Same contract as CategoriaArticulo_ListKeyByNombre, but the name is matched inside one
    ''' parent category, so Emp_Id and Categoria_Id both narrow the search. There is no Catch
    ''' block, so exceptions reach the caller rather than producing Nothing.
    ''' </summary>
    Public Function SubCategoriaArt_ListKeyByNombre(pConexion As String, ByVal pEmp_Id As Integer, ByVal pCategoria_Id As Integer, pNombre As String) As TRegSubCategoriaArt
        Dim mReturn As TRegSubCategoriaArt = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim mU As New TSubCategoriaArt(_Transaccion.Conexion)
                mU.Col.Emp_Id = pEmp_Id
                mU.Col.Categoria_Id = pCategoria_Id
                mU.Col.Nombre = pNombre

                If mU.ListKeyByNombre Then
                    mReturn = mU.Col
                End If
            End If
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mReturn
    End Function

    ''' <summary>
    ''' Takes the same three-part key as SubCategoriaArt_ListKey but also passes pParam, and the
    ''' found record comes from ListKeySubCategoria2. Failures collapse to Nothing in the same way.
    ''' </summary>
    Public Function SubCategoriaArt2_ListKey(pConexion As String, ByVal pEmp_Id As Integer, ByVal pCategoria_Id As Integer, ByVal pSubCategoria_Id As Integer, ByVal pParam As ParamFilter) As TRegSubCategoriaArt
        Dim mReturn As TRegSubCategoriaArt = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim mU As New TSubCategoriaArt(_Transaccion.Conexion)
                mU.Col.Emp_Id = pEmp_Id
                mU.Col.Categoria_Id = pCategoria_Id
                mU.Col.SubCategoria_Id = pSubCategoria_Id

                If mU.ListKeySubCategoria2(pParam) Then
                    mReturn = mU.Col
                End If
            End If
        Catch ex As Exception
            mReturn = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mReturn
    End Function
    ''' <summary>
    ''' Identical to SubCategoriaArt2_ListKey except that the lookup is ListKeySubCategoria3.
    ''' </summary>
    Public Function SubCategoriaArt3_ListKey(pConexion As String, ByVal pEmp_Id As Integer, ByVal pCategoria_Id As Integer, ByVal pSubCategoria_Id As Integer, ByVal pParam As ParamFilter) As TRegSubCategoriaArt
        Dim mReturn As TRegSubCategoriaArt = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim mU As New TSubCategoriaArt(_Transaccion.Conexion)
                mU.Col.Emp_Id = pEmp_Id
                mU.Col.Categoria_Id = pCategoria_Id
                mU.Col.SubCategoria_Id = pSubCategoria_Id

                If mU.ListKeySubCategoria3(pParam) Then
                    mReturn = mU.Col
                End If
            End If
        Catch ex As Exception
            mReturn = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mReturn
    End Function
    ''' <summary>
    ''' Identical to SubCategoriaArt2_ListKey except that the lookup is ListKeySubCategoria4.
    ''' </summary>
    Public Function SubCategoriaArt4_ListKey(pConexion As String, ByVal pEmp_Id As Integer, ByVal pCategoria_Id As Integer, ByVal pSubCategoria_Id As Integer, ByVal pParam As ParamFilter) As TRegSubCategoriaArt
        Dim mReturn As TRegSubCategoriaArt = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim mU As New TSubCategoriaArt(_Transaccion.Conexion)
                mU.Col.Emp_Id = pEmp_Id
                mU.Col.Categoria_Id = pCategoria_Id
                mU.Col.SubCategoria_Id = pSubCategoria_Id

                If mU.ListKeySubCategoria4(pParam) Then
                    mReturn = mU.Col
                End If
            End If
        Catch ex As Exception
            mReturn = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mReturn
    End Function
    ''' <summary>
    ''' Returns the list from TSubCategoriaArt.Lista for pParam, or Nothing when the connection
    ''' check fails or an exception is caught.
    ''' </summary>
    Public Function SubCategoriaArt_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegSubCategoriaArt)
        Dim mReturn As List(Of TRegSubCategoriaArt) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim mU As New TSubCategoriaArt(_Transaccion.Conexion)
                mReturn = mU.Lista(pParam)
            End If
        Catch ex As Exception
            mReturn = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mReturn
    End Function
    ''' <summary>
    ''' There is no Catch block, so exceptions from Lista_X_Nombres go to the caller. Nothing is
    ''' returned only when the connection check fails. Otherwise the caller gets whatever list
    ''' Lista_X_Nombres produced.
    ''' </summary>
    Public Function SubCategoriaArt_ListaXNombres(pConexion As String, pParam As ParamFilter) As List(Of TRegSubCategoriaArt)
        Dim mReturn As List(Of TRegSubCategoriaArt) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim mU As New TSubCategoriaArt(_Transaccion.Conexion)
                mReturn = mU.Lista_X_Nombres(pParam)
            End If
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mReturn
    End Function
    ''' <summary>
    ''' Same shape as SubCategoriaArt_Lista, but the rows come from Lista_Todos. Exceptions are
    ''' caught here and become Nothing, unlike in SubCategoriaArt_ListaXNombres.
    ''' </summary>
    Public Function SubCategoriaArt_ListaTodos(pConexion As String, pParam As ParamFilter) As List(Of TRegSubCategoriaArt)
        Dim mReturn As List(Of TRegSubCategoriaArt) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim mU As New TSubCategoriaArt(_Transaccion.Conexion)
                mReturn = mU.Lista_Todos(pParam)
            End If
        Catch ex As Exception
            mReturn = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mReturn
    End Function
    ''' <summary>
    ''' Lists through ListaSubCategoria2 with the caller's filter. Nothing is returned on an invalid
    ''' connection or an exception.
    ''' </summary>
    Public Function SubCategoria2Art_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegSubCategoriaArt)
        Dim mReturn As List(Of TRegSubCategoriaArt) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim mU As New TSubCategoriaArt(_Transaccion.Conexion)
                mReturn = mU.ListaSubCategoria2(pParam)
            End If
        Catch ex As Exception
            mReturn = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mReturn
    End Function

    ''' <summary>
    ''' Lists through ListaSubCategoria3 and follows the same rules as SubCategoria2Art_Lista.
    ''' </summary>
    Public Function SubCategoria3Art_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegSubCategoriaArt)
        Dim mReturn As List(Of TRegSubCategoriaArt) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim mU As New TSubCategoriaArt(_Transaccion.Conexion)
                mReturn = mU.ListaSubCategoria3(pParam)
            End If
        Catch ex As Exception
            mReturn = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mReturn
    End Function
    ''' <summary>
    ''' Lists through ListaSubCategoria4 and follows the same rules as SubCategoria2Art_Lista.
    ''' </summary>
    Public Function SubCategoria4Art_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegSubCategoriaArt)
        Dim mReturn As List(Of TRegSubCategoriaArt) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim mU As New TSubCategoriaArt(_Transaccion.Conexion)
                mReturn = mU.ListaSubCategoria4(pParam)
            End If
        Catch ex As Exception
            mReturn = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mReturn
    End Function
    ''' <summary>
    ''' Every handled path gives the caller a DataSet-typed result: mU.Data on success, or
    ''' GenereDSError's result built from MSG_Error, "Conexion invalid!" or the exception text.
    ''' Callers therefore check its content rather than test for Nothing.
    ''' </summary>
    Public Function SubCategoriaArt_ListCategoriaSubCategoria_CA(pConexion As String, ByVal pEmpresa As Integer) As DataSet
        Dim mReturn As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim mU As New TSubCategoriaArt(_Transaccion.Conexion)

                ' Only pEmpresa is passed and no Col key is seeded. The result rows are read from
                ' mU.Data after the call reports True.
                If mU.ListCategoriaSubCategoria_CA(pEmpresa) Then
                    mReturn = mU.Data
                Else
                    mReturn = GenereDSError(mU.MSG_Error)
                End If
            Else
                mReturn = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            mReturn = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mReturn
    End Function
    ''' <summary>
    ''' Same contract as SubCategoriaArt_ListCategoriaSubCategoria_CA, but the data comes from
    ''' ListCategoriaSubCategoria.
    ''' </summary>
    Public Function SubCategoriaArt_ListCategoriaSubCategoria(pConexion As String, ByVal pEmpresa As Integer) As DataSet
        Dim mReturn As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim mU As New TSubCategoriaArt(_Transaccion.Conexion)

                If mU.ListCategoriaSubCategoria(pEmpresa) Then
                    mReturn = mU.Data
                Else
                    mReturn = GenereDSError(mU.MSG_Error)
                End If
            Else
                mReturn = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            mReturn = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mReturn
    End Function


    ''' <summary>
    ''' Calls Modify_Imagenes on the full subcategory record. The result is "" on success, otherwise
    ''' MSG_Error, "Conexion invalid!" or the exception text.
    ''' </summary>
    Public Function SubCategoriaArt_Update_Imagenes(pConexion As String, ByVal pDatos As TRegSubCategoriaArt) As String
        Dim mReturn As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim mU As New TSubCategoriaArt(_Transaccion.Conexion)
                mU.Col = pDatos
                If Not mU.Modify_Imagenes Then
                    mReturn = mU.MSG_Error
                End If
            Else
                mReturn = "Conexion invalid!"
            End If
        Catch ex As Exception
            mReturn = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mReturn
    End Function

#End Region

#Region "SubCategoriaArtNivel2"
    ''' <summary>
    ''' Returns "ID:" with the SubCategoria2_Id that Col holds after Insert, for example "ID:3".
    ''' Failures return plain message text, and "Conexion invalid!" when the connection check fails.
    ''' </summary>
    Public Function SubCategoriaArtNivel2_Insert(pConexion As String, ByVal pDatos As TRegSubCategoriaArtNivel2) As String

        Dim mReturn As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim mU As New TSubCategoriaArtNivel2(_Transaccion.Conexion)
                mU.Col = pDatos
                If Not mU.Insert Then
                    mReturn = mU.MSG_Error
                Else
                    mReturn = "ID:" & mU.Col.SubCategoria2_Id
                End If
            Else
                mReturn = "Conexion invalid!"
            End If
        Catch ex As Exception
            mReturn = ex.Message
        Finally
            ' Closes the shared connection after every path, the same as every other method here.
            _Transaccion.Conexion.Close()
        End Try
        Return mReturn
    End Function

#End Region


End Class
