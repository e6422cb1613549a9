' Exposes catalog operations as thin wrappers that each follow one pattern: validate the
' connection string, build a single table object over _Transaccion.Conexion, delegate one call to
' it, and turn the outcome into a return value. The areas covered are point-of-sale alerts and
' their associated articles, branch resolution ranges, diagnostics, article stock lookup,
' exemption types, and branch indicators with their notifications. Every method closes
' _Transaccion.Conexion in its Finally block, so each call stands on its own. Exceptions raised
' inside the Try blocks are caught, not rethrown. Depending on the return type, they become an
' error string, an error DataSet from GenereDSError, Nothing, a -1 sentinel or a default Boolean.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.ComConstant
Imports WELVAVEX.Parametros
Imports WELVAVEX.RECURSOS
Imports WELVAVEX.InterfazConta
Imports System.Data
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Compras
Imports WELVAVEX.Inventario
Imports WELVAVEX.CuentasXCobrar
Imports WELVAVEX.CuentasXPagar
Imports WELVAVEX.Indicadores
Imports WELVAVEX.Comunicacion

Imports WELVAVEX.EXPRESS
Imports WELVAVEX.PlanLealtad
Imports WELVAVEX.Precio
Imports WELVAVEX.Reportes
Imports WELVAVEX.Seguridad
Imports WELVAVEX.SAP
Imports Newtonsoft.Json
Imports WELVAVEX.InterfazCedi
Imports WELVAVEX.CuentasXPagar.Layouts
Imports WELVAVEX.Facturacion
Imports WELVAVEX.FacturacionElectronica
Imports WELVAVEX.ASIENTOSLDCOM
Imports WELVAVEX.CentroDistribucion
Imports WELVAVEX.ChatBot
Imports WELVAVEX.Dashboard
Imports WELVAVEX.MENSAJES

Partial Public Class TCatalogo
    Inherits TControlBusiness

#Region "Alerta_Asociar_Articulos"

    ''' <summary>
    ''' Returns the DataSet filled by Consultar_Articulos_Por_Asociar for the filter. Any failure,
    ''' including an invalid connection or an exception, comes back as the DataSet built by
    ''' GenereDSError instead of Nothing, so callers must inspect the DataSet's contents rather than
    ''' test for Nothing.
    ''' </summary>
    Public Function PV_Alerta_Consultar_Articulos_x_Asociar(pConexion As String, pParam As ParamFilter) As DataSet
        Dim ds As DataSet = Nothing
        Try
            ' The table object is built over _Transaccion.Conexion only after ValidarConexion
            ' returns True; otherwise the fixed invalid-connection text is wrapped as the error
            ' result.
            If ValidarConexion(pConexion) Then
                Dim Tabla As New TPVAlerta(_Transaccion.Conexion)
                If Tabla.Consultar_Articulos_Por_Asociar((pParam)) Then
                    ds = Tabla.Data
                Else
                    ds = GenereDSError(Tabla.MSG_Error)
                End If
            Else
                ds = GenereDSError("Conexión inválida")
            End If
        Catch ex As Exception
            ds = GenereDSError(ex.Message)
        Finally
            ' Runs on every path, including the invalid-connection branch, so no method here
            ' leaves the shared connection open for the next call on this instance.
            _Transaccion.Conexion.Close()
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' Hands the caller's DataSet to TPVAlerta and asks it to save the associated-article changes.
    ''' An empty string means success, and any other value is the error text.
    ''' </summary>
    Public Function PV_Alerta_Actualizar_Datos_Articulos_Asociados(pConexion As String, pDatos As DataSet) As String
        Dim res As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim obj As New TPVAlerta(_Transaccion.Conexion)
                ' Actualizar_Datos_Articulos_Asociados takes no arguments, so the rows to save
                ' reach it only through Data, which must be assigned first.
                obj.Data = pDatos
                If Not obj.Actualizar_Datos_Articulos_Asociados() Then
                    res = obj.MSG_Error
                End If
            Else
                res = "Conexión inválida"
            End If
        Catch ex As Exception
            res = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Links one article to an alert and returns an empty string on success or the error text
    ''' otherwise.
    ''' </summary>
    Public Function PV_Alerta_Agregar_Articulo_Especifico(pConexion As String, pAlerta_Id As Integer, pArticulo_Id As String) As String
        Dim res As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim obj As New TPVAlerta(_Transaccion.Conexion)
                ' Alerta_Id has to be on Col before the call, because
                ' Agregar_Articulo_Especifico_Alerta receives only the article id.
                obj.Col.Alerta_Id = pAlerta_Id
                If Not obj.Agregar_Articulo_Especifico_Alerta(pArticulo_Id) Then
                    res = obj.MSG_Error
                End If
            Else
                res = "Conexión inválida"
            End If
        Catch ex As Exception
            res = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Mirror of PV_Alerta_Agregar_Articulo_Especifico that detaches the article from the alert.
    ''' The alert id is again set on Col first, and the same empty-string-on-success convention
    ''' applies.
    ''' </summary>
    Public Function PV_Alerta_Quitar_Articulo_Especifico(pConexion As String, pAlerta_Id As Integer, pArticulo_Id As String) As String
        Dim res As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim obj As New TPVAlerta(_Transaccion.Conexion)
                obj.Col.Alerta_Id = pAlerta_Id
                If Not obj.Quitar_Articulo_Especifico_Alerta(pArticulo_Id) Then
                    res = obj.MSG_Error
                End If
            Else
                res = "Conexión inválida"
            End If
        Catch ex As Exception
            res = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return res
    End Function


    ''' <summary>
    ''' Returns the alerts matching the filter as typed records. Unlike the DataSet query above, an
    ''' invalid connection and an exception both yield Nothing, so callers cannot tell the two apart
    ''' from the result.
    ''' </summary>
    Public Function PV_Alerta_Lista_Por_Estado(pConexion As String, pParam As ParamFilter) As List(Of TRegPVAlerta)
        Dim res As List(Of TRegPVAlerta) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim obj As New TPVAlerta(_Transaccion.Conexion)
                res = obj.Lista_Por_Estado(pParam)
            End If
        Catch ex As Exception
            res = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return res
    End Function

#End Region

#Region "SucursalResolucion"
    ''' <summary>
    ''' Inserts a branch resolution. On success it returns "ID:" followed by Col.Detalle_Id as read
    ''' after Insert; for example, a detail id of 7 gives "ID:7". On failure it returns the bare
    ''' error text, so callers separate the outcomes by the "ID:" prefix.
    ''' </summary>
    Public Overloads Function SucursalResolucion_Insert(pConexion As String,
                                                        pDatos As TRegSucursalResolucion) As String
        Dim res As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Tabla As New TSucursalResolucion((_Transaccion.Conexion))
                Tabla.Col = pDatos
                If Not Tabla.Insert() Then
                    res = Tabla.MSG_Error
                Else
                    res = "ID:" & Tabla.Col.Detalle_Id
                End If
            Else
                ' The invalid-connection text in this region differs from the one used by the
                ' alert methods, so callers that match error strings have to recognise both forms.
                res = "Conexion invalid!"
            End If
        Catch ex As Exception
            res = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Updates the resolution whose key travels inside pDatos. Success is an empty string, not an
    ''' "ID:" value as with the insert.
    ''' </summary>
    Public Overloads Function SucursalResolucion_Update(pConexion As String,
                                                        pDatos As TRegSucursalResolucion) As String
        Dim res As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Tabla As New TSucursalResolucion((_Transaccion.Conexion))
                Tabla.Col = pDatos
                If Not Tabla.Modify() Then
                    res = Tabla.MSG_Error
                End If
            Else
                res = "Conexion invalid!"
            End If
        Catch ex As Exception
            res = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Deletes by the three-part key of company, branch and detail id, which are the only Col
    ''' fields set before Remove.
    ''' </summary>
    Public Function SucursalResolucion_Delete(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pDetalle_Id As Integer) As String
        Dim res As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Tabla As New TSucursalResolucion((_Transaccion.Conexion))
                Tabla.Col.Emp_Id = pEmp_Id
                Tabla.Col.Suc_Id = pSuc_Id
                Tabla.Col.Detalle_Id = pDetalle_Id
                If Not Tabla.Remove() Then
                    res = Tabla.MSG_Error
                End If
            Else
                res = "Conexion invalid!"
            End If
        Catch ex As Exception
            res = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Loads one resolution by the same three-part key. The result is Nothing when ListKey fails,
    ''' when the connection is invalid, or when an exception is thrown.
    ''' </summary>
    Public Function SucursalResolucion_ListKey(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pDetalle_Id As Integer) As TRegSucursalResolucion
        Dim res As TRegSucursalResolucion = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Tabla As New TSucursalResolucion(_Transaccion.Conexion)
                Tabla.Col.Emp_Id = pEmp_Id
                Tabla.Col.Suc_Id = pSuc_Id
                Tabla.Col.Detalle_Id = pDetalle_Id
                If Tabla.ListKey Then
                    ' Col itself is returned, so the caller receives the record that ListKey
                    ' populated on this Tabla.
                    res = Tabla.Col
                End If
            End If
        Catch ex As Exception
            res = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Lists the resolutions of one company and branch. The filter reaches Lista through Col.Emp_Id
    ''' and Col.Suc_Id, not as arguments.
    ''' </summary>
    Public Function SucursalResolucion_Lista(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer) As List(Of TRegSucursalResolucion)
        Dim res As List(Of TRegSucursalResolucion) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New TSucursalResolucion(_Transaccion.Conexion)
                Obj.Col.Emp_Id = pEmp_Id
                Obj.Col.Suc_Id = pSuc_Id
                res = Obj.Lista()
            End If
        Catch ex As Exception
            res = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Looks up a resolution by series and consecutive type instead of detail id, within a company
    ''' and branch. It returns the filled Col, or Nothing when nothing matches or a step fails.
    ''' </summary>
    Public Function SucursalResolucion_ListKey_Serie(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pSerie As String, pTipoConsecutivo As String) As TRegSucursalResolucion
        Dim res As TRegSucursalResolucion = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Tabla As New TSucursalResolucion(_Transaccion.Conexion)
                Tabla.Col.Emp_Id = pEmp_Id
                Tabla.Col.Suc_Id = pSuc_Id
                Tabla.Col.Serie_Id = pSerie
                Tabla.Col.SubDoc_Tipo_Consecutivo = pTipoConsecutivo
                If Tabla.ListKey_Serie Then
                    res = Tabla.Col
                End If
            End If
        Catch ex As Exception
            res = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Narrows the series lookup further by pTipoComprobante, stored in
    ''' Resolucion_Tipo_Comprobante_FE. All five key values must be on Col before
    ''' ListKey_TipoComprobante runs.
    ''' </summary>
    Public Function SucursalResolucion_ListKey_TipoComprobante(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pSerie As String, pTipoConsecutivo As String, pTipoComprobante As String) As TRegSucursalResolucion
        Dim res As TRegSucursalResolucion = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Tabla As New TSucursalResolucion(_Transaccion.Conexion)
                Tabla.Col.Emp_Id = pEmp_Id
                Tabla.Col.Suc_Id = pSuc_Id
                Tabla.Col.Serie_Id = pSerie
                Tabla.Col.SubDoc_Tipo_Consecutivo = pTipoConsecutivo
                Tabla.Col.Resolucion_Tipo_Comprobante_FE = pTipoComprobante
                If Tabla.ListKey_TipoComprobante Then
                    res = Tabla.Col
                End If
            End If
        Catch ex As Exception
            res = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Returns the resolution that ObtenerSucursalResolucion_Activa selects for the company, branch
    ''' and consecutive type. It returns Nothing when none is selected or any step fails.
    ''' </summary>
    Public Function SucursalResolucionActiva_ListKey(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pSubDoc_Tipo_Consecutivo As String) As TRegSucursalResolucion
        Dim res As TRegSucursalResolucion = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Tabla As New TSucursalResolucion(_Transaccion.Conexion)
                Tabla.Col.Emp_Id = pEmp_Id
                Tabla.Col.Suc_Id = pSuc_Id
                Tabla.Col.SubDoc_Tipo_Consecutivo = pSubDoc_Tipo_Consecutivo
                If Tabla.ObtenerSucursalResolucion_Activa Then
                    res = Tabla.Col
                End If
            End If
        Catch ex As Exception
            res = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Counterpart for the pending resolution. The flag passed to
    ''' ObtenerSucursalResolucion_Pendiente is fixed to True here, so callers of this wrapper cannot
    ''' choose another value.
    ''' </summary>
    Public Function SucursalResolucionPendiente_ListKey(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pSubDoc_Tipo_Consecutivo As String) As TRegSucursalResolucion
        Dim res As TRegSucursalResolucion = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Tabla As New TSucursalResolucion(_Transaccion.Conexion)
                Tabla.Col.Emp_Id = pEmp_Id
                Tabla.Col.Suc_Id = pSuc_Id
                Tabla.Col.SubDoc_Tipo_Consecutivo = pSubDoc_Tipo_Consecutivo
                If Tabla.ObtenerSucursalResolucion_Pendiente(True) Then
                    res = Tabla.Col
                End If
            End If
        Catch ex As Exception
            res = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Calls SetNumeroResolucion with pDetalle_id for the given company, branch and consecutive
    ''' type. An invalid connection, a False from the table object and an exception all yield False
    ''' with no message, so callers learn only that the call did not succeed.
    ''' </summary>
    Public Function SucursalResolucion_Inicializa(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pSubDoc_Tipo_Consecutivo As String, pDetalle_id As Long) As Boolean
        Dim res As Boolean = False
        Try
            If ValidarConexion(pConexion) Then
                Dim Tabla As New TSucursalResolucion(_Transaccion.Conexion)
                Tabla.Col.Emp_Id = pEmp_Id
                Tabla.Col.Suc_Id = pSuc_Id
                Tabla.Col.SubDoc_Tipo_Consecutivo = pSubDoc_Tipo_Consecutivo
                If Tabla.SetNumeroResolucion(pDetalle_id) Then
                    res = True
                End If
            End If
        Catch ex As Exception
            res = False
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Same shape as SucursalResolucion_Inicializa but delegates to SetNumeroResolucionVencida; the
    ''' two differ only in the table method they call.
    ''' </summary>
    Public Function SucursalResolucion_Inicializa_Vencida(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pSubDoc_Tipo_Consecutivo As String, pDetalle_id As Long) As Boolean
        Dim res As Boolean = False
        Try
            If ValidarConexion(pConexion) Then
                Dim Tabla As New TSucursalResolucion(_Transaccion.Conexion)
                Tabla.Col.Emp_Id = pEmp_Id
                Tabla.Col.Suc_Id = pSuc_Id
                Tabla.Col.SubDoc_Tipo_Consecutivo = pSubDoc_Tipo_Consecutivo
                If Tabla.SetNumeroResolucionVencida(pDetalle_id) Then
                    res = True
                End If
            End If
        Catch ex As Exception
            res = False
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Returns the highest detail id that ConsultarMaxDetalleIdResolucion reports for the given
    ''' resolution. It returns -1 when the connection is invalid or an exception occurs, so check
    ''' for -1 before using the value as an id.
    ''' </summary>
    Public Function SucursalResolucion_ConsultarMaxDetalleIdResolucion(pConexion As String, pResolucion As TRegSucursalResolucion) As Long
        Dim res As Long = -1
        Try
            If ValidarConexion(pConexion) Then
                Dim Tabla As New TSucursalResolucion(_Transaccion.Conexion)
                Tabla.Col = pResolucion
                res = Tabla.ConsultarMaxDetalleIdResolucion()
            End If
        Catch ex As Exception
            res = -1
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Reports whether the series already exists. res starts as True and is forced to True on
    ''' exception, so an invalid connection or an error reads as an existing series. A caller that
    ''' blocks duplicates will therefore refuse rather than proceed.
    ''' </summary>
    Public Function SucursalResolucion_ExisteSerie(pConexion As String, pResolucion As TRegSucursalResolucion) As Boolean
        Dim res As Boolean = True
        Try
            If ValidarConexion(pConexion) Then
                Dim Tabla As New TSucursalResolucion(_Transaccion.Conexion)
                Tabla.Col = pResolucion
                res = Tabla.ExisteSerie()
            End If
        Catch ex As Exception
            res = True
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Applies the same default-to-True rule as SucursalResolucion_ExisteSerie, here to the
    ''' voucher-type check done by ExisteTipoComprobante.
    ''' </summary>
    Public Function SucursalResolucion_ExisteTipoComprobante(pConexion As String, pResolucion As TRegSucursalResolucion) As Boolean
        Dim res As Boolean = True
        Try
            If ValidarConexion(pConexion) Then
                Dim Tabla As New TSucursalResolucion(_Transaccion.Conexion)
                Tabla.Col = pResolucion
                res = Tabla.ExisteTipoComprobante()
            End If
        Catch ex As Exception
            res = True
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return res
    End Function


    ''' <summary>
    ''' Passes through the Integer from ValidarRangoDocumentosResolucion, but also returns -1 on an
    ''' invalid connection or an exception. A -1 may therefore come from this wrapper rather than
    ''' from the range check.
    ''' </summary>
    Public Function SucursalResolucion_ValidarRangoDocumentosResolucion(pConexion As String, pResolucion As TRegSucursalResolucion) As Integer
        Dim res As Integer = -1
        Try
            If ValidarConexion(pConexion) Then
                Dim Tabla As New TSucursalResolucion(_Transaccion.Conexion)
                Tabla.Col = pResolucion
                res = Tabla.ValidarRangoDocumentosResolucion()
            End If
        Catch ex As Exception
            res = -1
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return res
    End Function

#End Region

    ''' <summary>
    ''' Inserts a diagnostic record from pDatos. Unlike the resolution insert, success is an empty
    ''' string with no generated id.
    ''' </summary>
    Public Function Diagnostico_Insert(pConexion As String, pDatos As TRegDiagnostico) As String
        Dim res As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Tabla As New TDiagnostico((_Transaccion.Conexion))
                Tabla.Col = pDatos
                If Not Tabla.Insert() Then
                    res = Tabla.MSG_Error
                End If
            Else
                res = "Conexion invalid!"
            End If
        Catch ex As Exception
            res = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Works on TDiagnostico: pDatos becomes Col and Modify updates that diagnostic record. It
    ''' returns an empty string on success or the error text.
    ''' </summary>
    Public Function Entrega_Direcciones_Update(pConexion As String, pDatos As TRegDiagnostico) As String
        Dim res As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Tabla As New TDiagnostico((_Transaccion.Conexion))
                Tabla.Col = pDatos
                If Not Tabla.Modify() Then
                    res = Tabla.MSG_Error
                End If
            Else
                res = "Conexion invalid!"
            End If
        Catch ex As Exception
            res = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Removes the diagnostic identified by company and the string Diagnostico_Id, the only two Col
    ''' fields set before Remove.
    ''' </summary>
    Public Function Diagnostico_Delete(pConexion As String, pEmp_id As Integer, pDiagnostico_Id As String) As String
        Dim res As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Tabla As New TDiagnostico((_Transaccion.Conexion))
                Tabla.Col.Emp_Id = pEmp_id
                Tabla.Col.Diagnostico_Id = pDiagnostico_Id
                If Not Tabla.Remove() Then
                    res = Tabla.MSG_Error
                End If
            Else
                res = "Conexion invalid!"
            End If
        Catch ex As Exception
            res = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Returns the diagnostic that ListKey loads into Col for that two-part key. It returns Nothing
    ''' when it is not found, when the connection is invalid, or on an exception.
    ''' </summary>
    Public Function Diagnostico_ListKey(pConexion As String, pEmp_id As Integer, pDiagnostico_Id As String) As TRegDiagnostico
        Dim res As TRegDiagnostico = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Tabla As New TDiagnostico((_Transaccion.Conexion))
                Tabla.Col.Emp_Id = pEmp_id
                Tabla.Col.Diagnostico_Id = pDiagnostico_Id
                If Tabla.ListKey Then
                    res = Tabla.Col
                End If
            End If
        Catch ex As Exception
            res = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Returns the diagnostics matching the filter, or Nothing for an invalid connection or an
    ''' exception, with no error text kept.
    ''' </summary>
    Public Function Diagnostico_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegDiagnostico)
        Dim res As List(Of TRegDiagnostico) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim obj As New TDiagnostico(_Transaccion.Conexion)
                res = obj.Lista(pParam)
            End If
        Catch ex As Exception
            res = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Queries stock for the articles in pArticulos, scoped by company, call center and zone. All
    ''' four values go straight to Consultar_Existencia_Articulos, since this wrapper does not parse
    ''' pArticulos.
    ''' </summary>
    Public Function ArticuloExistencia_Consultar_Articulos(pConexion As String, pEmpresaId As Integer, pCallCenterId As Integer, pZonaId As Integer, pArticulos As String) As List(Of TRegArticuloExistencia)
        Dim res As List(Of TRegArticuloExistencia) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Tabla As New TArticuloExistencia((_Transaccion.Conexion))
                res = Tabla.Consultar_Existencia_Articulos(pEmpresaId, pCallCenterId, pZonaId, pArticulos)
            End If
        Catch ex As Exception
            res = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Returns exemption types as the DataSet filled by List. It follows the same GenereDSError
    ''' convention as the alert query, so failures still arrive as a DataSet.
    ''' </summary>
    Public Function Tipo_Exoneracion_Lista(pConexion As String, pParam As ParamFilter) As DataSet
        Dim ds As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Tabla As New TExoneracion((_Transaccion.Conexion))
                If Tabla.List(pParam) Then
                    ds = Tabla.Data
                Else
                    ds = GenereDSError(Tabla.MSG_Error)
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
    ''' Returns branch indicators for the filter, with three outcomes. Normally it is the real list.
    ''' When Lista returns Nothing or the connection is invalid, it is a one-row list whose
    ''' MensajeError carries the failure text. Only a thrown exception gives Nothing.
    ''' </summary>
    Public Function SucursalIndicador_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegSucursalIndicador)
        Dim res As List(Of TRegSucursalIndicador) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim obj As New TSucursalIndicador(_Transaccion.Conexion)
                res = obj.Lista(pParam)
                ' A Nothing from Lista becomes a single error row, so the caller receives the
                ' table object's MSG_Error instead of an unexplained Nothing.
                If res Is Nothing Then
                    res = New List(Of TRegSucursalIndicador)
                    Dim row As New TRegSucursalIndicador
                    row.MensajeError = obj.MSG_Error
                    res.Add(row)
                End If
            Else
                res = New List(Of TRegSucursalIndicador)
                Dim row As New TRegSucursalIndicador
                row.MensajeError = "Conexión inválida"
                res.Add(row)
            End If
        Catch ex As Exception
            res = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Saves changes to one branch indicator through Modify; an empty string means success.
    ''' </summary>
    Public Function SucursalIndicador_Update(pConexion As String, pDatos As TRegSucursalIndicador) As String
        Dim res As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Tabla As New TSucursalIndicador((_Transaccion.Conexion))
                Tabla.Col = pDatos
                If Not Tabla.Modify() Then
                    res = Tabla.MSG_Error
                End If
            Else
                res = "Conexion invalid!"
            End If
        Catch ex As Exception
            res = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Lists notifications for indicator pIndicador using the same error-row convention as
    ''' SucursalIndicador_Lista. Callers should check MensajeError on the first row before treating
    ''' the entries as data.
    ''' </summary>
    Public Function SucIndNotificacion_Lista(pConexion As String, pIndicador As Integer) As List(Of TRegSucursalIndicadorNotificacion)
        Dim res As List(Of TRegSucursalIndicadorNotificacion) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim obj As New TSucursalIndicadorNotificacion(_Transaccion.Conexion)
                res = obj.Lista(pIndicador)
                If res Is Nothing Then
                    res = New List(Of TRegSucursalIndicadorNotificacion)
                    Dim row As New TRegSucursalIndicadorNotificacion
                    row.MensajeError = obj.MSG_Error
                    res.Add(row)
                End If
            Else
                res = New List(Of TRegSucursalIndicadorNotificacion)
                Dim row As New TRegSucursalIndicadorNotificacion
                row.MensajeError = "Conexión inválida"
                res.Add(row)
            End If
        Catch ex As Exception
            res = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return res
    End Function

End Class
