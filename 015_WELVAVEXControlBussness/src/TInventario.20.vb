' These methods wrap data-access objects for cash-register closings and for inventory labels,
' dispatch users, dispatch times and THablador documents. Each one checks the connection string
' with ValidarConexion, builds one object on the shared _Transaccion.Conexion, loads its Col
' fields or passes a ParamFilter, and runs a single query or write. Every method closes that
' connection in its Finally block, even after an invalid connection or an exception, so no
' connection stays open between calls. Failures are reported in different ways: DataSet methods
' return Nothing or an error DataSet from GenereDSError, list and table methods return Nothing,
' and the insert and delete methods return message strings.
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Compras
Imports WELVAVEX.Inventario
Imports WELVAVEX.Inventario.DatosComunes
Imports WELVAVEX.Seguridad
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Facturacion
Imports WELVAVEX.Reportes

Imports Newtonsoft

Partial Public Class TInventario
    Inherits TControlBusiness

#Region "Cierre de Cajas"
    ''' <summary>
    ''' Returns the monthly Z-closing header for a register. When pCierre_id is 0, the query filters
    ''' on today's date instead of a closing id. The method returns oDatos.Data when
    ''' ListKey_CierreZMensual succeeds and Nothing when it reports False. On an exception it
    ''' returns an error DataSet, so callers must tell that DataSet apart from real data.
    ''' </summary>
    Public Function OperacionCajaCierreZMensual_ListKey(pConexion As String, pEmp_id As Integer,
                                            pSuc_id As Integer, pCaja_id As Integer,
                                            pCierre_id As Integer) As DataSet

        ' Setting the result first means the Exit Try below, taken on an invalid connection,
        ' returns Nothing.
        OperacionCajaCierreZMensual_ListKey = Nothing
        Try
            If Me.ValidarConexion(pConexion) = False Then
                ' Exit Try still runs the Finally block, so the connection is closed on this path
                ' too.
                Exit Try
            End If
            Dim oDatos As New TOperacionCaja(_Transaccion.Conexion)
            oDatos.Col.Emp_id = pEmp_id
            oDatos.Col.Suc_id = pSuc_id
            oDatos.Col.Caja_id = pCaja_id

            ' When pCierre_id is 0, today's date replaces the id as the key. For example, a call
            ' at 15:30 gives that same day at 00:00, because formatting to year/month/day and
            ' converting back with CDate drops the time.
            If pCierre_id = 0 Then
                oDatos.Col.Fecha_Cierre = CDate(Now.ToString("yyyy/MM/dd"))
            Else
                ' When an id is given, Fecha_Cierre is left unset and only Cierre_id identifies
                ' the closing.
                oDatos.Col.Cierre_id = pCierre_id
            End If

            If oDatos.ListKey_CierreZMensual = True Then
                OperacionCajaCierreZMensual_ListKey = oDatos.Data
            Else
                OperacionCajaCierreZMensual_ListKey = Nothing
            End If

        Catch ex As Exception
            OperacionCajaCierreZMensual_ListKey = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns the card breakdown for one monthly Z closing. Unlike the header method, it passes
    ''' pCierre_id as given, so 0 gets no fallback to today's date. The return values for success, a
    ''' False result and an exception match the header method.
    ''' </summary>
    Public Function OperacionCajaCierreZMensual_Tarjeta(pConexion As String, pEmp_id As Integer,
                                            pSuc_id As Integer, pCaja_id As Integer,
                                            pCierre_id As Integer) As DataSet

        OperacionCajaCierreZMensual_Tarjeta = Nothing
        Try
            If Me.ValidarConexion(pConexion) = False Then
                Exit Try
            End If
            Dim oDatos As New TOperacionCaja(_Transaccion.Conexion)
            oDatos.Col.Emp_id = pEmp_id
            oDatos.Col.Suc_id = pSuc_id
            oDatos.Col.Caja_id = pCaja_id
            oDatos.Col.Cierre_id = pCierre_id

            If oDatos.ListTarjeta_CierreZMensual = True Then
                OperacionCajaCierreZMensual_Tarjeta = oDatos.Data
            Else
                OperacionCajaCierreZMensual_Tarjeta = Nothing
            End If

        Catch ex As Exception
            OperacionCajaCierreZMensual_Tarjeta = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns the bank breakdown for a monthly Z closing. It keys on the same fields and handles
    ''' results the same way as the card method.
    ''' </summary>
    Public Function OperacionCajaCierreZMensual_Banco(pConexion As String, pEmp_id As Integer,
                                            pSuc_id As Integer, pCaja_id As Integer,
                                            pCierre_id As Integer) As DataSet

        OperacionCajaCierreZMensual_Banco = Nothing
        Try
            If Me.ValidarConexion(pConexion) = False Then
                Exit Try
            End If
            Dim oDatos As New TOperacionCaja(_Transaccion.Conexion)
            oDatos.Col.Emp_id = pEmp_id
            oDatos.Col.Suc_id = pSuc_id
            oDatos.Col.Caja_id = pCaja_id
            oDatos.Col.Cierre_id = pCierre_id

            If oDatos.ListBanco_CierreZMensual = True Then
                OperacionCajaCierreZMensual_Banco = oDatos.Data
            Else
                OperacionCajaCierreZMensual_Banco = Nothing
            End If

        Catch ex As Exception
            OperacionCajaCierreZMensual_Banco = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Reports whether the register described by pParam has a pending open or hold. An invalid
    ''' connection, a False result from CajaPendienteOpenHold and an exception all return False, so
    ''' a False result alone does not show whether the check ran.
    ''' </summary>
    Public Function OperacionCaja_CajaOpenHold(pConexion As String, pParam As ParamFilter) As Boolean
        OperacionCaja_CajaOpenHold = False
        Try
            If ValidarConexion(pConexion) = False Then Exit Try
            Dim oManager As New TOperacionCaja(_Transaccion.Conexion)
            If (oManager.CajaPendienteOpenHold(pParam) = True) Then OperacionCaja_CajaOpenHold = True
        Catch ex As Exception
            OperacionCaja_CajaOpenHold = False
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Lists X closings. The ParamFilter goes straight to ObtenerCierres_X and no Col fields are
    ''' set. The method returns Data on success, Nothing when the query reports False, and an error
    ''' DataSet on an exception.
    ''' </summary>
    Public Function OperacionCaja_ObtieneCierres_X(pConexion As String, pParam As ParamFilter) As DataSet
        OperacionCaja_ObtieneCierres_X = Nothing
        Try
            If ValidarConexion(pConexion) = False Then Exit Try

            Dim oManager As New TOperacionCaja(_Transaccion.Conexion)

            If (oManager.ObtenerCierres_X(pParam) = True) Then
                OperacionCaja_ObtieneCierres_X = oManager.Data
            Else
                OperacionCaja_ObtieneCierres_X = Nothing
            End If
        Catch ex As Exception
            OperacionCaja_ObtieneCierres_X = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Lists Z closings for the filter. Results and errors are handled as in the X-closing method.
    ''' </summary>
    Public Function OperacionCaja_ObtieneCierres_Z(pConexion As String, pParam As ParamFilter) As DataSet
        OperacionCaja_ObtieneCierres_Z = Nothing
        Try
            If ValidarConexion(pConexion) = False Then Exit Try

            Dim oManager As New TOperacionCaja(_Transaccion.Conexion)

            If (oManager.ObtenerCierres_Z(pParam) = True) Then
                OperacionCaja_ObtieneCierres_Z = oManager.Data
            Else
                OperacionCaja_ObtieneCierres_Z = Nothing
            End If
        Catch ex As Exception
            OperacionCaja_ObtieneCierres_Z = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Lists monthly Z closings for the filter, with the same handling of results and errors as the
    ''' other closing lists.
    ''' </summary>
    Public Function OperacionCaja_ObtieneCierres_Z_Mensual(pConexion As String, pParam As ParamFilter) As DataSet
        OperacionCaja_ObtieneCierres_Z_Mensual = Nothing
        Try
            If ValidarConexion(pConexion) = False Then Exit Try

            Dim oManager As New TOperacionCaja(_Transaccion.Conexion)

            If (oManager.ObtenerCierres_Z_Mensual(pParam) = True) Then
                OperacionCaja_ObtieneCierres_Z_Mensual = oManager.Data
            Else
                OperacionCaja_ObtieneCierres_Z_Mensual = Nothing
            End If
        Catch ex As Exception
            OperacionCaja_ObtieneCierres_Z_Mensual = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Starts as True, the opposite default from OperacionCaja_CajaOpenHold. An invalid connection
    ''' or an exception therefore reports a pending Z closing. The result is False only when
    ''' PendienteCierreZ runs and returns False.
    ''' </summary>
    Public Function OperacionCaja_PendienteCierreZ(pConexion As String, pParam As ParamFilter) As Boolean
        OperacionCaja_PendienteCierreZ = True
        Try
            If (ValidarConexion(pConexion) = True) Then
                Dim oDatos As New TOperacionCaja(_Transaccion.Conexion)

                ' Only the company, branch and register from pParam are copied into Col. No other
                ' filter fields reach PendienteCierreZ.
                oDatos.Col.Emp_id = pParam.Empresa
                oDatos.Col.Suc_id = pParam.Sucursal
                oDatos.Col.Caja_id = pParam.Caja

                If oDatos.PendienteCierreZ() = True Then
                    OperacionCaja_PendienteCierreZ = True
                Else
                    OperacionCaja_PendienteCierreZ = False
                End If
            End If
        Catch ex As Exception
            ' An error is treated as "pending" so that it is not taken as confirmation that no Z
            ' closing is owed.
            OperacionCaja_PendienteCierreZ = True
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
#End Region

#Region "Inventario -> Tomas Fisicas"

    ''' <summary>
    ''' Returns the label data for pDocumento as a DataTable from TEtiqueta.ListarDatos. An invalid
    ''' connection or an exception returns Nothing.
    ''' </summary>
    Public Function Etiqueta_Datos(pConexion As String, pDocumento As String) As DataTable
        Etiqueta_Datos = Nothing
        Try
            If (ValidarConexion(pConexion) = True) Then
                Dim oDatos As New TEtiqueta(_Transaccion.Conexion)
                Etiqueta_Datos = oDatos.ListarDatos(pDocumento)
            End If
        Catch ex As Exception
            Etiqueta_Datos = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the detail rows for the same label document through ListarDetalle. Failures return
    ''' Nothing, as in Etiqueta_Datos.
    ''' </summary>
    Public Function Etiqueta_DatosDetalle(pConexion As String, pDocumento As String) As DataTable
        Etiqueta_DatosDetalle = Nothing
        Try
            If (ValidarConexion(pConexion) = True) Then
                Dim oDatos As New TEtiqueta(_Transaccion.Conexion)
                Etiqueta_DatosDetalle = oDatos.ListarDetalle(pDocumento)
            End If
        Catch ex As Exception
            Etiqueta_DatosDetalle = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Lists the dispatch users for a company and CEDI_Id. The two keys are set on Col before Lista
    ''' is read, and any failure returns Nothing.
    ''' </summary>
    Public Function InvDespachoUsuario_Lista(pConexion As String, pEmp_id As Integer, pCEDI_Id As Integer) As List(Of TRegInvDespUsuario)
        InvDespachoUsuario_Lista = Nothing
        Try
            If (ValidarConexion(pConexion) = True) Then
                Dim oDatos As New TInvDespachoUsuario(_Transaccion.Conexion)
                oDatos.Col.Emp_Id = pEmp_id
                oDatos.Col.CEDI_Id = pCEDI_Id
                InvDespachoUsuario_Lista = oDatos.Lista
            End If
        Catch ex As Exception
            InvDespachoUsuario_Lista = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserts pDatos as given, replacing the object's Col. Success returns "ID:" followed by
    ''' Usuario_Id read from Col after Insert, so callers can detect success by that prefix. Any
    ''' other result is an error text: MSG_Error on a failed insert, a fixed message for an invalid
    ''' connection, or the exception message.
    ''' </summary>
    Public Function InvDespachoUsuario_Insert(pConexion As String, pDatos As TRegInvDespUsuario) As String
        InvDespachoUsuario_Insert = ""
        Try
            If (ValidarConexion(pConexion) = True) Then
                Dim oDatos As New TInvDespachoUsuario(_Transaccion.Conexion)
                oDatos.Col = pDatos
                If oDatos.Insert = False Then
                    InvDespachoUsuario_Insert = oDatos.MSG_Error
                Else
                    InvDespachoUsuario_Insert = "ID:" & oDatos.Col.Usuario_Id
                End If
            Else
                InvDespachoUsuario_Insert = "Conexión inválida!"
            End If
        Catch ex As Exception
            InvDespachoUsuario_Insert = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes the dispatch user identified by all three keys. An empty string means success. A
    ''' failed Remove, an invalid connection or an exception each return a message instead.
    ''' </summary>
    Public Function InvDespachoUsuario_Delete(pConexion As String, pEmp_Id As Integer, pCEDI_Id As Integer, pUsuario_Id As Integer) As String
        InvDespachoUsuario_Delete = ""
        Try
            If (ValidarConexion(pConexion) = True) Then
                Dim oDatos As New TInvDespachoUsuario(_Transaccion.Conexion)
                oDatos.Col.Emp_Id = pEmp_Id
                oDatos.Col.CEDI_Id = pCEDI_Id
                oDatos.Col.Usuario_Id = pUsuario_Id
                If oDatos.Remove = False Then
                    InvDespachoUsuario_Delete = oDatos.MSG_Error
                End If
            Else
                InvDespachoUsuario_Delete = "Conexión inválida!"
            End If
        Catch ex As Exception
            InvDespachoUsuario_Delete = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Lists dispatch times for the company and CEDI_Id set on Col, further filtered by pParam. Any
    ''' failure returns Nothing.
    ''' </summary>
    Public Function InvDespachoTiempo_Lista(pConexion As String, pEmp_Id As Integer, pCEDI_Id As Integer, pParam As ParamFilter) As List(Of TRegInvDespachoTiempo)
        InvDespachoTiempo_Lista = Nothing
        Try
            If (ValidarConexion(pConexion) = True) Then
                Dim oDatos As New TInvDespachoTiempo(_Transaccion.Conexion)
                oDatos.Col.Emp_Id = pEmp_Id
                oDatos.Col.CEDI_Id = pCEDI_Id
                InvDespachoTiempo_Lista = oDatos.Lista(pParam)
            End If
        Catch ex As Exception
            InvDespachoTiempo_Lista = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Passes pEstados unchanged as a single string, together with pParam, to
    ''' Lista_Tiempo_Despachos_Por_Estados. The keys and the failure handling are the same as in
    ''' InvDespachoTiempo_Lista.
    ''' </summary>
    Public Function InvDespachoTiempo_Lista_Tiempo_Despachos_Por_Estados(pConexion As String, pEmp_Id As Integer, pCEDI_Id As Integer, pParam As ParamFilter, pEstados As String) As List(Of TRegInvDespachoTiempo)
        InvDespachoTiempo_Lista_Tiempo_Despachos_Por_Estados = Nothing
        Try
            If (ValidarConexion(pConexion) = True) Then
                Dim oDatos As New TInvDespachoTiempo(_Transaccion.Conexion)
                oDatos.Col.Emp_Id = pEmp_Id
                oDatos.Col.CEDI_Id = pCEDI_Id
                InvDespachoTiempo_Lista_Tiempo_Despachos_Por_Estados = oDatos.Lista_Tiempo_Despachos_Por_Estados(pParam, pEstados)
            End If
        Catch ex As Exception
            InvDespachoTiempo_Lista_Tiempo_Despachos_Por_Estados = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the THablador data for pDocumento. The object is built with True as its second
    ''' constructor argument, the same way as in DatosHabladorDetalle. Failures return Nothing.
    ''' </summary>
    Public Function DatosHablador(pConexion As String, pDocumento As String) As DataTable
        DatosHablador = Nothing
        Try
            If (ValidarConexion(pConexion) = True) Then
                Dim oDatos As New THablador(_Transaccion.Conexion, True)
                DatosHablador = oDatos.ListarDatos(pDocumento)
            End If
        Catch ex As Exception
            DatosHablador = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the THablador detail rows for pDocumento through ListarDetalle. Failures return
    ''' Nothing.
    ''' </summary>
    Public Function DatosHabladorDetalle(pConexion As String, pDocumento As String) As DataTable
        DatosHabladorDetalle = Nothing
        Try
            If (ValidarConexion(pConexion) = True) Then
                Dim oDatos As New THablador(_Transaccion.Conexion, True)
                DatosHabladorDetalle = oDatos.ListarDetalle(pDocumento)
            End If
        Catch ex As Exception
            DatosHabladorDetalle = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

#End Region

End Class
