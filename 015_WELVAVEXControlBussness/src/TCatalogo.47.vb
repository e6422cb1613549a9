' Exposes business-layer operations for cash-register resolutions, frequent-client active cards
' and cards, accumulated expense type per branch, and frequent-client draws. Each operation is a
' function that takes a connection string and returns a plain result. Every function follows the
' same path. ValidarConexion checks pConexion, a table object is built on the shared
' _Transaccion.Conexion, and its Col record is filled with the inputs. One data method then runs,
' and its result or MSG_Error becomes the return value. The Finally block closes
' _Transaccion.Conexion after each call, so every call validates again. Exceptions raised inside
' the Try block are caught and turned into an error string, Nothing, a sentinel number or an error
' DataSet.
Imports WELVAVEX.AccesoDatos.Contantes
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoTablas.Constantes
Imports WELVAVEX.Catalogos
Imports System.Data.SqlClient
Imports WELVAVEX.ASIENTOSLDCOM
Imports Newtonsoft.Json

Partial Public Class TCatalogo
    Inherits TControlBusiness

#Region "Catalogo_Caja_Resolucion"

    ''' <summary>
    ''' Writes the whole pDatos record through Modify. Returns an empty string on success; otherwise
    ''' it returns MSG_Error, the fixed invalid-connection text or the exception message, so callers
    ''' test for an empty result rather than a Boolean.
    ''' </summary>
    Public Function CajaResolucion_Update(pConexion As String, pDatos As TRegCajaResolucion) As String
        Dim sError As String = ""

        Try
            ' ValidarConexion runs first and gates the data call; when it returns False, no table
            ' object is created and only the error text is set.
            If ValidarConexion(pConexion) Then
                Dim obj As New TCajaResolucion(_Transaccion.Conexion)
                ' Col is replaced by the caller's record, so Modify works on the key and values
                ' exactly as the caller filled them.
                obj.Col = pDatos

                If Not obj.Modify() Then
                    sError = obj.MSG_Error
                End If
            Else
                ' Fixed text returned when ValidarConexion rejects pConexion; the write functions
                ' in this class use this same string.
                sError = "Conexion invalid!"
            End If
        Catch ex As Exception
            sError = ex.Message
        Finally
            ' Closing here runs on success, on a failed Modify and after an exception, and also
            ' when ValidarConexion returned False.
            _Transaccion.Conexion.Close()
        End Try

        Return sError
    End Function

    ''' <summary>
    ''' Deletes one resolution detail identified by the four-part key of company, branch, register
    ''' and detail, with the same empty-string-on-success convention as the update.
    ''' </summary>
    Public Function CajaResolucion_Delete(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pDetalle_Id As Integer) As String
        Dim sError As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim obj As New TCajaResolucion(_Transaccion.Conexion)
                obj.Col.Emp_Id = pEmp_Id
                obj.Col.Suc_Id = pSuc_Id
                obj.Col.Caja_Id = pCaja_Id
                obj.Col.Detalle_Id = pDetalle_Id

                ' Remove's outcome is reported only through MSG_Error; a successful delete leaves
                ' sError empty.
                If Not obj.Remove() Then
                    sError = obj.MSG_Error
                End If
            Else
                sError = "Conexion invalid!"
            End If
        Catch ex As Exception
            sError = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return sError
    End Function

    ''' <summary>
    ''' Returns the record found by the four-part key, or Nothing when the connection is invalid,
    ''' the row is not found or an exception occurs; the caller cannot tell these three cases apart.
    ''' </summary>
    Public Function CajaResolucion_ListKey(pConexion As String, pEmp_Id As Integer,
                                           pSuc_Id As Integer, pCaja_Id As Integer, pDetalle_Id As Integer) As TRegCajaResolucion
        Dim dt As TRegCajaResolucion = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim obj As New TCajaResolucion(_Transaccion.Conexion)
                obj.Col.Emp_Id = pEmp_Id
                obj.Col.Suc_Id = pSuc_Id
                obj.Col.Caja_Id = pCaja_Id
                obj.Col.Detalle_Id = pDetalle_Id

                If obj.ListKey() Then
                    ' The Col instance that ListKey just filled is handed back as the result.
                    dt = obj.Col
                End If
            End If
        Catch ex As Exception
            ' The exception message is discarded here, so callers of the lookup functions get no
            ' reason for a Nothing result.
            dt = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Lists the resolution rows for one register by setting the key without Detalle_Id. Nothing
    ''' means the connection check failed or an exception occurred; otherwise the result of Lista is
    ''' passed on unchanged.
    ''' </summary>
    Public Function CajaResolucion_Lista(pConexion As String, pEmp_Id As Integer,
                                           pSuc_Id As Integer, pCaja_Id As Integer) As List(Of TRegCajaResolucion)
        Dim lista As List(Of TRegCajaResolucion) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim obj As New TCajaResolucion(_Transaccion.Conexion)
                obj.Col.Emp_Id = pEmp_Id
                obj.Col.Suc_Id = pSuc_Id
                obj.Col.Caja_Id = pCaja_Id

                lista = obj.Lista()
            End If
        Catch ex As Exception
            lista = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return lista
    End Function


    ''' <summary>
    ''' Looks up a register's resolution by series and consecutive type instead of by detail id; the
    ''' five fields set below are the only inputs placed in Col before ListKey_Serie runs.
    ''' </summary>
    Public Function CajaResolucion_ListKey_Serie(pConexion As String, pEmp_Id As Integer,
                                           pSuc_Id As Integer, pCaja_Id As Integer,
                                           pSerie As String, pTipoConsecutivo As String) As TRegCajaResolucion
        Dim dt As TRegCajaResolucion = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim obj As New TCajaResolucion(_Transaccion.Conexion)
                obj.Col.Emp_Id = pEmp_Id
                obj.Col.Suc_Id = pSuc_Id
                obj.Col.Serie_Id = pSerie
                obj.Col.SubDoc_Tipo_Consecutivo = pTipoConsecutivo
                obj.Col.Caja_Id = pCaja_Id

                If obj.ListKey_Serie() Then
                    dt = obj.Col
                End If
            End If
        Catch ex As Exception
            dt = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Only Serie_Id is placed in Col, so this lookup is given no company, branch or register to
    ''' narrow it. The matching record or Nothing is returned.
    ''' </summary>
    Public Function CajaResolucion_Existe_Serie(pConexion As String, pSerie As String) As TRegCajaResolucion
        Dim dt As TRegCajaResolucion = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim obj As New TCajaResolucion(_Transaccion.Conexion)
                obj.Col.Serie_Id = pSerie

                If obj.Existe_Serie() Then
                    dt = obj.Col
                End If
            End If
        Catch ex As Exception
            dt = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Checks a resolution number within one company through GetResolucion_Empresa and returns the
    ''' record left in Col, or Nothing.
    ''' </summary>
    Public Function CajaResolucion_Existe_Resolucion(pConexion As String, pEmp_Id As Integer, pResolucion As String) As TRegCajaResolucion
        Dim dt As TRegCajaResolucion = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim obj As New TCajaResolucion(_Transaccion.Conexion)
                obj.Col.Emp_Id = pEmp_Id
                obj.Col.Resolucion_Id = pResolucion

                If obj.GetResolucion_Empresa() Then
                    dt = obj.Col
                End If
            End If
        Catch ex As Exception
            dt = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Returns the final document number for a company's series as given by
    ''' GetDocumentoFinal_Serie. Returns 0 when the connection is invalid or an exception occurs, so
    ''' a caller seeing 0 cannot tell a failure from a returned 0.
    ''' </summary>
    Public Function CajaResolucion_GetDocumentoFinal_Serie(pConexion As String, pEmp_Id As Integer, pSerie As String) As Integer
        Dim final As Integer = 0
        Try
            If ValidarConexion(pConexion) Then
                Dim obj As New TCajaResolucion(_Transaccion.Conexion)
                obj.Col.Emp_Id = pEmp_Id
                obj.Col.Serie_Id = pSerie

                final = obj.GetDocumentoFinal_Serie()
            End If
        Catch ex As Exception
            final = 0
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return final
    End Function

    ''' <summary>
    ''' Unlike the series lookup, no register is set here. The key is company, branch, series,
    ''' consecutive type and Resolucion_Tipo_Comprobante_FE.
    ''' </summary>
    Public Function CajaResolucion_ListKey_TipoComprobante(pConexion As String, pEmp_Id As Integer,
                                           pSuc_Id As Integer, pSerie As String,
                                           pTipoConsecutivo As String, pTipoComprobante As String) As TRegCajaResolucion
        Dim dt As TRegCajaResolucion = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim obj As New TCajaResolucion(_Transaccion.Conexion)
                obj.Col.Emp_Id = pEmp_Id
                obj.Col.Suc_Id = pSuc_Id
                obj.Col.Serie_Id = pSerie
                obj.Col.SubDoc_Tipo_Consecutivo = pTipoConsecutivo
                obj.Col.Resolucion_Tipo_Comprobante_FE = pTipoComprobante

                If obj.ListKey_TipoComprobante() Then
                    dt = obj.Col
                End If
            End If
        Catch ex As Exception
            dt = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Fetches the active resolution for a register and consecutive type through
    ''' ObtenerCajaResolucion_Activa. Nothing covers not found, an invalid connection and exceptions
    ''' alike.
    ''' </summary>
    Public Function CajaResolucionActiva_ListKey(pConexion As String, pEmp_Id As Integer,
                                           pSuc_Id As Integer, pCaja_Id As Integer, pSubDoc_Tipo_Consecutivo As String) As TRegCajaResolucion
        Dim dt As TRegCajaResolucion = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim obj As New TCajaResolucion(_Transaccion.Conexion)
                obj.Col.Emp_Id = pEmp_Id
                obj.Col.Suc_Id = pSuc_Id
                obj.Col.Caja_Id = pCaja_Id
                obj.Col.SubDoc_Tipo_Consecutivo = pSubDoc_Tipo_Consecutivo

                If obj.ObtenerCajaResolucion_Activa() Then
                    dt = obj.Col
                End If
            End If
        Catch ex As Exception
            dt = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Uses the same key as the active lookup but calls ObtenerCajaResolucion_Pendiente with True;
    ''' the record returned is whatever that method leaves in Col.
    ''' </summary>
    Public Function CajaResolucionPendiente_ListKey(pConexion As String, pEmp_Id As Integer,
                                           pSuc_Id As Integer, pCaja_Id As Integer, pSubDoc_Tipo_Consecutivo As String) As TRegCajaResolucion
        Dim dt As TRegCajaResolucion = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim obj As New TCajaResolucion(_Transaccion.Conexion)
                obj.Col.Emp_Id = pEmp_Id
                obj.Col.Suc_Id = pSuc_Id
                obj.Col.Caja_Id = pCaja_Id
                obj.Col.SubDoc_Tipo_Consecutivo = pSubDoc_Tipo_Consecutivo

                If obj.ObtenerCajaResolucion_Pendiente(True) Then
                    dt = obj.Col
                End If
            End If
        Catch ex As Exception
            dt = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Passes pDetalle_id as an argument to SetNumeroResolucion instead of placing it in Col. The
    ''' result is True only when that call succeeds; False also covers an invalid connection and
    ''' exceptions, so no error text reaches the caller.
    ''' </summary>
    Public Function CajaResolucion_Inicializa(pConexion As String, pEmp_Id As Integer,
                                           pSuc_Id As Integer, pCaja_Id As Integer,
                                           pSubDoc_Tipo_Consecutivo As String, pDetalle_id As Long) As Boolean
        Dim resultado As Boolean = False
        Try
            If ValidarConexion(pConexion) Then
                Dim obj As New TCajaResolucion(_Transaccion.Conexion)
                obj.Col.Emp_Id = pEmp_Id
                obj.Col.Suc_Id = pSuc_Id
                obj.Col.Caja_Id = pCaja_Id
                obj.Col.SubDoc_Tipo_Consecutivo = pSubDoc_Tipo_Consecutivo

                If obj.SetNumeroResolucion(pDetalle_id) Then
                    resultado = True
                End If
            End If
        Catch ex As Exception
            resultado = False
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return resultado
    End Function

    ''' <summary>
    ''' Mirrors CajaResolucion_Inicializa with the same key, but calls SetNumeroResolucionVencida;
    ''' it likewise reports only True or False.
    ''' </summary>
    Public Function CajaResolucion_Inicializa_Vencida(pConexion As String, pEmp_Id As Integer,
                                           pSuc_Id As Integer, pCaja_Id As Integer,
                                           pSubDoc_Tipo_Consecutivo As String, pDetalle_id As Long) As Boolean
        Dim resultado As Boolean = False
        Try
            If ValidarConexion(pConexion) Then
                Dim obj As New TCajaResolucion(_Transaccion.Conexion)
                obj.Col.Emp_Id = pEmp_Id
                obj.Col.Suc_Id = pSuc_Id
                obj.Col.Caja_Id = pCaja_Id
                obj.Col.SubDoc_Tipo_Consecutivo = pSubDoc_Tipo_Consecutivo

                If obj.SetNumeroResolucionVencida(pDetalle_id) Then
                    resultado = True
                End If
            End If
        Catch ex As Exception
            resultado = False
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return resultado
    End Function

    ''' <summary>
    ''' -1 is the failure sentinel here. It is kept when the connection is invalid and restored on
    ''' exception, so any result of 0 or more came from ConsultarMaxDetalleIdResolucion.
    ''' </summary>
    Public Function CajaResolucion_ConsultarMaxDetalleIdResolucion(pConexion As String, pResolucion As TRegCajaResolucion) As Long
        Dim cantidad As Long = -1
        Try
            If ValidarConexion(pConexion) Then
                Dim obj As New TCajaResolucion(_Transaccion.Conexion)
                obj.Col = pResolucion
                cantidad = obj.ConsultarMaxDetalleIdResolucion()
            End If
        Catch ex As Exception
            cantidad = -1
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return cantidad
    End Function

    Public Function CajaResolucion_ExisteSerie(pConexion As String, pResolucion As TRegCajaResolucion) As Boolean
        ' existe starts as True and is reset to True on exception, so an invalid connection or an
        ' error reports the series as existing. A caller that rejects a series on True will also
        ' reject it whenever the check could not run.
        Dim existe As Boolean = True
        Try
            If ValidarConexion(pConexion) Then
                Dim obj As New TCajaResolucion(_Transaccion.Conexion)
                obj.Col = pResolucion

                existe = obj.ExisteSerie()
            End If
        Catch ex As Exception
            existe = True
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return existe
    End Function

    ''' <summary>
    ''' Uses the same True-on-failure default as the series check: only a completed
    ''' ExisteTipoComprobante call can yield False.
    ''' </summary>
    Public Function CajaResolucion_ExisteTipoComprobante(pConexion As String, pResolucion As TRegCajaResolucion) As Boolean
        Dim existe As Boolean = True
        Try
            If ValidarConexion(pConexion) Then
                Dim obj As New TCajaResolucion(_Transaccion.Conexion)
                obj.Col = pResolucion

                existe = obj.ExisteTipoComprobante()
            End If
        Catch ex As Exception
            existe = True
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return existe
    End Function

    ''' <summary>
    ''' Returns the code ValidarRangoDocumentosResolucion gives for the record's document range, or
    ''' -1 when the connection is invalid or an exception occurs; a -1 from the method itself reads
    ''' the same as a failure.
    ''' </summary>
    Public Function CajaResolucion_ValidarRangoDocumentosResolucion(pConexion As String, pResolucion As TRegCajaResolucion) As Integer
        Dim tipoResolucion As Integer = -1
        Try
            If ValidarConexion(pConexion) Then
                Dim obj As New TCajaResolucion(_Transaccion.Conexion)
                obj.Col = pResolucion

                tipoResolucion = obj.ValidarRangoDocumentosResolucion()
            End If
        Catch ex As Exception
            tipoResolucion = -1
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return tipoResolucion
    End Function

#End Region


#Region "Cliente Frecuente Tarjeta Activa"

    ''' <summary>
    ''' Unlike the other write functions, success does not return an empty string. It returns "ID:"
    ''' followed by Col.CF_Tarjeta_Id, so an id of 57 gives "ID:57". Failure returns MSG_Error, the
    ''' invalid-connection text or the exception message, so callers look for the "ID:" prefix.
    ''' </summary>
    Public Function Cliente_Frecuente_Tarjeta_Activa_Insert(pConexion As String, pDatos As TRegCFTarjetaActiva) As String
        Dim Resp As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim obj As New TCFTarjetaActiva(_Transaccion.Conexion)
                obj.Col = pDatos


                If Not obj.Insert Then
                    Resp = obj.MSG_Error
                Else
                    ' The id is read from Col after Insert returns, so any value Insert writes
                    ' back into Col is what the caller receives.
                    Resp = "ID:" & obj.Col.CF_Tarjeta_Id
                End If

            Else
                Resp = "Conexion invalid!"
            End If
        Catch ex As Exception
            Resp = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Resp
    End Function

    ''' <summary>
    ''' The card id is an Integer here, while the frequent-client card lookups further down take a
    ''' String id.
    ''' </summary>
    Public Function Cliente_Frecuente_Tarjeta_Activa_ListKey(pConexion As String, pEmp_Id As Integer, pCFTA_Id As Integer) As TRegCFTarjetaActiva
        Dim Tarjeta As TRegCFTarjetaActiva = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim obj As New TCFTarjetaActiva(_Transaccion.Conexion)
                obj.Col.Emp_Id = pEmp_Id
                obj.Col.CF_Tarjeta_Id = pCFTA_Id

                If obj.ListKey() Then
                    Tarjeta = obj.Col
                End If

            End If

        Catch ex As Exception
            Tarjeta = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Tarjeta
    End Function

    ''' <summary>
    ''' Answers with a DataSet either way: obj.Data after a successful List, or a DataSet from
    ''' GenereDSError carrying MSG_Error, the invalid-connection text or the exception message.
    ''' </summary>
    Public Function Cliente_Frecuente_Tarjeta_Activa_List(pConexion As String, pParam As ParamFilter) As DataSet
        Dim ds As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim obj As New TCFTarjetaActiva(_Transaccion.Conexion)
                ' No Col fields are set; the filter in pParam is the only input to List.
                If obj.List(pParam) Then
                    ds = obj.Data
                Else
                    ds = GenereDSError(obj.MSG_Error)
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

#End Region

#Region "Cliente Frecuente Tarjeta"


    ''' <summary>
    ''' Replaces Col with the caller's card record and calls Modify; the reply is empty on success,
    ''' otherwise the error text.
    ''' </summary>
    Public Function Cliente_Frecuente_Tarjeta_Update(pConexion As String, pDatos As TRegCFTarjeta) As String
        Dim Resp As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim obj As New TCFTarjeta(_Transaccion.Conexion)
                obj.Col = pDatos


                If Not obj.Modify Then
                    Resp = obj.MSG_Error
                End If

            Else
                Resp = "Conexion invalid!"
            End If
        Catch ex As Exception
            Resp = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Resp
    End Function

    ''' <summary>
    ''' Reads a card by company and string id through ListKey and returns Col on success, or Nothing
    ''' on not found, an invalid connection or an exception.
    ''' </summary>
    Public Function Cliente_Frecuente_Tarjeta_ListKey(pConexion As String, pEmp_Id As Integer, pCF_Tarjeta_Id As String) As TRegCFTarjeta
        Dim Tarjeta As TRegCFTarjeta = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim obj As New TCFTarjeta(_Transaccion.Conexion)
                obj.Col.Emp_Id = pEmp_Id
                obj.Col.CF_Tarjeta_Id = pCF_Tarjeta_Id

                If obj.ListKey Then
                    Tarjeta = obj.Col
                End If

            End If

        Catch ex As Exception
            Tarjeta = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Tarjeta
    End Function

    ''' <summary>
    ''' Uses the same key as Cliente_Frecuente_Tarjeta_ListKey but loads through
    ''' ListKeyTarjetaDatos(True); the record returned is whatever that method leaves in Col.
    ''' </summary>
    Public Function Cliente_Frecuente_ListKeyTarjeta(pConexion As String, pEmp_Id As Integer, pCF_Tarjeta_Id As String) As TRegCFTarjeta
        Dim Tarjeta As TRegCFTarjeta = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim obj As New TCFTarjeta(_Transaccion.Conexion)
                obj.Col.Emp_Id = pEmp_Id
                obj.Col.CF_Tarjeta_Id = pCF_Tarjeta_Id

                If obj.ListKeyTarjetaDatos(True) = True Then
                    Tarjeta = obj.Col
                End If
            End If
        Catch ex As Exception
            Tarjeta = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Tarjeta
    End Function

    ''' <summary>
    ''' Follows the same DataSet convention as the active-card list: real data on success, and a
    ''' GenereDSError DataSet on each failure path.
    ''' </summary>
    Public Function Cliente_Frecuente_Tarjeta_List(pConexion As String, pParam As ParamFilter) As DataSet
        Dim ds As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim obj As New TCFTarjeta(_Transaccion.Conexion)
                If obj.List(pParam) Then
                    ds = obj.Data
                Else
                    ds = GenereDSError(obj.MSG_Error)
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

#End Region
#Region "Tipo Gasto X Sucursal Acumulado"

    ''' <summary>
    ''' Inserts the whole pDatos record. Unlike the active-card insert, success returns an empty
    ''' string, not an id.
    ''' </summary>
    Public Function Tipo_Gasto_X_Sucursal_Acumulado_Insert(pConexion As String, pDatos As TRegTipoGastoXSucursalAcumulado) As String
        Dim Resp As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim obj As New TTipoGastoXSucursalAcumulado(_Transaccion.Conexion)
                obj.Col = pDatos

                If Not obj.Insert Then
                    Resp = obj.MSG_Error
                End If
            Else
                Resp = "Conexion invalid!"
            End If
        Catch ex As Exception
            Resp = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Resp
    End Function

    Public Function Tipo_Gasto_X_Sucursal_Acumulado_Update(pConexion As String, pDatos As TRegTipoGastoXSucursalAcumulado) As String
        Dim Resp As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim obj As New TTipoGastoXSucursalAcumulado(_Transaccion.Conexion)
                obj.Col = pDatos

                If Not obj.Modify Then
                    Resp = obj.MSG_Error
                End If
            Else
                Resp = "Conexion invalid!"
            End If
        Catch ex As Exception
            Resp = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Resp
    End Function

    ''' <summary>
    ''' Deletes one accumulated row keyed by company, expense type, branch and Periodo; Periodo is
    ''' passed on as the String given, with no formatting here.
    ''' </summary>
    Public Function Tipo_Gasto_X_Sucursal_Acumulado_Delete(pConexion As String, pEmp_id As Integer, pTipoGasto_Id As Integer, pSuc_Id As Integer, pPeriodo As String) As String
        Dim Resp As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim obj As New TTipoGastoXSucursalAcumulado(_Transaccion.Conexion)
                obj.Col.Emp_id = pEmp_id
                obj.Col.TipoGasto_Id = pTipoGasto_Id
                obj.Col.Suc_Id = pSuc_Id
                obj.Col.Periodo = pPeriodo

                If Not obj.Remove() Then
                    Resp = obj.MSG_Error
                End If
            Else
                Resp = "Conexion invalid!"
            End If

        Catch ex As Exception
            Resp = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Resp
    End Function

    ''' <summary>
    ''' Returns the accumulated row for the four-part key, or Nothing on not found, an invalid
    ''' connection or an exception.
    ''' </summary>
    Public Function Tipo_Gasto_X_Sucursal_Acumulado_ListKey(pConexion As String,
                                           pEmp_id As Integer,
                                           pTipoGasto_Id As Integer,
                                           pSuc_Id As Integer,
                                           pPeriodo As String) As TRegTipoGastoXSucursalAcumulado
        Dim oReg As TRegTipoGastoXSucursalAcumulado = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim obj As New TTipoGastoXSucursalAcumulado(_Transaccion.Conexion)
                obj.Col.Emp_id = pEmp_id
                obj.Col.TipoGasto_Id = pTipoGasto_Id
                obj.Col.Suc_Id = pSuc_Id
                obj.Col.Periodo = pPeriodo

                If obj.ListKey Then
                    oReg = obj.Col
                End If
            End If
        Catch ex As Exception
            oReg = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return oReg
    End Function

    ''' <summary>
    ''' Lists rows by filter, returning the same data-or-error DataSet as the other List functions.
    ''' </summary>
    Public Function Tipo_Gasto_X_Sucursal_Acumulado_List(pConexion As String, pParam As ParamFilter) As DataSet
        Dim ds As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim obj As New TTipoGastoXSucursalAcumulado(_Transaccion.Conexion)
                If obj.List(pParam) Then
                    ds = obj.Data
                Else
                    ds = GenereDSError(obj.MSG_Error)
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

#End Region

#Region "Cliente Frecuente Sorteo"

    ''' <summary>
    ''' Draw writes follow the empty-string-on-success convention, with any failure reported as
    ''' MSG_Error, the invalid-connection text or the exception message.
    ''' </summary>
    Public Function Cliente_Frecuente_Sorteo_Insert(pConexion As String, pDatos As TRegCFSorteo) As String
        Dim Resp As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim obj As New TCFSorteo(_Transaccion.Conexion)
                obj.Col = pDatos

                If Not obj.Insert Then
                    Resp = obj.MSG_Error
                End If
            Else
                Resp = "Conexion invalid!"
            End If
        Catch ex As Exception
            Resp = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Resp
    End Function

    ''' <summary>
    ''' Replaces Col with pDatos and calls Modify; the reply is empty on success, otherwise the
    ''' error text.
    ''' </summary>
    Public Function Cliente_Frecuente_Sorteo_Update(pConexion As String, pDatos As TRegCFSorteo) As String
        Dim Resp As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim obj As New TCFSorteo(_Transaccion.Conexion)
                obj.Col = pDatos

                If Not obj.Modify Then
                    Resp = obj.MSG_Error
                End If
            Else
                Resp = "Conexion invalid!"
            End If
        Catch ex As Exception
            Resp = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Resp
    End Function

#End Region

End Class
