' Exposes catalogue operations for article characteristics, article FAQs, seasons, article-season
' links, cash expense types, cash-register readers and cash-register resolutions. Each operation
' is a thin wrapper over a data-access class built on the shared _Transaccion.Conexion. Every
' method has the same shape: ValidarConexion(pConexion) gates the work, a fresh data-access object
' is created, its Col record or Data set is filled, one operation runs, and a Finally block closes
' _Transaccion.Conexion whatever happened. In most methods failures come back as return values
' rather than exceptions: text-returning methods use an empty string for success, record and list
' methods return Nothing, and DataSet methods return a set from GenereDSError.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos

Partial Public Class TCatalogo
    Inherits TControlBusiness

    ''' <summary>
    ''' Looks up one article characteristic by its three-part key (company, article,
    ''' characteristic). The key fields are written into the data object's own Col, ListKey runs,
    ''' and that same record is returned. A missing row, a rejected connection and an exception all
    ''' yield Nothing, so callers cannot tell them apart from the return value alone.
    ''' </summary>
    Public Function ArticuloCaracteristicas_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArticuloId As String, ByVal pCaract_Id As Integer) As TRegArticuloCaracteristicas
        Dim vRegistros As TRegArticuloCaracteristicas = Nothing
        Try
            ' The data object is only constructed after validation succeeds, because its
            ' constructor receives _Transaccion.Conexion.
            If ValidarConexion(pConexion) Then
                Dim vDatos As New TArticuloCaracteristicas(_Transaccion.Conexion)
                vDatos.Col.Emp_Id = pEmp_Id
                vDatos.Col.Caract_Id = pCaract_Id
                vDatos.Col.Articulo_Id = pArticuloId
                ' ListKey reports success as a Boolean; only on True is Col treated as a loaded
                ' record, otherwise the Nothing set above stands.
                If vDatos.ListKey() Then
                    vRegistros = vDatos.Col
                End If
            End If

        Catch ex As Exception
            ' Any exception, including one from ValidarConexion, becomes a Nothing result rather
            ' than propagating to the caller.
            vRegistros = Nothing
        Finally
            ' Runs on every path, also when validation failed, so the connection is closed even if
            ' no query was sent.
            _Transaccion.Conexion.Close()
        End Try
        Return vRegistros
    End Function

    ''' <summary>
    ''' Returns the characteristic rows matching pParam as typed records, as
    ''' TArticuloCaracteristicas.Lista builds them; Nothing means either a rejected connection or an
    ''' exception, and callers must treat both the same way.
    ''' </summary>
    Public Function ArticuloCaracteristicas_Lista(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegArticuloCaracteristicas)
        Dim vLista As List(Of TRegArticuloCaracteristicas) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim o As New TArticuloCaracteristicas(_Transaccion.Conexion)
                vLista = o.Lista(pParam)
            End If

        Catch ex As Exception
            vLista = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vLista
    End Function

#Region "Preguntas Frecuentes"
    ''' <summary>
    ''' Inserta o actualiza Preguntas Frecuentes dado un Articulo
    ''' </summary>
    ''' <param name="pConexion"></param>
    ''' <param name="pDatos"></param>
    ''' <returns></returns>
    Public Function ArticuloPregFrecuentes_Update(ByVal pConexion As String, ByVal pParam As ParamFilter, ByVal pDatos As DataSet) As String
        ' Empty string is the success value; any non-empty text is an error message for the caller
        ' to show.
        Dim vMsg As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim vPreguntas As New TArticuloPregFrecuentes(_Transaccion.Conexion)
                ' The caller's data set is handed over through Data before
                ' ArticuloPregFrecuentes_Guarda runs, since that property is the only route by
                ' which pDatos reaches the object; pParam goes in as the call's argument, and on a
                ' False result MSG_Error becomes the return value.
                vPreguntas.Data = pDatos
                'Proceso los niveles 
                If Not vPreguntas.ArticuloPregFrecuentes_Guarda(pParam) Then vMsg = vPreguntas.MSG_Error
            Else
                ' A rejected connection is reported as text here, unlike the lookup methods, which
                ' return Nothing.
                vMsg = "Conexion inválida!"
            End If
        Catch ex As Exception
            ' The exception message is returned instead of rethrown, so the caller sees it as an
            ' ordinary failure message.
            vMsg = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vMsg
    End Function

    ''' <summary>
    ''' Obtiene una definición de una Preg Frecuene de un artículo
    ''' </summary>
    ''' <param name="pConexion"></param>
    ''' <param name="pEmp_Id"></param>
    ''' <param name="pArticuloId"></param>
    ''' <param name="pPregfrec_Id"></param>
    ''' <returns></returns>
    Public Function ArticuloPregFrecuentes_ListKey(
                                        ByVal pConexion As String,
                                        ByVal pEmp_Id As Integer,
                                        ByVal pArticuloId As String,
                                        ByVal pPregfrec_Id As Integer) As TRegArticuloPregFrecuentes
        Dim vRegistros As TRegArticuloPregFrecuentes = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim vDatos As New TArticuloPregFrecuentes(_Transaccion.Conexion)
                ' The key is company, FAQ id and article; all three go into Col because Col is the
                ' only input ListKey receives.
                vDatos.Col.Emp_Id = pEmp_Id
                vDatos.Col.PregFrec_Id = pPregfrec_Id
                vDatos.Col.Articulo_Id = pArticuloId
                ' On True, Col holds the loaded FAQ and is returned as is; a False result leaves
                ' the Nothing from above.
                If vDatos.ListKey() Then
                    vRegistros = vDatos.Col
                End If
            End If

        Catch ex As Exception
            vRegistros = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vRegistros
    End Function
    ''' <summary>
    ''' Same contract as ArticuloCaracteristicas_Lista but for FAQ rows: the filtered list on
    ''' success, Nothing when the connection is rejected or anything throws.
    ''' </summary>
    Public Function ArticuloPregFrecuentes_Lista(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegArticuloPregFrecuentes)
        Dim vLista As List(Of TRegArticuloPregFrecuentes) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim o As New TArticuloPregFrecuentes(_Transaccion.Conexion)
                vLista = o.Lista(pParam)
            End If

        Catch ex As Exception
            vLista = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vLista
    End Function
    ''' <summary>
    ''' Inserts a single FAQ record supplied whole by the caller, as opposed to
    ''' ArticuloPregFrecuentes_Update, which takes a data set. Returns an empty string on success;
    ''' otherwise it returns MSG_Error, the connection message or the exception text.
    ''' </summary>
    Public Function ArticuloPreguntas_Insert_Unitario(
                                                ByVal pConexion As String,
                                                ByVal pDatos As TRegArticuloPregFrecuentes) As String
        Dim vMsg As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim o As New TArticuloPregFrecuentes(_Transaccion.Conexion)
                ' The caller's record replaces the object's Col outright, so every field
                ' Insert_unitario needs must already be filled in by the caller.
                o.Col = pDatos
                If Not o.Insert_unitario() Then vMsg = o.MSG_Error
            Else
                vMsg = "Conexion inválida!"
            End If

        Catch ex As Exception
            vMsg = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vMsg
    End Function

    ''' <summary>
    ''' Eliminar una Pregunta frecuente
    ''' </summary>
    ''' <param name="pConexion"></param>
    ''' <param name="pEmp_Id"></param>
    ''' <param name="pArt_Id"></param>
    ''' <param name="pPreguntaId"></param>
    ''' <param name="pDs"></param>
    ''' <returns></returns>
    Public Function ArticuloPreguntas_Eliminar_Unitario(
                                                ByVal pConexion As String,
                                                ByVal pEmp_Id As Integer,
                                                ByVal pArt_Id As String,
                                                ByVal pPreguntaId As Integer,
                                                ByVal pDs As DataSet) As Boolean
        ' Success is only a Boolean here, with no reason passed back, so a rejected connection, a
        ' False from Eliminar_Unitario and an exception all look the same to the caller.
        Dim vOk As Boolean = False
        Try
            If ValidarConexion(pConexion) Then
                Dim o As New TArticuloPregFrecuentes(_Transaccion.Conexion)
                ' Company, article and FAQ id identify the row; pDs is passed on untouched for
                ' Eliminar_Unitario to use.
                vOk = o.Eliminar_Unitario(pEmp_Id, pArt_Id, pPreguntaId, pDs)
            End If
        Catch ex As Exception
            vOk = False
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vOk
    End Function

    ''' <summary>
    ''' Subir nivel de articulo pregunta frecuente 1 nivel hacia abajo
    ''' </summary>
    ''' <param name="pConexion"></param>
    ''' <param name="pDatos"></param>
    ''' <returns></returns>
    Public Function ArticuloPregFrecuentes_SubirNivel(
                                                ByVal pConexion As String,
                                                ByVal pDatos As TRegArticuloPregFrecuentes) As String
        ' Empty string means the level change went through; any other text explains why it did
        ' not.
        Dim vMsg As String = String.Empty

        Try
            If ValidarConexion(pConexion) Then
                Dim vDatos As New TArticuloPregFrecuentes(_Transaccion.Conexion)

                ' The whole caller record becomes Col, so it must carry the key of the FAQ to move
                ' as well as any field Subir_Nivel reads.
                vDatos.Col = pDatos
                ' Subir_Nivel receives no arguments and works from Col alone; on False its
                ' MSG_Error is passed back.
                If Not vDatos.Subir_Nivel() Then vMsg = vDatos.MSG_Error
            Else
                vMsg = "Conexión inválida!"
            End If

        Catch ex As Exception
            vMsg = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vMsg
    End Function

    ''' <summary>
    ''' Bajar nivel de articulo preg frecuente 1 nivel hacia arriba
    ''' </summary>
    ''' <param name="pConexion"></param>
    ''' <param name="pDatos"></param>
    ''' <returns></returns>
    Public Function ArticuloPregFrecuentes_BajarNivel(
                                                ByVal pConexion As String,
                                                ByVal pDatos As TRegArticuloPregFrecuentes) As String
        ' Mirror image of ArticuloPregFrecuentes_SubirNivel, with the same record handling and the
        ' same message contract, but calling Bajar_Nivel.
        Dim vMsg As String = String.Empty

        Try
            If ValidarConexion(pConexion) Then
                Dim vDatos As New TArticuloPregFrecuentes(_Transaccion.Conexion)

                ' As with the level-up call, Col is the only input the level change receives, so
                ' the caller's record must carry the FAQ key.
                vDatos.Col = pDatos
                If Not vDatos.Bajar_Nivel() Then vMsg = vDatos.MSG_Error
            Else
                vMsg = "Conexión inválida!"
            End If

        Catch ex As Exception
            vMsg = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vMsg
    End Function

#End Region '-->Preguntas frecuentes    
#Region "Temporada"

    ''' <summary>
    ''' Inserts a season and on success returns "ID:" followed by the Temporada_Id held in Col after
    ''' Insert, for example "ID:12" when that field is 12. Errors are also non-empty text, so
    ''' callers must test for the "ID:" prefix rather than for an empty string.
    ''' </summary>
    Public Function Temporada_Insert(
        ByVal pConexion As String,
        ByVal pDatos As TRegTemporada) As String
        Dim vMsg As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim o As New TTemporada(_Transaccion.Conexion)
                o.Col = pDatos
                If Not o.Insert() Then
                    vMsg = o.MSG_Error
                Else
                    ' The & operator converts the integer id to text before joining, so no
                    ' explicit conversion is needed.
                    vMsg = "ID:" & o.Col.Temporada_Id
                End If
            Else

                vMsg = "Conexion invalid!"
            End If

        Catch ex As Exception
            vMsg = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vMsg
    End Function

    ''' <summary>
    ''' Updates a season from the full record supplied by the caller; an empty string means Modify
    ''' succeeded.
    ''' </summary>
    Public Function Temporada_Update(
        ByVal pConexion As String,
        ByVal pDatos As TRegTemporada) As String
        Dim vMsg As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim o As New TTemporada(_Transaccion.Conexion)
                o.Col = pDatos
                If Not o.Modify() Then vMsg = o.MSG_Error

            Else
                vMsg = "Conexion invalid!"
            End If

        Catch ex As Exception
            vMsg = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vMsg
    End Function

    ''' <summary>
    ''' Deletes a season by company and season id; pTemporada_Id has no ByVal keyword, which in
    ''' VB.NET still means by value.
    ''' </summary>
    Public Function Temporada_Delete(
        ByVal pConexion As String,
        ByVal pEmp_Id As Integer,
                               pTemporada_Id As Integer) As String
        Dim vMsg As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim o As New TTemporada(_Transaccion.Conexion)
                ' Only the two key fields of the object's own Col are set before Remove, which
                ' relies on the constructor providing a Col; if it did not, the assignment would
                ' throw and the exception text would be returned.
                o.Col.Emp_Id = pEmp_Id
                o.Col.Temporada_Id = pTemporada_Id
                If Not o.Remove() Then vMsg = o.MSG_Error

            Else
                vMsg = "Conexion invalid!"
            End If

        Catch ex As Exception
            vMsg = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vMsg
    End Function

    ''' <summary>
    ''' Loads one season by company and season id; Nothing covers not found, a rejected connection
    ''' and exceptions alike.
    ''' </summary>
    Public Function Temporada_ListKey(
        ByVal pConexion As String,
        ByVal pEmp_Id As Integer,
        pTemporada_Id As Integer) As TRegTemporada
        Dim vRegistros As TRegTemporada = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim o As New TTemporada(_Transaccion.Conexion)
                o.Col.Emp_Id = pEmp_Id
                o.Col.Temporada_Id = pTemporada_Id
                If o.ListKey() Then
                    vRegistros = o.Col
                End If
            End If
        Catch ex As Exception
            vRegistros = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vRegistros
    End Function

    ''' <summary>
    ''' Filtered season list as typed records, or Nothing on a rejected connection or exception.
    ''' </summary>
    Public Function Temporada_Lista(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegTemporada)
        Dim vLista As List(Of TRegTemporada) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim o As New TTemporada(_Transaccion.Conexion)
                vLista = o.Lista(pParam)
            End If
        Catch ex As Exception
            vLista = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vLista
    End Function

    ''' <summary>
    ''' Returns the seasons related to an article as a DataSet. Failures are not signalled by
    ''' Nothing: every failure path, including an exception, produces a set from GenereDSError
    ''' carrying the message, so callers must inspect the set itself to detect failure.
    ''' </summary>
    Public Function Temporada_ObtenerListaXArticulo(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim vResult As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim o As New TTemporada(_Transaccion.Conexion)
                ' The result is taken from o.Data only after ObtenerListaTemporadasXArticulo
                ' returns True; otherwise its MSG_Error is wrapped instead.
                If o.ObtenerListaTemporadasXArticulo(pParam) Then
                    vResult = o.Data
                Else
                    vResult = GenereDSError(o.MSG_Error)
                End If
            Else
                vResult = GenereDSError("Conexión inválida")
            End If
        Catch ex As Exception
            vResult = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResult
    End Function

    ''' <summary>
    ''' Saves the season-by-article rows sent by the caller, passing only the first table of pData,
    ''' so any further tables are ignored. A Nothing pData, or one with no tables, raises inside the
    ''' Try and comes back as the exception message.
    ''' </summary>
    Public Function Temporada_GuardarListaXArticulo(ByVal pConexion As String, ByVal pData As DataSet) As String
        Dim vMsg As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim o As New TTemporada(_Transaccion.Conexion)
                If Not o.SalvarTemporadasXArticulo(pData.Tables(0)) Then
                    vMsg = o.MSG_Error
                End If
            Else
                vMsg = "Conexion invalid!"
            End If
        Catch ex As Exception
            vMsg = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vMsg
    End Function

#End Region '-->Temporada
#Region "Articulo_x_Temporada"

    ''' <summary>
    ''' Links an article to a season from the caller's record; unlike Temporada_Insert, success is
    ''' an empty string with no id appended.
    ''' </summary>
    Public Function Articulo_x_Temporada_Insert(
        ByVal pConexion As String,
        ByVal pDatos As TRegArticuloXTemporada) As String
        Dim vMsg As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim o As New TArticuloXTemporada(_Transaccion.Conexion)
                o.Col = pDatos
                If Not o.Insert() Then vMsg = o.MSG_Error
            Else
                vMsg = "Conexion invalid!"
            End If

        Catch ex As Exception
            vMsg = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vMsg
    End Function

    ''' <summary>
    ''' Updates an article-season link from the full caller record; an empty string means Modify
    ''' succeeded.
    ''' </summary>
    Public Function Articulo_x_Temporada_Update(
        ByVal pConexion As String,
        ByVal pDatos As TRegArticuloXTemporada) As String
        Dim vMsg As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim o As New TArticuloXTemporada(_Transaccion.Conexion)
                o.Col = pDatos
                If Not o.Modify() Then vMsg = o.MSG_Error

            Else
                vMsg = "Conexion invalid!"
            End If

        Catch ex As Exception
            vMsg = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vMsg
    End Function

    ''' <summary>
    ''' Removes an article-season link by its three-part key of company, article and season, all
    ''' written into Col before Remove.
    ''' </summary>
    Public Function Articulo_x_Temporada_Delete(
        ByVal pConexion As String,
        ByVal pEmp_Id As Integer,
    pArticulo_Id As String,
        pTemporada_Id As Integer) As String
        Dim vMsg As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim o As New TArticuloXTemporada(_Transaccion.Conexion)
                o.Col.Emp_Id = pEmp_Id
                o.Col.Articulo_Id = pArticulo_Id
                o.Col.Temporada_Id = pTemporada_Id
                If Not o.Remove() Then vMsg = o.MSG_Error

            Else
                vMsg = "Conexion invalid!"
            End If

        Catch ex As Exception
            vMsg = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vMsg
    End Function

    ''' <summary>
    ''' Reads one article-season link by company, article and season. The loaded Col is returned, or
    ''' Nothing if ListKey fails, the connection is rejected or something throws.
    ''' </summary>
    Public Function Articulo_x_Temporada_ListKey(
        ByVal pConexion As String,
        ByVal pEmp_Id As Integer,
    pArticulo_Id As String,
        pTemporada_Id As Integer) As TRegArticuloXTemporada
        Dim vRegistros As TRegArticuloXTemporada = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim o As New TArticuloXTemporada(_Transaccion.Conexion)
                o.Col.Emp_Id = pEmp_Id
                o.Col.Articulo_Id = pArticulo_Id
                o.Col.Temporada_Id = pTemporada_Id
                If o.ListKey() Then
                    vRegistros = o.Col
                End If
            End If
        Catch ex As Exception
            vRegistros = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vRegistros
    End Function

    ''' <summary>
    ''' Filtered article-season links as typed records, or Nothing on a rejected connection or
    ''' exception.
    ''' </summary>
    Public Function Articulo_x_Temporada_Lista(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegArticuloXTemporada)
        Dim vLista As List(Of TRegArticuloXTemporada) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim o As New TArticuloXTemporada(_Transaccion.Conexion)
                vLista = o.Lista(pParam)
            End If
        Catch ex As Exception
            vLista = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vLista
    End Function

#End Region '-->Articulo_x_Temporada

#Region "Tipo de gastos de caja"
    ''' <summary>
    ''' Inserts a cash expense type and returns "ID:" plus the TipoGasto_id found in Col after
    ''' Insert, for example "ID:3"; failures return other text, so callers check the prefix.
    ''' </summary>
    Public Function TipoGasto_Insert(
         ByVal pConexion As String,
         ByVal pDatos As TRegTipoGasto) As String
        Dim vMsg As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim o As New TTipoGasto(_Transaccion.Conexion)
                o.Col = pDatos
                If Not o.Insert() Then
                    vMsg = o.MSG_Error
                Else
                    vMsg = "ID:" & o.Col.TipoGasto_id
                End If
            Else
                vMsg = "Conexion invalid!"
            End If

        Catch ex As Exception
            vMsg = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vMsg
    End Function

    ''' <summary>
    ''' Updates an expense type from the caller's full record; an empty string means success.
    ''' </summary>
    Public Function TipoGasto_Update(
           ByVal pConexion As String,
           ByVal pDatos As TRegTipoGasto) As String
        Dim vMsg As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim o As New TTipoGasto(_Transaccion.Conexion)
                o.Col = pDatos
                If Not o.Modify() Then vMsg = o.MSG_Error
            Else
                vMsg = "Conexion invalid!"
            End If

        Catch ex As Exception
            vMsg = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vMsg
    End Function

    ''' <summary>
    ''' Deletes an expense type by company and expense type id, both set on the object's own Col
    ''' before Remove.
    ''' </summary>
    Public Function TipoGasto_Delete(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pTipoGasto_id As Integer) As String
        Dim vMsg As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim o As New TTipoGasto(_Transaccion.Conexion)
                o.Col.Emp_id = pEmp_id
                o.Col.TipoGasto_id = pTipoGasto_id
                If Not o.Remove() Then vMsg = o.MSG_Error
            Else
                vMsg = "Conexion invalid!"
            End If

        Catch ex As Exception
            vMsg = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vMsg
    End Function

    ''' <summary>
    ''' Loads one expense type by company and id; Nothing stands for not found, a rejected
    ''' connection or an exception.
    ''' </summary>
    Public Function TipoGasto_ListKey(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pTipoGasto_id As Integer) As TRegTipoGasto
        Dim vRegistros As TRegTipoGasto = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim o As New TTipoGasto(_Transaccion.Conexion)
                o.Col.Emp_id = pEmp_id
                o.Col.TipoGasto_id = pTipoGasto_id
                If o.ListKey() Then
                    vRegistros = o.Col
                End If
            End If
        Catch ex As Exception
            vRegistros = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vRegistros
    End Function

    ''' <summary>
    ''' There is no Catch here. An exception from ValidarConexion or List reaches the caller instead
    ''' of being turned into an error data set.
    ''' </summary>
    Public Function TipoGasto_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim vResultado As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim o As New TTipoGasto(_Transaccion.Conexion)
                ' List reports success as a Boolean, and only then are the rows read from o.Data;
                ' on False the object's MSG_Error is wrapped by GenereDSError.
                If o.List(pParam) Then
                    vResultado = o.Data
                Else
                    vResultado = GenereDSError(o.MSG_Error)
                End If
            Else
                vResultado = GenereDSError("Conexion invalid!")
            End If
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' Typed-record counterpart of TipoGasto_List: it takes the same filter, but the result is a
    ''' list and every failure collapses to Nothing.
    ''' </summary>
    Public Function TipoGasto_Lista(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegTipoGasto)
        Dim vLista As List(Of TRegTipoGasto) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim o As New TTipoGasto(_Transaccion.Conexion)
                vLista = o.Lista(pParam)
            End If
        Catch ex As Exception
            vLista = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vLista
    End Function
#End Region

#Region "CajaLector"

    ''' <summary>
    ''' Inserts a cash-register reader record; success is an empty string with no id appended,
    ''' unlike the season and expense-type inserts.
    ''' </summary>
    Public Function CajaLector_Insert(
      ByVal pConexion As String,
      ByVal pDatos As TRegCajaLector) As String
        Dim vMsg As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim o As New TCajaLector(_Transaccion.Conexion)
                o.Col = pDatos
                If Not o.Insert() Then
                    vMsg = o.MSG_Error
                Else
                    vMsg = ""
                End If
            Else
                vMsg = "Conexion invalid!"
            End If

        Catch ex As Exception
            vMsg = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vMsg
    End Function

    ''' <summary>
    ''' Updates a reader record from the caller's full record; an empty string means Modify
    ''' succeeded.
    ''' </summary>
    Public Function CajaLector_Update(
           ByVal pConexion As String,
           ByVal pDatos As TRegCajaLector) As String
        Dim vMsg As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim o As New TCajaLector(_Transaccion.Conexion)
                o.Col = pDatos
                If Not o.Modify() Then vMsg = o.MSG_Error
            Else
                vMsg = "Conexion invalid!"
            End If

        Catch ex As Exception
            vMsg = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vMsg
    End Function

    ''' <summary>
    ''' Deletes a reader by the Emp_Id, Suc_Id and Caja_Id key, written into Col before Remove.
    ''' </summary>
    Public Function CajaLector_Delete(
        ByVal pConexion As String,
        ByVal pEmp_Id As Integer,
    pSuc_Id As Integer,
        pCaja_Id As Integer) As String
        Dim vMsg As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim o As New TCajaLector(_Transaccion.Conexion)
                o.Col.Emp_Id = pEmp_Id
                o.Col.Suc_Id = pSuc_Id
                o.Col.Caja_Id = pCaja_Id
                If Not o.Remove() Then vMsg = o.MSG_Error

            Else
                vMsg = "Conexion invalid!"
            End If

        Catch ex As Exception
            vMsg = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vMsg
    End Function

    ''' <summary>
    ''' Loads the reader for the Emp_Id, Suc_Id and Caja_Id key; Nothing comes back when ListKey
    ''' fails, the connection is rejected or an exception occurs.
    ''' </summary>
    Public Function CajaLector_ListKey(
        ByVal pConexion As String,
        ByVal pEmp_Id As Integer,
    pSuc_Id As Integer,
        pCaja_Id As Integer) As TRegCajaLector
        Dim vRegistros As TRegCajaLector = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim o As New TCajaLector(_Transaccion.Conexion)
                o.Col.Emp_Id = pEmp_Id
                o.Col.Suc_Id = pSuc_Id
                o.Col.Caja_Id = pCaja_Id
                If o.ListKey() Then
                    vRegistros = o.Col
                End If
            End If
        Catch ex As Exception
            vRegistros = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vRegistros
    End Function

    ''' <summary>
    ''' Lists readers as a DataSet: o.Data on success, otherwise a set from GenereDSError carrying
    ''' MSG_Error, the connection message or the exception text. This method does catch exceptions,
    ''' unlike TipoGasto_List.
    ''' </summary>
    Public Function CajaLector_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim vDS As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim o As New TCajaLector(_Transaccion.Conexion)
                If o.List(pParam) Then
                    vDS = o.Data
                Else
                    vDS = GenereDSError(o.MSG_Error)
                End If
            Else
                vDS = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            vDS = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vDS
    End Function

#End Region

#Region "CajaResolucion"

    ''' <summary>
    ''' Inserts a cash-register resolution and returns "ID:" plus Detalle_Id as held in Col after
    ''' Insert, for example "ID:45"; any other non-empty text is an error.
    ''' </summary>
    Public Function CajaResolucion_Insert(
      ByVal pConexion As String,
      ByVal pDatos As TRegCajaResolucion) As String
        Dim vMsg As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim o As New TCajaResolucion(_Transaccion.Conexion)
                o.Col = pDatos
                If Not o.Insert() Then
                    vMsg = o.MSG_Error
                Else
                    vMsg = "ID:" & o.Col.Detalle_Id
                End If
            Else
                vMsg = "Conexion invalid!"
            End If

        Catch ex As Exception
            vMsg = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vMsg
    End Function


#End Region
End Class
