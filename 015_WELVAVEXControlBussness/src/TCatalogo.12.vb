' Exposes the stock-position, lot, item-supplier association and supplier-price operations of the
' catalogue and pricing table classes to callers that pass a connection string. Each call builds a
' new table object over _Transaccion.Conexion and copies key fields, a whole record or a DataSet
' into its Col or Data. It then runs one table operation and reads the outcome back from Data,
' Col, ColxLote or MSG_Error. Results come in four shapes: an error string that is empty on
' success, a DataSet that may be an error set from GenereDSError, a TRegDataSet pairing Datos with
' msgError, or a record or list that is Nothing on failure. Every method closes the shared
' connection in its Finally block, whatever the outcome.
Imports WELVAVEX.AccesoTablas

Partial Public Class TCatalogo
    Inherits TControlBusiness

#Region "TArticuloXBodega"


    ''' <summary>
    ''' Every method in this class follows one pattern. It validates the connection string,
    ''' builds a catalogue table object on the shared transaction connection, delegates to it,
    ''' and turns a failure or exception into an error result instead of rethrowing, except
    ''' AXB_ExisteArticulo and AxB_Detalle_Lote, which rethrow exceptions.
    ''' </summary>
    Public Function AXB_ObtenerPosicionesArticulo(ByVal pConexion As String, ByVal pParam As ParamFilter) As Data.DataSet
        ' pDataSet starts as Nothing, but each of the four paths below assigns it. The caller
        ' therefore always gets either the table's rows or an error DataSet.
        Dim pDataSet As Data.DataSet = Nothing

        Try
            ' A table object is built only when ValidarConexion returns True. Otherwise the method
            ' returns an error set carrying "Conexión inválida" without creating any table object.
            If ValidarConexion(pConexion) Then
                Dim mTable As New WELVAVEX.Catalogos.TArticuloXBodega(_Transaccion.Conexion)

                ' ObtenerPosicionesArticulo signals success through its Boolean result and leaves
                ' the rows in mTable.Data. On False, the text in MSG_Error becomes the error
                ' DataSet.
                If mTable.ObtenerPosicionesArticulo(pParam) Then
                    pDataSet = mTable.Data
                Else
                    pDataSet = GenereDSError(mTable.MSG_Error)
                End If
            Else
                pDataSet = GenereDSError("Conexión inválida")
            End If
        Catch ex As Exception
            pDataSet = GenereDSError(ex.Message)
        Finally
            ' Finally runs on the success, failure, invalid-connection and exception paths alike.
            ' The shared connection is therefore closed before the result is returned.
            _Transaccion.Conexion.Close()
        End Try

        Return pDataSet
    End Function

    ''' <summary>
    ''' Returns an empty string on success and a message otherwise. Only the first table of pDatos
    ''' is handed on, so any further tables in the DataSet are ignored.
    ''' </summary>
    Public Function AXB_UpdatePosiciones(ByVal pConexion As String, ByVal pDatos As Data.DataSet) As String
        Dim pMsgError As String = ""
        Dim mTable As WELVAVEX.Catalogos.TArticuloXBodega

        Try
            If ValidarConexion(pConexion) Then
                mTable = New WELVAVEX.Catalogos.TArticuloXBodega(_Transaccion.Conexion)

                ' If pDatos is Nothing or has no tables, indexing Tables(0) throws. The Catch then
                ' returns that exception's message instead of a position error.
                If Not mTable.ActualizarPosicionesArticulo(pDatos.Tables(0)) Then
                    pMsgError = mTable.MSG_Error
                End If
            Else
                pMsgError = "Conexión inválida"
            End If

        Catch ex As Exception
            pMsgError = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return pMsgError
    End Function

    ''' <summary>
    ''' Failures are reported through the TRegDataSet wrapper, not through an error table. Datos is
    ''' set to Nothing and msgError carries the text, so callers must test one of those two fields.
    ''' </summary>
    Public Function AXB_ObtenerPosicionesConjArticulos(ByVal pConexion As String, ByVal pParam As ParamFilter) As WELVAVEX.AccesoTablas.TRegDataSet
        Dim mRegDS As New WELVAVEX.AccesoTablas.TRegDataSet
        Dim mTable As WELVAVEX.Catalogos.TArticuloXBodega

        Try
            If ValidarConexion(pConexion) Then
                mTable = New WELVAVEX.Catalogos.TArticuloXBodega(_Transaccion.Conexion)

                If mTable.ObtenerPosicionesConjArticulos(pParam) Then
                    ' On success only Datos is assigned. msgError is left as the TRegDataSet was
                    ' constructed.
                    mRegDS.Datos = mTable.Data
                Else
                    mRegDS.Datos = Nothing
                    mRegDS.msgError = mTable.MSG_Error
                End If
            Else
                mRegDS.Datos = Nothing
                mRegDS.msgError = "Conexión inválida"
            End If

        Catch ex As Exception
            mRegDS.Datos = Nothing
            mRegDS.msgError = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return mRegDS
    End Function

    ''' <summary>
    ''' This overload is selected by passing two filters instead of one. Both filters go to
    ''' ObtenerPosConjArt_DistSuc in the same order, and the wrapper contract matches the
    ''' single-filter version.
    ''' </summary>
    Public Function AXB_ObtenerPosicionesConjArticulos(ByVal pConexion As String, ByVal pParamS1 As ParamFilter, ByVal pParamS2 As ParamFilter) As WELVAVEX.AccesoTablas.TRegDataSet
        Dim mRegDS As New WELVAVEX.AccesoTablas.TRegDataSet
        Dim mTable As WELVAVEX.Catalogos.TArticuloXBodega

        Try
            If ValidarConexion(pConexion) Then
                mTable = New WELVAVEX.Catalogos.TArticuloXBodega(_Transaccion.Conexion)

                ' A False result means the query itself reported an error. The wrapper then
                ' carries no data and the table's message.
                If mTable.ObtenerPosConjArt_DistSuc(pParamS1, pParamS2) Then
                    mRegDS.Datos = mTable.Data
                Else
                    mRegDS.Datos = Nothing
                    mRegDS.msgError = mTable.MSG_Error
                End If
            Else
                mRegDS.Datos = Nothing
                mRegDS.msgError = "Conexión inválida"
            End If

        Catch ex As Exception
            mRegDS.Datos = Nothing
            mRegDS.msgError = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return mRegDS
    End Function

    Public Function AXB_ExisteArticulo(ByVal pConexion As String, ByVal pEmp_Id As Integer, pSuc_Id As Integer,
                                       pBodega_Id As Integer, pArticulo_Id As String) As Boolean
        ' False covers two cases that callers cannot tell apart: the item does not exist,
        ' or the connection is invalid. An exception is rethrown to the caller.
        Dim res As Boolean = False
        Try
            If ValidarConexion(pConexion) Then
                Dim mRegistro As New WELVAVEX.Catalogos.TArticuloXBodega(_Transaccion.Conexion)
                ' The key travels as arguments rather than through Col. res changes only when
                ' ExisteArticulo returns True.
                If mRegistro.ExisteArticulo(pEmp_Id, pSuc_Id, pBodega_Id, pArticulo_Id) Then
                    res = True
                End If
            End If
        Catch ex As Exception
            ' A bare Throw preserves the original stack trace. The Finally block below still
            ' closes the connection before the exception leaves the method.
            Throw
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return res
    End Function

    ''' <summary>
    ''' An invalid connection returns Nothing here rather than an error DataSet, while an exception
    ''' returns GenereDSError output. The DataSet from AXB_Conjunto_Articulos is passed back as is,
    ''' with no success flag checked.
    ''' </summary>
    Public Function AxB_Datos_Articulos(ByVal pConexion As String, pEmpId As Integer, pSuc_Id As Integer,
                                        pBodega_Id As Integer, pArticulos As String,
                                        pSuc_Id_Destino As Integer, pBodega_Id_Destino As Integer) As System.Data.DataSet
        Dim pDataSet As Data.DataSet = Nothing
        Dim mData As WELVAVEX.Catalogos.TArticuloXBodega

        Try
            If ValidarConexion(pConexion) Then
                mData = New WELVAVEX.Catalogos.TArticuloXBodega(_Transaccion.Conexion)
                ' The source company, branch and warehouse reach the table object only through
                ' Col, so these three assignments must precede the call. The destination branch,
                ' destination warehouse and item list string go in as arguments.
                mData.Col.Emp_Id = pEmpId
                mData.Col.Suc_Id = pSuc_Id
                mData.Col.Bodega_Id = pBodega_Id
                ' The caller receives whatever AXB_Conjunto_Articulos produces, including Nothing,
                ' so inspecting the DataSet is left to the caller.
                pDataSet = mData.AXB_Conjunto_Articulos(pArticulos, pSuc_Id_Destino, pBodega_Id_Destino)
            End If

        Catch ex As Exception
            pDataSet = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return pDataSet
    End Function

    Public Function AxB_Detalle_Lote(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer,
                                     ByVal pBodega_Id As Integer, ByVal pArticulo_Id As String, ByVal pLote_Numero As String) As WELVAVEX.AccesoTablas.TRegArticuloXBodegaXLote
        ' The result stays Nothing when the lot is not found or the connection is invalid. An
        ' exception is rethrown to the caller.
        Dim mRegistro As WELVAVEX.AccesoTablas.TRegArticuloXBodegaXLote = Nothing
        Dim mObjArtXBod As WELVAVEX.Catalogos.TArticuloXBodega

        Try
            If ValidarConexion(pConexion) Then
                mObjArtXBod = New WELVAVEX.Catalogos.TArticuloXBodega(_Transaccion.Conexion)
                ' Company, branch, warehouse and item on Col locate the item in a warehouse, and
                ' the lot number is passed separately. After a True from Detalle_x_Lote, the lot
                ' record is read from ColxLote, not from Col.
                mObjArtXBod.Col.Emp_Id = pEmp_Id
                mObjArtXBod.Col.Suc_Id = pSuc_Id
                mObjArtXBod.Col.Bodega_Id = pBodega_Id
                mObjArtXBod.Col.Articulo_Id = pArticulo_Id

                If mObjArtXBod.Detalle_x_Lote(pLote_Numero) Then
                    mRegistro = mObjArtXBod.ColxLote
                End If
            End If
        Catch ex As Exception
            Throw
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return mRegistro
    End Function
    ''' <summary>
    ''' Returns Nothing when the connection is invalid or any exception occurs, so a Nothing result
    ''' does not say which happened. Only company and item are placed on Col; branch and warehouse
    ''' are not set here.
    ''' </summary>
    Public Function Filtrar_Lotes_Existentes(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArticulo_Id As String, ByVal pLotes As String()) As List(Of String)
        Dim lista As List(Of String) = Nothing
        Dim mObjArtXBod As WELVAVEX.Catalogos.TArticuloXBodega

        Try
            If ValidarConexion(pConexion) Then
                mObjArtXBod = New WELVAVEX.Catalogos.TArticuloXBodega(_Transaccion.Conexion)
                mObjArtXBod.Col.Emp_Id = pEmp_Id
                mObjArtXBod.Col.Articulo_Id = pArticulo_Id
                lista = mObjArtXBod.Filtrar_Lotes_Existentes(pLotes)

            End If
        Catch ex As Exception
            ' The exception message is discarded. Unlike the error-string methods, nothing tells
            ' the caller why the list is missing.
            lista = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return lista
    End Function
#End Region

#Region "TArticuloXProveedor"

    ''' <summary>
    ''' Returns "" on success or the table's MSG_Error. The invalid-connection text here is
    ''' "Conexion invalid!", not the "Conexión inválida" most other methods use, which matters to
    ''' any caller matching on message text.
    ''' </summary>
    Public Function AXP_Insert(ByVal pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegArticuloXProveedor) As String
        Dim pMsgError As String = ""
        Dim mTable As WELVAVEX.Catalogos.TArticuloXProveedor

        Try
            If ValidarConexion(pConexion) Then
                mTable = New WELVAVEX.Catalogos.TArticuloXProveedor(_Transaccion.Conexion)
                mTable.Col = pDatos
                ' Disponible is forced to True only after the caller's record has been assigned to
                ' Col. Placing this line above the assignment would let pDatos overwrite it.
                mTable.Col.Disponible = True

                If Not mTable.Insert() Then
                    pMsgError = mTable.MSG_Error
                End If
            Else
                pMsgError = "Conexion invalid!"
            End If

        Catch ex As Exception
            pMsgError = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return pMsgError
    End Function
    ''' <summary>
    ''' Follows AXP_Insert's record flow and also puts the discount DataSet into mTable.Data, so
    ''' Modify has both Col and Data available. Disponible is not forced here, so the caller's value
    ''' stands.
    ''' </summary>
    Public Function AXP_Update(ByVal pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegArticuloXProveedor, pDsDescuentos As System.Data.DataSet) As String
        Dim pMsgError As String = ""
        Dim mTable As WELVAVEX.Catalogos.TArticuloXProveedor

        Try
            If ValidarConexion(pConexion) Then
                mTable = New WELVAVEX.Catalogos.TArticuloXProveedor(_Transaccion.Conexion)
                mTable.Col = pDatos
                mTable.Data = pDsDescuentos

                If Not mTable.Modify() Then
                    pMsgError = mTable.MSG_Error
                End If
            Else
                pMsgError = "Conexion invalid!"
            End If

        Catch ex As Exception
            pMsgError = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return pMsgError
    End Function
    ''' <summary>
    ''' The company, item and supplier key is set on Col before Remove, which takes no arguments.
    ''' </summary>
    Public Function AXP_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArticulo_Id As String, pProv_Id As Integer) As String
        Dim pMsgError As String = ""
        Dim mTable As WELVAVEX.Catalogos.TArticuloXProveedor

        Try
            If ValidarConexion(pConexion) Then
                mTable = New WELVAVEX.Catalogos.TArticuloXProveedor(_Transaccion.Conexion)
                mTable.Col.Emp_Id = pEmp_Id
                mTable.Col.Articulo_Id = pArticulo_Id
                mTable.Col.Prov_Id = pProv_Id

                If Not mTable.Remove Then
                    pMsgError = mTable.MSG_Error
                End If
            Else
                pMsgError = "Conexión inválida"
            End If
        Catch ex As Exception
            pMsgError = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return pMsgError
    End Function

    ''' <summary>
    ''' Returns the filled Col after a successful ListKey. A missing row, an invalid connection and
    ''' an exception all yield Nothing, and no error text is surfaced.
    ''' </summary>
    Public Function AXP_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArticulo_Id As String, pProv_Id As Integer) As WELVAVEX.AccesoTablas.TRegArticuloXProveedor
        Dim pRegistro As WELVAVEX.AccesoTablas.TRegArticuloXProveedor = Nothing
        Dim mTable As WELVAVEX.Catalogos.TArticuloXProveedor

        Try
            If ValidarConexion(pConexion) Then
                mTable = New WELVAVEX.Catalogos.TArticuloXProveedor(_Transaccion.Conexion)
                mTable.Col.Emp_Id = pEmp_Id
                mTable.Col.Articulo_Id = pArticulo_Id
                mTable.Col.Prov_Id = pProv_Id

                ' ListKey fills Col in place from the key already written to it. The same object
                ' is then returned as the record.
                If mTable.ListKey Then
                    pRegistro = mTable.Col
                End If
            End If
        Catch ex As Exception
            pRegistro = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return pRegistro
    End Function

    Public Function AXP_ListAXP(ByVal pConexion As String, ByVal pParam As ParamFilter) As Data.DataSet
        Dim pDataSet As Data.DataSet = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim mTable As New WELVAVEX.Catalogos.TArticuloXProveedor(_Transaccion.Conexion)

                If mTable.ListAXP(pParam) Then
                    ' A successful query whose first table has zero rows returns Nothing, not an
                    ' empty DataSet. Callers must read Nothing as "no matches" here, whereas
                    ' AXP_ListPXA returns the empty set itself.
                    If mTable.Data.Tables(0).Rows.Count > 0 Then
                        pDataSet = mTable.Data
                    End If
                Else
                    pDataSet = GenereDSError(mTable.MSG_Error)
                End If
            Else
                pDataSet = GenereDSError("Conexión inválida")
            End If
        Catch ex As Exception
            pDataSet = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return pDataSet
    End Function

    ''' <summary>
    ''' Unlike AXP_ListAXP, an empty result is returned unchanged rather than turned into Nothing.
    ''' </summary>
    Public Function AXP_ListPXA(ByVal pConexion As String, ByVal pParam As ParamFilter) As Data.DataSet
        Dim pDataSet As Data.DataSet = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim mTable As New WELVAVEX.Catalogos.TArticuloXProveedor(_Transaccion.Conexion)

                If mTable.ListPXA(pParam) Then
                    pDataSet = mTable.Data
                Else
                    pDataSet = GenereDSError(mTable.MSG_Error)
                End If
            Else
                pDataSet = GenereDSError("Conexión inválida")
            End If
        Catch ex As Exception
            pDataSet = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return pDataSet
    End Function

    Public Function AXP_ListArtXPXAXS(ByVal pConexion As String, ByVal pParam As ParamFilter) As Data.DataSet
        Dim pDataSet As Data.DataSet = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim mTable As New WELVAVEX.Catalogos.TArticuloXProveedor(_Transaccion.Conexion)

                If mTable.ListArtXPXAXS(pParam) Then
                    pDataSet = mTable.Data
                Else
                    pDataSet = GenereDSError(mTable.MSG_Error)
                End If
            Else
                pDataSet = GenereDSError("Conexión inválida")
            End If
        Catch ex As Exception
            pDataSet = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return pDataSet
    End Function

    ''' <summary>
    ''' Returns whatever Lista yields. An invalid connection or any exception gives Nothing, with no
    ''' error text for the caller.
    ''' </summary>
    Public Function AXP_Lista(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegArticuloXProveedor)
        Dim pResultado As List(Of WELVAVEX.AccesoTablas.TRegArticuloXProveedor) = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim mTable As New WELVAVEX.Catalogos.TArticuloXProveedor(_Transaccion.Conexion)

                ' Lista is called without checking a success flag, so its return value is the
                ' whole result.
                pResultado = mTable.Lista(pParam)
            End If
        Catch ex As Exception
            pResultado = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return pResultado
    End Function
    ''' <summary>
    ''' EsAXP chooses the operation: True runs AsociarArticulo, False runs AsociarProveedor. Both
    ''' receive pAsociar_Agencias and work from the company and item on Col together with the rows
    ''' in Data.
    ''' </summary>
    Public Function AXP_Asociar(ByVal pConexion As String, pEmp_Id As Integer, pArticulo_Id As String, pData As DataSet, EsAXP As Boolean, pAsociar_Agencias As Boolean) As String
        Dim pMsgError As String = ""
        Dim mTable As WELVAVEX.Catalogos.TArticuloXProveedor

        Try
            If ValidarConexion(pConexion) Then
                mTable = New WELVAVEX.Catalogos.TArticuloXProveedor(_Transaccion.Conexion)
                mTable.Col.Emp_Id = pEmp_Id
                mTable.Col.Articulo_Id = pArticulo_Id
                ' Clear runs before the assignment, so it empties the DataSet the new object
                ' already held, not pData.
                mTable.Data.Clear()
                mTable.Data = pData

                If EsAXP Then
                    If Not mTable.AsociarArticulo(pAsociar_Agencias) Then
                        pMsgError = mTable.MSG_Error
                    End If
                Else
                    If Not mTable.AsociarProveedor(pAsociar_Agencias) Then
                        pMsgError = mTable.MSG_Error
                    End If
                End If
            Else
                pMsgError = "Conexión inválida"
            End If
        Catch ex As Exception
            pMsgError = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return pMsgError
    End Function

    ''' <summary>
    ''' The caller's whole record becomes Col, and AsociarProveedorArticulo runs with the agencies
    ''' flag. No DataSet is involved, unlike AXP_Asociar.
    ''' </summary>
    Public Function AXP_Asociar_Proveedor_Articulo(ByVal pConexion As String, pArticuloXProveedor As WELVAVEX.AccesoTablas.TRegArticuloXProveedor, pAsociar_Agencias As Boolean) As String
        Dim pMsgError As String = ""
        Dim mTable As WELVAVEX.Catalogos.TArticuloXProveedor

        Try
            If ValidarConexion(pConexion) Then
                mTable = New WELVAVEX.Catalogos.TArticuloXProveedor(_Transaccion.Conexion)
                mTable.Col = pArticuloXProveedor

                If Not mTable.AsociarProveedorArticulo(pAsociar_Agencias) Then
                    pMsgError = mTable.MSG_Error
                End If
            Else
                pMsgError = "Conexión inválida"
            End If
        Catch ex As Exception
            pMsgError = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return pMsgError
    End Function

    ''' <summary>
    ''' pProv_Id arrives as a Long.
    ''' </summary>
    Public Function AXP_Eliminar_Articulo_Proveedor(ByVal pConexion As String, pEmp_Id As Integer, pArticulo_Id As String, pProv_Id As Long) As String
        Dim pMsgError As String = ""
        Dim mTable As WELVAVEX.Catalogos.TArticuloXProveedor

        Try
            If ValidarConexion(pConexion) Then
                mTable = New WELVAVEX.Catalogos.TArticuloXProveedor(_Transaccion.Conexion)

                mTable.Col.Emp_Id = pEmp_Id
                mTable.Col.Articulo_Id = pArticulo_Id
                ' CInt narrows the Long to Integer and throws OverflowException outside that
                ' range; for example, 3000000000 exceeds 2147483647. That exception's message is
                ' then returned as the error text.
                mTable.Col.Prov_Id = CInt(pProv_Id)

                If Not mTable.Eliminar_Articulo_Proveedor() Then
                    pMsgError = mTable.MSG_Error
                End If
            Else
                pMsgError = "Conexión inválida"
            End If

        Catch ex As Exception
            pMsgError = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return pMsgError
    End Function
    ''' <summary>
    ''' Although a whole DataSet is received, only Tables(0) is passed to ActualizarCamposEditables.
    ''' The result follows the empty-string-on-success rule.
    ''' </summary>
    Public Function AXP_ActualizarParteFactor(ByVal pConexion As String, ByVal pData As Data.DataSet) As String
        Dim pMsgError As String = ""
        Dim mTable As WELVAVEX.Catalogos.TArticuloXProveedor

        Try
            If ValidarConexion(pConexion) Then
                mTable = New WELVAVEX.Catalogos.TArticuloXProveedor(_Transaccion.Conexion)

                If Not mTable.ActualizarCamposEditables(pData.Tables(0)) Then
                    pMsgError = mTable.MSG_Error
                End If
            Else
                pMsgError = "Conexión inválida"
            End If

        Catch ex As Exception
            pMsgError = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return pMsgError
    End Function

    ''' <summary>
    ''' Takes the same inputs as AXP_Update plus pModificar_Agencias. Col and Data must both be set
    ''' first, because Modificar_Proveedor_Completo takes only the flag.
    ''' </summary>
    Public Function AXP_Modificar_Completo(ByVal pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegArticuloXProveedor, pDsDescuentos As System.Data.DataSet, pModificar_Agencias As Boolean) As String
        Dim pMsgError As String = ""

        Dim mTable As WELVAVEX.Catalogos.TArticuloXProveedor

        Try
            If ValidarConexion(pConexion) Then
                mTable = New WELVAVEX.Catalogos.TArticuloXProveedor(_Transaccion.Conexion)
                mTable.Col = pDatos
                mTable.Data = pDsDescuentos

                If Not mTable.Modificar_Proveedor_Completo(pModificar_Agencias) Then
                    pMsgError = mTable.MSG_Error
                End If
            Else
                ' This method uses the "Conexion invalid!" text, like AXP_Insert and AXP_Update.
                pMsgError = "Conexion invalid!"
            End If
        Catch ex As Exception
            pMsgError = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return pMsgError
    End Function

    ''' <summary>
    ''' Company and item go on Col, while customer, base branch and customer branch are passed as
    ''' arguments. On success the rows come back in mTable.Data.
    ''' </summary>
    Public Function AXP_Obtener_Precio_Construred(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArticulo_Id As String, ByVal pCliente_Id As Integer, ByVal pSucBase_Id As Integer, ByVal pSucCliente_Id As Integer) As DataSet
        Dim pDataSet As System.Data.DataSet = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim mTable As New WELVAVEX.Catalogos.TArticuloXProveedor(_Transaccion.Conexion)

                mTable.Col.Emp_Id = pEmp_Id
                mTable.Col.Articulo_Id = pArticulo_Id

                ' A False result turns MSG_Error into an error DataSet, so the caller always
                ' receives a DataSet.
                If mTable.Obtener_Precio_Construred(pCliente_Id, pSucBase_Id, pSucCliente_Id) Then
                    pDataSet = mTable.Data
                Else
                    pDataSet = GenereDSError(mTable.MSG_Error)
                End If
            Else
                pDataSet = GenereDSError("Conexión inválida")
            End If
        Catch ex As Exception
            pDataSet = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return pDataSet
    End Function

    ''' <summary>
    ''' Company and supplier are set on Col, and pActualizar and pArticulos are passed through. The
    ''' DataSet from Asociar_Articulos_Masivamente is returned directly with no success flag; only
    ''' an invalid connection or an exception replaces it with a GenereDSError set.
    ''' </summary>
    Public Function AXP_Asociar_Articulos_Masivamente(ByVal pConexion As String, pEmp_Id As Integer, pProv_Id As Integer, pActualizar As Boolean, pArticulos As DataSet) As DataSet
        Dim pDataSet As DataSet = Nothing
        Dim mArticuloXProveedor As WELVAVEX.Catalogos.TArticuloXProveedor

        Try
            If ValidarConexion(pConexion) Then
                mArticuloXProveedor = New WELVAVEX.Catalogos.TArticuloXProveedor(_Transaccion.Conexion)
                mArticuloXProveedor.Col.Emp_Id = pEmp_Id
                mArticuloXProveedor.Col.Prov_Id = pProv_Id
                pDataSet = mArticuloXProveedor.Asociar_Articulos_Masivamente(pActualizar, pArticulos)
            Else
                pDataSet = GenereDSError("Conexión inválida")
            End If
        Catch ex As Exception
            pDataSet = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return pDataSet
    End Function

    Public Function AXP_ListAXPXSXB(ByVal pConexion As String, ByVal pParam As ParamFilter) As Data.DataSet
        Dim pDataSet As Data.DataSet = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim mTable As New WELVAVEX.Catalogos.TArticuloXProveedor(_Transaccion.Conexion)

                If mTable.ListAXPXSXB(pParam) Then
                    pDataSet = mTable.Data
                Else
                    pDataSet = GenereDSError(mTable.MSG_Error)
                End If
            Else
                pDataSet = GenereDSError("Conexión inválida")
            End If
        Catch ex As Exception
            pDataSet = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return pDataSet
    End Function

    ''' <summary>
    ''' Same shape as AXP_ListAXPXSXB. Only the query method called on the table differs.
    ''' </summary>
    Public Function AXP_ListARXSUCXBOD(ByVal pConexion As String, ByVal pParam As ParamFilter) As Data.DataSet
        Dim pDataSet As Data.DataSet = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim mTable As New WELVAVEX.Catalogos.TArticuloXProveedor(_Transaccion.Conexion)

                If mTable.ListARXSUCXBOD(pParam) Then
                    pDataSet = mTable.Data
                Else
                    pDataSet = GenereDSError(mTable.MSG_Error)
                End If
            Else
                pDataSet = GenereDSError("Conexión inválida")
            End If
        Catch ex As Exception
            pDataSet = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return pDataSet
    End Function

    ''' <summary>
    ''' Only company goes on Col, and pArticulos supplies the rows. A False from the table-level
    ''' method of the same name surfaces its MSG_Error.
    ''' </summary>
    Public Function AxP_Asociar_Costo_Descuento(ByVal pConexion As String, pEmp_Id As Integer, pArticulos As DataSet) As String
        Dim pMsgError As String = ""
        Dim mTable As WELVAVEX.Catalogos.TArticuloXProveedor

        Try
            If ValidarConexion(pConexion) Then
                mTable = New WELVAVEX.Catalogos.TArticuloXProveedor(_Transaccion.Conexion)
                mTable.Col.Emp_Id = pEmp_Id

                If Not mTable.AxP_Asociar_Costo_Descuento(pArticulos) Then
                    pMsgError = mTable.MSG_Error
                End If
            Else
                pMsgError = "Conexión inválida"
            End If
        Catch ex As Exception
            pMsgError = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return pMsgError
    End Function

#End Region

#Region "PrecioArticuloXProveedor"

    ''' <summary>
    ''' Uses TPrecioArticuloXProveedor from the Precio namespace instead of the catalogue table, but
    ''' keeps the same record-to-Col flow and empty-string-on-success result as the AXP methods.
    ''' </summary>
    Public Function PrecioArticuloXProveedor_Insert(ByVal pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegPrecioArticuloXProveedor) As String
        Dim pMsgError As String = ""
        Dim mTable As WELVAVEX.Precio.TPrecioArticuloXProveedor

        Try
            If ValidarConexion(pConexion) Then
                mTable = New WELVAVEX.Precio.TPrecioArticuloXProveedor(_Transaccion.Conexion)
                mTable.Col = pDatos

                If Not mTable.Insert() Then
                    pMsgError = mTable.MSG_Error
                End If
            Else
                pMsgError = "Conexion invalid!"
            End If

        Catch ex As Exception
            pMsgError = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return pMsgError
    End Function
    ''' <summary>
    ''' Only Col is set before Modify; unlike AXP_Update, no DataSet is attached.
    ''' </summary>
    Public Function PrecioArticuloXProveedor_Update(ByVal pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegPrecioArticuloXProveedor) As String
        Dim pMsgError As String = ""
        Dim mTable As WELVAVEX.Precio.TPrecioArticuloXProveedor

        Try
            If ValidarConexion(pConexion) Then
                mTable = New WELVAVEX.Precio.TPrecioArticuloXProveedor(_Transaccion.Conexion)
                mTable.Col = pDatos

                If Not mTable.Modify() Then
                    pMsgError = mTable.MSG_Error
                End If
            Else
                pMsgError = "Conexion invalid!"
            End If

        Catch ex As Exception
            pMsgError = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return pMsgError
    End Function
    ''' <summary>
    ''' The delete key is company and item only. No supplier field is set, unlike AXP_Delete, which
    ''' also sets Prov_Id.
    ''' </summary>
    Public Function PrecioArticuloXProveedor_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArticulo_Id As String) As String
        Dim pMsgError As String = ""
        Dim mTable As WELVAVEX.Precio.TPrecioArticuloXProveedor

        Try
            If ValidarConexion(pConexion) Then
                mTable = New WELVAVEX.Precio.TPrecioArticuloXProveedor(_Transaccion.Conexion)
                mTable.Col.Emp_Id = pEmp_Id
                mTable.Col.Articulo_Id = pArticulo_Id

                If Not mTable.Remove Then
                    pMsgError = mTable.MSG_Error
                End If
            Else
                pMsgError = "Conexión inválida"
            End If
        Catch ex As Exception
            pMsgError = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return pMsgError
    End Function

#End Region

End Class
