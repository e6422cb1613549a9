' Exposes catalog operations for branch indicators and notifications, dashboards, cash-box
' analysis, dispatch centers, warehouses, mobile print logs and characteristic groups. Most
' methods check the connection key with ValidarConexion, build a data-access object on the shared
' _Transaccion.Conexion, delegate one call to it and turn the outcome into a return value. Each
' method closes that shared connection in its Finally block, so every call leaves it closed
' whichever branch ran. Return conventions differ by method: string methods return "" on success
' or error text; inserts return an "ID:" prefix; lookups return Nothing, an empty list or a list
' holding one error record.
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports Newtonsoft.Json
Imports WELVAVEX.SAP
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.RECURSOS
Imports WELVAVEX.Compras
Imports WELVAVEX.Inventario
Imports System.Web
Imports Welvavex.Parametros
Imports WELVAVEX.PlanLealtad
Imports WELVAVEX.Reportes
Imports WELVAVEX.InterfazContaBDDiferente
Imports WELVAVEX.Seguridad
Imports WELVAVEX.InterfazCedi
Imports WELVAVEX.Comunicacion
Imports WELVAVEX.Indicadores
Imports WELVAVEX.Dashboard
Imports WELVAVEX.ChatBot
Imports WELVAVEX.InterfazConta
Imports WELVAVEX.Facturacion.LDTools
Imports WELVAVEX.Dashboard.LDTools


Partial Public Class TCatalogo
    Inherits TControlBusiness


    ''' <summary>
    ''' Has three outcomes: the rows from Tb.Lista for pTipo; a one-item list whose only record
    ''' carries MensajeError when the lookup returns Nothing or the key is rejected; or Nothing when
    ''' an exception is thrown. Callers must check for Nothing and for a MensajeError record before
    ''' treating the items as data.
    ''' </summary>
    Public Function SucursalIndicadorControl_Lista(pConexion As String, ByVal pTipo As String) As List(Of TRegSucursalIndicadorControl)

        Dim DatosResultado As List(Of TRegSucursalIndicadorControl) = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim Tb As New WELVAVEX.Indicadores.TSucursalIndicadorControl(_Transaccion.Conexion)
                DatosResultado = Tb.Lista(pTipo)
                ' Tb.Lista reports failure by returning Nothing, so its MSG_Error text is wrapped
                ' in a placeholder record and the caller gets the reason instead of a null list.
                If DatosResultado Is Nothing Then
                    DatosResultado = New List(Of TRegSucursalIndicadorControl)
                    Dim Temporal = New TRegSucursalIndicadorControl With {.MensajeError = Tb.MSG_Error}
                    DatosResultado.Add(Temporal)
                End If
            Else
                ' An invalid key is reported the same way as a failed lookup: a single record
                ' carrying the message, not Nothing.
                DatosResultado = New List(Of TRegSucursalIndicadorControl)
                Dim Temporal = New TRegSucursalIndicadorControl With {.MensajeError = "Conexión inválida"}
                DatosResultado.Add(Temporal)
            End If

        Catch ex As Exception
            ' The exception text is dropped here, so this path is the only one that returns
            ' Nothing.
            DatosResultado = Nothing
        Finally
            ' Finally also runs on the invalid-key branch, so Close is called even when
            ' ValidarConexion returned False.
            _Transaccion.Conexion.Close()
        End Try

        Return DatosResultado

    End Function
    ''' <summary>
    ''' An empty string means Modify succeeded. Otherwise the text is Tb.MSG_Error, the fixed
    ''' invalid-connection message or the exception message, so any non-empty result is a failure.
    ''' </summary>
    Public Function Modificar_Notificaciones_Control(pConexion As String, ByVal pDatos As TRegSucursalIndicadorControl) As String
        Dim Resultado As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim Tb As New WELVAVEX.Indicadores.TSucursalIndicadorControl(_Transaccion.Conexion)
                ' The whole caller record becomes Tb.Col, so Modify works from every field of
                ' pDatos as it arrives.
                Tb.Col = pDatos
                If Not Tb.Modify() Then
                    Resultado = Tb.MSG_Error
                End If
            Else
                Resultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            Resultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Resultado
    End Function
    ''' <summary>
    ''' Uses the same three-outcome pattern as SucursalIndicadorControl_Lista, but reads through
    ''' ListaTipo, and the placeholder record is a TRegSucursalIndicadorNotificacion.
    ''' </summary>
    Public Function SucIndNotificacion_ListaTipo(pConexion As String, ByVal pTipo As String) As List(Of TRegSucursalIndicadorNotificacion)
        Dim DatosResultado As List(Of TRegSucursalIndicadorNotificacion) = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim Tb As New TSucursalIndicadorNotificacion(_Transaccion.Conexion)
                DatosResultado = Tb.ListaTipo(pTipo)
                If DatosResultado Is Nothing Then
                    DatosResultado = New List(Of TRegSucursalIndicadorNotificacion)
                    Dim ErrorTemporal = New TRegSucursalIndicadorNotificacion With {.MensajeError = Tb.MSG_Error}
                    DatosResultado.Add(ErrorTemporal)
                End If
            Else
                DatosResultado = New List(Of TRegSucursalIndicadorNotificacion)
                Dim ErrorTemporal = New TRegSucursalIndicadorNotificacion With {.MensajeError = "Conexión inválida"}
                DatosResultado.Add(ErrorTemporal)
            End If

        Catch ex As Exception
            DatosResultado = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return DatosResultado

    End Function

    ''' <summary>
    ''' On success the result is "ID:" followed by the new id. For example, if Insert leaves Col.Id
    ''' at 57, the caller receives "ID:57". Errors also come back as plain text, so callers tell the
    ''' two apart by the prefix.
    ''' </summary>
    Public Function SucIndNotificacion_Insert(pConexion As String, ByVal pDatos As TRegSucursalIndicadorNotificacion) As String
        Dim Resultado As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim Tb As New TSucursalIndicadorNotificacion(_Transaccion.Conexion)
                Tb.Col = pDatos
                If Not Tb.Insert() Then
                    Resultado = Tb.MSG_Error
                Else
                    ' The id is read from Tb.Col after Insert returns, so it is whatever value
                    ' Insert left in Col.
                    Resultado = "ID:" & Tb.Col.Id
                End If
            Else
                Resultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            Resultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Resultado
    End Function

    ''' <summary>
    ''' The row is identified by two values, the notification Id and its Indicador_Id. Both are
    ''' written onto the Col that Tb already holds rather than onto a caller-supplied record.
    ''' </summary>
    Public Function SucIndNotificacion_Delete(pConexion As String, ByVal pId As Integer, pIndicadorId As Integer) As String
        Dim Resultado As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim Tb As New TSucursalIndicadorNotificacion(_Transaccion.Conexion)
                ' Col is never assigned here, so these writes depend on the
                ' TSucursalIndicadorNotificacion constructor leaving Col set. If it is Nothing,
                ' the exception is caught and its message is returned.
                Tb.Col.Id = pId
                Tb.Col.Indicador_Id = pIndicadorId
                If Not Tb.Remove() Then
                    Resultado = Tb.MSG_Error
                End If
            Else
                Resultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            Resultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Resultado
    End Function

    ''' <summary>
    ''' Hands the branch parameter record to TParametrosSucursal as Param and calls
    ''' GuardarDashboardEstado. As with the other string methods, "" means the save succeeded.
    ''' </summary>
    Public Function ParametroSucursal_GuardarDashboardEstado(pConexion As String, ByVal pDatos As TRegParamSucursal) As String
        Dim Resultado As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Tb As New TParametrosSucursal(_Transaccion.Conexion)
                Tb.Param = pDatos
                If Not Tb.GuardarDashboardEstado() Then
                    Resultado = Tb.MSG_Error
                End If
            Else
                Resultado = "Conexion invalid!"
            End If

        Catch ex As Exception
            Resultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Resultado
    End Function
    ''' <summary>
    ''' The result starts as an empty list. A rejected key therefore returns an empty list with no
    ''' error record, which looks the same as a filter with no matches; only an exception yields
    ''' Nothing.
    ''' </summary>
    Public Function Dashboard_Sucursal_List_All(pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegSucursalDashBoard)
        Dim TablaResp As New List(Of TRegSucursalDashBoard)
        Try
            If ValidarConexion(pConexion) Then
                Dim Tb As New TSucursalDashBoard(_Transaccion.Conexion)
                ' Whatever Lista returns replaces the empty starting list, including Nothing if
                ' Lista itself returns Nothing.
                TablaResp = Tb.Lista(pParam)

            End If

        Catch ex As Exception
            TablaResp = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return TablaResp
    End Function

    ''' <summary>
    ''' Follows the same convention as Dashboard_Sucursal_List_All: an empty list for a rejected
    ''' key, Nothing on an exception, otherwise the detail rows Lista builds from pParam.
    ''' </summary>
    Public Function Dashboard_Sucursal_Detalle(pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegSucursalDashBoardDetalle)
        Dim TablaResp As New List(Of TRegSucursalDashBoardDetalle)

        Try
            If ValidarConexion(pConexion) Then
                Dim Tb As New TSucursalDashBoardDetalle(_Transaccion.Conexion)
                TablaResp = Tb.Lista(pParam)
            End If

        Catch ex As Exception
            TablaResp = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return TablaResp
    End Function
    ''' <summary>
    ''' Takes no connection key and reads the general parameters through
    ''' ParametroGeneral_List_Dashboard_App. It returns the store dashboard URL, or "" when the
    ''' parameters are Nothing or the URL is empty.
    ''' </summary>
    Public Function Site_DashBoard_Sucursal_Url() As String
        Dim vResp As String = ""

        Try
            Dim RegPrmGen As New TRegParamGenerales
            ' The instance created on the line above is replaced at once by this result, so the
            ' Nothing check below tests what the call returned.
            RegPrmGen = ParametroGeneral_List_Dashboard_App()
            If Not IsNothing(RegPrmGen) Then
                If Not String.IsNullOrEmpty(RegPrmGen.URL_SITE_DASHBOARD_TIENDA) Then
                    vResp = RegPrmGen.URL_SITE_DASHBOARD_TIENDA
                End If
            End If
        Catch ex As Exception
            ' On failure the text starts with "Error: ", and callers can only tell it from a URL
            ' by that prefix.
            vResp = "Error: " & ex.Message.ToString
        Finally
            ' The shared connection is closed here as well, even though this method does not
            ' validate a key itself.
            _Transaccion.Conexion.Close()
        End Try

        Return vResp
    End Function
    ''' <summary>
    ''' Mirrors ParametroSucursal_GuardarDashboardEstado for the chain-level record through
    ''' TParametrosCadena. The rejected-key text differs ("Conexion invalida"), so callers should
    ''' test for a non-empty result rather than match a message.
    ''' </summary>
    Public Function Parametro_Cadena_GuardarDashboardEstado(pConexion As String, ByVal pDatos As TRegParamCadena) As String
        Dim Resultado As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Tb As New TParametrosCadena(_Transaccion.Conexion)
                Tb.Param = pDatos
                If Not Tb.GuardarDashboardEstado() Then
                    Resultado = Tb.MSG_Error
                End If
            Else
                Resultado = "Conexion invalida"
            End If
        Catch ex As Exception
            Resultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Resultado
    End Function
    ''' <summary>
    ''' -1 is the sentinel for both a rejected key and an exception, because Resultado starts at -1
    ''' and only the successful call overwrites it. Any other value is the count from
    ''' ObtenerConteoAnalisisCajasOnLine for that company and analysis type.
    ''' </summary>
    Public Function AnalisisCajasOnLine_ObtenerConteo(pConexion As String, pEmpresaId As Integer, ByVal pTipoAnalisis As TTipoAnalisisCajas) As Integer
        Dim Resultado As Integer = -1

        Try
            If ValidarConexion(pConexion) Then
                Dim Tb As New TAnalisisCajasOnLine(_Transaccion.Conexion)
                Resultado = Tb.ObtenerConteoAnalisisCajasOnLine(pEmpresaId, pTipoAnalisis)
            End If
        Catch ex As Exception
            Resultado = -1
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Resultado
    End Function
    ''' <summary>
    ''' Returns Nothing both for a rejected key and for an exception, so callers cannot tell these
    ''' cases apart. Otherwise it returns the list built for the company, analysis type and user.
    ''' </summary>
    Public Function AnalisisCajasOnLine_ObtenerAnalisis(pConexion As String, ByVal pEmpresaId As Integer, ByVal pTipoAnalisis As TTipoAnalisisCajas, pUsuario_Id As Integer) As List(Of TRegAnalisisCajasOnLine)
        Dim ListaAnalisis As List(Of TRegAnalisisCajasOnLine) = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim Tb As New TAnalisisCajasOnLine(_Transaccion.Conexion)
                ListaAnalisis = Tb.ObtenerAnalisisCajasOnLine(pEmpresaId, pTipoAnalisis, pUsuario_Id)
            End If
        Catch ex As Exception
            ListaAnalisis = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return ListaAnalisis
    End Function
    ''' <summary>
    ''' pllave is passed to ValidarConexion like pConexion elsewhere. A rejected key or an exception
    ''' leaves the result as Nothing; otherwise it returns Lista_Web's dispatch centers for the
    ''' company and branch.
    ''' </summary>
    Public Function Despacho_Lista_Web(ByVal pllave As String, ByVal pEmp_Id As Integer, pSuc_Id As Integer) As List(Of TRegCentroDespacho)
        Dim despacholista As List(Of TRegCentroDespacho) = Nothing
        Try
            If ValidarConexion(pllave) Then
                Dim despacholistar = New TCentroDespacho(_Transaccion.Conexion)
                despacholista = despacholistar.Lista_Web(pEmp_Id, pSuc_Id)
            End If
        Catch ex As Exception
            despacholista = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return despacholista
    End Function

    ''' <summary>
    ''' Looks up one dispatch center by the composite key of company, branch and center id, all
    ''' written onto Tb.Col. Only when ListKey returns True is Col returned; a missing row, a
    ''' rejected key or an exception all give Nothing.
    ''' </summary>
    Public Function Centro_Despacho_ListKey(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCentro_Id As Long) As TRegCentroDespacho
        Dim Dato As TRegCentroDespacho = Nothing
        Try

            If ValidarConexion(pConexion) Then
                Dim Tb As New TCentroDespacho(_Transaccion.Conexion)
                Tb.Col.Emp_Id = pEmp_Id
                Tb.Col.Suc_Id = pSuc_Id
                Tb.Col.Centro_Id = pCentro_Id
                If Tb.ListKey() Then
                    ' The returned object is the Col instance that Tb loaded, not a separate copy.
                    Dato = Tb.Col
                End If
            End If
        Catch ex As Exception
            Dato = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Dato

    End Function
    ''' <summary>
    ''' Uses the same pattern as Despacho_Lista_Web, but lists warehouses through
    ''' TBodega.ListarBodegas_Web. Nothing stands for both a rejected key and an exception.
    ''' </summary>
    Public Function Bodega_Lista_Web(pllave As String, ByVal pEmp_Id As Integer, pSuc_Id As Integer) As List(Of TRegBodega)
        Dim bodegalista As List(Of TRegBodega) = Nothing
        Try
            If ValidarConexion(pllave) Then
                Dim bodegalista1 = New TBodega(_Transaccion.Conexion)
                bodegalista = bodegalista1.ListarBodegas_Web(pEmp_Id, pSuc_Id)
            End If
        Catch ex As Exception
            bodegalista = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return bodegalista
    End Function

    ''' <summary>
    ''' Builds the lookup key from the filter: Empresa goes to Emp_Id, Sucursal to Suc_Id and
    ''' CentroDespacho to Centro_Id. The record is returned only when ListKey returns True.
    ''' </summary>
    Public Function Bitacora_Impresion_Movil_ListKey(pConexion As String, ByVal pParam As ParamFilter) As TRegBitacoraImpresionMovil
        Dim Dato As TRegBitacoraImpresionMovil = Nothing
        Try

            If ValidarConexion(pConexion) Then
                Dim Tb As New TBitacoraImpresionMovil(_Transaccion.Conexion)
                Tb.Col.Emp_Id = pParam.Empresa
                Tb.Col.Suc_Id = pParam.Sucursal
                Tb.Col.Centro_Id = pParam.CentroDespacho
                ' The filter's Activo value is stored in Col.Resultado before ListKey runs, so
                ' anything ListKey reads from Resultado comes from Activo.
                Tb.Col.Resultado = pParam.Activo
                If Tb.ListKey() Then
                    Dato = Tb.Col
                End If
            End If
        Catch ex As Exception
            Dato = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Dato
    End Function
    ''' <summary>
    ''' Although the query goes through TArticulo, the result type is the mobile print-log record
    ''' list that Lista_Articulo_Web returns. Nothing means either a rejected key or an exception.
    ''' </summary>
    Public Function Articulo_Lista_Web(pllave As String, ByVal pParam As ParamFilter) As List(Of TRegBitacoraImpresionMovil)
        Dim articulolista As List(Of TRegBitacoraImpresionMovil) = Nothing

        Try
            If ValidarConexion(pllave) Then
                Dim articulolista1 = New TArticulo(_Transaccion.Conexion)
                articulolista = articulolista1.Lista_Articulo_Web(pParam)
            End If
        Catch ex As Exception
            articulolista = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return articulolista
    End Function
    ''' <summary>
    ''' The whole filter goes to Insertar_Bitacora_ConsultaArticuloMovil unchanged. Unlike the
    ''' record inserts, success returns "" and no new id.
    ''' </summary>
    Public Function Bitacora_ConsultaArticuloMovil_Insert(pConexion As String, ByVal pParam As ParamFilter) As String
        Dim Resultado As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim Tb As New TBitacoraImpresionMovil(_Transaccion.Conexion)
                If Not Tb.Insertar_Bitacora_ConsultaArticuloMovil(pParam) Then
                    Resultado = Tb.MSG_Error
                End If
            Else
                Resultado = "Conexion invalida!"
            End If
        Catch ex As Exception
            Resultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Resultado
    End Function
    ''' <summary>
    ''' Hands the filter to ModificarAxC_Inactivo on the print-log object. An empty string means the
    ''' update reported success; any other text is the failure reason.
    ''' </summary>
    Public Function Inactivar_Compra_Impresion_Movil(pConexion As String, pParam As ParamFilter) As String
        Dim Resultado As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim Tb As New TBitacoraImpresionMovil(_Transaccion.Conexion)
                If Not Tb.ModificarAxC_Inactivo(pParam) Then
                    Resultado = Tb.MSG_Error
                End If
            Else
                Resultado = "Conexion invalida!"
            End If
        Catch ex As Exception
            Resultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Resultado
    End Function
    ''' <summary>
    ''' Uses the same insert convention as SucIndNotificacion_Insert: "ID:" plus the id left in
    ''' Tb.Col.Id on success, otherwise the error text.
    ''' </summary>
    Public Function CaracteristicaGrupo_Insert(pConexion As String, ByVal pDatos As TRegCaracteristicaGrupo) As String
        Dim Resultado As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim Tb As New TCaracteristicaGrupo(_Transaccion.Conexion)
                Tb.Col = pDatos
                If Not Tb.Insert() Then
                    Resultado = Tb.MSG_Error
                Else
                    Resultado = "ID:" & Tb.Col.Id
                End If
            Else
                Resultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            Resultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Resultado
    End Function

    ''' <summary>
    ''' Replaces Tb.Col with the caller's group record and calls Modify. An empty string means the
    ''' update succeeded.
    ''' </summary>
    Public Function CaracteristicaGrupo_Update(pConexion As String, ByVal pDatos As TRegCaracteristicaGrupo) As String
        Dim Resultado As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim Tb As New TCaracteristicaGrupo(_Transaccion.Conexion)
                Tb.Col = pDatos
                If Not Tb.Modify() Then
                    Resultado = Tb.MSG_Error
                End If
            Else
                Resultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            Resultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Resultado
    End Function
    ''' <summary>
    ''' Removal is keyed only by the group id written onto Tb.Col, so the Col created by the
    ''' TCaracteristicaGrupo constructor must exist.
    ''' </summary>
    Public Function CaracteristicaGrupo_Delete(pConexion As String, ByVal pGrupoId As Integer) As String
        Dim Resultado As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim Tb As New TCaracteristicaGrupo(_Transaccion.Conexion)
                Tb.Col.Id = pGrupoId
                If Not Tb.Remove() Then
                    Resultado = Tb.MSG_Error
                End If
            Else
                Resultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            Resultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Resultado
    End Function

    ''' <summary>
    ''' Returns the group record only when ListKey finds it. A missing id, a rejected key or an
    ''' exception all give Nothing.
    ''' </summary>
    Public Function CaracteristicaGrupo_ListKey(pConexion As String, ByVal pGrupoId As Integer) As TRegCaracteristicaGrupo
        Dim TbTem As TRegCaracteristicaGrupo = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim Tb As New TCaracteristicaGrupo(_Transaccion.Conexion)
                Tb.Col.Id = pGrupoId
                If Tb.ListKey() Then
                    TbTem = Tb.Col
                End If
            End If

        Catch ex As Exception
            TbTem = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return TbTem
    End Function

    ''' <summary>
    ''' Returns Lista's result for the filter, or Nothing for a rejected key or an exception. Unlike
    ''' the dashboard lists, there is no empty-list fallback.
    ''' </summary>
    Public Function CaracteristicaGrupo_Lista(pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegCaracteristicaGrupo)
        Dim TbList As List(Of TRegCaracteristicaGrupo) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Tb As New TCaracteristicaGrupo(_Transaccion.Conexion)
                TbList = Tb.Lista(pParam)
            End If

        Catch ex As Exception
            TbList = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return TbList
    End Function
    ''' <summary>
    ''' Passes the full record to Modify_Imagen rather than Modify, so the image change goes through
    ''' its own data-access call and uses the same "" success convention.
    ''' </summary>
    Public Function CaracteristicaGrupo_Update_Imagen(pConexion As String, ByVal pDatos As TRegCaracteristicaGrupo) As String
        Dim Resultado As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim Tb As New TCaracteristicaGrupo(_Transaccion.Conexion)
                Tb.Col = pDatos
                If Not Tb.Modify_Imagen() Then
                    Resultado = Tb.MSG_Error
                End If
            Else
                Resultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            Resultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Resultado
    End Function

    ''' <summary>
    ''' Hands the group record to Subir_Nivel. How the level changes, and against which neighbouring
    ''' groups, is decided inside TCaracteristicaGrupo; this method only reports Tb.MSG_Error when
    ''' Subir_Nivel returns False.
    ''' </summary>
    Public Function CaracteristicaGrupo_Subir_Nivel(pConexion As String, ByVal pDatos As TRegCaracteristicaGrupo) As String
        Dim Resultado As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim Tb As New TCaracteristicaGrupo(_Transaccion.Conexion)
                Tb.Col = pDatos
                If Not Tb.Subir_Nivel() Then
                    Resultado = Tb.MSG_Error
                End If
            Else
                Resultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            Resultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Resultado
    End Function

    ''' <summary>
    ''' Counterpart of CaracteristicaGrupo_Subir_Nivel that calls Bajar_Nivel, with the same error
    ''' and connection handling.
    ''' </summary>
    Public Function CaracteristicaGrupo_Bajar_Nivel(pConexion As String, ByVal pDatos As TRegCaracteristicaGrupo) As String
        Dim Resultado As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim Tb As New TCaracteristicaGrupo(_Transaccion.Conexion)
                Tb.Col = pDatos
                If Not Tb.Bajar_Nivel() Then
                    Resultado = Tb.MSG_Error
                End If
            Else
                Resultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            Resultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Resultado
    End Function
    ''' <summary>
    ''' Uses the insert convention again for subgroups: success returns "ID:" followed by the id
    ''' Insert leaves in Tb.Col.Id.
    ''' </summary>
    Public Function CaracteristicaSubGrupo_Insert(pConexion As String, ByVal pDatos As TRegCaracteristicaSubGrupo) As String
        Dim Resultado As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim Tb As New TCaracteristicaSubGrupo(_Transaccion.Conexion)
                Tb.Col = pDatos
                If Not Tb.Insert() Then
                    Resultado = Tb.MSG_Error
                Else
                    Resultado = "ID:" & Tb.Col.Id
                End If
            Else
                Resultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            Resultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Resultado
    End Function

    ''' <summary>
    ''' Sends every field of the caller's subgroup record to Modify. An empty string means success;
    ''' any other text is the failure reason.
    ''' </summary>
    Public Function CaracteristicaSubGrupo_Update(pConexion As String, ByVal pDatos As TRegCaracteristicaSubGrupo) As String
        Dim Resultado As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim Tb As New TCaracteristicaSubGrupo(_Transaccion.Conexion)
                Tb.Col = pDatos
                If Not Tb.Modify() Then
                    Resultado = Tb.MSG_Error
                End If
            Else
                Resultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            Resultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Resultado
    End Function

    ''' <summary>
    ''' Deletes by subgroup id alone, set on the Col the TCaracteristicaSubGrupo constructor
    ''' provides.
    ''' </summary>
    Public Function CaracteristicaSubGrupo_Delete(pConexion As String, ByVal pSubGrupoId As Integer) As String
        Dim Resultado As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim Tb As New TCaracteristicaSubGrupo(_Transaccion.Conexion)
                Tb.Col.Id = pSubGrupoId
                If Not Tb.Remove() Then
                    Resultado = Tb.MSG_Error
                End If
            Else
                Resultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            Resultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Resultado
    End Function

    ''' <summary>
    ''' Returns the subgroup that ListKey loads into Tb.Col, or Nothing when the id is not found,
    ''' the key is rejected or an exception is thrown.
    ''' </summary>
    Public Function CaracteristicaSubGrupo_ListKey(pConexion As String, ByVal pSubGrupoId As Integer) As TRegCaracteristicaSubGrupo
        Dim TbTem As TRegCaracteristicaSubGrupo = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim Tb As New TCaracteristicaSubGrupo(_Transaccion.Conexion)
                Tb.Col.Id = pSubGrupoId
                If Tb.ListKey() Then
                    TbTem = Tb.Col
                End If
            End If

        Catch ex As Exception
            TbTem = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return TbTem
    End Function
End Class
