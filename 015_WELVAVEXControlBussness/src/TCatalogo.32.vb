' Provides insert, update, delete, key-lookup and list operations for several catalog tables:
' card-authorizer responses, countries, customs offices, the local database control table, trucks,
' drivers and boxes. Each method passes the caller's connection string to ValidarConexion, builds
' a new catalog object over _Transaccion.Conexion, calls one of its Insert, Modify, Remove,
' ListKey, List or Lista methods, and reads the result from its Col, Data or MSG_Error. A new
' catalog object is built on each call and never kept. Each method closes the connection held in
' the inherited _Transaccion field in a Finally block, whether the call succeeded, failed or was
' skipped. Every method except AutorizadorTarjetaRespuesta_ListKey turns a caught exception into a
' return value. Write methods return a message string, DataSet lists return an error DataSet built
' by GenereDSError, and key lookups and typed lists return Nothing.
Imports WELVAVEX.AccesoTablas

Partial Public Class TCatalogo
    Inherits TControlBusiness

    '------------------------------------------------------------------------------------------------
    '------------------------------------------------------------------------------------------------
    Public Function AutorizadorTarjetaRespuesta_ListKey(pConexion As String, pEmp_Id As Integer, pAutorizador_Id As Integer, pRespuesta_Id As Integer) As TRegAutorizadorTarjetaRespuesta
        ' Returns the matching record or Nothing. An invalid connection and a key with no row give
        ' Nothing. A thrown exception is passed on to the caller with its message.
        Dim aObj As WELVAVEX.Catalogos.TAutorizadorTarjetaRespuesta
        Dim RegValue As TRegAutorizadorTarjetaRespuesta

        RegValue = Nothing
        Try
            If ValidarConexion(pConexion) Then
                aObj = New WELVAVEX.Catalogos.TAutorizadorTarjetaRespuesta(_Transaccion.Conexion)
                aObj.Col.Emp_id = pEmp_Id
                aObj.Col.Autorizador_Id = pAutorizador_Id
                ' The response key column is filled through CStr, so the integer id is stored as
                ' its decimal text: 7 becomes "7" and -3 becomes "-3".
                aObj.Col.TarjetaRespuesta_id = CStr(pRespuesta_Id)

                ' ListKey looks up the row by the three key fields set above. aObj.Col is returned
                ' only when ListKey reports True, so a False result leaves RegValue as Nothing.
                If aObj.ListKey() Then
                    RegValue = aObj.Col
                End If
            End If
        Catch ex As Exception
            ' The exception is passed on with its message, so a lookup failure does not look the
            ' same as a missing row.
            RegValue = Nothing
            ' Throw rethrows the original exception with its stack trace intact. The Finally block
            ' below still runs and closes the connection before the exception reaches the caller.
            Throw
        Finally
            ' Runs on every exit path, including the rethrow above and a False from
            ' ValidarConexion, so no call leaves the connection in _Transaccion open.
            _Transaccion.Conexion.Close()
        End Try

        'success 
        Return RegValue
    End Function
    'cuando general todos los resultados
    Public Function AutorizadorTarjetaRespuesta_List(pConexion As String, pParam As ParamFilter) As DataSet
        ' Every branch assigns ds, so the caller always receives a DataSet. It holds either the
        ' catalog's Data or an error set from GenereDSError, and the caller has to inspect its
        ' contents to tell a result from an error.
        Dim ds As DataSet
        Dim aObj As WELVAVEX.Catalogos.TAutorizadorTarjetaRespuesta
        Try
            If ValidarConexion(pConexion) Then
                aObj = New WELVAVEX.Catalogos.TAutorizadorTarjetaRespuesta(_Transaccion.Conexion)
                ' List fills aObj.Data according to the filter in pParam. That DataSet is taken
                ' only when List returns True; otherwise the catalog's MSG_Error is wrapped
                ' instead.
                If aObj.List(pParam) Then
                    ds = aObj.Data
                Else
                    ds = GenereDSError(aObj.MSG_Error)
                End If
            Else
                ds = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            ' Unlike the key lookup above, the exception is not rethrown here. Only its message
            ' survives, wrapped in an error DataSet.
            ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return ds
    End Function


    ''' <summary>
    ''' Returns a status string rather than a Boolean. On success it is "ID:" followed by the key
    ''' found in Col after Insert; otherwise it is the catalog error, the connection text or an
    ''' exception message.
    ''' </summary>
    Public Function Pais_Insert(pConexion As String, pDatos As TRegPais) As String
        Dim MsgError As String = ""
        Dim aObj As WELVAVEX.Catalogos.TPais

        Try
            If ValidarConexion(pConexion) Then
                aObj = New WELVAVEX.Catalogos.TPais(_Transaccion.Conexion)
                aObj.Col = pDatos
                ' Callers tell success from failure by the "ID:" prefix. Failure texts come from
                ' MSG_Error, the connection check or ex.Message.
                If aObj.Insert Then
                    ' The key is read from aObj.Col after Insert has run, so the result shows
                    ' whatever Pais_Id Insert left there. A Pais_Id of 12 gives "ID:12".
                    MsgError = "ID:" & aObj.Col.Pais_Id
                Else
                    MsgError = aObj.MSG_Error
                End If
            Else
                ' This connection text is spelled "invalida", while the other methods in this
                ' class return "Conexion invalid!". A caller comparing exact text must allow for
                ' both spellings.
                MsgError = "Conexion invalida!"
            End If
        Catch ex As Exception
            ' Only the message is kept; the exception type and stack trace are dropped before the
            ' string is returned.
            MsgError = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        'success 
        Return MsgError
    End Function
    '------------------------------------------------------------------------------------------------
    '------------------------------------------------------------------------------------------------
    '------------------------------------------------------------------------------------------------
    Public Function Pais_Update(pConexion As String, pDatos As TRegPais) As String
        ' An empty string means success. MsgError is filled only by a False from Modify, a failed
        ' connection check or an exception. No "ID:" text is built, unlike Pais_Insert.
        Dim MsgError As String = ""
        Dim aObj As WELVAVEX.Catalogos.TPais

        Try
            If ValidarConexion(pConexion) Then
                aObj = New WELVAVEX.Catalogos.TPais(_Transaccion.Conexion)
                ' Modify works from the whole record placed in Col, and nothing in this method
                ' sets a key. The row to change must therefore be identified by fields already
                ' inside pDatos.
                aObj.Col = pDatos
                If Not aObj.Modify Then
                    MsgError = aObj.MSG_Error
                End If
            Else
                MsgError = "Conexion invalid!"
            End If
        Catch ex As Exception
            MsgError = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        'aterrizo bien
        Return MsgError
    End Function
    '------------------------------------------------------------------------------------------------
    '------------------------------------------------------------------------------------------------
    '------------------------------------------------------------------------------------------------
    Public Function Pais_Delete(pConexion As String, pEmp_Id As Integer, pPais_Id As Integer) As String
        ' Returns an empty string on success, as Pais_Update does. The row to remove is named only
        ' by the two key values passed in.
        Dim MsgError As String = ""
        Dim aObj As WELVAVEX.Catalogos.TPais

        Try
            If ValidarConexion(pConexion) Then
                aObj = New WELVAVEX.Catalogos.TPais(_Transaccion.Conexion)
                ' Only Emp_Id and Pais_Id are set on the fresh record before Remove. For example,
                ' Emp_Id 1 with Pais_Id 12 asks Remove for that single company's country 12.
                aObj.Col.Emp_Id = pEmp_Id
                aObj.Col.Pais_Id = pPais_Id

                If Not aObj.Remove() Then
                    MsgError = aObj.MSG_Error
                End If
            Else
                MsgError = "Conexion invalid!"
            End If
        Catch ex As Exception
            MsgError = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        'aterrizo bien
        Return MsgError
    End Function
    '------------------------------------------------------------------------------------------------
    '------------------------------------------------------------------------------------------------
    '------------------------------------------------------------------------------------------------
    Public Function Pais_ListKey(pConexion As String, pEmp_Id As Integer, pPais_Id As Integer) As TRegPais
        ' Key lookup by company and country id. Nothing is returned for an invalid connection, a
        ' missing row or any exception, so the caller cannot tell these cases apart.
        Dim aObj As WELVAVEX.Catalogos.TPais
        Dim RegValue As TRegPais

        RegValue = Nothing
        Try
            If ValidarConexion(pConexion) Then
                aObj = New WELVAVEX.Catalogos.TPais(_Transaccion.Conexion)
                aObj.Col.Emp_Id = pEmp_Id
                aObj.Col.Pais_Id = pPais_Id

                ' Col already holds the two key values. The record is handed back only when
                ' ListKey returns True.
                If aObj.ListKey Then
                    RegValue = aObj.Col
                End If
            End If
        Catch ex As Exception
            ' The exception is discarded here, unlike the rethrow in
            ' AutorizadorTarjetaRespuesta_ListKey. A failed lookup looks exactly like a country
            ' that does not exist.
            RegValue = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        'success 
        Return RegValue
    End Function
    '------------------------------------------------------------------------------------------------
    '------------------------------------------------------------------------------------------------
    '------------------------------------------------------------------------------------------------
    Public Function Pais_List(pConexion As String, pParam As ParamFilter) As DataSet
        ' DataSet form of the country list, with the same error handling as
        ' AutorizadorTarjetaRespuesta_List: failures come back as a GenereDSError set, not as
        ' Nothing.
        Dim ds As DataSet
        Dim aObj As WELVAVEX.Catalogos.TPais
        Try
            If ValidarConexion(pConexion) Then
                aObj = New WELVAVEX.Catalogos.TPais(_Transaccion.Conexion)
                If aObj.List(pParam) Then
                    ds = aObj.Data
                Else
                    ds = GenereDSError(aObj.MSG_Error)
                End If
            Else
                ds = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return ds
    End Function
    '------------------------------------------------------------------------------------------------
    '------------------------------------------------------------------------------------------------
    '------------------------------------------------------------------------------------------------
    Public Function Pais_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegPais)
        ' Typed form of the country list. It returns whatever TPais.Lista builds for pParam, or
        ' Nothing when the connection check fails or an exception is thrown.
        Dim Lista As List(Of TRegPais)

        Try
            ' Assigned before anything else in the Try, so the skipped-validation path also
            ' returns Nothing and not an unassigned variable.
            Lista = Nothing
            If ValidarConexion(pConexion) Then
                ' The TPais object is created and used within this one expression and is not kept.
                ' What Lista returns for a filter with no matches is passed through unchanged.
                Lista = New WELVAVEX.Catalogos.TPais(_Transaccion.Conexion).Lista(pParam)
            End If
        Catch ex As Exception
            Lista = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        'aterrizo bien el proceso.
        Return Lista
    End Function
    '------------------------------------------------------------------------------------------------
    '------------------------------------------------------------------------------------------------
    Public Function Pais_Servicio_ListKey(pConexion As String, pPais_Id As Integer) As TRegPaisServicio
        ' Unlike the country methods above, this lookup uses the EXPRESS namespace and sets only
        ' Pais_Id on Col. No Emp_Id is supplied.
        Dim aObj As WELVAVEX.EXPRESS.TPaisServicio
        Dim RegValue As TRegPaisServicio

        RegValue = Nothing
        Try
            If ValidarConexion(pConexion) Then
                aObj = New WELVAVEX.EXPRESS.TPaisServicio(_Transaccion.Conexion)
                aObj.Col.Pais_Id = pPais_Id

                ' Returns the record only on True; an invalid connection, no row or a swallowed
                ' exception all give Nothing.
                If aObj.ListKey Then
                    RegValue = aObj.Col
                End If
            End If
        Catch ex As Exception
            RegValue = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        'success 
        Return RegValue
    End Function
    '------------------------------------------------------------------------------------------------
    '------------------------------------------------------------------------------------------------
    '------------------------------------------------------------------------------------------------
    Public Function Aduana_Insert(pConexion As String, pDatos As TRegAduana) As String
        ' Same contract as Pais_Insert: "ID:" plus Aduana_Id read back from Col on success, so an
        ' Aduana_Id of 5 gives "ID:5". Otherwise it returns an error text.
        Dim MsgError As String = ""
        Dim aObj As WELVAVEX.Catalogos.TAduana

        Try
            If ValidarConexion(pConexion) Then
                aObj = New WELVAVEX.Catalogos.TAduana(_Transaccion.Conexion)
                aObj.Col = pDatos
                ' MsgError is set on both branches, so an empty string is never returned from this
                ' method after a successful connection check.
                If aObj.Insert Then
                    MsgError = "ID:" & aObj.Col.Aduana_Id
                Else
                    MsgError = aObj.MSG_Error
                End If
            Else
                ' The invalid-connection text here is "Conexion invalid!", which differs from the
                ' one in Pais_Insert.
                MsgError = "Conexion invalid!"
            End If
        Catch ex As Exception
            MsgError = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        'success 
        Return MsgError
    End Function
    '------------------------------------------------------------------------------------------------
    '------------------------------------------------------------------------------------------------
    '------------------------------------------------------------------------------------------------
    Public Function Aduana_Update(pConexion As String, pDatos As TRegAduana) As String
        ' An empty string means the row was modified. Any non-empty text is the Modify error, the
        ' connection message or the exception message.
        Dim MsgError As String = ""
        Dim aObj As WELVAVEX.Catalogos.TAduana

        Try
            If ValidarConexion(pConexion) Then
                aObj = New WELVAVEX.Catalogos.TAduana(_Transaccion.Conexion)
                ' The whole record replaces Col before Modify, so pDatos must carry both the
                ' identifying fields and the new values.
                aObj.Col = pDatos
                If Not aObj.Modify Then
                    MsgError = aObj.MSG_Error
                End If
            Else
                MsgError = "Conexion invalid!"
            End If
        Catch ex As Exception
            MsgError = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        'aterrizo bien
        Return MsgError
    End Function
    '------------------------------------------------------------------------------------------------
    '------------------------------------------------------------------------------------------------
    '------------------------------------------------------------------------------------------------
    Public Function Aduana_Delete(pConexion As String, pEmp_Id As Integer, pAduana_Id As Integer) As String
        ' Names the customs office by Emp_Id and Aduana_Id only. A False from Remove turns
        ' MSG_Error into the return value; success returns an empty string.
        Dim MsgError As String = ""
        Dim aObj As WELVAVEX.Catalogos.TAduana

        Try
            If ValidarConexion(pConexion) Then
                aObj = New WELVAVEX.Catalogos.TAduana(_Transaccion.Conexion)
                aObj.Col.Emp_Id = pEmp_Id
                aObj.Col.Aduana_Id = pAduana_Id

                If Not aObj.Remove() Then
                    MsgError = aObj.MSG_Error
                End If
            Else
                MsgError = "Conexion invalid!"
            End If
        Catch ex As Exception
            MsgError = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        'aterrizo bien
        Return MsgError
    End Function
    '------------------------------------------------------------------------------------------------
    '------------------------------------------------------------------------------------------------
    '------------------------------------------------------------------------------------------------
    Public Function Aduana_ListKey(pConexion As String, pEmp_Id As Integer, pAduana_Id As Integer) As TRegAduana
        ' Customs-office lookup by company and office id. As in Pais_ListKey, Nothing covers an
        ' invalid connection, a missing row and a caught exception alike.
        Dim aObj As WELVAVEX.Catalogos.TAduana
        Dim RegValue As TRegAduana

        RegValue = Nothing
        Try
            If ValidarConexion(pConexion) Then
                aObj = New WELVAVEX.Catalogos.TAduana(_Transaccion.Conexion)
                aObj.Col.Emp_Id = pEmp_Id
                aObj.Col.Aduana_Id = pAduana_Id

                If aObj.ListKey Then
                    RegValue = aObj.Col
                End If
            End If
        Catch ex As Exception
            ' The exception is swallowed, so a lookup failure reaches the caller the same way as a
            ' missing row.
            RegValue = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        'success 
        Return RegValue
    End Function
    '------------------------------------------------------------------------------------------------
    '------------------------------------------------------------------------------------------------
    '------------------------------------------------------------------------------------------------
    Public Function Aduana_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegAduana)
        ' Typed list of customs offices. It returns Nothing on an invalid connection or an
        ' exception, and otherwise passes on TAduana.Lista's result for pParam.
        Dim Lista As List(Of TRegAduana)

        Try
            Lista = Nothing
            If ValidarConexion(pConexion) Then
                Lista = New WELVAVEX.Catalogos.TAduana(_Transaccion.Conexion).Lista(pParam)
            End If
        Catch ex As Exception
            Lista = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        'aterrizo bien el proceso.
        Return Lista
    End Function

    ''' <summary>
    ''' Unlike the other inserts in this class, success returns an empty string with no "ID:"
    ''' prefix. A caller that needs the new Control_Id cannot read it from this result.
    ''' </summary>
    Public Function LDControlDBLocal_Insert(pConexion As String, pDatos As TRegLDControlDBLocal) As String
        Dim MsgError As String = ""
        Dim aObj As WELVAVEX.Catalogos.TLDControlDBLocal

        Try
            If ValidarConexion(pConexion) Then
                aObj = New WELVAVEX.Catalogos.TLDControlDBLocal(_Transaccion.Conexion)
                aObj.Col = pDatos
                ' Only failure fills MsgError, so the result follows the same empty-means-success
                ' rule as the update and delete methods.
                If Not aObj.Insert() Then
                    MsgError = aObj.MSG_Error
                End If
            Else
                MsgError = "Conexion invalid!"
            End If
        Catch ex As Exception
            MsgError = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        'success 
        Return MsgError
    End Function

    ''' <summary>
    ''' An empty string means success. The record in pDatos is written through Modify, and the first
    ''' failure reason found is returned.
    ''' </summary>
    Public Function LDControlDBLocal_Update(pConexion As String, pDatos As TRegLDControlDBLocal) As String
        Dim MsgError As String = ""
        Dim aObj As WELVAVEX.Catalogos.TLDControlDBLocal

        Try
            If ValidarConexion(pConexion) Then
                aObj = New WELVAVEX.Catalogos.TLDControlDBLocal(_Transaccion.Conexion)
                aObj.Col = pDatos
                If Not aObj.Modify Then
                    MsgError = aObj.MSG_Error
                End If
            Else
                MsgError = "Conexion invalid!"
            End If
        Catch ex As Exception
            MsgError = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        'aterrizo bien
        Return MsgError
    End Function

    ''' <summary>
    ''' This table is keyed by Control_Id alone. No company id is set before Remove, unlike the
    ''' country, customs, truck and driver deletes.
    ''' </summary>
    Public Function LDControlDBLocal_Delete(pConexion As String, pControl_Id As Integer) As String
        Dim MsgError As String = ""
        Dim aObj As WELVAVEX.Catalogos.TLDControlDBLocal

        Try
            If ValidarConexion(pConexion) Then
                aObj = New WELVAVEX.Catalogos.TLDControlDBLocal(_Transaccion.Conexion)
                ' For example, pControl_Id 3 makes Remove act on the row whose Control_Id is 3,
                ' whatever company it belongs to in the table.
                aObj.Col.Control_Id = pControl_Id
                If Not aObj.Remove() Then
                    MsgError = aObj.MSG_Error
                End If
            Else
                MsgError = "Conexion invalid!"
            End If
        Catch ex As Exception
            MsgError = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        'aterrizo bien
        Return MsgError
    End Function

    ''' <summary>
    ''' Looks up by Control_Id alone. Nothing is returned for an invalid connection, no matching row
    ''' or any exception.
    ''' </summary>
    Public Function LDControlDBLocal_ListKey(pConexion As String, pControl_Id As Integer) As TRegLDControlDBLocal
        Dim aObj As WELVAVEX.Catalogos.TLDControlDBLocal
        Dim RegValue As TRegLDControlDBLocal

        RegValue = Nothing
        Try
            If ValidarConexion(pConexion) Then
                aObj = New WELVAVEX.Catalogos.TLDControlDBLocal(_Transaccion.Conexion)
                aObj.Col.Control_Id = pControl_Id
                If aObj.ListKey Then
                    RegValue = aObj.Col
                End If
            End If
        Catch ex As Exception
            RegValue = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        'success 
        Return RegValue
    End Function

    ''' <summary>
    ''' DataSet list filtered by pParam through TLDControlDBLocal.List. Failures come back as a
    ''' GenereDSError set rather than as Nothing.
    ''' </summary>
    Public Function LDControlDBLocal_List(pConexion As String, pParam As ParamFilter) As DataSet
        Dim ds As DataSet
        Dim aObj As WELVAVEX.Catalogos.TLDControlDBLocal
        Try
            If ValidarConexion(pConexion) Then
                aObj = New WELVAVEX.Catalogos.TLDControlDBLocal(_Transaccion.Conexion)
                If aObj.List(pParam) Then
                    ds = aObj.Data
                Else
                    ds = GenereDSError(aObj.MSG_Error)
                End If
            Else
                ds = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return ds
    End Function

    ''' <summary>
    ''' Same shape as LDControlDBLocal_List, but the rows come from Automatico_List, which fills
    ''' aObj.Data when it returns True.
    ''' </summary>
    Public Function LDControlDBLocalAutomatico_List(pConexion As String, pParam As ParamFilter) As DataSet
        Dim ds As DataSet
        Dim aObj As WELVAVEX.Catalogos.TLDControlDBLocal
        Try
            If ValidarConexion(pConexion) Then
                aObj = New WELVAVEX.Catalogos.TLDControlDBLocal(_Transaccion.Conexion)
                If aObj.Automatico_List(pParam) Then
                    ds = aObj.Data
                Else
                    ds = GenereDSError(aObj.MSG_Error)
                End If
                ' Drops the local reference once ds holds the Data DataSet. The DataSet stays
                ' reachable through ds.
                aObj = Nothing
            Else
                ds = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return ds
    End Function

    ''' <summary>
    ''' Returns the catalog method's DataSet directly, with no Boolean result to check. Only an
    ''' invalid connection or an exception produces a GenereDSError set in this method.
    ''' </summary>
    Public Function Obtener_Server_Online(ByVal pConexion As String) As DataSet
        Dim ds As DataSet
        Try
            If ValidarConexion(pConexion) Then
                ' Whatever Obtener_Server_Online returns, including its own way of signalling an
                ' empty result, is passed through unchanged before the connection is closed.
                ds = New WELVAVEX.Catalogos.TLDControlDBLocal(_Transaccion.Conexion).Obtener_Server_Online()

            Else
                ds = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return ds
    End Function

    '------------------------------------------------------------------------------------------------
    '------------------------------------------------------------------------------------------------
    '------------------------------------------------------------------------------------------------
    Public Function Camion_Insert(pConexion As String, pDatos As TRegCamion) As String
        ' Same contract as Pais_Insert: success gives "ID:" plus the Camion_Id found in Col after
        ' Insert, so a Camion_Id of 40 gives "ID:40". Otherwise it returns an error text.
        Dim MsgError As String = ""
        Dim aObj As WELVAVEX.Catalogos.TCamion

        Try
            If ValidarConexion(pConexion) Then
                aObj = New WELVAVEX.Catalogos.TCamion(_Transaccion.Conexion)
                aObj.Col = pDatos
                If aObj.Insert Then
                    MsgError = "ID:" & aObj.Col.Camion_Id
                Else
                    MsgError = aObj.MSG_Error
                End If
            Else
                MsgError = "Conexion invalid!"
            End If
        Catch ex As Exception
            MsgError = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        'success 
        Return MsgError
    End Function
    '------------------------------------------------------------------------------------------------
    '------------------------------------------------------------------------------------------------
    '------------------------------------------------------------------------------------------------
    Public Function Camion_Update(pConexion As String, pDatos As TRegCamion) As String
        ' An empty string means the truck record was modified. Any other text is the reason it was
        ' not.
        Dim MsgError As String = ""
        Dim aObj As WELVAVEX.Catalogos.TCamion

        Try
            If ValidarConexion(pConexion) Then
                aObj = New WELVAVEX.Catalogos.TCamion(_Transaccion.Conexion)
                aObj.Col = pDatos
                If Not aObj.Modify Then
                    MsgError = aObj.MSG_Error
                End If
            Else
                MsgError = "Conexion invalid!"
            End If
        Catch ex As Exception
            MsgError = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        'aterrizo bien
        Return MsgError
    End Function
    '------------------------------------------------------------------------------------------------
    '------------------------------------------------------------------------------------------------
    '------------------------------------------------------------------------------------------------
    Public Function Camion_Delete(pConexion As String, pEmp_Id As Integer, pCamion_Id As Integer) As String
        ' Names the truck by Emp_Id and Camion_Id only. The result is an empty string on success
        ' or the failure message.
        Dim MsgError As String = ""
        Dim aObj As WELVAVEX.Catalogos.TCamion

        Try
            If ValidarConexion(pConexion) Then
                aObj = New WELVAVEX.Catalogos.TCamion(_Transaccion.Conexion)
                aObj.Col.Emp_Id = pEmp_Id
                aObj.Col.Camion_Id = pCamion_Id

                If Not aObj.Remove() Then
                    MsgError = aObj.MSG_Error
                End If
            Else
                MsgError = "Conexion invalid!"
            End If
        Catch ex As Exception
            MsgError = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        'aterrizo bien
        Return MsgError
    End Function
    '------------------------------------------------------------------------------------------------
    '------------------------------------------------------------------------------------------------
    '------------------------------------------------------------------------------------------------
    Public Function Camion_ListKey(pConexion As String, pEmp_Id As Integer, pCamion_Id As Integer) As TRegCamion
        ' Truck lookup by company and truck id. It returns the filled Col only when ListKey
        ' succeeds and Nothing in every other case, including exceptions.
        Dim aObj As WELVAVEX.Catalogos.TCamion
        Dim RegValue As TRegCamion

        RegValue = Nothing
        Try
            If ValidarConexion(pConexion) Then
                aObj = New WELVAVEX.Catalogos.TCamion(_Transaccion.Conexion)
                aObj.Col.Emp_Id = pEmp_Id
                aObj.Col.Camion_Id = pCamion_Id

                If aObj.ListKey Then
                    RegValue = aObj.Col
                End If
            End If
        Catch ex As Exception
            RegValue = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        'success 
        Return RegValue
    End Function
    '------------------------------------------------------------------------------------------------
    '------------------------------------------------------------------------------------------------
    '------------------------------------------------------------------------------------------------
    Public Function Camion_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegCamion)
        ' Typed truck list for pParam. It returns Nothing on an invalid connection or an
        ' exception, and otherwise TCamion.Lista's result.
        Dim Lista As List(Of TRegCamion)

        Try
            Lista = Nothing
            If ValidarConexion(pConexion) Then
                Lista = New WELVAVEX.Catalogos.TCamion(_Transaccion.Conexion).Lista(pParam)
            End If
        Catch ex As Exception
            Lista = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        'aterrizo bien el proceso.
        Return Lista
    End Function
    '------------------------------------------------------------------------------------------------
    '------------------------------------------------------------------------------------------------
    '------------------------------------------------------------------------------------------------
    Public Function Camion_Lista_Hand_Held(pConexion As String, pParam As ParamFilter) As List(Of TRegCamion)
        ' Same as Camion_Lista except that it calls Lista_HandHeld with the same filter. Failures
        ' still come back as Nothing.
        Dim Lista As List(Of TRegCamion)

        Try
            Lista = Nothing
            If ValidarConexion(pConexion) Then
                Lista = New WELVAVEX.Catalogos.TCamion(_Transaccion.Conexion).Lista_HandHeld(pParam)
            End If
        Catch ex As Exception
            Lista = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        'aterrizo bien el proceso.
        Return Lista
    End Function
    '------------------------------------------------------------------------------------------------
    '------------------------------------------------------------------------------------------------
    '------------------------------------------------------------------------------------------------
    Public Function Chofer_Insert(pConexion As String, pDatos As TRegChofer) As String
        ' Same contract as Pais_Insert: success gives "ID:" plus the Chofer_Id found in Col after
        ' Insert, so a Chofer_Id of 9 gives "ID:9". Otherwise it returns an error text.
        Dim MsgError As String = ""
        Dim aObj As WELVAVEX.Catalogos.TChofer

        Try
            If ValidarConexion(pConexion) Then
                aObj = New WELVAVEX.Catalogos.TChofer(_Transaccion.Conexion)
                aObj.Col = pDatos
                If aObj.Insert Then
                    MsgError = "ID:" & aObj.Col.Chofer_Id
                Else
                    MsgError = aObj.MSG_Error
                End If
            Else
                MsgError = "Conexion invalid!"
            End If
        Catch ex As Exception
            MsgError = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        'success 
        Return MsgError
    End Function
    '------------------------------------------------------------------------------------------------
    '------------------------------------------------------------------------------------------------
    '------------------------------------------------------------------------------------------------
    Public Function Chofer_Update(pConexion As String, pDatos As TRegChofer) As String
        ' An empty string means the driver record was modified. Any other text is the Modify
        ' error, the connection message or the exception message.
        Dim MsgError As String = ""
        Dim aObj As WELVAVEX.Catalogos.TChofer

        Try
            If ValidarConexion(pConexion) Then
                aObj = New WELVAVEX.Catalogos.TChofer(_Transaccion.Conexion)
                aObj.Col = pDatos
                If Not aObj.Modify Then
                    MsgError = aObj.MSG_Error
                End If
            Else
                MsgError = "Conexion invalid!"
            End If
        Catch ex As Exception
            MsgError = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        'aterrizo bien
        Return MsgError
    End Function
    '------------------------------------------------------------------------------------------------
    '------------------------------------------------------------------------------------------------
    '------------------------------------------------------------------------------------------------
    Public Function Chofer_Delete(pConexion As String, pEmp_Id As Integer, pChofer_Id As Integer) As String
        ' Names the driver by Emp_Id and Chofer_Id only. Remove's MSG_Error becomes the result on
        ' failure.
        Dim MsgError As String = ""
        Dim aObj As WELVAVEX.Catalogos.TChofer

        Try
            If ValidarConexion(pConexion) Then
                aObj = New WELVAVEX.Catalogos.TChofer(_Transaccion.Conexion)
                aObj.Col.Emp_Id = pEmp_Id
                aObj.Col.Chofer_Id = pChofer_Id

                If Not aObj.Remove() Then
                    MsgError = aObj.MSG_Error
                End If
            Else
                MsgError = "Conexion invalid!"
            End If
        Catch ex As Exception
            MsgError = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        'aterrizo bien
        Return MsgError
    End Function
    '------------------------------------------------------------------------------------------------
    '------------------------------------------------------------------------------------------------
    '------------------------------------------------------------------------------------------------
    Public Function Chofer_ListKey(pConexion As String, pEmp_Id As Integer, pChofer_Id As Integer) As TRegChofer
        ' Driver lookup by company and driver id. Nothing covers an invalid connection, a missing
        ' row and a caught exception alike.
        Dim aObj As WELVAVEX.Catalogos.TChofer
        Dim RegValue As TRegChofer

        RegValue = Nothing
        Try
            If ValidarConexion(pConexion) Then
                aObj = New WELVAVEX.Catalogos.TChofer(_Transaccion.Conexion)
                aObj.Col.Emp_Id = pEmp_Id
                aObj.Col.Chofer_Id = pChofer_Id

                If aObj.ListKey Then
                    RegValue = aObj.Col
                End If
            End If
        Catch ex As Exception
            RegValue = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        'success 
        Return RegValue
    End Function
    '------------------------------------------------------------------------------------------------
    '------------------------------------------------------------------------------------------------
    '------------------------------------------------------------------------------------------------
    Public Function Chofer_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegChofer)
        ' Typed driver list for pParam. It returns Nothing on an invalid connection or an
        ' exception, and otherwise TChofer.Lista's result.
        Dim Lista As List(Of TRegChofer)

        Try
            Lista = Nothing
            If ValidarConexion(pConexion) Then
                Lista = New WELVAVEX.Catalogos.TChofer(_Transaccion.Conexion).Lista(pParam)
            End If
        Catch ex As Exception
            Lista = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        'aterrizo bien el proceso.
        Return Lista
    End Function
    '------------------------------------------------------------------------------------------------
    '------------------------------------------------------------------------------------------------
    '------------------------------------------------------------------------------------------------
    Public Function Chofer_Lista_HandHeld(pConexion As String, pParam As ParamFilter) As List(Of TRegChofer)
        ' Same as Chofer_Lista except that it calls Lista_HandHeld with the same filter. Failures
        ' give Nothing.
        Dim Lista As List(Of TRegChofer)

        Try
            Lista = Nothing
            If ValidarConexion(pConexion) Then
                Lista = New WELVAVEX.Catalogos.TChofer(_Transaccion.Conexion).Lista_HandHeld(pParam)
            End If
        Catch ex As Exception
            Lista = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        'aterrizo bien el proceso.
        Return Lista
    End Function
    '------------------------------------------------------------------------------------------------
    '------------------------------------------------------------------------------------------------
    '------------------------------------------------------------------------------------------------
    Public Function Caja_Insert(pConexion As String, pDatos As TRegCaja) As String
        ' Same contract as Pais_Insert: success gives "ID:" plus the Caja_Id found in Col after
        ' Insert, so a Caja_Id of 21 gives "ID:21". Otherwise it returns the catalog error,
        ' "Conexion invalid!" or an exception message.
        Dim MsgError As String = ""
        Dim aObj As WELVAVEX.Catalogos.TCaja

        Try
            If ValidarConexion(pConexion) Then
                aObj = New WELVAVEX.Catalogos.TCaja(_Transaccion.Conexion)
                aObj.Col = pDatos
                If aObj.Insert Then
                    MsgError = "ID:" & aObj.Col.Caja_Id
                Else
                    MsgError = aObj.MSG_Error
                End If
            Else
                MsgError = "Conexion invalid!"
            End If
        Catch ex As Exception
            MsgError = ex.Message
        Finally
            ' As in every method here, the connection in _Transaccion is closed even when the
            ' connection check failed and no catalog object was built.
            _Transaccion.Conexion.Close()
        End Try

        'success 
        Return MsgError
    End Function

End Class
