' Exposes catalog operations (a log-record insert, payment-form types, DataMatrix lookups, kiosks
' and their parameters, images, videos and branch links) as thin wrappers over entity classes.
' Each wrapper follows the same sequence: it calls ValidarConexion(pConexion), builds one entity
' on _Transaccion.Conexion, runs a single operation, and reads the outcome from the entity's Col,
' Param, Data or MSG_Error. A Finally then closes that connection. Every method reads and closes
' the same _Transaccion field, so two calls on one instance share one connection. Failures become
' values rather than exceptions: an error string, Nothing, False or a DataSet from GenereDSError.
' The three DataMatrix lookups without a Catch are the exception, and they let errors propagate.
Imports WELVAVEX.Catalogos
Imports WELVAVEX.AccesoTablas
Imports System.Data.SqlClient
Imports Welvavex.Parametros
Imports Newtonsoft.Json
Imports WELVAVEX.Seguridad

Partial Public Class TCatalogo
    Inherits TControlBusiness

#Region "Credomatic"

    ''' <summary>
    ''' Returns "" on success, and otherwise the entity's MSG_Error, "Conexion invalid!" or the
    ''' caught exception's message. Unlike TipoForma_Pago_Insert, no key is reported back.
    ''' </summary>
    Public Function Credomatic_Bitacora_Insertar_DLL(pConexion As String, pDatos As TRegCredomaticBitacora) As String
        Dim mensaje As String = ""
        Try
            If ValidarConexion(pConexion) Then
                ' The caller's record is placed in Col by the object initializer, so Insertar_DLL
                ' works on the values exactly as received.
                Dim lData As TCredomaticBitacora = New TCredomaticBitacora(_Transaccion.Conexion) With {
                    .Col = pDatos
                }
                If Not lData.Insertar_DLL Then
                    mensaje = lData.MSG_Error
                End If
            Else
                mensaje = "Conexion invalid!"
            End If
        Catch ex As Exception
            mensaje = ex.Message
        Finally
            ' Runs on every path, including failed validation and caught exceptions, so the
            ' connection is closed before the message is returned. The same pattern ends every
            ' method below.
            _Transaccion.Conexion.Close()
        End Try
        Return mensaje
    End Function

#End Region

#Region "Tipo_Forma_Pago"

    ''' <summary>
    ''' On success the reply encodes the key rather than being empty. If Col.Tipo_Id holds 12 after
    ''' Insert, the caller receives "ID:12". On failure it receives MSG_Error text, so the two
    ''' outcomes share one String and differ only by content.
    ''' </summary>
    Public Function TipoForma_Pago_Insert(pConexion As String, pDatos As TRegTipoForma_Pago) As String
        Dim mensaje As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim lUsu As New TTipoForma_Pago(_Transaccion.Conexion)
                lUsu.Col = pDatos
                If Not lUsu.Insert Then
                    mensaje = lUsu.MSG_Error
                Else
                    ' Tipo_Id is read from Col after Insert returns, so the reply carries whatever
                    ' key value Col holds at that point.
                    mensaje = "ID:" & lUsu.Col.Tipo_Id
                End If
            Else
                mensaje = "Conexion invalid!"
            End If
        Catch ex As Exception
            mensaje = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mensaje
    End Function
    ''' <summary>
    ''' Unlike the insert above, a successful update returns "" with no "ID:" prefix. Failures
    ''' return MSG_Error, the validation message or the exception text.
    ''' </summary>
    Public Function TipoForma_Pago_Update(pConexion As String, pDatos As TRegTipoForma_Pago) As String
        Dim mensaje As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim lUsu As New TTipoForma_Pago(_Transaccion.Conexion)
                lUsu.Col = pDatos
                If Not lUsu.Modify Then
                    mensaje = lUsu.MSG_Error
                End If
            Else
                mensaje = "Conexion invalid!"
            End If
        Catch ex As Exception
            mensaje = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mensaje
    End Function

    ''' <summary>
    ''' Deletion needs only the key, so Tipo_Id is written into the Col the constructor provides
    ''' instead of assigning a full record.
    ''' </summary>
    Public Function TipoForma_Pago_Delete(pConexion As String, pTipo_Id As Integer) As String
        Dim mensaje As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim lUsu As New TTipoForma_Pago(_Transaccion.Conexion)
                ' If the constructor left Col as Nothing, this line throws, and the exception
                ' message becomes the returned text.
                lUsu.Col.Tipo_Id = pTipo_Id
                If Not lUsu.Remove Then
                    mensaje = lUsu.MSG_Error
                End If
            Else
                mensaje = "Conexion invalid!"
            End If
        Catch ex As Exception
            mensaje = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mensaje
    End Function
    ''' <summary>
    ''' Returns the loaded record, or Nothing when validation fails, ListKey returns False or
    ''' anything throws. A caller cannot tell these cases apart.
    ''' </summary>
    Public Function TipoForma_Pago_ListKey(pConexion As String, pTipo_Id As Integer) As TRegTipoForma_Pago
        Dim mensaje As TRegTipoForma_Pago = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim lUsu As New TTipoForma_Pago(_Transaccion.Conexion)
                lUsu.Col.Tipo_Id = pTipo_Id
                If lUsu.ListKey Then
                    mensaje = lUsu.Col
                End If
            End If
        Catch ex As Exception
            ' The exception text is dropped here; only Nothing reaches the caller.
            mensaje = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mensaje
    End Function
    ''' <summary>
    ''' Failures are never returned as Nothing on the handled paths. Each error is wrapped by
    ''' GenereDSError, so a caller must inspect the returned DataSet to tell a result from an error.
    ''' pParam is passed to List unchanged.
    ''' </summary>
    Public Function TipoForma_Pago_List(pConexion As String, pParam As ParamFilter) As DataSet
        Dim mDs As DataSet
        Dim lData As TTipoForma_Pago
        Try
            If ValidarConexion(pConexion) Then
                lData = New TTipoForma_Pago(_Transaccion.Conexion)
                If lData.List(pParam) Then
                    mDs = lData.Data
                Else
                    ' MSG_Error is read after List returns False, turning the entity's error text
                    ' into the error DataSet.
                    mDs = GenereDSError(lData.MSG_Error)
                End If
            Else
                mDs = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            mDs = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mDs
    End Function

#End Region

#Region "DataMatrix"
    ''' <summary>
    ''' There is no Catch, so exceptions from validation or Existe_DataMatrix reach the caller after
    ''' Finally closes the connection.
    ''' </summary>
    Public Function Obtener_Fecha_DataMatrix(pConexion As String, pEmp_Id As Integer, pArticulo As String, pLote As String) As Date
        ' The default comes from an implicit conversion of the string to Date. It is what the
        ' caller receives when ValidarConexion returns False.
        Dim lFecha As Date = "1900-01-01"
        Try
            If ValidarConexion(pConexion) Then
                Dim lData As New TDataMatrix(_Transaccion.Conexion)
                ' Whatever date Existe_DataMatrix returns for this company, article and lote is
                ' passed back unchanged.
                lFecha = lData.Existe_DataMatrix(pEmp_Id, pArticulo, pLote)
            End If
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return lFecha
    End Function
    ''' <summary>
    ''' pFormato and pTodosFormatos go straight to the entity. As in the method above, exceptions
    ''' propagate instead of becoming a value.
    ''' </summary>
    Public Function Validar_DataMatrix(pConexion As String, pEmp_Id As Integer, pTexto As String, pFormato As Integer, pTodosFormatos As Boolean) As TRegDataMatrix
        Dim resp As TRegDataMatrix = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim lData As New TDataMatrix(_Transaccion.Conexion)
                ' The call's own return value is not read. The outcome is taken from Col
                ' afterwards, so the caller gets whatever Col holds once the call finishes.
                lData.Validar_DataMatrix(pEmp_Id, pTexto, pFormato, pTodosFormatos)
                resp = lData.Col
            End If
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return resp
    End Function
    ''' <summary>
    ''' Unlike the other DataMatrix lookups, this one catches any exception and returns Nothing, the
    ''' same value as failed validation.
    ''' </summary>
    Public Function ListarFormato_DataMatrix(pConexion As String, pEmp_Id As Integer, pInterno As Boolean) As DataTable
        Dim resp As DataTable = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim lData As New TDataMatrix(_Transaccion.Conexion)
                resp = lData.ListarFormato_DataMatrix(pEmp_Id, pInterno)
            End If
        Catch
            resp = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return resp
    End Function

    ''' <summary>
    ''' Article and lote go into ColLote before the call, while company, branch and warehouse travel
    ''' as arguments. ColLote is then returned, carrying those inputs plus anything the query wrote.
    ''' Exceptions propagate, since there is no Catch.
    ''' </summary>
    Public Function Consulta_Lote_Articulo(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pArticulo_Id As String, pLote_Id As String) As TRegLoteArticulo
        Dim result As TRegLoteArticulo = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim lData As New TDataMatrix(_Transaccion.Conexion)
                lData.ColLote.Articulo_Id = pArticulo_Id
                lData.ColLote.Lote = pLote_Id
                ' The method's own return value is ignored, and the result is read from ColLote on
                ' the next line.
                lData.Consulta_Lote_Articulo(pEmp_Id, pSuc_Id, pBodega_Id)
                result = lData.ColLote
            End If
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return result
    End Function
#End Region

#Region "Tablas Kiosco"

    ''' <summary>
    ''' Only a Boolean is reported. It is False for failed validation, a False result from Modify or
    ''' an exception, and MSG_Error is discarded in each case.
    ''' </summary>
    Public Function Kiosco_Update(pConexion As String, pDatos As TRegKiosco) As Boolean
        ' Starting at True means only the failure branches need an assignment.
        Dim lResult As Boolean = True
        Try
            If ValidarConexion(pConexion) Then
                Dim lData As New TKiosco(_Transaccion.Conexion) With {.Col = pDatos}
                If Not lData.Modify Then
                    lResult = False
                End If
            Else
                lResult = False
            End If
        Catch ex As Exception
            lResult = False
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return lResult
    End Function

    ''' <summary>
    ''' Delete sets only Col.Id and calls Eliminar, so the other record fields are whatever the
    ''' constructor left.
    ''' </summary>
    Public Function Kiosco_Delete(pConexion As String, pKiosco_Id As Integer) As Boolean
        Dim lResult As Boolean = True
        Try
            If ValidarConexion(pConexion) Then
                Dim lData As New TKiosco(_Transaccion.Conexion)
                lData.Col.Id = pKiosco_Id
                If Not lData.Eliminar Then
                    lResult = False
                End If
            Else
                lResult = False
            End If
        Catch ex As Exception
            lResult = False
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return lResult
    End Function

    ''' <summary>
    ''' Success yields True with no key returned. The Else branch restates the initial value, so the
    ''' result is unchanged there.
    ''' </summary>
    Public Function Kiosco_Insert(pConexion As String, pDatos As TRegKiosco) As Boolean
        Dim lResult As Boolean = True
        Try
            If ValidarConexion(pConexion) Then
                Dim lData As New TKiosco(_Transaccion.Conexion) With {.Col = pDatos}
                If Not lData.Insert Then
                    lResult = False
                Else
                    lResult = True
                End If
            Else
                lResult = False
            End If
        Catch ex As Exception
            lResult = False
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return lResult
    End Function

    ''' <summary>
    ''' No company id is passed in, so any per-company filtering happens inside
    ''' Obtener_Kiosco_x_Empresa. The result is Nothing on failed validation or exception, and the
    ''' entity's list otherwise.
    ''' </summary>
    Public Function Kiosco_ListaxEmpresa(pConexion As String) As List(Of TRegKiosco)
        Dim lista As List(Of TRegKiosco) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim lData As New TKiosco(_Transaccion.Conexion)
                lista = lData.Obtener_Kiosco_x_Empresa
            End If
        Catch
            lista = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return lista
    End Function

    ''' <summary>
    ''' Col.Id is set before ListKey, and Col is returned only when ListKey returns True. Otherwise
    ''' the result is Nothing.
    ''' </summary>
    Public Function Kiosco_ListKey(pConexion As String, pKiosco_Id As Integer) As TRegKiosco
        Dim registro As TRegKiosco = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim lData As New TKiosco(_Transaccion.Conexion)
                lData.Col.Id = pKiosco_Id
                If lData.ListKey Then
                    registro = lData.Col
                End If
            End If
        Catch
            registro = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return registro
    End Function

    ''' <summary>
    ''' This has the same failure behaviour as Kiosco_ListaxEmpresa (Nothing on failed validation or
    ''' exception) but calls ListGeneralKiosco instead.
    ''' </summary>
    Public Function Kiosco_ListadoGeneral(pConexion As String) As List(Of TRegKiosco)
        Dim lista As List(Of TRegKiosco) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim lData As New TKiosco(_Transaccion.Conexion)
                lista = lData.ListGeneralKiosco
            End If
        Catch
            lista = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return lista
    End Function

    ''' <summary>
    ''' Parameters are held in Param rather than Col and are written with Save. The result is "" on
    ''' success and error text otherwise.
    ''' </summary>
    Public Function Kiosco_Parametros_Insert(pConexion As String, pDatos As TRegParamKiosco) As String
        Dim mensaje As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim lParam As TParametrosKiosco = New TParametrosKiosco(_Transaccion.Conexion)
                lParam.Param = pDatos
                If Not lParam.Save Then
                    mensaje = lParam.MSG_Error
                End If
            Else
                mensaje = "Conexion invalid!"
            End If
        Catch ex As Exception
            mensaje = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mensaje
    End Function

    ''' <summary>
    ''' The kiosk id goes to Load as an argument rather than through a record. Param is returned
    ''' only when Load returns True, and otherwise the result is Nothing.
    ''' </summary>
    Public Function ParametroKiosco_List(pConexion As String, pKiosco_id As Integer) As TRegParamKiosco
        Dim mensaje As TRegParamKiosco = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim lParam As TParametrosKiosco = New TParametrosKiosco(_Transaccion.Conexion)
                If lParam.Load(pKiosco_id) Then
                    mensaje = lParam.Param
                End If
            End If
        Catch ex As Exception
            mensaje = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mensaje
    End Function

    ''' <summary>
    ''' Returns the entity's Lista_General, or Nothing on failed validation or exception.
    ''' </summary>
    Public Function Kiosco_Tipo_List(pConexion As String) As List(Of TRegTipoKiosco)
        Dim lista As List(Of TRegTipoKiosco) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim lData As New TTipoKiosco(_Transaccion.Conexion)
                lista = lData.Lista_General
            End If
        Catch
            lista = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return lista
    End Function

    ''' <summary>
    ''' A successful image insert returns "" instead of an "ID:" reply, unlike TipoForma_Pago_Insert
    ''' and KioscoVideoFS_Insert.
    ''' </summary>
    Public Function Kiosco_Imagen_Insert(pConexion As String, pDatos As TRegKioscoImagen) As String
        Dim mensaje As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim lUsu As New TKioscoImagen(_Transaccion.Conexion)
                lUsu.Col = pDatos
                If Not lUsu.Insert Then
                    mensaje = lUsu.MSG_Error
                End If
            Else
                mensaje = "Conexion invalid!"
            End If
        Catch ex As Exception
            mensaje = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mensaje
    End Function

    ''' <summary>
    ''' The result is "" when Modify succeeds, and MSG_Error, the validation message or exception
    ''' text otherwise.
    ''' </summary>
    Public Function Kiosco_Imagen_Update(pConexion As String, pDatos As TRegKioscoImagen) As String
        Dim mensaje As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim lUsu As New TKioscoImagen(_Transaccion.Conexion)
                lUsu.Col = pDatos
                If Not lUsu.Modify Then
                    mensaje = lUsu.MSG_Error
                End If
            Else
                mensaje = "Conexion invalid!"
            End If
        Catch ex As Exception
            mensaje = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mensaje
    End Function

    ''' <summary>
    ''' Only Imagen_Id and Kiosco_Id are copied from pDatos, so removal is keyed on that pair. If
    ''' pDatos is Nothing, the resulting exception is caught and its message returned.
    ''' </summary>
    Public Function Kiosco_Imagen_Delete(pConexion As String, pDatos As TRegKioscoImagen) As String
        Dim mensaje As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim lUsu As New TKioscoImagen(_Transaccion.Conexion)
                lUsu.Col.Imagen_Id = pDatos.Imagen_Id
                lUsu.Col.Kiosco_Id = pDatos.Kiosco_Id
                If Not lUsu.Remove Then
                    mensaje = lUsu.MSG_Error
                End If
            Else
                mensaje = "Conexion invalid!"
            End If
        Catch ex As Exception
            mensaje = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mensaje
    End Function

    ''' <summary>
    ''' The image id is a Long while the kiosk id is an Integer. Both are set on Col before ListKey,
    ''' matching the pair used by Kiosco_Imagen_Delete.
    ''' </summary>
    Public Function Kiosco_Imagen_ListKey(pConexion As String, pKiosco_Id As Integer, pImagen_Id As Long) As TRegKioscoImagen
        Dim mensaje As TRegKioscoImagen = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim lUsu As New TKioscoImagen(_Transaccion.Conexion)
                lUsu.Col.Kiosco_Id = pKiosco_Id
                lUsu.Col.Imagen_Id = pImagen_Id
                If lUsu.ListKey Then
                    mensaje = lUsu.Col
                End If
            End If
        Catch ex As Exception
            mensaje = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mensaje
    End Function

    ''' <summary>
    ''' The images are selected by the kiosk id placed in Col. Errors come back as a GenereDSError
    ''' DataSet rather than Nothing.
    ''' </summary>
    Public Function Kiosco_Imagen_List(pConexion As String, pKiosco_Id As Integer) As DataSet
        Dim mDs As DataSet
        Dim lData As TKioscoImagen
        Try
            If ValidarConexion(pConexion) Then
                lData = New TKioscoImagen(_Transaccion.Conexion)
                lData.Col.Kiosco_Id = pKiosco_Id
                If lData.Lista_ImagenesxKiosco Then
                    mDs = lData.Data
                Else
                    mDs = GenereDSError(lData.MSG_Error)
                End If
            Else
                mDs = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            mDs = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mDs
    End Function

    ''' <summary>
    ''' Both success and failure produce a String: the image Path on success, or error text
    ''' otherwise. A caller can separate the two only by content.
    ''' </summary>
    Public Function Kiosco_Ultima_Imagen(pConexion As String, pParam As TRegKioscoImagen) As String
        Dim resp As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim lData As New TKioscoImagen(_Transaccion.Conexion)
                ' Kiosco_Id is set on Col, and the whole pParam is also passed to
                ' Obtener_Ultimo_Registro, so the entity sees the kiosk id through both routes.
                lData.Col.Kiosco_Id = pParam.Kiosco_Id
                If lData.Obtener_Ultimo_Registro(pParam) Then
                    ' The path returned is whatever Col.Path holds after Obtener_Ultimo_Registro
                    ' returns True.
                    resp = lData.Col.Path
                Else
                    resp = lData.MSG_Error
                End If
            Else
                resp = "Conexion invalid!"
            End If
        Catch ex As Exception
            resp = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return resp
    End Function

    ''' <summary>
    ''' Success returns "ID:" plus Consecutivo read from Col after Insert. For example, a
    ''' Consecutivo of 5 yields "ID:5".
    ''' </summary>
    Public Function KioscoVideoFS_Insert(pConexion As String, pDatos As TRegKioscoVideoFS) As String
        Dim mensaje As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim lUsu As New TVideoKioscoFS(_Transaccion.Conexion)
                lUsu.Col = pDatos
                If Not lUsu.Insert Then
                    mensaje = lUsu.MSG_Error
                Else
                    mensaje = "ID:" & lUsu.Col.Consecutivo
                End If
            Else
                mensaje = "Conexion invalid!"
            End If
        Catch ex As Exception
            mensaje = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mensaje
    End Function

    ''' <summary>
    ''' Calls Actualizar and, unlike TipoForma_Pago_Update, reports "ID:" plus Consecutivo on
    ''' success instead of "".
    ''' </summary>
    Public Function KioscoVideoDetalle_Update(pConexion As String, pDatos As TRegKioscoVideoFS) As String
        Dim mensaje As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim lUsu As New TVideoKioscoFS(_Transaccion.Conexion)
                lUsu.Col = pDatos
                If Not lUsu.Actualizar Then
                    mensaje = lUsu.MSG_Error
                Else
                    mensaje = "ID:" & lUsu.Col.Consecutivo
                End If
            Else
                mensaje = "Conexion invalid!"
            End If
        Catch ex As Exception
            mensaje = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mensaje
    End Function

    ''' <summary>
    ''' Identical in shape to KioscoVideoDetalle_Update, except that it calls Actualizar_Video.
    ''' Picking between the two wrappers picks which entity operation runs.
    ''' </summary>
    Public Function KioscoVideoFS_Update(pConexion As String, pDatos As TRegKioscoVideoFS) As String
        Dim mensaje As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim lUsu As New TVideoKioscoFS(_Transaccion.Conexion)
                lUsu.Col = pDatos
                If Not lUsu.Actualizar_Video Then
                    mensaje = lUsu.MSG_Error
                Else
                    mensaje = "ID:" & lUsu.Col.Consecutivo
                End If
            Else
                mensaje = "Conexion invalid!"
            End If
        Catch ex As Exception
            mensaje = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mensaje
    End Function

    ''' <summary>
    ''' The video id is stored in Consecutivo, the same key used by KioscoVideoFS_ListKey and echoed
    ''' by the insert and update replies.
    ''' </summary>
    Public Function KioscoVideoFS_Delete(pConexion As String, pVideo_Id As Integer) As String
        Dim mensaje As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim lUsu As New TVideoKioscoFS(_Transaccion.Conexion)
                lUsu.Col.Consecutivo = pVideo_Id
                If Not lUsu.Remove Then
                    mensaje = lUsu.MSG_Error
                End If
            Else
                mensaje = "Conexion invalid!"
            End If
        Catch ex As Exception
            mensaje = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mensaje
    End Function

    ''' <summary>
    ''' Col.Consecutivo is set before ListKey, and Col is returned only when ListKey returns True.
    ''' Otherwise the result is Nothing.
    ''' </summary>
    Public Function KioscoVideoFS_ListKey(pConexion As String, pConsecutivo As Integer) As TRegKioscoVideoFS
        Dim mensaje As TRegKioscoVideoFS = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim lUsu As New TVideoKioscoFS(_Transaccion.Conexion)
                lUsu.Col.Consecutivo = pConsecutivo
                If lUsu.ListKey Then
                    mensaje = lUsu.Col
                End If
            End If
        Catch ex As Exception
            mensaje = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mensaje
    End Function

    ''' <summary>
    ''' Lista is read from a temporary entity that is never kept. The result is Nothing on failed
    ''' validation or exception.
    ''' </summary>
    Public Function KioscoVideoFS_Lista(pConexion As String) As List(Of TRegKioscoVideoFS)
        Dim lista As List(Of TRegKioscoVideoFS) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                lista = New TVideoKioscoFS(_Transaccion.Conexion).Lista
            End If
        Catch
            lista = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return lista
    End Function

    ''' <summary>
    ''' Loads a company record by Emp_Id through TEmpresa, returning Col only when ListKey returns
    ''' True. Otherwise the result is Nothing.
    ''' </summary>
    Public Function EmpresaKiosco_ListKey(pConexion As String, pEmp_Id As Integer) As TRegEmpresa
        Dim registro As TRegEmpresa = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim lData As New TEmpresa(_Transaccion.Conexion)
                lData.Col.Emp_Id = pEmp_Id
                If lData.ListKey Then
                    registro = lData.Col
                End If
            End If
        Catch
            registro = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return registro
    End Function

    ''' <summary>
    ''' The kiosk id goes into Col before Kiosco_x_Sucursal runs. Failures come back as a
    ''' GenereDSError DataSet.
    ''' </summary>
    Public Function Kiosco_x_Sucursal(pConexion As String, pKiosco_Id As Integer) As DataSet
        Dim mDs As DataSet
        Dim lData As TKioscoxSucursal
        Try
            If ValidarConexion(pConexion) Then
                lData = New TKioscoxSucursal(_Transaccion.Conexion)
                lData.Col.Kiosco_Id = pKiosco_Id
                If lData.Kiosco_x_Sucursal Then
                    mDs = lData.Data
                Else
                    mDs = GenereDSError(lData.MSG_Error)
                End If
            Else
                mDs = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            mDs = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mDs
    End Function

    ''' <summary>
    ''' This uses the same TKioscoxSucursal entity as the method above, but filters by Emp_Id in Col
    ''' and calls Empresas_x_Kiosco.
    ''' </summary>
    Public Function Empresa_ListKiosco(pConexion As String, pEmp_Id As Integer) As DataSet
        Dim mDs As DataSet
        Dim lData As TKioscoxSucursal
        Try
            If ValidarConexion(pConexion) Then
                lData = New TKioscoxSucursal(_Transaccion.Conexion)
                lData.Col.Emp_Id = pEmp_Id
                If lData.Empresas_x_Kiosco Then
                    mDs = lData.Data
                Else
                    mDs = GenereDSError(lData.MSG_Error)
                End If
            Else
                mDs = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            mDs = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mDs
    End Function

    ''' <summary>
    ''' Returns True only when Insert succeeds. MSG_Error is discarded, so the reason for a False
    ''' result is not available to the caller.
    ''' </summary>
    Public Function Kiosco_x_Sucursal_Insert(pConexion As String, pDatos As TRegKioscoxSucursal) As Boolean
        Dim lResult As Boolean = True
        Try
            If ValidarConexion(pConexion) Then
                Dim lData As New TKioscoxSucursal(_Transaccion.Conexion) With {.Col = pDatos}
                If lData.Insert() Then
                    lResult = True
                Else
                    lResult = False
                End If
            Else
                lResult = False
            End If
        Catch ex As Exception
            lResult = False
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return lResult
    End Function

#End Region

End Class
