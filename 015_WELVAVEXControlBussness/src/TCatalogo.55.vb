' Each public method wraps one catalog object from WELVAVEX.Catalogos for external-service
' commissions, lookup keys, update logs, string counters and favourite categories and articles.
' Every method checks pConexion with ValidarConexion and, only when it returns True, builds the
' catalog object over Me._Transaccion.Conexion. It then loads either a whole record or just its
' key fields into Col, calls a single catalog operation, and turns the outcome into a string,
' record, DataSet, list, Boolean or integer. Failures come back as return values rather than
' exceptions: message text, a GenereDSError DataSet, Nothing, False or 0, depending on the method.
' Every Finally block closes _Transaccion.Conexion, so no call leaves the shared connection open
' for the next one.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Parametros

Partial Public Class TCatalogo
    Inherits WELVAVEX.ControlBussness.TControlBusiness

#Region "ServicioExternoComision"
    ''' <summary>
    ''' Looks up one commission by its four-part key (Emp_Id, Autorizador_Id, Servicio_Id,
    ''' Comision_Id), which is written into v.Col before ListKey runs, and returns that Col when
    ''' ListKey succeeds. An invalid connection, a False from ListKey and any exception all give
    ''' Nothing, so a caller cannot tell a missing row from a failed call.
    ''' </summary>
    Public Function ServicioExternoComision_ListKey(pConexion As String, pEmp_Id As Integer, pAutorizador_Id As Integer, pServicio_Id As Integer,
                                             pComision_id As Integer) As WELVAVEX.AccesoTablas.TRegServicioExternoComision
        Dim vResultado As WELVAVEX.AccesoTablas.TRegServicioExternoComision = Nothing
        Dim v As WELVAVEX.Catalogos.TServicioExternoComision

        Try
            If ValidarConexion(pConexion) Then
                v = New WELVAVEX.Catalogos.TServicioExternoComision(Me._Transaccion.Conexion)
                v.Col.Emp_Id = pEmp_Id
                v.Col.Autorizador_Id = pAutorizador_Id
                v.Col.Servicio_Id = pServicio_Id
                v.Col.Comision_Id = pComision_id

                If v.ListKey() Then
                    vResultado = v.Col
                End If

            End If

        Catch ex As Exception
            vResultado = Nothing
        Finally
            ' Runs on every path, including when ValidarConexion returned False or the catalog
            ' call threw, so each call ends with the shared connection closed whatever the
            ' outcome.
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' Unlike ListKey, each branch replaces the initial Nothing with either v.Data or an error
    ''' DataSet from GenereDSError. That DataSet carries the catalog's MSG_Error, the connection
    ''' text or the exception message, so callers inspect the returned DataSet rather than test for
    ''' Nothing.
    ''' </summary>
    Public Function ServicioExternoComision_List(pConexion As String, pParam As AccesoTablas.ParamFilter) As DataSet

        Dim vResultado As DataSet = Nothing
        Dim v As WELVAVEX.Catalogos.TServicioExternoComision

        Try
            If ValidarConexion(pConexion) Then

                v = New WELVAVEX.Catalogos.TServicioExternoComision(Me._Transaccion.Conexion)

                ' pParam goes to the catalog unchanged; the filtering is done by List, and the
                ' rows it produces are read back from v.Data.
                If v.List(pParam) Then
                    vResultado = v.Data
                Else
                    vResultado = GenereDSError(v.MSG_Error)
                End If
            Else
                vResultado = GenereDSError("Conexion invalid!")
            End If

        Catch ex As Exception
            vResultado = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado

    End Function
    ''' <summary>
    ''' Has the same shape as ServicioExternoComision_List but calls ValidarRango. On True the
    ''' DataSet left in v.Data is returned; on False its MSG_Error is wrapped by GenereDSError.
    ''' </summary>
    Public Function ServicioExternoComision_ValidarRango(pConexion As String, pParam As AccesoTablas.ParamFilter) As DataSet

        Dim vResultado As DataSet = Nothing
        Dim v As WELVAVEX.Catalogos.TServicioExternoComision

        Try
            If ValidarConexion(pConexion) Then

                v = New WELVAVEX.Catalogos.TServicioExternoComision(Me._Transaccion.Conexion)

                If v.ValidarRango(pParam) Then
                    vResultado = v.Data
                Else
                    vResultado = GenereDSError(v.MSG_Error)
                End If
            Else
                vResultado = GenereDSError("Conexion invalid!")
            End If

        Catch ex As Exception
            vResultado = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado

    End Function
    ''' <summary>
    ''' Lists commissions for one Emp_Id, Autorizador_Id and Servicio_Id, with no Comision_Id set.
    ''' Unlike the filtered List methods, a False from List_Servicio or an invalid connection
    ''' returns Nothing, and only an exception yields a GenereDSError DataSet, so callers must check
    ''' for both Nothing and an error DataSet.
    ''' </summary>
    Public Function ServicioExternoComision_ListServicio(pConexion As String, pEmp_Id As Integer,
                                                      pAutorizador_Id As Integer, pServicio_Id As Integer) As DataSet

        Dim vResultado As DataSet = Nothing
        Dim v As WELVAVEX.Catalogos.TServicioExternoComision


        Try
            If ValidarConexion(pConexion) Then

                v = New WELVAVEX.Catalogos.TServicioExternoComision(Me._Transaccion.Conexion)
                v.Col.Emp_Id = pEmp_Id
                v.Col.Autorizador_Id = pAutorizador_Id
                v.Col.Servicio_Id = pServicio_Id

                If v.List_Servicio() Then
                    vResultado = v.Data

                End If
                v = Nothing
            End If

        Catch ex As Exception
            vResultado = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado

    End Function
#End Region
#Region "ServicioExternoLlaveConsulta"
    ''' <summary>
    ''' Copies the caller's record into Col and inserts it. Success returns "ID:" followed by
    ''' Col.Servicio_Id as it stands after Insert, so Servicio_Id 12 gives "ID:12". Failure returns
    ''' MSG_Error, the connection text or the exception message, so success is recognisable by the
    ''' "ID:" prefix.
    ''' </summary>
    Public Function ServicioExternoLlaveConsulta_Insert(pConexion As String, pDatos As AccesoTablas.TRegServicioExternoLlaveConsulta) As String
        Dim vResultado As String = ""
        Dim v As WELVAVEX.Catalogos.TServicioExternoLlaveConsulta

        Try
            If ValidarConexion(pConexion) Then
                v = New WELVAVEX.Catalogos.TServicioExternoLlaveConsulta(Me._Transaccion.Conexion)

                ' Col is set from pDatos as a whole rather than field by field as Delete does, so
                ' Insert sees every field the caller filled in.
                v.Col = pDatos
                If Not v.Insert() Then
                    vResultado = v.MSG_Error
                Else
                    vResultado = "ID:" & v.Col.Servicio_Id
                End If
                v = Nothing
            Else
                vResultado = "Conexion invalid!"
            End If

        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' Replaces Col with the caller's record and calls Modify. The result keeps its initial empty
    ''' value on success and otherwise holds MSG_Error, the connection text or the exception
    ''' message; unlike Insert, success carries no ID.
    ''' </summary>
    Public Function ServicioExternoLlaveConsulta_Update(pConexion As String, pDatos As AccesoTablas.TRegServicioExternoLlaveConsulta) As String
        Dim vResultado As String = ""
        Dim v As WELVAVEX.Catalogos.TServicioExternoLlaveConsulta
        Try
            If ValidarConexion(pConexion) Then

                v = New WELVAVEX.Catalogos.TServicioExternoLlaveConsulta(Me._Transaccion.Conexion)

                v.Col = pDatos
                If Not v.Modify() Then
                    vResultado = v.MSG_Error
                End If
                v = Nothing
            Else
                vResultado = "Conexion invalid!"
            End If

        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado

    End Function
    ''' <summary>
    ''' Builds the key from only four fields of pDatos: Emp_Id, Autorizador_Id, Servicio_Id and
    ''' Servicio_Llave_Id. Other values in pDatos are never passed to Remove, so a caller only needs
    ''' these four set.
    ''' </summary>
    Public Function ServicioExternoLlaveConsulta_Delete(pConexion As String, pDatos As AccesoTablas.TRegServicioExternoLlaveConsulta) As String
        Dim vResultado As String = ""
        Dim v As WELVAVEX.Catalogos.TServicioExternoLlaveConsulta

        Try
            If ValidarConexion(pConexion) Then

                v = New WELVAVEX.Catalogos.TServicioExternoLlaveConsulta(Me._Transaccion.Conexion)
                v.Col.Emp_Id = pDatos.Emp_Id
                v.Col.Autorizador_Id = pDatos.Autorizador_Id
                v.Col.Servicio_Id = pDatos.Servicio_Id
                v.Col.Servicio_Llave_Id = pDatos.Servicio_Llave_Id

                If Not v.Remove() Then
                    vResultado = v.MSG_Error
                End If
                v = Nothing
            Else
                vResultado = "Conexion invalid!"
            End If

        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado

    End Function
    ''' <summary>
    ''' Fetches one key record by the same four-part key that Delete uses, with pServicioLlave_Id
    ''' stored in Col.Servicio_Llave_Id. An invalid connection, a False from ListKey or an exception
    ''' returns Nothing.
    ''' </summary>
    Public Function ServicioExternoLlaveConsulta_ListKey(pConexion As String, pEmp_Id As Integer, pAutorizador_Id As Integer, pServicio_Id As Integer,
                                             pServicioLlave_Id As Integer) As WELVAVEX.AccesoTablas.TRegServicioExternoLlaveConsulta
        Dim vResultado As WELVAVEX.AccesoTablas.TRegServicioExternoLlaveConsulta = Nothing
        Dim v As WELVAVEX.Catalogos.TServicioExternoLlaveConsulta

        Try
            If ValidarConexion(pConexion) Then
                v = New WELVAVEX.Catalogos.TServicioExternoLlaveConsulta(Me._Transaccion.Conexion)
                v.Col.Emp_Id = pEmp_Id
                v.Col.Autorizador_Id = pAutorizador_Id
                v.Col.Servicio_Id = pServicio_Id
                v.Col.Servicio_Llave_Id = pServicioLlave_Id

                If v.ListKey() Then
                    vResultado = v.Col
                End If
                v = Nothing
            End If

        Catch ex As Exception
            vResultado = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function
    ''' <summary>
    ''' This filtered listing reports every failure, including an invalid connection, as a
    ''' GenereDSError DataSet, the same way ServicioExternoComision_List does.
    ''' </summary>
    Public Function ServicioExternoLlaveConsulta_List(pConexion As String, pParam As AccesoTablas.ParamFilter) As DataSet

        Dim vResultado As DataSet = Nothing
        Dim v As WELVAVEX.Catalogos.TServicioExternoLlaveConsulta


        Try
            If ValidarConexion(pConexion) Then
                v = New WELVAVEX.Catalogos.TServicioExternoLlaveConsulta(Me._Transaccion.Conexion)

                If v.List(pParam) Then
                    vResultado = v.Data
                Else
                    vResultado = GenereDSError(v.MSG_Error)
                End If
                v = Nothing
            Else
                vResultado = GenereDSError("Conexion invalid!")
            End If

        Catch ex As Exception
            vResultado = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado

    End Function
    ''' <summary>
    ''' Lists records for one Emp_Id, Autorizador_Id and Servicio_Id through Lista. As in
    ''' ServicioExternoComision_ListServicio, a False from Lista or an invalid connection returns
    ''' Nothing, and only an exception produces an error DataSet.
    ''' </summary>
    Public Function ServicioExternoLlaveConsulta_Lista(pConexion As String, pEmp_Id As Integer,
                                                      pAutorizador_Id As Integer, pServicio_Id As Integer) As DataSet

        Dim vResultado As DataSet = Nothing
        Dim v As WELVAVEX.Catalogos.TServicioExternoLlaveConsulta


        Try
            If ValidarConexion(pConexion) Then

                v = New WELVAVEX.Catalogos.TServicioExternoLlaveConsulta(Me._Transaccion.Conexion)
                v.Col.Emp_Id = pEmp_Id
                v.Col.Autorizador_Id = pAutorizador_Id
                v.Col.Servicio_Id = pServicio_Id

                If v.Lista() Then
                    vResultado = v.Data

                End If
                v = Nothing
            End If

        Catch ex As Exception
            vResultado = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado

    End Function
    ''' <summary>
    ''' Passes the full record to Actualizacion_DatosWinServices and reduces the outcome to a
    ''' Boolean. False covers an invalid connection, a False from the catalog and any exception
    ''' alike, and no MSG_Error text reaches the caller, so a False result carries no reason.
    ''' </summary>
    Public Function ServicioExternoLlaveConsulta_ActualizacionWinServices(pConexion As String, pDatos As AccesoTablas.TRegServicioExternoLlaveConsulta) As Boolean
        Dim vResultado As Boolean = False
        Dim vObjeto As WELVAVEX.Catalogos.TServicioExternoLlaveConsulta

        Try
            If ValidarConexion(pConexion) Then
                vObjeto = New WELVAVEX.Catalogos.TServicioExternoLlaveConsulta(Me._Transaccion.Conexion)

                vObjeto.Col = pDatos

                If vObjeto.Actualizacion_DatosWinServices() Then
                    vResultado = True
                End If
            End If
        Catch ex As Exception
            vResultado = False
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function
#End Region
#Region "ServicioExternoBitacoraActualizacion"
    ''' <summary>
    ''' The empty string means Insert succeeded. A failed ValidarConexion returns the connection
    ''' message, so a caller that treats an empty string as success will not accept a rejected
    ''' connection.
    ''' </summary>
    Public Function ServicioExternoBitacoraActualizacion_Insert(pConexion As String, pDatos As AccesoTablas.TRegServicioExternoBitacoraActualizacion) As String
        Dim vResultado As String = ""
        Dim v As WELVAVEX.Catalogos.TServicioExternoBitacoraActualizacion

        Try
            If ValidarConexion(pConexion) Then
                v = New WELVAVEX.Catalogos.TServicioExternoBitacoraActualizacion(Me._Transaccion.Conexion)

                v.Col = pDatos
                ' Unlike the other Insert wrappers in this class, success does not return "ID:"
                ' text, so no key value from Col is reported back to the caller.
                If Not v.Insert() Then
                    vResultado = v.MSG_Error
                End If
                v = Nothing
            Else
                vResultado = "Conexion invalid!"
            End If

        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' As in Insert, an invalid connection returns the connection message, so it never reads the
    ''' same as a successful Modify.
    ''' </summary>
    Public Function ServicioExternoBitacoraActualizacion_Update(pConexion As String, pDatos As AccesoTablas.TRegServicioExternoBitacoraActualizacion) As String
        Dim vResultado As String = ""
        Dim v As WELVAVEX.Catalogos.TServicioExternoBitacoraActualizacion
        Try
            If ValidarConexion(pConexion) Then

                v = New WELVAVEX.Catalogos.TServicioExternoBitacoraActualizacion(Me._Transaccion.Conexion)

                ' The full record is assigned, so Modify receives every field the caller set, not
                ' just Bitacora_Id.
                v.Col = pDatos
                If Not v.Modify() Then
                    vResultado = v.MSG_Error
                End If
                v = Nothing
            Else
                vResultado = "Conexion invalid!"
            End If

        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado

    End Function
    ''' <summary>
    ''' An invalid connection returns the connection message, not the empty string of a successful
    ''' delete.
    ''' </summary>
    Public Function ServicioExternoBitacoraActualizacion_Delete(pConexion As String, pDatos As AccesoTablas.TRegServicioExternoBitacoraActualizacion) As String
        Dim vResultado As String = ""
        Dim v As WELVAVEX.Catalogos.TServicioExternoBitacoraActualizacion

        Try
            If ValidarConexion(pConexion) Then

                v = New WELVAVEX.Catalogos.TServicioExternoBitacoraActualizacion(Me._Transaccion.Conexion)
                ' Only Bitacora_Id is copied from pDatos; the rest of the record has no effect on
                ' Remove.
                v.Col.Bitacora_Id = pDatos.Bitacora_Id

                If Not v.Remove() Then
                    vResultado = v.MSG_Error
                End If
                v = Nothing
            Else
                vResultado = "Conexion invalid!"
            End If

        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado

    End Function

    ''' <summary>
    ''' Looks up a single record by Bitacora_Id and returns the filled Col on success. An invalid
    ''' connection, a False from ListKey or an exception returns Nothing.
    ''' </summary>
    Public Function ServicioExternoBitacoraActualizacion_ListKey(pConexion As String, pBitacora_Id As Integer) As WELVAVEX.AccesoTablas.TRegServicioExternoBitacoraActualizacion
        Dim vResultado As WELVAVEX.AccesoTablas.TRegServicioExternoBitacoraActualizacion = Nothing
        Dim v As WELVAVEX.Catalogos.TServicioExternoBitacoraActualizacion

        Try
            If ValidarConexion(pConexion) Then
                v = New WELVAVEX.Catalogos.TServicioExternoBitacoraActualizacion(Me._Transaccion.Conexion)
                v.Col.Bitacora_Id = pBitacora_Id

                If v.ListKey() Then
                    vResultado = v.Col
                End If

                v = Nothing
            End If

        Catch ex As Exception
            vResultado = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' Differs from the other filtered List methods in this class: a False from List or an invalid
    ''' connection leaves the result as Nothing. Only an exception is turned into a GenereDSError
    ''' DataSet.
    ''' </summary>
    Public Function ServicioExternoBitacoraActualizacion_List(pConexion As String, pParam As AccesoTablas.ParamFilter) As DataSet

        Dim vResultado As DataSet = Nothing
        Dim v As WELVAVEX.Catalogos.TServicioExternoBitacoraActualizacion


        Try
            If ValidarConexion(pConexion) Then
                v = New WELVAVEX.Catalogos.TServicioExternoBitacoraActualizacion(Me._Transaccion.Conexion)
                If v.List(pParam) Then
                    vResultado = v.Data
                End If
                v = Nothing
            End If
        Catch ex As Exception
            vResultado = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado

    End Function
#End Region

#Region " Cadena "
    ''' <summary>
    ''' Asks TCadena.Contador_Cadena_Sig for the next counter value for the given Emp_Id, Cadena_Id
    ''' and pLlave and returns it unchanged. An invalid connection or an exception returns 0, so if
    ''' the counter can yield 0, that value is indistinguishable from a failure.
    ''' </summary>
    Public Function Cadena_Contador_Siguiente(pConexion As String, pEmp_Id As Integer, pCadena_Id As Integer, pLlave As String) As Integer
        Dim vResultado As Integer = 0
        Dim v As WELVAVEX.Catalogos.TCadena

        Try

            If ValidarConexion(pConexion) Then
                v = New WELVAVEX.Catalogos.TCadena(Me._Transaccion.Conexion)
                vResultado = v.Contador_Cadena_Sig(pEmp_Id, pCadena_Id, pLlave)
            End If
        Catch ex As Exception
            vResultado = 0
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function
#End Region

#Region " Favoritos "
    ''' <summary>
    ''' The favourites wrappers follow the same pattern but report an invalid connection as
    ''' "Conexión inválida!" with accents, not the "Conexion invalid!" text used by the methods
    ''' above, so a caller comparing against a literal must match the right one for each method. On
    ''' success Insert returns "ID:" plus Col.Categoria_Orden after Insert, so Categoria_Orden 4
    ''' gives "ID:4".
    ''' </summary>
    Public Function CategoriaFavoritos_Insert(pConexion As String, pDatos As AccesoTablas.TRegCategoriaFavoritos) As String
        Dim vResultado As String = String.Empty
        Dim vObjeto As WELVAVEX.Catalogos.TCategoriaFavoritos

        Try
            If ValidarConexion(pConexion) Then
                vObjeto = New WELVAVEX.Catalogos.TCategoriaFavoritos(Me._Transaccion.Conexion)
                vObjeto.Col = pDatos
                If Not vObjeto.Insert() Then
                    vResultado = vObjeto.MSG_Error
                Else
                    vResultado = "ID:" & vObjeto.Col.Categoria_Orden
                End If
                vObjeto = Nothing
            Else
                vResultado = "Conexión inválida!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResultado
    End Function
    ''' <summary>
    ''' Assigns the whole record and calls Modify. Success leaves the initial String.Empty in place;
    ''' failure returns MSG_Error, the connection text or the exception message.
    ''' </summary>
    Public Function CategoriaFavoritos_Update(pConexion As String, pDatos As AccesoTablas.TRegCategoriaFavoritos) As String
        Dim vResultado As String = String.Empty
        Dim vObjeto As WELVAVEX.Catalogos.TCategoriaFavoritos

        Try
            If ValidarConexion(pConexion) Then
                vObjeto = New WELVAVEX.Catalogos.TCategoriaFavoritos(Me._Transaccion.Conexion)
                vObjeto.Col = pDatos
                If Not vObjeto.Modify() Then
                    vResultado = vObjeto.MSG_Error
                End If
                vObjeto = Nothing
            Else
                vResultado = "Conexión inválida!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResultado
    End Function
    ''' <summary>
    ''' Takes the key as two integers instead of a record; Emp_Id and Categoria_Id are the only
    ''' fields set before Remove.
    ''' </summary>
    Public Function CategoriaFavoritos_Delete(pConexion As String, pEmp_Id As Integer,
                                              pCategoria_Id As Integer) As String
        Dim vResultado As String = String.Empty
        Dim vObjeto As WELVAVEX.Catalogos.TCategoriaFavoritos

        Try
            If ValidarConexion(pConexion) Then
                vObjeto = New WELVAVEX.Catalogos.TCategoriaFavoritos(Me._Transaccion.Conexion)
                vObjeto.Col.Emp_Id = pEmp_Id
                vObjeto.Col.Categoria_Id = pCategoria_Id
                If Not vObjeto.Remove() Then
                    vResultado = vObjeto.MSG_Error
                End If
                vObjeto = Nothing
            Else
                vResultado = "Conexión inválida!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResultado
    End Function
    ''' <summary>
    ''' Uses the same two-part key as Delete and returns the filled Col when ListKey succeeds. An
    ''' invalid connection, a False from ListKey or an exception returns Nothing.
    ''' </summary>
    Public Function CategoriaFavoritos_ListKey(pConexion As String, pEmp_Id As Integer,
                                               pCategoria_Id As Integer) As AccesoTablas.TRegCategoriaFavoritos
        Dim vResultado As AccesoTablas.TRegCategoriaFavoritos = Nothing
        Dim vObjeto As WELVAVEX.Catalogos.TCategoriaFavoritos

        Try
            If ValidarConexion(pConexion) Then
                vObjeto = New WELVAVEX.Catalogos.TCategoriaFavoritos(Me._Transaccion.Conexion)
                vObjeto.Col.Emp_Id = pEmp_Id
                vObjeto.Col.Categoria_Id = pCategoria_Id
                If vObjeto.ListKey() Then
                    vResultado = vObjeto.Col
                End If
                vObjeto = Nothing
            End If
        Catch ex As Exception
            vResultado = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResultado
    End Function
    ''' <summary>
    ''' Returns whatever list TCategoriaFavoritos.Lista builds from pParam and has no path for error
    ''' messages. An invalid connection or an exception gives Nothing, and whatever Lista returns,
    ''' empty or not, is passed through as is.
    ''' </summary>
    Public Function CategoriaFavoritos_Lista(pConexion As String, pParam As AccesoTablas.ParamFilter) As List(Of AccesoTablas.TRegCategoriaFavoritos)
        Dim vResultado As List(Of AccesoTablas.TRegCategoriaFavoritos) = Nothing
        Dim vObjeto As WELVAVEX.Catalogos.TCategoriaFavoritos

        Try
            If ValidarConexion(pConexion) Then
                vObjeto = New WELVAVEX.Catalogos.TCategoriaFavoritos(Me._Transaccion.Conexion)
                vResultado = vObjeto.Lista(pParam)
            End If
        Catch ex As Exception
            vResultado = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResultado
    End Function
    ''' <summary>
    ''' Sets the Emp_Id and Categoria_Id key and calls Subir_Nivel, where any change to the
    ''' category's position is made. This wrapper only turns a False into MSG_Error, or otherwise
    ''' returns String.Empty.
    ''' </summary>
    Public Function CategoriaFavoritos_SubirNivel(pConexion As String, pEmp_Id As Integer, pCategoria_Id As Integer) As String
        Dim vResultado As String = String.Empty
        Dim vObjeto As WELVAVEX.Catalogos.TCategoriaFavoritos

        Try
            If ValidarConexion(pConexion) Then
                vObjeto = New WELVAVEX.Catalogos.TCategoriaFavoritos(Me._Transaccion.Conexion)
                vObjeto.Col.Emp_Id = pEmp_Id
                vObjeto.Col.Categoria_Id = pCategoria_Id
                If Not vObjeto.Subir_Nivel() Then
                    vResultado = vObjeto.MSG_Error
                End If
                vObjeto = Nothing
            Else
                vResultado = "Conexión inválida!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResultado
    End Function
    ''' <summary>
    ''' Has the same key and result handling as CategoriaFavoritos_SubirNivel but calls
    ''' Subir_Inicio.
    ''' </summary>
    Public Function CategoriaFavoritos_SubirInicio(pConexion As String, pEmp_Id As Integer, pCategoria_Id As Integer) As String
        Dim vResultado As String = String.Empty
        Dim vObjeto As WELVAVEX.Catalogos.TCategoriaFavoritos

        Try
            If ValidarConexion(pConexion) Then
                vObjeto = New WELVAVEX.Catalogos.TCategoriaFavoritos(Me._Transaccion.Conexion)
                vObjeto.Col.Emp_Id = pEmp_Id
                vObjeto.Col.Categoria_Id = pCategoria_Id
                If Not vObjeto.Subir_Inicio() Then
                    vResultado = vObjeto.MSG_Error
                End If
                vObjeto = Nothing
            Else
                vResultado = "Conexión inválida!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResultado
    End Function
    ''' <summary>
    ''' Has the same key and result handling as the other reordering wrappers but calls Bajar_Final.
    ''' </summary>
    Public Function CategoriaFavoritos_BajarFinal(pConexion As String, pEmp_Id As Integer, pCategoria_Id As Integer) As String
        Dim vResultado As String = String.Empty
        Dim vObjeto As WELVAVEX.Catalogos.TCategoriaFavoritos

        Try
            If ValidarConexion(pConexion) Then
                vObjeto = New WELVAVEX.Catalogos.TCategoriaFavoritos(Me._Transaccion.Conexion)
                vObjeto.Col.Emp_Id = pEmp_Id
                vObjeto.Col.Categoria_Id = pCategoria_Id
                If Not vObjeto.Bajar_Final() Then
                    vResultado = vObjeto.MSG_Error
                End If
                vObjeto = Nothing
            Else
                vResultado = "Conexión inválida!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResultado
    End Function
    ''' <summary>
    ''' Calls Bajar_Nivel with the same two-part key. SubirNivel, SubirInicio, BajarFinal and
    ''' BajarNivel differ only in which catalog method they call.
    ''' </summary>
    Public Function CategoriaFavoritos_BajarNivel(pConexion As String, pEmp_Id As Integer, pCategoria_Id As Integer) As String
        Dim vResultado As String = String.Empty
        Dim vObjeto As WELVAVEX.Catalogos.TCategoriaFavoritos

        Try
            If ValidarConexion(pConexion) Then
                vObjeto = New WELVAVEX.Catalogos.TCategoriaFavoritos(Me._Transaccion.Conexion)
                vObjeto.Col.Emp_Id = pEmp_Id
                vObjeto.Col.Categoria_Id = pCategoria_Id
                If Not vObjeto.Bajar_Nivel() Then
                    vResultado = vObjeto.MSG_Error
                End If
                vObjeto = Nothing
            Else
                vResultado = "Conexión inválida!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResultado
    End Function
    ''' <summary>
    ''' Hands the whole list to Insert_Lista in a single call, so the result is one message for the
    ''' batch: String.Empty when Insert_Lista returns True, otherwise its MSG_Error. Unlike
    ''' CategoriaFavoritos_Insert, no per-item IDs are returned.
    ''' </summary>
    Public Function CategoriaFavoritos_Insert_Lista(pConexion As String, pDatos As List(Of AccesoTablas.TRegCategoriaFavoritos)) As String
        Dim vResultado As String = String.Empty
        Dim vObjeto As WELVAVEX.Catalogos.TCategoriaFavoritos

        Try
            If ValidarConexion(pConexion) Then
                vObjeto = New WELVAVEX.Catalogos.TCategoriaFavoritos(Me._Transaccion.Conexion)
                If Not vObjeto.Insert_Lista(pDatos) Then
                    vResultado = vObjeto.MSG_Error
                End If
                vObjeto = Nothing
            Else
                vResultado = "Conexión inválida!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResultado
    End Function
    ''' <summary>
    ''' This is the batch counterpart of CategoriaFavoritos_Delete. The full records go to
    ''' Remove_Lista, which decides which fields it uses, and a single MSG_Error reports any failure
    ''' for the whole list.
    ''' </summary>
    Public Function CategoriaFavoritos_Delete_Lista(pConexion As String, pDatos As List(Of AccesoTablas.TRegCategoriaFavoritos)) As String
        Dim vResultado As String = String.Empty
        Dim vObjeto As WELVAVEX.Catalogos.TCategoriaFavoritos

        Try
            If ValidarConexion(pConexion) Then
                vObjeto = New WELVAVEX.Catalogos.TCategoriaFavoritos(Me._Transaccion.Conexion)
                If Not vObjeto.Remove_Lista(pDatos) Then
                    vResultado = vObjeto.MSG_Error
                End If
                vObjeto = Nothing
            Else
                vResultado = "Conexión inválida!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResultado
    End Function

    ''' <summary>
    ''' Inserts one favourite article. Success returns "ID:" plus Col.Articulo_Orden as read after
    ''' Insert, so Articulo_Orden 2 gives "ID:2"; failure returns the message text as in the other
    ''' Insert wrappers.
    ''' </summary>
    Public Function ArticuloFavoritos_Insert(pConexion As String, pDatos As AccesoTablas.TRegArticuloFavoritos) As String
        Dim vResultado As String = String.Empty
        Dim vObjeto As WELVAVEX.Catalogos.TArticuloFavoritos

        Try
            If ValidarConexion(pConexion) Then
                vObjeto = New WELVAVEX.Catalogos.TArticuloFavoritos(Me._Transaccion.Conexion)
                vObjeto.Col = pDatos
                If Not vObjeto.Insert() Then
                    vResultado = vObjeto.MSG_Error
                Else
                    vResultado = "ID:" & vObjeto.Col.Articulo_Orden
                End If
                vObjeto = Nothing
            Else
                vResultado = "Conexión inválida!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResultado
    End Function
    ''' <summary>
    ''' Mirrors CategoriaFavoritos_Update for favourite articles: the whole record is assigned,
    ''' success returns String.Empty, and failure returns MSG_Error, the accented connection text or
    ''' the exception message.
    ''' </summary>
    Public Function ArticuloFavoritos_Update(pConexion As String, pDatos As AccesoTablas.TRegArticuloFavoritos) As String
        Dim vResultado As String = String.Empty
        Dim vObjeto As WELVAVEX.Catalogos.TArticuloFavoritos

        Try
            If ValidarConexion(pConexion) Then
                vObjeto = New WELVAVEX.Catalogos.TArticuloFavoritos(Me._Transaccion.Conexion)
                vObjeto.Col = pDatos
                If Not vObjeto.Modify() Then
                    vResultado = vObjeto.MSG_Error
                End If
                vObjeto = Nothing
            Else
                vResultado = "Conexión inválida!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResultado
    End Function
#End Region


End Class
