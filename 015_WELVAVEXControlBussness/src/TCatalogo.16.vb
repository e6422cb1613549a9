' Provides service-level create, read, update and delete operations for TArticuloSustitutoDetalle,
' TCentroCompra, TTipoMovimiento, TVideo, TVideoFS and TVideoPrograma records, each by handing the
' work to a table-access object. Every method follows the same sequence: check the connection
' string with ValidarConexion, build the table object over the shared _Transaccion.Conexion, fill
' its Col record with keys or the caller's record, call one data operation, then close that shared
' connection in Finally. Write methods report through a string that is empty on success, or for
' most inserts begins with "ID:", and otherwise carries an error text. Single-record and list
' reads return Nothing on failure, while DataSet reads return a DataSet built by GenereDSError
' holding the message.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Catalogos

Partial Public Class TCatalogo
    Inherits TControlBusiness

#Region "Articulo Sustituto Detalle"

    ''' <summary>
    ''' Looks up one detail row by the composite key Emp_Id, Sustituto_Id and Articulo_Id, set on
    ''' Dts.Col before ListKey runs. Returns the filled Col record when ListKey reports a match; a
    ''' failed connection check, no match and an exception all yield Nothing, so callers cannot tell
    ''' these cases apart.
    ''' </summary>
    Public Function Articulo_Sustituto_Detalle_ListKey(pConexion As String, pEmp_Id As Integer, pSustituto_Id As Integer, pArticulo_id As String) As TRegArticuloSustitutoDetalle
        Dim R_Datos As TRegArticuloSustitutoDetalle = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim Dts As New TArticuloSustitutoDetalle(_Transaccion.Conexion)

                Dts.Col.Emp_Id = pEmp_Id
                Dts.Col.Sustituto_Id = pSustituto_Id
                Dts.Col.Articulo_Id = pArticulo_id

                ' ListKey reads the key fields already on Col, so the three assignments above must
                ' come first; on success the same Col object carries the loaded values.
                If Dts.ListKey Then
                    R_Datos = Dts.Col
                End If
            End If
        Catch ex As Exception
            ' The exception is caught here and its message is discarded; the caller only sees
            ' Nothing.
            R_Datos = Nothing
        Finally
            ' Runs on every path, including a failed ValidarConexion or an exception, so each call
            ' ends by closing the shared connection.
            _Transaccion.Conexion.Close()
        End Try

        Return R_Datos
    End Function

    ''' <summary>
    ''' Replaces the stored detail row with pDatos through Modify. Returns an empty string on
    ''' success, Dts.MSG_Error when Modify reports failure, the fixed text below when the connection
    ''' check fails, or the exception message.
    ''' </summary>
    Public Function Articulo_Sustituto_Detalle_Update(pConexion As String, pDatos As TRegArticuloSustitutoDetalle) As String
        Dim R_Error As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim Dts As New TArticuloSustitutoDetalle(_Transaccion.Conexion)
                Dts.Col = pDatos
                If Not Dts.Modify Then
                    R_Error = Dts.MSG_Error
                End If
            Else
                ' Every string-returning method in this class returns this same literal, so
                ' callers can compare against it to detect a rejected connection string.
                R_Error = "Conexion invalid!"
            End If
        Catch ex As Exception
            R_Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return R_Error
    End Function

    ''' <summary>
    ''' Inserts pDatos as a new detail row; unlike the other inserts here, success returns an empty
    ''' string rather than an "ID:" prefix, because no generated key is read back from Col.
    ''' </summary>
    Public Function Articulo_Sustituto_Detalle_Insert(pConexion As String, pDatos As TRegArticuloSustitutoDetalle, pArtSustituto As TRegArticuloSustituto) As String
        Dim R_Error As String = ""
        Try
            If ValidarConexion(pConexion) Then

                Dim Dts As New TArticuloSustitutoDetalle(_Transaccion.Conexion)
                Dts.Col = pDatos

                ' Insertar takes the row's own Sustituto_Tipo as its argument, so pDatos must
                ' already have that field set; a Nothing pDatos throws when that field is read,
                ' and the exception message is returned.
                If Dts.Insertar(pDatos.Sustituto_Tipo) = False Then
                    R_Error = Dts.MSG_Error
                End If
            Else
                R_Error = "Conexion invalid!"
            End If

        Catch ex As Exception
            R_Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return R_Error
    End Function

    ''' <summary>
    ''' Deletes one detail row by the same three-part key used by the ListKey lookup; only the key
    ''' fields of Col are set before Remove runs. Returns an empty string on success, otherwise an
    ''' error text.
    ''' </summary>
    Public Function Articulo_Sustituto_Detalle_Delete(pConexion As String, pEmp_Id As Integer, pSustituto_Id As Integer, pArticulo_id As String) As String
        Dim R_Error As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Dts As New TArticuloSustitutoDetalle(_Transaccion.Conexion)

                Dts.Col.Emp_Id = pEmp_Id
                Dts.Col.Sustituto_Id = pSustituto_Id
                Dts.Col.Articulo_Id = pArticulo_id

                If Dts.Remove = False Then
                    R_Error = Dts.MSG_Error
                End If
            Else
                R_Error = "Conexion invalid!"
            End If

        Catch ex As Exception
            R_Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return R_Error
    End Function

    ''' <summary>
    ''' Any list Lista returns for pParam is passed through unchanged; Nothing from this method may
    ''' mean a failed connection check, an exception, or Nothing from Lista itself.
    ''' </summary>
    Public Function Articulo_Sustituto_Detalle_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegArticuloSustitutoDetalle)
        Dim R_Datos As List(Of TRegArticuloSustitutoDetalle) = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim Dts As New TArticuloSustitutoDetalle(_Transaccion.Conexion)
                R_Datos = Dts.Lista(pParam)
            End If
        Catch ex As Exception
            R_Datos = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return R_Datos
    End Function

#End Region

#Region "CENTRO_COMPRA"

    ''' <summary>
    ''' Adds a TCentroCompra record from pDatos. On success the returned string is "ID:" followed by
    ''' Dts.Col.CC_ID as Col holds it after Insert, for example "ID:15" when that field holds 15; on
    ''' failure it is the error text, so callers must check the prefix rather than test for an empty
    ''' string.
    ''' </summary>
    Public Function CentroCompra_Insert(pConexion As String, pDatos As TRegCentroCompra) As String
        Dim R_Error As String = ""

        Try

            If ValidarConexion(pConexion) Then
                Dim Dts As New TCentroCompra(_Transaccion.Conexion)

                Dts.Col = pDatos
                If Not Dts.Insert Then
                    R_Error = Dts.MSG_Error
                Else
                    R_Error = "ID:" & Dts.Col.CC_ID
                End If
            Else
                R_Error = "Conexion invalid!"
            End If
        Catch ex As Exception
            R_Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return R_Error
    End Function

    ''' <summary>
    ''' Saves pDatos over the existing record through Modify; an empty string means success, any
    ''' other value is the error text.
    ''' </summary>
    Public Function CentroCompra_Update(pConexion As String, pDatos As TRegCentroCompra) As String
        Dim R_Error As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim Dts As New TCentroCompra(_Transaccion.Conexion)
                Dts.Col = pDatos
                If Not Dts.Modify Then
                    R_Error = Dts.MSG_Error
                End If
            Else
                R_Error = "Conexion invalid!"
            End If

        Catch ex As Exception
            R_Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return R_Error
    End Function

    ''' <summary>
    ''' Removes the record identified by Emp_ID and CC_ID; only those two key fields of Col are
    ''' filled before Remove.
    ''' </summary>
    Public Function CentroCompra_Delete(pConexion As String, pEmp_ID As Integer, pCC_ID As Integer) As String
        Dim R_Error As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim Dts As New TCentroCompra(_Transaccion.Conexion)

                Dts.Col.Emp_ID = pEmp_ID
                Dts.Col.CC_ID = pCC_ID
                If Not Dts.Remove Then
                    R_Error = Dts.MSG_Error
                End If
            Else
                R_Error = "Conexion invalid!"
            End If

        Catch ex As Exception
            R_Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return R_Error
    End Function

    ''' <summary>
    ''' Loads one record by Emp_ID and CC_ID and returns Dts.Col when ListKey succeeds; no match, a
    ''' failed connection check and an exception all return Nothing.
    ''' </summary>
    Public Function CentroCompra_ListKey(pConexion As String, pEmp_ID As Integer, pCC_ID As Integer) As TRegCentroCompra
        Dim R_Datos As TRegCentroCompra = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim Dts As New TCentroCompra(_Transaccion.Conexion)

                Dts.Col.Emp_ID = pEmp_ID
                Dts.Col.CC_ID = pCC_ID
                If Dts.ListKey Then
                    R_Datos = Dts.Col
                End If
            End If
        Catch ex As Exception
            R_Datos = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return R_Datos
    End Function

    ''' <summary>
    ''' Reports whether ListKey_Detalles succeeds for the Emp_ID and CC_ID key. Only the Boolean
    ''' leaves this method: Dts is local, so anything ListKey_Detalles loads into it is not
    ''' returned. False covers a failed connection check, a false result and an exception alike.
    ''' </summary>
    Public Function CentroCompra_ListKey_Detalle(pConexion As String, pEmp_ID As Integer, pCC_ID As Integer) As Boolean
        Dim r_Result As Boolean = False
        Try
            If ValidarConexion(pConexion) Then
                Dim Dts As New TCentroCompra(_Transaccion.Conexion)

                Dts.Col.Emp_ID = pEmp_ID
                Dts.Col.CC_ID = pCC_ID
                If Dts.ListKey_Detalles() Then
                    r_Result = True
                End If
            End If
        Catch ex As Exception
            r_Result = False
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return r_Result
    End Function

    ''' <summary>
    ''' Runs the filtered List query and returns the table object's Data DataSet on success.
    ''' </summary>
    Public Function CentroCompra_List(pConexion As String, pParam As ParamFilter) As DataSet
        Dim R_DS As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim Tbl As New TCentroCompra(_Transaccion.Conexion)

                If Tbl.List(pParam) Then
                    R_DS = Tbl.Data
                Else
                    ' Failure paths still return a DataSet, built by GenereDSError from the
                    ' message, so callers detect errors by inspecting the returned DataSet rather
                    ' than by testing for Nothing.
                    R_DS = GenereDSError(Tbl.MSG_Error)
                End If
            Else
                ' The connection failure uses the same literal text as the string-returning
                ' methods, wrapped in a DataSet.
                R_DS = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            R_DS = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return R_DS
    End Function


    ''' <summary>
    ''' Returns the DataSet that ObtenerLocalizacion leaves in Tbl.Data for the filter in pParam,
    ''' with the same GenereDSError handling as CentroCompra_List.
    ''' </summary>
    Public Function CentroCompra_Obtener_Localizacion(pConexion As String, pParam As ParamFilter) As DataSet
        Dim R_DS As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim Tbl As New TCentroCompra(_Transaccion.Conexion)

                If Tbl.ObtenerLocalizacion(pParam) Then
                    R_DS = Tbl.Data
                Else
                    R_DS = GenereDSError(Tbl.MSG_Error)
                End If
            Else
                R_DS = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            R_DS = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return R_DS
    End Function

    ''' <summary>
    ''' Saves the rows of the first table in pData against the record keyed by pEmp_Id and pCC_ID,
    ''' passing pSucCEDI through to SalvarSucursalesXCC unchanged. The key reaches
    ''' SalvarSucursalesXCC only through Col, since that call receives just the table and the flag.
    ''' </summary>
    Public Function CentroCompra_Salvar_Localizacion(pConexion As String, pEmp_Id As Integer, pCC_ID As Integer, pData As DataSet, pSucCEDI As Boolean) As String
        Dim R_Error As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim Dts As New TCentroCompra(_Transaccion.Conexion)
                Dts.Col.Emp_ID = pEmp_Id
                Dts.Col.CC_ID = pCC_ID

                ' Only Tables(0) is used; any further tables in pData are ignored. If pData is
                ' Nothing or has no tables, this access throws and the exception message is
                ' returned as the error string.
                If Not Dts.SalvarSucursalesXCC(pData.Tables(0), pSucCEDI) Then
                    R_Error = Dts.MSG_Error
                End If
            Else
                R_Error = "Conexion invalid!"
            End If
        Catch ex As Exception
            R_Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return R_Error
    End Function

    ''' <summary>
    ''' Returns the DataSet ObtenerCEDIsAsociados places in Tbl.Data for pParam, or a GenereDSError
    ''' DataSet carrying the failure message.
    ''' </summary>
    Public Function CentroCompra_Obtener_CEDIsAsociados(pConexion As String, pParam As ParamFilter) As DataSet
        Dim R_DS As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim Tbl As New TCentroCompra(_Transaccion.Conexion)

                If Tbl.ObtenerCEDIsAsociados(pParam) Then
                    R_DS = Tbl.Data
                Else
                    R_DS = GenereDSError(Tbl.MSG_Error)
                End If
            Else
                R_DS = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            R_DS = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return R_DS
    End Function

#End Region

#Region "Movimiento Inventario"

    ''' <summary>
    ''' Creates a TTipoMovimiento record from pDatos and returns "ID:" plus Col.Tipo_Id after Insert
    ''' on success, for example "ID:7" when that field holds 7; otherwise the error text.
    ''' </summary>
    Public Function Tipo_Mov_Inventario_Insert(pConexion As String, pDatos As TRegTipoMovimiento) As String
        Dim R_Error As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim Dts As New TTipoMovimiento(_Transaccion.Conexion)
                Dts.Col = pDatos
                If Not Dts.Insert Then
                    R_Error = Dts.MSG_Error
                Else
                    R_Error = "ID:" & Dts.Col.Tipo_Id
                End If
            Else
                R_Error = "Conexion invalid!"
            End If
        Catch ex As Exception
            R_Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return R_Error
    End Function

    ''' <summary>
    ''' Updates the record with pDatos via Modify; empty string on success, error text otherwise.
    ''' </summary>
    Public Function Tipo_Mov_Inventario_Update(pConexion As String, pDatos As TRegTipoMovimiento) As String
        Dim R_Error As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim Dts As New TTipoMovimiento(_Transaccion.Conexion)
                Dts.Col = pDatos
                If Not Dts.Modify Then
                    R_Error = Dts.MSG_Error
                End If
            Else
                R_Error = "Conexion invalid!"
            End If

        Catch ex As Exception
            R_Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return R_Error
    End Function

    ''' <summary>
    ''' Deletes by the Emp_Id and Tipo_Id pair, the same key used by Tipo_Mov_Inventario_ListKey;
    ''' only those fields of Col are set before Remove.
    ''' </summary>
    Public Function Tipo_Mov_Inventario_Delete(pConexion As String, pEmp_Id As Integer, pTipo_Id As Integer) As String
        Dim R_Error As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Dts As New TTipoMovimiento(_Transaccion.Conexion)

                Dts.Col.Emp_Id = pEmp_Id
                Dts.Col.Tipo_Id = pTipo_Id

                If Dts.Remove = False Then
                    R_Error = Dts.MSG_Error
                End If
            Else
                R_Error = "Conexion invalid!"
            End If

        Catch ex As Exception
            R_Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return R_Error
    End Function

    ''' <summary>
    ''' Loads the record for Emp_Id and Tipo_Id into Col and returns it; Nothing on no match, failed
    ''' connection check or exception.
    ''' </summary>
    Public Function Tipo_Mov_Inventario_ListKey(pConexion As String, pEmp_Id As Integer, pTipo_Id As Integer) As TRegTipoMovimiento
        Dim R_Datos As TRegTipoMovimiento = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim Dts As New TTipoMovimiento(_Transaccion.Conexion)

                Dts.Col.Emp_Id = pEmp_Id
                Dts.Col.Tipo_Id = pTipo_Id

                If Dts.ListKey Then
                    R_Datos = Dts.Col
                End If
            End If
        Catch ex As Exception
            R_Datos = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return R_Datos
    End Function

    ''' <summary>
    ''' Passes the result of Dts.Lista for pParam through; Nothing when the connection check fails
    ''' or an exception occurs.
    ''' </summary>
    Public Function Tipo_Mov_Inventario_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegTipoMovimiento)
        Dim R_Datos As List(Of TRegTipoMovimiento) = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim Dts As New TTipoMovimiento(_Transaccion.Conexion)
                R_Datos = Dts.Lista(pParam)
            End If
        Catch ex As Exception
            R_Datos = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return R_Datos
    End Function

    ''' <summary>
    ''' Returns the DataSet produced by List_TipoSuma for pParam, or a GenereDSError DataSet
    ''' carrying the table error, the connection literal or the exception message.
    ''' </summary>
    Public Function Tipo_Mov_Inventario_List_TipoSuma(pConexion As String, pParam As ParamFilter) As DataSet
        Dim R_DS As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim DTS As New TTipoMovimiento(_Transaccion.Conexion)

                If DTS.List_TipoSuma(pParam) Then
                    R_DS = DTS.Data
                Else
                    R_DS = GenereDSError(DTS.MSG_Error)
                End If
            Else
                R_DS = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            R_DS = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return R_DS
    End Function

    ''' <summary>
    ''' Same shape as Tipo_Mov_Inventario_List_TipoSuma, calling List_TipoSinCosto instead; the
    ''' filter in pParam is passed unchanged.
    ''' </summary>
    Public Function Tipo_Mov_Inventario_List_TipoSinCosto(pConexion As String, pParam As ParamFilter) As DataSet
        Dim R_DS As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim DTS As New TTipoMovimiento(_Transaccion.Conexion)

                If DTS.List_TipoSinCosto(pParam) Then
                    R_DS = DTS.Data
                Else
                    R_DS = GenereDSError(DTS.MSG_Error)
                End If
            Else
                R_DS = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            R_DS = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return R_DS
    End Function

#End Region


#Region " Video "

    ''' <summary>
    ''' Inserts a TVideo record and returns "ID:" with Col.Video_Id after Insert, or the error text
    ''' when Insert fails.
    ''' </summary>
    Public Function Video_Insert(pConexion As String, pDatos As TRegVideo) As String
        Dim R_Error As String = ""

        Try

            If ValidarConexion(pConexion) Then
                Dim Dts As New TVideo(_Transaccion.Conexion)

                Dts.Col = pDatos
                If Not Dts.Insert Then
                    R_Error = Dts.MSG_Error
                Else
                    R_Error = "ID:" & Dts.Col.Video_Id
                End If
            Else
                R_Error = "Conexion invalid!"
            End If
        Catch ex As Exception
            R_Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return R_Error
    End Function
    ''' <summary>
    ''' Updates a TVideo record through Modify; an empty string means success.
    ''' </summary>
    Public Function Video_Update(pConexion As String, pDatos As TRegVideo) As String
        Dim R_Error As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim Dts As New TVideo(_Transaccion.Conexion)
                Dts.Col = pDatos
                If Not Dts.Modify Then
                    R_Error = Dts.MSG_Error
                End If
            Else
                R_Error = "Conexion invalid!"
            End If

        Catch ex As Exception
            R_Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return R_Error
    End Function
    ''' <summary>
    ''' Deletes the TVideo record keyed by Emp_Id and Video_Id; only those fields of Col are set
    ''' before Remove.
    ''' </summary>
    Public Function Video_Delete(pConexion As String, pEmp_Id As Integer, pVideo_Id As Integer) As String
        Dim R_Error As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim Dts As New TVideo(_Transaccion.Conexion)

                Dts.Col.Emp_Id = pEmp_Id
                Dts.Col.Video_Id = pVideo_Id
                If Not Dts.Remove Then
                    R_Error = Dts.MSG_Error
                End If
            Else
                R_Error = "Conexion invalid!"
            End If

        Catch ex As Exception
            R_Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return R_Error
    End Function
    ''' <summary>
    ''' Returns the TVideo record for Emp_Id and Video_Id, or Nothing when not found, on a failed
    ''' connection check or on an exception.
    ''' </summary>
    Public Function Video_ListKey(pConexion As String, pEmp_Id As Integer, pVideo_Id As Integer) As TRegVideo
        Dim R_Datos As TRegVideo = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim Dts As New TVideo(_Transaccion.Conexion)

                Dts.Col.Emp_Id = pEmp_Id
                Dts.Col.Video_Id = pVideo_Id
                If Dts.ListKey Then
                    R_Datos = Dts.Col
                End If
            End If
        Catch ex As Exception
            R_Datos = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return R_Datos
    End Function

    ''' <summary>
    ''' Returns Dts.Lista for pParam unchanged, or Nothing on a failed connection check or
    ''' exception.
    ''' </summary>
    Public Function Video_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegVideo)
        Dim R_Datos As List(Of TRegVideo) = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim Dts As New TVideo(_Transaccion.Conexion)
                R_Datos = Dts.Lista(pParam)
            End If
        Catch ex As Exception
            R_Datos = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return R_Datos
    End Function

#End Region

#Region " VideoFS "


    ''' <summary>
    ''' Inserts a TVideoFS record; the success string carries Col.Consecutivo rather than Video_Id,
    ''' so the number after "ID:" is the Consecutivo value Col holds after Insert, for example
    ''' "ID:3".
    ''' </summary>
    Public Function VideoFS_Insert(pConexion As String, pDatos As TRegVideoFS) As String
        Dim R_Error As String = ""

        Try

            If ValidarConexion(pConexion) Then
                Dim Dts As New TVideoFS(_Transaccion.Conexion)

                Dts.Col = pDatos
                If Not Dts.Insert Then
                    R_Error = Dts.MSG_Error
                Else
                    R_Error = "ID:" & Dts.Col.Consecutivo
                End If
            Else
                R_Error = "Conexion invalid!"
            End If
        Catch ex As Exception
            R_Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return R_Error
    End Function
    ''' <summary>
    ''' Consecutivo, which VideoFS_Insert returns, is not set here; Remove runs with only Emp_Id and
    ''' Video_Id on Col. Returns an empty string on success, otherwise an error text.
    ''' </summary>
    Public Function VideoFS_Delete(pConexion As String, pEmp_Id As Integer, pVideo_Id As Integer) As String
        Dim R_Error As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim Dts As New TVideoFS(_Transaccion.Conexion)

                Dts.Col.Emp_Id = pEmp_Id
                Dts.Col.Video_Id = pVideo_Id
                If Not Dts.Remove Then
                    R_Error = Dts.MSG_Error
                End If
            Else
                R_Error = "Conexion invalid!"
            End If

        Catch ex As Exception
            R_Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return R_Error
    End Function
    ''' <summary>
    ''' Loads a TVideoFS record with only Emp_Id and Video_Id on Col, again without Consecutivo;
    ''' Nothing on no match, failed connection check or exception.
    ''' </summary>
    Public Function VideoFS_ListKey(pConexion As String, pEmp_Id As Integer, pVideo_Id As Integer) As TRegVideoFS
        Dim R_Datos As TRegVideoFS = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim Dts As New TVideoFS(_Transaccion.Conexion)

                Dts.Col.Emp_Id = pEmp_Id
                Dts.Col.Video_Id = pVideo_Id
                If Dts.ListKey Then
                    R_Datos = Dts.Col
                End If
            End If
        Catch ex As Exception
            R_Datos = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return R_Datos
    End Function
    ''' <summary>
    ''' Passes through the list from Dts.Lista for pParam, or Nothing on a failed connection check
    ''' or exception.
    ''' </summary>
    Public Function VideoFS_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegVideoFS)
        Dim R_Datos As List(Of TRegVideoFS) = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim Dts As New TVideoFS(_Transaccion.Conexion)
                R_Datos = Dts.Lista(pParam)
            End If
        Catch ex As Exception
            R_Datos = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return R_Datos
    End Function

#End Region

#Region " Video Programa"


    ''' <summary>
    ''' Inserts a TVideoPrograma record; success returns "ID:" plus Col.Programa_Id after Insert,
    ''' failure the error text.
    ''' </summary>
    Public Function Video_Programa_Insert(pConexion As String, pDatos As TRegVideoPrograma) As String
        Dim R_Error As String = ""

        Try

            If ValidarConexion(pConexion) Then
                Dim Dts As New TVideoPrograma(_Transaccion.Conexion)

                Dts.Col = pDatos
                If Not Dts.Insert Then
                    R_Error = Dts.MSG_Error
                Else
                    R_Error = "ID:" & Dts.Col.Programa_Id
                End If
            Else
                R_Error = "Conexion invalid!"
            End If
        Catch ex As Exception
            R_Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return R_Error
    End Function
    ''' <summary>
    ''' Updates a TVideoPrograma record via Modify; an empty string means success. This region
    ''' offers only insert and update.
    ''' </summary>
    Public Function Video_Programa_Update(pConexion As String, pDatos As TRegVideoPrograma) As String
        Dim R_Error As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim Dts As New TVideoPrograma(_Transaccion.Conexion)
                Dts.Col = pDatos
                If Not Dts.Modify Then
                    R_Error = Dts.MSG_Error
                End If
            Else
                R_Error = "Conexion invalid!"
            End If

        Catch ex As Exception
            R_Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return R_Error
    End Function

#End Region


End Class
