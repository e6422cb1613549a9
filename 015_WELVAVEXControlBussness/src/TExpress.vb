' Business operations for the Express system live here. They turn order-status codes and
' payment-type codes into display names, and they insert, update, delete, look up single records
' and list records for call centers, call-center delivery zones, colors, monitoring control,
' quotations and inventory movements. Every data method follows the same steps: ValidarConexion
' checks the connection string, a table-access object is built on _Transaccion.Conexion, its Col
' record (or Data) is filled, the operation runs, and a Finally block closes that connection.
' Writes return text, which is empty or "ID:…" on success. Key lookups return a record or Nothing.
' Lists return a DataSet, which may be an error DataSet from GenereDSError.
Option Strict Off

Imports WELVAVEX.EXPRESS
Imports WELVAVEX.AccesoTablas

Partial Public Class TExpress
    Inherits TControlBusiness

    ''' <summary>
    ''' Defaults the system passed to TControlBusiness to GalvoVel.Express, so a parameterless
    ''' instance targets the Express system.
    ''' </summary>
    Public Sub New()
        MyBase.New(WELVAVEX.AccesoDatos.GalvoVel.Express)
    End Sub

    ''' <summary>
    ''' Lets the caller choose which GalvoVel system is handed to TControlBusiness.
    ''' </summary>
    Public Sub New(ByVal Sistema As WELVAVEX.AccesoDatos.GalvoVel)
        MyBase.New(Sistema)
    End Sub

#Region "-- Privadas --"

    ''' <summary>
    ''' Shared across every TExpress instance, so a value set here is seen by all of them. It is the
    ''' value that Actualiza_Estatus_Orden copies into a record.
    ''' </summary>
    Private Shared _Estatus_Orden As String

    ''' <summary>
    ''' Takes Object so that any record exposing Estatus_Id can be updated. The member is resolved
    ''' by late binding at run time, which compiles only because of Option Strict Off. An object
    ''' without Estatus_Id raises a MissingMemberException.
    ''' </summary>
    Private Shared Sub Actualiza_Estatus_Orden(ByVal Instancia As Object)
        With Instancia
            .Estatus_Id = _Estatus_Orden
        End With
    End Sub

    ''' <summary>
    ''' Maps a one-letter order-status code to its display name. Any code not listed yields an empty
    ''' string, e.g. "F" gives "Facturado" and "X" gives "".
    ''' </summary>
    Public Function Retorna_Nombre_Estado_Orden(ByVal pEstado As String) As String
        Dim nombre As String = ""
        Select Case pEstado
            Case "O"
                nombre = "Orden"
            Case "D"
                nombre = "Despacho"
            Case "F"
                nombre = "Facturado"
            Case "R"
                nombre = "Ruta"
            Case "B"
                nombre = "Borrada"
            Case "E"
                nombre = "Espera"
            Case "P"
                nombre = "Pospuesta"
            Case "M"
                nombre = "Modificando"
            Case "T"
                nombre = "Terminado"
            Case "V"
                nombre = "Venta"
            Case "I"
                nombre = "Impresa"
        End Select
        Return nombre
    End Function

    ''' <summary>
    ''' Maps a TipoPago constant to an upper-case label. A value matching none of the seven
    ''' constants yields an empty string. If two constants ever shared a value, the first matching
    ''' Case would win.
    ''' </summary>
    Public Function Retorna_Nombre_Tipo_Pago(ByVal pTipo As Integer) As String
        Dim nombre As String = ""
        Select Case pTipo
            Case TipoPago.c_Efectivo
                nombre = "EFECTIVO"
            Case TipoPago.c_Tarjeta
                nombre = "TARJETA"
            Case TipoPago.c_Cupones
                nombre = "CUPONES"
            Case TipoPago.c_Cheque
                nombre = "CHEQUE"
            Case TipoPago.c_MonedaExtranjera
                nombre = "MONEDA EXT."
            Case TipoPago.c_NotaCredito
                nombre = "NOTA CRE."
            Case TipoPago.c_Monedero
                nombre = "MONEDERO"
        End Select

        Return nombre
    End Function

    ''' <summary>
    ''' Loads one inventory movement by company, branch, warehouse, adjustment type and movement id.
    ''' Returns the filled record when ListKey finds it. Returns Nothing when the connection is
    ''' invalid, no row matches or any exception occurs, so callers cannot tell those cases apart.
    ''' </summary>
    Public Function Movimiento_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pBodega_Id As Integer, _
                                      ByVal pTipo As Integer, ByVal pMov_Id As Integer) As TRegMovimiento
        Dim valores As TRegMovimiento = Nothing
        Dim trans As WELVAVEX.Inventario.TMovimiento

        Try
            If ValidarConexion(pConexion) Then
                trans = New WELVAVEX.Inventario.TMovimiento(_Transaccion.Conexion, True)
                trans.Col.Emp_Id = pEmp_Id
                trans.Col.Suc_Id = pSuc_Id
                trans.Col.Bodega_Id = pBodega_Id
                trans.Col.Mov_Id = pMov_Id
                ' pTipo is stored as the adjustment type and is set on Col together with the ids
                ' above before ListKey runs.
                trans.Col.Tipo_Ajuste = pTipo
                If trans.ListKey() Then
                    valores = trans.Col
                End If
            End If
        Catch ex As Exception
            valores = Nothing
        Finally
            ' Runs on every path, including an invalid connection string or an exception, so each
            ' method leaves _Transaccion.Conexion closed when it returns; every method below
            ' repeats this.
            _Transaccion.Conexion.Close()
        End Try
        Return valores
    End Function

    ''' <summary>
    ''' Runs the per-order time analysis for a company, call center and order and returns its rows.
    ''' Returns Nothing on an invalid connection or any error.
    ''' </summary>
    Public Function Listar_AnalisisTiempoOrden(ByVal pConexion As String, ByVal pEmpresa As Integer, ByVal pCallCenter As Integer, _
                                               ByVal pOrden As Integer) As List(Of TRegExp_Analisis_Tiempos_Por_Orden_PAR)
        Dim resultado As List(Of TRegExp_Analisis_Tiempos_Por_Orden_PAR) = Nothing
        Dim trans As TExpAnalisisTiemposPorOrdenPAR
        Try
            If ValidarConexion(pConexion) Then
                trans = New TExpAnalisisTiemposPorOrdenPAR(_Transaccion.Conexion)
                With trans.Col
                    ' CShort narrows to a 16-bit value. A company or call-center id above 32767,
                    ' such as 40000, throws OverflowException, which the Catch turns into a
                    ' Nothing result.
                    .Emp_Id = CShort(pEmpresa)
                    .CC_id = CShort(pCallCenter)
                    .Orden_Id = pOrden
                End With

                ' The analysis runs on the keys set above before its rows are read through Lista.
                trans.Exp_Analiza_Tiempo_Ordenes_Par()
                resultado = New List(Of TRegExp_Analisis_Tiempos_Por_Orden_PAR)
                resultado = trans.Lista()
            Else
                resultado = Nothing
            End If
        Catch ex As Exception
            resultado = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return resultado
    End Function

#Region "-- Mantenimiento Call Center --"
    ''' <summary>
    ''' Inserts a call center from the caller-filled record. On success returns "ID:" followed by
    ''' the CC_id in Col after Insert, e.g. "ID:12". On failure returns the table object's error
    ''' text, "Conexion invalid!" or the exception message. Callers therefore test for the "ID:"
    ''' prefix rather than for an empty string.
    ''' </summary>
    Public Function CallCenter_Insert(ByVal pConexion As String, ByVal pDatos As TRegCallCenter) As String
        Dim resultado As String = ""
        Dim tran As TCallCenter

        Try
            If ValidarConexion(pConexion) Then
                tran = New TCallCenter(_Transaccion.Conexion)
                tran.Col = pDatos
                If Not tran.Insert() Then
                    resultado = tran.MSG_Error
                Else
                    ' CC_id is read only after Insert has run, so the id reported is whatever Col
                    ' holds once the insert is done.
                    resultado = "ID:" & tran.Col.CC_id
                End If
            Else
                resultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            ' The exception text becomes the return value, so a failure is reported to the caller
            ' instead of propagating.
            resultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return resultado
    End Function

    ''' <summary>
    ''' Updates a call center. An empty string means success; any other text is the error from
    ''' Modify, the connection check or an exception.
    ''' </summary>
    Public Function CallCenter_Update(ByVal pConexion As String, ByVal pDatos As TRegCallCenter) As String
        Dim resultado As String = ""
        Dim tran As TCallCenter

        Try
            If ValidarConexion(pConexion) Then
                tran = New TCallCenter(_Transaccion.Conexion)
                tran.Col = pDatos
                If Not tran.Modify() Then
                    resultado = tran.MSG_Error
                End If
            Else
                resultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            resultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return resultado
    End Function

    ''' <summary>
    ''' Deletes the call center identified by company and call-center id. Its invalid-connection
    ''' text is "Conexión inválida", unlike the "Conexion invalid!" of the insert and update
    ''' methods, so callers should not match on a single literal.
    ''' </summary>
    Public Function CallCenter_Delete(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pCC_id As Integer) As String
        Dim respuesta As String = ""
        Dim tran As TCallCenter

        Try
            If ValidarConexion(pConexion) Then
                tran = New TCallCenter(_Transaccion.Conexion)
                tran.Col.Emp_id = pEmp_id
                tran.Col.CC_id = pCC_id
                If Not tran.Remove() Then
                    respuesta = tran.MSG_Error
                End If
            Else
                respuesta = "Conexión inválida"
            End If
        Catch ex As Exception
            respuesta = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return respuesta
    End Function

    ''' <summary>
    ''' Returns the call-center record for a company and id. Returns Nothing when the connection is
    ''' invalid, no row matches or an exception occurs.
    ''' </summary>
    Public Function CallCenter_ListKey(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pCC_id As Integer) As TRegCallCenter
        Dim valores As TRegCallCenter = Nothing
        Dim trans As TCallCenter

        Try
            If ValidarConexion(pConexion) Then
                trans = New TCallCenter(_Transaccion.Conexion)
                trans.Col.Emp_id = pEmp_id
                trans.Col.CC_id = pCC_id
                If trans.ListKey Then
                    valores = trans.Col
                End If
            End If
        Catch ex As Exception
            valores = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return valores
    End Function

    ''' <summary>
    ''' Lists call centers using a filter type, id and name passed straight to TCallCenter.Lista.
    ''' Success returns the table object's data; failures return a DataSet that GenereDSError builds
    ''' from the error text, so callers inspect its contents rather than testing for Nothing.
    ''' </summary>
    Public Function CallCenter_List(ByVal pConexion As String, ByVal pEmpresa As Integer, ByVal pTipoFiltro As Integer, ByVal pId As Integer, ByVal pNombre As String) As DataSet
        Dim resultado As DataSet = Nothing
        Dim trans As TCallCenter

        Try
            If ValidarConexion(pConexion) Then
                trans = New TCallCenter(_Transaccion.Conexion)
                If trans.Lista(pEmpresa, pTipoFiltro, pId, pNombre) Then
                    resultado = trans.Data
                Else
                    resultado = GenereDSError(trans.MSG_Error)
                End If
            Else
                resultado = GenereDSError("Conexión inválida")
            End If
        Catch ex As Exception
            resultado = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return resultado
    End Function

    ''' <summary>
    ''' Returns one company's call centers as typed records. Unlike CallCenter_List, it returns
    ''' Nothing rather than an error DataSet on an invalid connection or an exception.
    ''' </summary>
    Public Function CallCenter_ListaXEmpresa(ByVal pConexion As String, ByVal pEmpresaId As Integer) As List(Of TRegCallCenter)
        Dim lstCallCenter As List(Of TRegCallCenter) = Nothing
        Dim oTRCallCenter As TCallCenter

        Try
            If (ValidarConexion(pConexion)) Then
                oTRCallCenter = New TCallCenter(_Transaccion.Conexion)
                lstCallCenter = oTRCallCenter.Obtener_CallCenter_Por_Empresa(pEmpresaId)
            End If
        Catch ex As Exception
            lstCallCenter = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return lstCallCenter
    End Function
#End Region

#Region "-- Mantenimiento CallCenter_X_ZonaEntrega --"
    ''' <summary>
    ''' Links a call center to a delivery zone. Success returns an empty string and no id, because
    ''' the link is identified by the company, call-center and zone ids the caller already supplied.
    ''' </summary>
    Public Function CallCenter_X_ZonaEntrega_Insert(ByVal pConexion As String, ByVal pDatos As TRegCallCenter_X_ZonaEntrega) As String
        Dim resultado As String = ""
        Dim tran As TCallCenter_X_ZonaEntrega

        Try
            If ValidarConexion(pConexion) Then
                tran = New TCallCenter_X_ZonaEntrega(_Transaccion.Conexion)
                tran.Col = pDatos
                If Not tran.Insert() Then
                    resultado = tran.MSG_Error
                End If
            Else
                resultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            resultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return resultado
    End Function

    ''' <summary>
    ''' Uses the same result convention as the insert: an empty string for success and error text
    ''' otherwise.
    ''' </summary>
    Public Function CallCenter_X_ZonaEntrega_Update(ByVal pConexion As String, ByVal pDatos As TRegCallCenter_X_ZonaEntrega) As String
        Dim resultado As String = ""
        Dim tran As TCallCenter_X_ZonaEntrega

        Try
            If ValidarConexion(pConexion) Then
                tran = New TCallCenter_X_ZonaEntrega(_Transaccion.Conexion)
                tran.Col = pDatos
                If Not tran.Modify() Then
                    resultado = tran.MSG_Error
                End If
            Else
                resultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            resultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return resultado
    End Function

    ''' <summary>
    ''' All three ids are set on Col before Remove, so the row removed is the one that matches
    ''' company, call center and zone together.
    ''' </summary>
    Public Function CallCenter_X_ZonaEntrega_Delete(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pCC_id As Integer, ByVal pZona_id As Integer) As String
        Dim respuesta As String = ""
        Dim tran As TCallCenter_X_ZonaEntrega

        Try
            If ValidarConexion(pConexion) Then
                tran = New TCallCenter_X_ZonaEntrega(_Transaccion.Conexion)
                tran.Col.Emp_id = pEmp_id
                tran.Col.CC_id = pCC_id
                tran.Col.Zona_id = pZona_id
                If Not tran.Remove() Then
                    respuesta = tran.MSG_Error
                End If
            Else
                respuesta = "Conexión inválida"
            End If
        Catch ex As Exception
            respuesta = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return respuesta
    End Function

    ''' <summary>
    ''' Reads one call-center/zone link by its three ids. Nothing means an invalid connection, no
    ''' match or an error.
    ''' </summary>
    Public Function CallCenter_X_ZonaEntrega_ListKey(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pCC_id As Integer, ByVal pZona_id As Integer) As TRegCallCenter_X_ZonaEntrega
        Dim valores As TRegCallCenter_X_ZonaEntrega = Nothing
        Dim trans As TCallCenter_X_ZonaEntrega

        Try
            If ValidarConexion(pConexion) Then
                trans = New TCallCenter_X_ZonaEntrega(_Transaccion.Conexion)
                trans.Col.Emp_id = pEmp_id
                trans.Col.CC_id = pCC_id
                trans.Col.Zona_id = pZona_id
                If trans.ListKey Then
                    valores = trans.Col
                End If
            End If
        Catch ex As Exception
            valores = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return valores
    End Function

    Public Function CallCenter_X_ZonaEntrega_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim resultado As DataSet = Nothing
        Dim trans As TCallCenter_X_ZonaEntrega

        Try
            If ValidarConexion(pConexion) Then
                trans = New TCallCenter_X_ZonaEntrega(_Transaccion.Conexion)
                ' The filter reaches the table object twice: its company, call-center and zone
                ' values are copied into Col, and the whole ParamFilter is also passed to List.
                trans.Col.Emp_id = pParam.Empresa
                trans.Col.CC_id = pParam.CallCenter_Id
                trans.Col.Zona_id = pParam.Exp_Zona
                If trans.List(pParam) Then
                    resultado = trans.Data
                Else
                    ' Failures come back as an error DataSet, as in CallCenter_List, so the method
                    ' does not return Nothing once the Try block is entered.
                    resultado = GenereDSError(trans.MSG_Error)
                End If
            Else
                resultado = GenereDSError("Conexión inválida")
            End If
        Catch ex As Exception
            resultado = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return resultado
    End Function
#End Region

#Region "-- Mantenimiento Color --"
    ''' <summary>
    ''' Inserts a color and returns "ID:" plus the Color_Id in Col after Insert, e.g. "ID:5". Any
    ''' other text is an error message.
    ''' </summary>
    Public Function Color_Insert(ByVal pConexion As String, ByVal pDatos As TRegColor) As String
        Dim resultado As String = ""
        Dim tran As TColor

        Try
            If ValidarConexion(pConexion) Then
                tran = New TColor(_Transaccion.Conexion)
                tran.Col = pDatos
                If Not tran.Insert() Then
                    resultado = tran.MSG_Error
                Else
                    resultado = "ID:" & tran.Col.Color_Id
                End If
            Else
                resultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            resultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return resultado
    End Function

    ''' <summary>
    ''' Updates a color. An empty string means success.
    ''' </summary>
    Public Function Color_Update(ByVal pConexion As String, ByVal pDatos As TRegColor) As String
        Dim resultado As String = ""
        Dim tran As TColor

        Try
            If ValidarConexion(pConexion) Then
                tran = New TColor(_Transaccion.Conexion)
                tran.Col = pDatos
                If Not tran.Modify() Then
                    resultado = tran.MSG_Error
                End If
            Else
                resultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            resultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return resultado
    End Function

    ''' <summary>
    ''' Deletes the color keyed by company and color id. An empty string means success.
    ''' </summary>
    Public Function Color_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pColor_Id As Integer) As String
        Dim resultado As String = ""
        Dim tran As TColor

        Try
            If ValidarConexion(pConexion) Then
                tran = New TColor(_Transaccion.Conexion)
                tran.Col.Emp_Id = pEmp_Id
                tran.Col.Color_Id = pColor_Id
                If Not tran.Remove() Then
                    resultado = tran.MSG_Error
                End If
            Else
                resultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            resultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return resultado
    End Function

    ''' <summary>
    ''' Returns the color record for a company and color id. Returns Nothing on an invalid
    ''' connection, no match or an error.
    ''' </summary>
    Public Function Color_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pColor_Id As Integer) As TRegColor
        Dim valores As TRegColor = Nothing
        Dim trans As TColor

        Try
            If ValidarConexion(pConexion) Then
                trans = New TColor(_Transaccion.Conexion)
                trans.Col.Emp_Id = pEmp_Id
                trans.Col.Color_Id = pColor_Id
                If trans.ListKey Then
                    valores = trans.Col
                End If
            End If
        Catch ex As Exception
            valores = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return valores
    End Function

    ''' <summary>
    ''' Lists colors through a ParamFilter; Color_Lista below takes the company, filter type, id and
    ''' name as separate arguments. Both return an error DataSet rather than Nothing on failure.
    ''' </summary>
    Public Function Color_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim resultado As DataSet = Nothing
        Dim trans As TColor

        Try
            If ValidarConexion(pConexion) Then
                trans = New TColor(_Transaccion.Conexion)
                If trans.List(pParam) Then
                    resultado = trans.Data
                Else
                    resultado = GenereDSError(trans.MSG_Error)
                End If
            Else
                resultado = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            resultado = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return resultado
    End Function

    ''' <summary>
    ''' Passes its four filter arguments straight to TColor.Lista. Unlike CallCenter_List, its
    ''' invalid-connection text is "Conexion invalid!".
    ''' </summary>
    Public Function Color_Lista(ByVal pConexion As String, ByVal pEmpresa As Integer, ByVal pTipoFiltro As Integer, ByVal pId As Integer, ByVal pNombre As String) As DataSet
        Dim resultado As DataSet = Nothing
        Dim trans As TColor

        Try
            If ValidarConexion(pConexion) Then
                trans = New TColor(_Transaccion.Conexion)
                If trans.Lista(pEmpresa, pTipoFiltro, pId, pNombre) Then
                    resultado = trans.Data
                Else
                    resultado = GenereDSError(trans.MSG_Error)
                End If
            Else
                resultado = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            resultado = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return resultado
    End Function
#End Region

#Region "-- Control de Monitoreo"
    ''' <summary>
    ''' Inserts a monitoring-control record. Unlike the call-center and color inserts, success
    ''' returns an empty string rather than an id.
    ''' </summary>
    Public Function ControlMonitoreo_Insert(ByVal pConexion As String, ByVal pDatos As TRegControlMonitoreo) As String
        Dim resultado As String = ""
        Dim tran As TControlMonitoreo

        Try
            If ValidarConexion(pConexion) Then
                tran = New TControlMonitoreo(_Transaccion.Conexion)
                tran.Col = pDatos
                If Not tran.Insert() Then
                    resultado = tran.MSG_Error
                End If
            Else
                resultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            resultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return resultado
    End Function

    ''' <summary>
    ''' Fetches the monitoring-control record keyed by company and branch. Nothing means an invalid
    ''' connection, no match or an error.
    ''' </summary>
    Public Function Exp_Control_Monitoreo_Detalle(ByVal pConexion As String, ByVal pEmpresa As Integer, pSucursal As Integer) As TRegControlMonitoreo
        Dim resultado As TRegControlMonitoreo = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim Obj_TExpress As TControlMonitoreo
                Obj_TExpress = New TControlMonitoreo(_Transaccion.Conexion)
                Obj_TExpress.Col.Emp_Id = pEmpresa
                Obj_TExpress.Col.Suc_id = pSucursal
                If Obj_TExpress.ListKey() Then
                    resultado = Obj_TExpress.Col
                End If
            Else
                resultado = Nothing
            End If
        Catch ex As Exception
            resultado = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return resultado
    End Function
#End Region

#Region "-- Mantenimiento Cotizacion --"
    ''' <summary>
    ''' Inserts a quotation supplied as a whole DataSet, which is assigned to the table object's
    ''' Data rather than to Col. The reported id is Cotizacion_Id read from Col after Insert, e.g.
    ''' "ID:30"; other text is an error.
    ''' </summary>
    Public Function Cotizacion_Insert(ByVal pConexion As String, ByVal pDatos As DataSet) As String
        Dim resultado As String = ""
        Dim tran As TCotizacion

        Try
            If ValidarConexion(pConexion) Then
                tran = New TCotizacion(_Transaccion.Conexion)
                tran.Data = pDatos
                If Not tran.Insert() Then
                    resultado = tran.MSG_Error
                Else
                    resultado = "ID:" & tran.Col.Cotizacion_Id
                End If
            Else
                resultado = "Conexión inválida!"
            End If
        Catch ex As Exception
            resultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return resultado
    End Function

    ''' <summary>
    ''' Updates a quotation from a DataSet assigned to Data. An empty string means success.
    ''' </summary>
    Public Function Cotizacion_Update(ByVal pConexion As String, ByVal pDatos As DataSet) As String
        Dim resultado As String = ""
        Dim tran As TCotizacion

        Try
            If ValidarConexion(pConexion) Then
                tran = New TCotizacion(_Transaccion.Conexion)
                tran.Data = pDatos
                If Not tran.Modify() Then
                    resultado = tran.MSG_Error
                End If
            Else
                resultado = "Conexión inválida!"
            End If
        Catch ex As Exception
            resultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return resultado
    End Function

    ''' <summary>
    ''' Sets company, call-center and quotation id on Col before Remove runs. An empty string means
    ''' success.
    ''' </summary>
    Public Function Cotizacion_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pCC_Id As Integer, ByVal pBodega_Id As Integer, ByVal pCotizacion_Id As Integer) As String
        Dim resultado As String = ""
        Dim tran As TCotizacion

        Try
            If ValidarConexion(pConexion) Then
                tran = New TCotizacion(_Transaccion.Conexion)
                tran.Col.Emp_Id = pEmp_Id
                tran.Col.CC_Id = pCC_Id
                tran.Col.Cotizacion_Id = pCotizacion_Id
                If Not tran.Remove() Then
                    resultado = tran.MSG_Error
                End If
            Else
                resultado = "Conexión inválida!"
            End If
        Catch ex As Exception
            resultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return resultado
    End Function

    ''' <summary>
    ''' Returns the quotation as the table object's DataSet, with three possible outcomes. The data
    ''' comes back when ListKey succeeds. Nothing comes back when the connection is invalid or no
    ''' row matches. An error DataSet from GenereDSError comes back when an exception occurs.
    ''' Callers must therefore handle both Nothing and error content.
    ''' </summary>
    Public Function Cotizacion_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pCC_Id As Integer, ByVal pBodega_Id As Integer, ByVal pCotizacion_Id As Integer) As DataSet
        Dim resultado As DataSet = Nothing
        Dim tran As TCotizacion

        Try
            If ValidarConexion(pConexion) Then
                tran = New TCotizacion(_Transaccion.Conexion)
                tran.Col.Emp_Id = pEmp_Id
                tran.Col.CC_Id = pCC_Id
                tran.Col.Cotizacion_Id = pCotizacion_Id
                If tran.ListKey() Then
                    resultado = tran.Data
                End If
            End If
        Catch ex As Exception
            resultado = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return resultado
    End Function

#Region "-- Mantenimiento Cotizacion Detalle --"
    ''' <summary>
    ''' Returns one detail record for the quotation keyed by company, call center and quotation id,
    ''' taken from Col after ListKey. Returns Nothing on an invalid connection, no match or an
    ''' error.
    ''' </summary>
    Public Function CotizacionDetalle_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pCC_Id As Integer, ByVal pBodega_Id As Integer, ByVal pCotizacion_Id As Integer) As TRegCotizacionDetalle
        Dim resultado As TRegCotizacionDetalle = Nothing
        Dim tran As TCotizacionDetalle

        Try
            If ValidarConexion(pConexion) Then
                tran = New TCotizacionDetalle(_Transaccion.Conexion)
                tran.Col.Emp_Id = pEmp_Id
                tran.Col.CC_Id = pCC_Id
                tran.Col.Cotizacion_Id = pCotizacion_Id
                If tran.ListKey() Then
                    resultado = tran.Col
                End If
            End If
        Catch ex As Exception
            resultado = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return resultado
    End Function
#End Region

#End Region

#End Region

End Class
