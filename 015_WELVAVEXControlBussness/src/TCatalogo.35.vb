' Gives TCatalogo thin wrappers over the data-access classes for sub-documents, sub-document
' consecutive types, Cedi interface types, rounding ranges, sales rounding ranges, price bitácoras
' and services. Every method takes the same path: ValidarConexion must accept pConexion, then a
' data-access object is built on the shared _Transaccion.Conexion, key fields are loaded into its
' Col record, one query or command runs, and the Finally block closes that connection. No
' exception leaves a method. DataSet methods wrap the message with GenereDSError, String methods
' return the message text, and record or list methods return Nothing. The connection is closed at
' the end of every call, so each call validates again before it touches the database.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports Welvavex.Parametros

Imports System
Imports WELVAVEX.Catalogos
Imports WELVAVEX.InterfazCedi

Partial Public Class TCatalogo
    Inherits TControlBusiness


#Region "TSubDocumento"
    ''' <summary>
    ''' Copies company, document id and the branch's GeneraFE flag from pParam into Col and runs
    ''' ConsultaPorTipo. Callers always get a DataSet back, either Obj.Data or the one GenereDSError
    ''' builds from MSG_Error. They must inspect it to tell an error from real rows.
    ''' </summary>
    Public Function SubDocumento_List_X_Tipo(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        ' Every branch below returns explicitly, so this Nothing is never what the caller
        ' receives.
        SubDocumento_List_X_Tipo = Nothing
        Try

            If ValidarConexion(pConexion) Then
                Dim Obj As New TSubDocumento(_Transaccion.Conexion)
                Obj.Col.Emp_Id = pParam.Empresa
                Obj.Col.Doc_Id = pParam.DocId
                Obj.Col.GeneraFE = pParam.SucGeneraFE

                If Obj.ConsultaPorTipo() Then
                    Return Obj.Data
                Else
                    Return GenereDSError(Obj.MSG_Error)
                End If
            Else
                Return GenereDSError("Conexion invalid!")
            End If

        Catch ex As Exception
            Return GenereDSError(ex.Message)
        Finally
            ' Runs after whichever Return above has produced its value, and also when
            ' ValidarConexion failed, so the shared connection is closed on every exit. A returned
            ' DataSet is an in-memory container and stays usable after the close.
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Unlike SubDocumento_List_X_Tipo, nothing is copied into Col here. The whole filter and the
    ''' separate pSuc_Id_FE flag go straight to List_Subdocumentos_Caja, which decides how to use
    ''' them.
    ''' </summary>
    Public Function SubDocumento_List_Caja(ByVal pConexion As String, ByVal pParam As ParamFilter, ByVal pSuc_Id_FE As Boolean) As DataSet
        SubDocumento_List_Caja = Nothing
        Try

            If ValidarConexion(pConexion) Then
                Dim obj As New TSubDocumento(_Transaccion.Conexion)


                If obj.List_Subdocumentos_Caja(pParam, pSuc_Id_FE) Then
                    Return obj.Data
                Else
                    Return GenereDSError(obj.MSG_Error)
                End If
            Else
                Return GenereDSError("Conexion invalid!")
            End If

        Catch ex As Exception
            Return GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' The only selector passed to ConsultaParaReporte is pEmpresa. It follows the same
    ''' error-to-DataSet convention as the other DataSet methods.
    ''' </summary>
    Public Function SubDocumento_Consulta_Para_Reporte(ByVal pConexion As String, ByVal pEmpresa As Integer) As DataSet
        SubDocumento_Consulta_Para_Reporte = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim obj As New TSubDocumento(_Transaccion.Conexion)
                If obj.ConsultaParaReporte(pEmpresa) Then
                    Return obj.Data
                Else
                    Return GenereDSError(obj.MSG_Error)
                End If
            Else
                Return GenereDSError("Conexion invalid!")
            End If

        Catch ex As Exception
            Return GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
#End Region

#Region "TSubDocumentoTipoConsecutivo"
    ''' <summary>
    ''' Returns the full list from TSubDocumentoTipoConsecutivo.Lista. On a failed validation or any
    ''' exception it returns Nothing, and the error message is discarded, so Nothing is the caller's
    ''' only failure signal.
    ''' </summary>
    Public Function SubDocumentoTipoConse_Lista(ByVal pConexion As String) As List(Of TRegSubDocumentoTipoConsecutivo)
        SubDocumentoTipoConse_Lista = Nothing

        Try
            If ValidarConexion(pConexion) Then
                SubDocumentoTipoConse_Lista = New TSubDocumentoTipoConsecutivo(_Transaccion.Conexion).Lista()
            End If
            ' Exit Function returns the function's own variable: the list when validation passed,
            ' otherwise the Nothing set at the top.
            Exit Function
        Catch ex As Exception
            Return Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same shape and same Nothing-on-failure contract as SubDocumentoTipoConse_Lista, but the list
    ''' comes from ListaSuc.
    ''' </summary>
    Public Function SubDocumentoTipoConse_ListaSuc(ByVal pConexion As String) As List(Of TRegSubDocumentoTipoConsecutivo)
        SubDocumentoTipoConse_ListaSuc = Nothing

        Try
            If ValidarConexion(pConexion) Then
                SubDocumentoTipoConse_ListaSuc = New TSubDocumentoTipoConsecutivo(_Transaccion.Conexion).ListaSuc()
            End If
            Exit Function
        Catch ex As Exception
            Return Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
#End Region

#Region "TCediTipoInterfaz"
    ''' <summary>
    ''' Passes company and branch straight to ListCediTipoInterfaz and returns its list. When
    ''' validation fails, control reaches Exit Function and the Nothing from the first assignment is
    ''' returned.
    ''' </summary>
    Public Function Cedi_TipoInterfaz_List(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_ID As Integer) As List(Of TRegCediTipoInterfaz)
        Cedi_TipoInterfaz_List = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New TCediTipoInterfaz(_Transaccion.Conexion)
                Return Obj.ListCediTipoInterfaz(pEmp_Id, pSuc_ID)
            End If
            Exit Function
        Catch ex As Exception
            Return Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
#End Region

#Region "TRedondeoRangos"
    ''' <summary>
    ''' Contract shared by the String methods: an empty string means success. Any other text is
    ''' MSG_Error, the validation message or an exception message, so callers must test for the
    ''' empty string rather than for a flag.
    ''' </summary>
    Public Function Redondeo_Rangos_Insert(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pDatos As TRegRedondeoRangos) As String
        Redondeo_Rangos_Insert = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim obj As New TRedondeoRangos(_Transaccion.Conexion)
                ' The caller's record becomes Col as a whole, so every field the insert uses,
                ' company included, comes from pDatos.
                obj.Col = pDatos

                If Not obj.Insert() Then
                    Return obj.MSG_Error
                End If
            Else
                Return "Conexion invalid!"
            End If
        Catch ex As Exception
            Return ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Modify works only from the fields carried in pDatos. A failed Modify returns MSG_Error, and
    ''' success leaves the empty string set on the next line.
    ''' </summary>
    Public Function Redondeo_Rangos_Update(ByVal pConexion As String, ByVal pDatos As TRegRedondeoRangos) As String
        Redondeo_Rangos_Update = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim obj As New TRedondeoRangos(_Transaccion.Conexion)
                obj.Col = pDatos

                If Not obj.Modify() Then
                    Return obj.MSG_Error
                End If
            Else
                Return "Conexion invalid!"
            End If
        Catch ex As Exception
            Return ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' A rounding range is addressed by company plus both bounds, Desde and Hasta. These three
    ''' values are the only ones placed in Col before Remove, so the Doubles passed in have to match
    ''' the stored bounds of the intended row.
    ''' </summary>
    Public Function Redondeo_Rangos_Delete(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pRedondeo_Desde As Double, ByVal pRedondeo_Hasta As Double) As String
        Redondeo_Rangos_Delete = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim obj As New TRedondeoRangos(_Transaccion.Conexion)
                obj.Col.Emp_id = pEmp_id
                obj.Col.Desde = pRedondeo_Desde
                obj.Col.Hasta = pRedondeo_Hasta

                If Not obj.Remove() Then
                    Return obj.MSG_Error
                End If
            Else
                Return "Conexion invalid!"
            End If
        Catch ex As Exception
            Return ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Loads the same three-part key into Col and calls ListKey. Col is returned only when ListKey
    ''' reports success; otherwise the result stays Nothing, and a missing row, a rejected
    ''' connection and an exception all look alike to the caller.
    ''' </summary>
    Public Function Redondeo_Rangos_ListKey(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pRedondeo_Desde As Double, ByVal pRedondeo_Hasta As Double) As TRegRedondeoRangos
        Redondeo_Rangos_ListKey = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim obj As New TRedondeoRangos(_Transaccion.Conexion)
                obj.Col.Emp_id = pEmp_id
                obj.Col.Desde = pRedondeo_Desde
                obj.Col.Hasta = pRedondeo_Hasta

                If obj.ListKey() Then
                    Redondeo_Rangos_ListKey = obj.Col
                End If
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' The filtering is left to ParamFilter inside Lista. It returns Nothing on an invalid
    ''' connection or an exception.
    ''' </summary>
    Public Function Redondeo_Rangos_Lista(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegRedondeoRangos)
        Redondeo_Rangos_Lista = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New TRedondeoRangos(_Transaccion.Conexion)
                Return Obj.Lista(pParam)
            End If
            Exit Function
        Catch ex As Exception
            Return Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Only Emp_id is set before Lista_Para_Redondeo, so company is the one selector this list
    ''' receives.
    ''' </summary>
    Public Function Redondeo_Rangos_Lista_Aplicacion(ByVal pConexion As String, ByVal pEmp_Id As Integer) As List(Of TRegRedondeoRangos)
        Redondeo_Rangos_Lista_Aplicacion = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New TRedondeoRangos(_Transaccion.Conexion)
                Obj.Col.Emp_id = pEmp_Id
                Return Obj.Lista_Para_Redondeo()
            End If
            Exit Function
        Catch ex As Exception
            Return Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
#End Region

#Region "TRedondeoRangosVentas"
    ''' <summary>
    ''' Sales counterpart of Redondeo_Rangos_Insert against TRedondeoRangosVentas, with the same
    ''' empty-string-on-success contract and the same whole-record assignment to Col.
    ''' </summary>
    Public Function Redondeo_Rangos_Ventas_Insert(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pDatos As TRegRedondeoRangosVentas) As String
        Redondeo_Rangos_Ventas_Insert = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim obj As New TRedondeoRangosVentas(_Transaccion.Conexion)
                obj.Col = pDatos

                If Not obj.Insert() Then
                    Return obj.MSG_Error
                End If
            Else
                Return "Conexion invalid!"
            End If
        Catch ex As Exception
            Return ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Updates a sales rounding range from the full pDatos record. It returns MSG_Error on failure
    ''' and the empty string on success.
    ''' </summary>
    Public Function Redondeo_Rangos_Ventas_Update(ByVal pConexion As String, ByVal pDatos As TRegRedondeoRangosVentas) As String
        Redondeo_Rangos_Ventas_Update = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim obj As New TRedondeoRangosVentas(_Transaccion.Conexion)
                obj.Col = pDatos

                If Not obj.Modify() Then
                    Return obj.MSG_Error
                End If
            Else
                Return "Conexion invalid!"
            End If
        Catch ex As Exception
            Return ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' The sales range key has the same three parts as the general one: company, Desde and Hasta
    ''' are the only values set before Remove.
    ''' </summary>
    Public Function Redondeo_Rangos_Ventas_Delete(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pRedondeo_Desde As Double, ByVal pRedondeo_Hasta As Double) As String
        Redondeo_Rangos_Ventas_Delete = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim obj As New TRedondeoRangosVentas(_Transaccion.Conexion)
                obj.Col.Emp_Id = pEmp_id
                obj.Col.Desde = pRedondeo_Desde
                obj.Col.Hasta = pRedondeo_Hasta

                If Not obj.Remove() Then
                    Return obj.MSG_Error
                End If
            Else
                Return "Conexion invalid!"
            End If
        Catch ex As Exception
            Return ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the sales range record only when ListKey succeeds for company plus both bounds; in
    ''' every other case it returns Nothing.
    ''' </summary>
    Public Function Redondeo_Rangos_Ventas_ListKey(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pRedondeo_Desde As Double, ByVal pRedondeo_Hasta As Double) As TRegRedondeoRangosVentas
        Redondeo_Rangos_Ventas_ListKey = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim obj As New TRedondeoRangosVentas(_Transaccion.Conexion)
                obj.Col.Emp_Id = pEmp_id
                obj.Col.Desde = pRedondeo_Desde
                obj.Col.Hasta = pRedondeo_Hasta

                If obj.ListKey() Then
                    Redondeo_Rangos_Ventas_ListKey = obj.Col
                End If
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same contract as Redondeo_Rangos_Lista: a ParamFilter-driven list, or Nothing on an invalid
    ''' connection or an exception.
    ''' </summary>
    Public Function Redondeo_Rangos_Ventas_Lista(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegRedondeoRangosVentas)
        Redondeo_Rangos_Ventas_Lista = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New TRedondeoRangosVentas(_Transaccion.Conexion)
                Return Obj.Lista(pParam)
            End If
            Exit Function
        Catch ex As Exception
            Return Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
#End Region

#Region "TBitacoraPrecios-TAxSBitacoraPrecios"

    ''' <summary>
    ''' A bitácora entry is keyed by company plus Bitacora_Id. Col is returned from inside the Try
    ''' on success. A failed ListKey or validation falls out of the Try and returns the Nothing from
    ''' the next line.
    ''' </summary>
    Public Function Bitacora_Precios_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pBitacora_Id As Integer) As TRegBitacoraPrecios
        Bitacora_Precios_ListKey = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New TBitacoraPrecios(_Transaccion.Conexion)
                Obj.Col.Emp_Id = pEmp_Id
                Obj.Col.Bitacora_Id = pBitacora_Id

                If Obj.ListKey() Then
                    Return Obj.Col
                End If
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Lists entries through ParamFilter. Errors come back as a GenereDSError DataSet, not as
    ''' Nothing.
    ''' </summary>
    Public Function Bitacora_Precios_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Bitacora_Precios_List = Nothing
        Try

            If ValidarConexion(pConexion) Then
                Dim Obj As New TBitacoraPrecios(_Transaccion.Conexion)
                If Obj.List(pParam) Then
                    Return Obj.Data
                Else
                    Return GenereDSError(Obj.MSG_Error)
                End If
            Else
                Return GenereDSError("Conexion invalid!")
            End If

        Catch ex As Exception
            Return GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns, as a DataSet, what ConsultarSucursalesArticulos yields for the entry identified by
    ''' company and Bitacora_Id.
    ''' </summary>
    Public Function Bitacora_Precios_Consultar_Filtros(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pBitacora_Id As Integer) As DataSet
        Bitacora_Precios_Consultar_Filtros = Nothing
        Try

            If ValidarConexion(pConexion) Then
                Dim Obj As New TBitacoraPrecios(_Transaccion.Conexion)
                Obj.Col.Emp_Id = pEmp_Id
                Obj.Col.Bitacora_Id = pBitacora_Id
                If Obj.ConsultarSucursalesArticulos() Then
                    Return Obj.Data
                Else
                    Return GenereDSError(Obj.MSG_Error)
                End If
            Else
                Return GenereDSError("Conexion invalid!")
            End If

        Catch ex As Exception
            Return GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' The entry key stays in Col, while branch, article and price id go as arguments to
    ''' Consultar_Detalle. For example, pSuc_Id 3, pArticulo_Id "A1" and pPrecio_id 2 ask for one
    ''' row set within that entry.
    ''' </summary>
    Public Function Bitacora_Precios_Consultar_Detalle(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pBitacora_Id As Integer, ByVal pSuc_Id As Integer, ByVal pArticulo_Id As String, ByVal pPrecio_id As Integer) As DataSet
        Bitacora_Precios_Consultar_Detalle = Nothing
        Try

            If ValidarConexion(pConexion) Then
                Dim Obj As New TBitacoraPrecios(_Transaccion.Conexion)
                Obj.Col.Emp_Id = pEmp_Id
                Obj.Col.Bitacora_Id = pBitacora_Id
                If Obj.Consultar_Detalle(pSuc_Id, pArticulo_Id, pPrecio_id) Then
                    Return Obj.Data
                Else
                    Return GenereDSError(Obj.MSG_Error)
                End If
            Else
                Return GenereDSError("Conexion invalid!")
            End If

        Catch ex As Exception
            Return GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Stores pUsuario_Id as Usuario_Reversion before Restaurar_Bitacora runs, so the restore is
    ''' tied to that user. An empty string means the restore reported success.
    ''' </summary>
    Public Function Bitacora_Precios_Restaurar(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pBitacora_Id As Integer, ByVal pUsuario_Id As Integer) As String
        Bitacora_Precios_Restaurar = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim obj As New TBitacoraPrecios(_Transaccion.Conexion)
                obj.Col.Emp_Id = pEmp_Id
                obj.Col.Bitacora_Id = pBitacora_Id
                obj.Col.Usuario_Reversion = pUsuario_Id


                If Not obj.Restaurar_Bitacora Then
                    Return obj.MSG_Error
                End If
            Else
                Return "Conexion invalid!"
            End If
        Catch Ex As Exception
            Return Ex.Message()
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

#End Region

#Region "TAxSBitacoraPrecios"
    ''' <summary>
    ''' Uses TBitacoraPrecios and sets only Bitacora_Id, not the company, before Lista_Detalle. It
    ''' returns Nothing on an invalid connection or an exception.
    ''' </summary>
    Public Function AxSBitacoraPrecio_ListaDetalle(ByVal pConexion As String, ByVal pBitacoraId As Integer) As List(Of TRegAxSBitacoraPrecioDetalle)
        AxSBitacoraPrecio_ListaDetalle = Nothing
        Try

            If ValidarConexion(pConexion) Then
                Dim obj As New TBitacoraPrecios(_Transaccion.Conexion)
                obj.Col.Bitacora_Id = pBitacoraId
                Return obj.Lista_Detalle()
            Else
                Return Nothing
            End If

        Catch ex As Exception
            Return Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
#End Region

#Region "TServicio"

    ''' <summary>
    ''' Unlike the other inserts, success returns "ID:" followed by Col.Servicio_Id as it stands
    ''' after Insert. Callers must test for that prefix, not for an empty string. A service "S01"
    ''' yields "ID:S01", and any text without the prefix is an error message.
    ''' </summary>
    Public Function Servicio_Insert(ByVal pConexion As String, ByVal pDatos As TRegServicio) As String
        Servicio_Insert = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim obj As New TServicio(_Transaccion.Conexion)
                obj.Col = pDatos

                If Not obj.Insert() Then
                    Return obj.MSG_Error
                Else
                    Return "ID:" & obj.Col.Servicio_Id
                End If
            Else
                Return "Conexion invalid!"
            End If
        Catch ex As Exception
            Return ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Updates a service from the full pDatos record. It returns the empty string on success and an
    ''' error text otherwise.
    ''' </summary>
    Public Function Servicio_Update(ByVal pConexion As String, ByVal pDatos As TRegServicio) As String
        Servicio_Update = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim obj As New TServicio(_Transaccion.Conexion)
                obj.Col = pDatos

                If Not obj.Modify() Then
                    Return obj.MSG_Error
                End If
            Else
                Return "Conexion invalid!"
            End If
        Catch ex As Exception
            Return ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' A service is addressed by company plus the string Servicio_Id, and only these two fields are
    ''' set before Remove.
    ''' </summary>
    Public Function Servicio_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pServicio_Id As String) As String
        Servicio_Delete = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim obj As New TServicio(_Transaccion.Conexion)
                obj.Col.Emp_Id = pEmp_Id
                obj.Col.Servicio_Id = pServicio_Id

                If Not obj.Remove() Then
                    Return obj.MSG_Error
                End If
            Else
                Return "Conexion invalid!"
            End If
        Catch ex As Exception
            Return ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns Col when ListKey finds the company and Servicio_Id pair, and Nothing in every other
    ''' case, errors included.
    ''' </summary>
    Public Function Servicio_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pServicio_Id As String) As TRegServicio
        Servicio_ListKey = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim obj As New TServicio(_Transaccion.Conexion)
                obj.Col.Emp_Id = pEmp_Id
                obj.Col.Servicio_Id = pServicio_Id

                If obj.ListKey() Then
                    Servicio_ListKey = obj.Col
                End If
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' A ParamFilter-driven service list. Failures come back as a GenereDSError DataSet.
    ''' </summary>
    Public Function Servicio_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Servicio_List = Nothing
        Try

            If ValidarConexion(pConexion) Then
                Dim Obj As New TServicio(_Transaccion.Conexion)
                If Obj.List(pParam) Then
                    Return Obj.Data
                Else
                    Return GenereDSError(Obj.MSG_Error)
                End If
            Else
                Return GenereDSError("Conexion invalid!")
            End If

        Catch ex As Exception
            Return GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same wrapper around Lista_Express, which receives the filter unchanged.
    ''' </summary>
    Public Function Servicio_Lista_Express(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Servicio_Lista_Express = Nothing
        Try

            If ValidarConexion(pConexion) Then
                Dim Obj As New TServicio(_Transaccion.Conexion)
                If Obj.Lista_Express(pParam) Then
                    Return Obj.Data
                Else
                    Return GenereDSError(Obj.MSG_Error)
                End If
            Else
                Return GenereDSError("Conexion invalid!")
            End If

        Catch ex As Exception
            Return GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Company, branch and client go as arguments to ListaImpuesto, and none of them are stored in
    ''' Col first.
    ''' </summary>
    Public Function Servicio_ListaImpuesto(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pCliente_id As Integer) As DataSet
        Servicio_ListaImpuesto = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New TServicio(_Transaccion.Conexion)
                If Obj.ListaImpuesto(pEmp_id, pSuc_id, pCliente_id) Then
                    Return Obj.Data
                Else
                    Return GenereDSError(Obj.MSG_Error)
                End If
            Else
                Return GenereDSError("Conexion invalid!")
            End If

        Catch ex As Exception
            Return GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Passes the filter to ListaConImpuesto. Failures come back as a GenereDSError DataSet, as in
    ''' the other DataSet methods.
    ''' </summary>
    Public Function Servicio_ListaConImpuesto(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Servicio_ListaConImpuesto = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New TServicio(_Transaccion.Conexion)
                If Obj.ListaConImpuesto(pParam) Then
                    Return Obj.Data
                Else
                    Return GenereDSError(Obj.MSG_Error)
                End If
            Else
                Return GenereDSError("Conexion invalid!")
            End If

        Catch ex As Exception
            Return GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
#End Region

End Class
