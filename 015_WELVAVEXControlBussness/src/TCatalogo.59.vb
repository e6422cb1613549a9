' Thin wrappers in the partial TCatalogo class forward each request to a data-access object:
' TCargaXTabla, TProveedorCedixCadena, TPVAlerta, TPVAlertaArticulo or TPVAlertaSucursal. Every
' method except Desencriptar first checks the caller's connection string with ValidarConexion.
' Only when that passes does it build the data object on the shared _Transaccion.Conexion, fill
' that object's Col fields or pass the arguments through, and call one operation. A Finally block
' then closes that shared connection. Results come back in three shapes: a record, list or Boolean
' that falls back to Nothing or False; a message string that is empty on success; or a DataSet
' holding either data or a GenereDSError result. Desencriptar stands alone and rewrites the
' password value inside a connection-string text.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports WELVAVEX.INTERFAZCONTA
Imports WELVAVEX.Parametros
Imports WELVAVEX.RECURSOS

Partial Public Class TCatalogo
    Inherits TControlBusiness

#Region " Cruza Por Tabla "
    ''' <summary>
    ''' Sets the key fields on the TCargaXTabla's Col and, when ListKey succeeds, returns that Col
    ''' record. If the connection is rejected or ListKey returns False, control falls out of the
    ''' Try, and VB's default return value, Nothing, comes back. That is the same value a caught
    ''' exception gives, so the caller cannot tell the three cases apart.
    ''' </summary>
    Public Function CargaXTabla_ListKey(pConexion As String, pBD_Id As Integer, pTabla As TRegCXTabla.ETablas) As TRegCXTabla
        Try
            If ValidarConexion(pConexion) Then
                Dim datos As New TCargaXTabla(_Transaccion.Conexion)
                datos.Col.BD_Id = pBD_Id
                datos.Col.Tabla_Id = pTabla
                If datos.ListKey() Then
                    Return datos.Col
                End If
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            ' Finally runs on every path, including the Return inside the Try and the
            ' rejected-connection path where no data object was built. The shared connection is
            ' therefore closed after each call.
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the data object's dependency list unchanged. A rejected connection and an exception
    ''' both yield Nothing.
    ''' </summary>
    Public Function ValidarDependenciasTabla(pConexion As String, pBD_Id As Integer, pTabla_Id As Integer) As List(Of TRegCXTablaDependencia)
        Try
            If ValidarConexion(pConexion) Then
                Dim datos As New TCargaXTabla(_Transaccion.Conexion)
                Return datos.ValidarDependenciasTabla(pBD_Id, pTabla_Id)
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' This has no Catch block, unlike its neighbours, so an exception from the data layer reaches
    ''' the caller. Failures come back as an error DataSet from GenereDSError instead of Nothing.
    ''' </summary>
    Public Function List_Dependencia(pConexion As String, pBD_Id As Integer, pTabla_Id As Integer) As DataSet
        ' Every path that does not throw assigns ds, so a Nothing result cannot come from this
        ' method. An exception leaves through Finally with no value returned.
        Dim ds As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim _objeto As New TCargaXTabla(_Transaccion.Conexion)
                _objeto.Col.BD_Id = pBD_Id
                _objeto.Col.Tabla_Id = pTabla_Id
                ' When List_Dependencia returns False, the data object's MSG_Error is wrapped by
                ' GenereDSError. Callers must therefore inspect the DataSet's contents rather than
                ' test for Nothing.
                If _objeto.List_Dependencia() Then
                    ds = _objeto.Data
                Else
                    ds = GenereDSError(_objeto.MSG_Error)
                End If
            Else
                ds = GenereDSError("Conexión inválida")
            End If
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' Unlike the insert and update wrappers, there is no Boolean plus MSG_Error step here.
    ''' Whatever string ValidarLlaveTablaDependencia returns is passed back as is, and an
    ''' exception's message replaces it.
    ''' </summary>
    Public Function CargaTablaDepedencia_ValidarLlaveTablaDependencia(pConexion As String, pTablaDependencia As String, pListaWheres As List(Of TWhere)) As String
        Dim Msg_Error As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim datos As New TCargaXTabla(_Transaccion.Conexion)
                Msg_Error = datos.ValidarLlaveTablaDependencia(pTablaDependencia, pListaWheres)
            Else
                Msg_Error = "La conexión de usuario es incorrecta."
            End If
        Catch ex As Exception
            Msg_Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Msg_Error
    End Function

    ''' <summary>
    ''' This is the string convention most writers below follow. The result is "" on success, the
    ''' data object's MSG_Error when InsertarRow returns False, a fixed Spanish message when the
    ''' connection is rejected, and the exception's text otherwise.
    ''' </summary>
    Public Function CXTabla_InsertarRow(pConexion As String, pTabla As String, pListaInsert As List(Of TRegCXTablaInsertUpdate)) As String
        Dim Msg_Error As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim datos As New TCargaXTabla(_Transaccion.Conexion)
                If Not datos.InsertarRow(pTabla, pListaInsert) Then
                    Msg_Error = datos.MSG_Error
                End If
            Else
                Msg_Error = "La conexión de usuario es incorrecta."
            End If
        Catch ex As Exception
            Msg_Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Msg_Error
    End Function

    ''' <summary>
    ''' The whole list goes to a single InsertarRowsMasivoEnTransaccion call, so success or failure
    ''' is reported once for the batch, not per row.
    ''' </summary>
    Public Function CX_Tabla_InsertarRowsMasivoEnTransaccion(pConexion As String, pTabla As String, pListaInsert As List(Of TRegCajaResolucion)) As String
        Dim Msg_Error As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim datos As New TCargaXTabla(_Transaccion.Conexion)
                If Not datos.InsertarRowsMasivoEnTransaccion(pTabla, pListaInsert) Then
                    Msg_Error = datos.MSG_Error
                End If
            Else
                Msg_Error = "La conexión de usuario es incorrecta."
            End If
        Catch ex As Exception
            Msg_Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Msg_Error
    End Function

    ''' <summary>
    ''' The ids, the table name and both lists are passed through unchanged. This wrapper adds only
    ''' the connection check and the mapping of errors to a string.
    ''' </summary>
    Public Function CXTabla_ModificarRow(pConexion As String, pBD_Id As Integer, pTabla_Id As Integer, pTabla As String, pListaUpdate As List(Of TRegCXTablaInsertUpdate), pListaWheres As List(Of AccesoDatos.TWhere)) As String
        Dim Msg_Error As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim datos As New TCargaXTabla(_Transaccion.Conexion)
                If Not datos.ModificarRow(pBD_Id, pTabla_Id, pTabla, pListaUpdate, pListaWheres) Then
                    Msg_Error = datos.MSG_Error
                End If
            Else
                Msg_Error = "La conexión de usuario es incorrecta."
            End If
        Catch ex As Exception
            Msg_Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Msg_Error
    End Function

    ''' <summary>
    ''' Nothing means either a rejected connection or a caught exception. Any empty list can only
    ''' come from the data object itself.
    ''' </summary>
    Public Function ConsultarValorDefectoColumna(pConexion As String, pBD_Id As Integer, pTabla_Id As Integer) As List(Of TRegCXTablaColumna)
        Try
            If ValidarConexion(pConexion) Then
                Dim datos As New TCargaXTabla(_Transaccion.Conexion)
                Return datos.ConsultarValorDefectoColumna(pBD_Id, pTabla_Id)
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' False covers three cases that the caller cannot separate: the column is absent, the
    ''' connection was rejected, or an exception was swallowed.
    ''' </summary>
    Public Function ConsultaTablaTieneColumna(pConexion As String, pBD_Id As Integer, pTabla_Id As Integer, pColumn_Nombre As String) As Boolean
        Try
            If ValidarConexion(pConexion) Then
                Dim datos As New TCargaXTabla(_Transaccion.Conexion)
                Return datos.ConsultaTablaTieneColumna(pBD_Id, pTabla_Id, pColumn_Nombre)
            End If
        Catch ex As Exception
            Return False
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' No column name is passed, so TCargaXTabla decides which column is checked. False has the
    ''' same three meanings as in ConsultaTablaTieneColumna.
    ''' </summary>
    Public Function ConsultaTablaTieneColumnaEmpresa(pConexion As String, pBD_Id As Integer, pTabla_Id As Integer) As Boolean
        Try
            If ValidarConexion(pConexion) Then
                Dim datos As New TCargaXTabla(_Transaccion.Conexion)
                Return datos.ConsultaTablaTieneColumnaEmpresa(pBD_Id, pTabla_Id)
            End If
        Catch ex As Exception
            Return False
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Like ConsultaTablaTieneColumnaEmpresa, the data-object method chooses the column, and False
    ''' also stands for a rejected connection or an exception.
    ''' </summary>
    Public Function ConsultaTablaTieneColumnaUsuarioId(pConexion As String, pBD_Id As Integer, pTabla_Id As Integer) As Boolean
        Try
            If ValidarConexion(pConexion) Then
                Dim datos As New TCargaXTabla(_Transaccion.Conexion)
                Return datos.ConsultaTablaTieneColumnaUsuarioId(pBD_Id, pTabla_Id)
            End If
        Catch ex As Exception
            Return False
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' pSucursal_Ids is one string passed through unchanged, so any splitting of the ids is done by
    ''' the data object. The result is Nothing on rejection or exception.
    ''' </summary>
    Public Function Consultar_Sucursales_CEDI_Carga_Masiva(pConexion As String, pEmp_Id As Integer, pSucursal_Ids As String) As List(Of TRegSucursal)
        Try
            If ValidarConexion(pConexion) Then
                Dim datos As New TCargaXTabla(_Transaccion.Conexion)
                Return datos.Consultar_Sucursales_CEDI_Carga_Masiva(pEmp_Id, pSucursal_Ids)
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

#End Region

#Region "Carga Masiva BulkCopy"
    ''' <summary>
    ''' pColumnsAgencias and pColumnasAgencias are two separate arrays, and all four arrays are
    ''' forwarded by position. Swapping them at a call site would not be caught here. The data
    ''' object's returned string becomes the result directly.
    ''' </summary>
    Public Function Carga_Masiva_BulkCopy_Proveedor_Articulo(pConexion As String, pDt As DataTable, pDtAgencias As DataTable, pAccion As Integer, pBD As Integer, pTabla As Integer, pColumnsAgencias() As String, pColumnas() As String, pColumnasAgencias() As String, pColumnasArtProvAgencia() As String) As String

        Dim Msg_Error As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Datos As New TCargaXTabla(_Transaccion.Conexion)
                Msg_Error = Datos.Carga_Masiva_BulkCopy_Proveedor_Articulo(pDt, pDtAgencias, pAccion, pBD, pTabla, pColumnsAgencias, pColumnas, pColumnasAgencias, pColumnasArtProvAgencia)
            Else
                Msg_Error = "La conexión de usuario es incorrecta."
            End If
        Catch ex As Exception
            Msg_Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Msg_Error
    End Function

    ''' <summary>
    ''' This has the same shape as Carga_Masiva_BulkCopy and forwards to the data object's method of
    ''' the same name. That method's string is returned, and exceptions are turned into their
    ''' message text.
    ''' </summary>
    Public Function Carga_Masiva_Artivulo_Descuento_BulkCopy(pConexion As String, pDt As DataTable, pAccion As Integer, pBD As Integer, pTabla As Integer, pColumnas() As String) As String
        Dim Msg_Error As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Datos As New TCargaXTabla(_Transaccion.Conexion)
                Msg_Error = Datos.Carga_Masiva_Artivulo_Descuento_BulkCopy(pDt, pAccion, pBD, pTabla, pColumnas)
            Else
                Msg_Error = "La conexión de usuario es incorrecta."
            End If
        Catch ex As Exception
            Msg_Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Msg_Error
    End Function

    ''' <summary>
    ''' pAccion, pBD and pTabla are plain integers passed through untouched, so their meaning is
    ''' defined only by TCargaXTabla.
    ''' </summary>
    Public Function Carga_Masiva_BulkCopy(pConexion As String, pDt As DataTable, pAccion As Integer, pBD As Integer, pTabla As Integer, pColumnas() As String) As String
        Dim Msg_Error As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Datos As New TCargaXTabla(_Transaccion.Conexion)
                Msg_Error = Datos.Carga_Masiva_BulkCopy(pDt, pAccion, pBD, pTabla, pColumnas)
            Else
                Msg_Error = "La conexión de usuario es incorrecta."
            End If
        Catch ex As Exception
            Msg_Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Msg_Error
    End Function
    ''' <summary>
    ''' The target table is given as a TRegCXTabla record rather than as numeric ids, together with
    ''' the user id. The data object's message string is returned as is.
    ''' </summary>
    Public Function Carga_Masiva_Dinamica_BulkCopy(pConexion As String, pDt As DataTable, pTabla As TRegCXTabla, pUsuarioId As Integer) As String
        Dim Msg_Error As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Datos As New TCargaXTabla(_Transaccion.Conexion)
                Msg_Error = Datos.Carga_Masiva_Dinamica_BulkCopy(pDt, pTabla, pUsuarioId)
            Else
                Msg_Error = "La conexión de usuario es incorrecta."
            End If
        Catch ex As Exception
            Msg_Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Msg_Error
    End Function

    ''' <summary>
    ''' This has no Catch block, so exceptions reach the caller. The result of the load is discarded,
    ''' and the caller gets the DataSet built by Datos.GenereDsError() instead.
    ''' </summary>
    Public Function Carga_Masiva_Dinamica_BulkCopy_Test(pConexion As String, pDt As DataTable, pTabla As TRegCXTabla, pUsuarioId As Integer) As DataSet
        Dim ds As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Datos As New TCargaXTabla(_Transaccion.Conexion)
                Datos.Carga_Masiva_Dinamica_BulkCopy(pDt, pTabla, pUsuarioId)
                ' The Finally below closes the connection.
                ds = Datos.GenereDsError()
            Else
                ' The error DataSet here comes from the class's own GenereDSError with a message,
                ' not from the data object's no-argument GenereDsError used on the success path.
                ds = GenereDSError("Conexión inválida")
            End If
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return ds
    End Function
#End Region

#Region "Desarrollo para BaseDMS"
    ''' <summary>
    ''' Clave must contain "password=" in exactly that case. Otherwise xInd is -1 and IndexOf(";",
    ''' -1) throws before any decoding. The rest of the text is returned with the encoded value
    ''' replaced by its decoded form.
    ''' </summary>
    Public Function Desencriptar(Clave As String) As String
        Dim Cadena As String = ""
        Dim A As String
        Dim xInd As Integer = Clave.IndexOf("password=")
        ' The value ends at the first ';' after the key. When the password is the last entry and
        ' no ';' follows, it ends at the end of the string.
        Dim xIndEnd As Integer = Clave.IndexOf(";", xInd)
        If xIndEnd = -1 Then
            xIndEnd = Clave.Length
        End If
        ' The value starts after the nine characters of "password=". For "a;password=X;b", xInd is
        ' 2, the value starts at 11 and ends at the ';' at 12, which gives "X".
        A = Clave.Substring(xInd + "password=".Length, xIndEnd - (xInd + "password=".Length))
        ' B keeps the encoded text because the loop consumes A, and the final Replace needs the
        ' original value to find it.
        Dim B As String = A
        Do While Trim(A) <> ""
            ' Each chunk is a leading digit d followed by d/2 characters holding a character code.
            ' Every decoded character is prepended, so the result is built in reverse chunk order.
            ' For A = "6072", d = 6 gives a length of 3, Mid(A, 2, 3) = "072", CInt gives 72, and
            ' Chr(72) is "H".
            Cadena = Chr(CInt(Mid(A, 2, CInt(CDbl(Mid(A, 1, 1)) / 2)))) + Cadena
            ' This drops the digit and the code just read. With d = 6 the new start is 6/2 + 2 =
            ' 5, so "6072…" continues from its fifth character. Once the start passes the end, Mid
            ' returns "" and the loop stops.
            A = Mid(A, Val(Mid(A, 1, 1)) / 2 + 2)
        Loop
        ' Replace swaps every occurrence of the encoded text anywhere in Clave, not only the
        ' occurrence after "password=".
        Return Clave.Replace(B, Cadena)
    End Function
#End Region

#Region " Implementación de tablas nuevas "

    ''' <summary>
    ''' Looks up one record by the three key fields set on Col. The result is Nothing when the
    ''' connection is rejected, ListKey finds nothing, or an exception occurs.
    ''' </summary>
    Public Function ProveeedorCedixCadena_ListKey(pConexion As String, pEmp_Id As Integer, pCedi_Id As Integer, pCadena_Id As Integer) As TRegProveedorCedixCadena
        Try
            If ValidarConexion(pConexion) Then
                Dim Datos As New TProveedorCedixCadena(_Transaccion.Conexion)
                Datos.Col.Emp_Id = pEmp_Id
                Datos.Col.Cedi_Id = pCedi_Id
                Datos.Col.Cadena_Id = pCadena_Id
                If Datos.ListKey() Then
                    Return Datos.Col
                End If
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

#End Region

#Region " Alertas de Artículos "

    ''' <summary>
    ''' Only Alerta_Id is set on Col before Lista_Localizacion runs. A rejected connection or an
    ''' exception returns Nothing.
    ''' </summary>
    Public Function AlertaSucursal_ListaSucursal(pConexion As String, pAlerta_Id As Long) As List(Of TRegPVAlertaSucursal)
        Try
            If ValidarConexion(pConexion) Then
                Dim Datos As New TPVAlertaSucursal(_Transaccion.Conexion)
                Datos.Col.Alerta_Id = pAlerta_Id
                Return Datos.Lista_Localizacion()
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' The full list goes to one Insertar_Lista_Sucursal call, so a failure comes back as a single
    ''' MSG_Error for the whole list.
    ''' </summary>
    Public Function AlertaSucursal_InsertarListaSucursal(pConexion As String, pListaSuc As List(Of TRegPVAlertaSucursal)) As String
        Dim Msg_Error As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Datos As New TPVAlertaSucursal(_Transaccion.Conexion)
                If Not Datos.Insertar_Lista_Sucursal(pListaSuc) Then
                    Msg_Error = Datos.MSG_Error()
                End If
            Else
                Msg_Error = "Conexión inválida"
            End If
        Catch ex As Exception
            Msg_Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Msg_Error
    End Function

    ''' <summary>
    ''' Only pParam.Id is copied into Col.Alerta_Id. Lista receives no other filter field.
    ''' </summary>
    Public Function AlertaArticulo_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegPVAlertaArticulo)
        Try
            If ValidarConexion(pConexion) Then
                Dim Datos As New TPVAlertaArticulo(_Transaccion.Conexion)
                Datos.Col.Alerta_Id = pParam.Id
                Return Datos.Lista()
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Unlike AlertaArticulo_Lista, the whole ParamFilter is passed to ListaArticulos as well as
    ''' setting Col.Alerta_Id.
    ''' </summary>
    Public Function AlertaArticulo_Lista_Articulos(pConexion As String, pParam As ParamFilter) As List(Of TRegPVAlertaArticulo)
        Try
            If ValidarConexion(pConexion) Then
                Dim Datos As New TPVAlertaArticulo(_Transaccion.Conexion)
                Datos.Col.Alerta_Id = pParam.Id
                Return Datos.ListaArticulos(pParam)
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' A single TPVAlertaArticulo is reused, and its Col is swapped for each row. The loop stops at
    ''' the first failed row and returns its error. Otherwise the result is "ID:" plus the last row's Id.
    ''' An empty list returns "".
    ''' </summary>
    Public Function AlertaArticulo_Insert(pConexion As String, pDatos As List(Of TRegPVAlertaArticulo)) As String
        Dim Msg_Error As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim Datos As New TPVAlertaArticulo(_Transaccion.Conexion)

                For Each row As TRegPVAlertaArticulo In pDatos
                    Datos.Col = row
                    If Not Datos.Insert() Then
                        Msg_Error = Datos.MSG_Error()
                        Exit For
                    Else
                        ' This is overwritten after each successful row. Nothing in this method
                        ' undoes rows that were inserted before a later row fails.
                        Msg_Error = "ID:" & Datos.Col.Id
                    End If
                Next
            Else
                ' The rejected-connection text varies across these methods: "Conexion invalid!",
                ' "Conexión inválida" or "La conexión de usuario es incorrecta.". Callers
                ' therefore cannot match on one fixed message.
                Msg_Error = "Conexion invalid!"
            End If
        Catch ex As Exception
            Msg_Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Msg_Error
    End Function

    ''' <summary>
    ''' The removal key is an Integer alert id plus a String article id, both placed on Col before
    ''' Remove.
    ''' </summary>
    Public Function AlertaArticulo_Delete(pConexion As String, pAlerta_Id As Integer, pArticulo_Id As String) As String
        Dim Msg_Error As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Datos As New TPVAlertaArticulo(_Transaccion.Conexion)
                Datos.Col.Alerta_Id = pAlerta_Id
                Datos.Col.Articulo_Id = pArticulo_Id
                If Not Datos.Remove() Then
                    Msg_Error = Datos.MSG_Error
                End If
            Else
                Msg_Error = "Conexión inválida"
            End If
        Catch ex As Exception
            Msg_Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Msg_Error
    End Function

    ''' <summary>
    ''' Col.Alerta_Id comes from pParam.Id. The full filter and the article list then go to
    ''' Ejecutar_Articulos_Wizard in a single call, and the result is "" or its MSG_Error.
    ''' </summary>
    Public Function Lista_AsociarAlertas_Articulos_Wizard(pConexion As String, pParam As ParamFilter, pDatos As List(Of TRegPVAlertaArticulo)) As String
        Dim Msg_Error As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Datos As New TPVAlertaArticulo(_Transaccion.Conexion)
                Datos.Col.Alerta_Id = pParam.Id
                If Not Datos.Ejecutar_Articulos_Wizard(pParam, pDatos) Then
                    Msg_Error = Datos.MSG_Error
                End If
            Else
                Msg_Error = "Conexion invalid!"
            End If
        Catch ex As Exception
            Msg_Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Msg_Error
    End Function

    ''' <summary>
    ''' On success this returns "ID:" followed by Col.Alerta_Id read after Insert, so callers must
    ''' check for that prefix to separate a new id from an error message.
    ''' </summary>
    Public Function PV_Alerta_Insert(pConexion As String, pDatos As TRegPVAlerta) As String
        Dim Msg_Error As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Datos As New TPVAlerta(_Transaccion.Conexion)
                Datos.Col = pDatos
                If Not Datos.Insert() Then
                    Msg_Error = Datos.MSG_Error()
                Else
                    Msg_Error = "ID:" & Datos.Col.Alerta_Id
                End If
            Else
                Msg_Error = "Conexion invalid!"
            End If
        Catch ex As Exception
            Msg_Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Msg_Error
    End Function

    ''' <summary>
    ''' A successful Modify returns "", not an "ID:" string as PV_Alerta_Insert does.
    ''' </summary>
    Public Function PV_Alerta_Update(pConexion As String, pDatos As TRegPVAlerta) As String
        Dim Msg_Error As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Datos As New TPVAlerta(_Transaccion.Conexion)
                Datos.Col = pDatos
                If Not Datos.Modify() Then
                    Msg_Error = Datos.MSG_Error()
                End If
            Else
                Msg_Error = "Conexion invalid!"
            End If
        Catch ex As Exception
            Msg_Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Msg_Error
    End Function

    ''' <summary>
    ''' The removal key is Emp_Id plus Alerta_Id. A False from Remove is reported through MSG_Error.
    ''' </summary>
    Public Function PV_Alerta_Delete(pConexion As String, pEmp_Id As Integer, pAlerta_Id As Integer) As String
        Dim Msg_Error As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Datos As New TPVAlerta(_Transaccion.Conexion)
                Datos.Col.Emp_Id = pEmp_Id
                Datos.Col.Alerta_Id = pAlerta_Id
                If Not Datos.Remove() Then
                    Msg_Error = Datos.MSG_Error
                End If
            Else
                Msg_Error = "Conexión inválida"
            End If
        Catch ex As Exception
            Msg_Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Msg_Error
    End Function

    ''' <summary>
    ''' The record is returned only when ListKey succeeds. A rejected connection, a missing row or
    ''' an exception all give Nothing.
    ''' </summary>
    Public Function PV_Alerta_ListKey(pConexion As String, pEmp_Id As Integer, pAlerta_Id As Integer) As TRegPVAlerta
        Try
            If ValidarConexion(pConexion) Then
                Dim Datos As New TPVAlerta(_Transaccion.Conexion)
                Datos.Col.Emp_Id = pEmp_Id
                Datos.Col.Alerta_Id = pAlerta_Id
                If Datos.ListKey() Then
                    Return Datos.Col
                End If
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' The whole ParamFilter is forwarded to Lista. Nothing stands for both a rejected connection
    ''' and an exception.
    ''' </summary>
    Public Function PV_Alerta_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegPVAlerta)
        Try
            If ValidarConexion(pConexion) Then
                Dim datos As New TPVAlerta(_Transaccion.Conexion)
                Return datos.Lista(pParam)
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    Public Function PV_Alerta_ListArticulosXAlerta(pConexion As String, pParam As ParamFilter) As DataSet
        Dim ds As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim oData As New TPVAlerta(_Transaccion.Conexion)
                If oData.ListArticulosXAlerta(pParam) Then
                    ' The Return still runs the Finally below, so the connection is closed after
                    ' oData.Data has been taken.
                    Return oData.Data
                Else
                    ds = GenereDSError(oData.MSG_Error())
                End If
            Else
                ds = GenereDSError("Conexión inválida")
            End If
        Catch ex As Exception
            ' Unlike List_Dependencia, this method catches exceptions and turns them into an error
            ' DataSet. Every path therefore ends with either oData.Data or a GenereDSError result.
            ds = GenereDSError(ex.Message())
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return ds
    End Function

    ''' <summary>
    ''' pData is forwarded whole to AsociarArticulo after Col.Alerta_Id is set. The result follows
    ''' the convention of "" on success or MSG_Error on failure.
    ''' </summary>
    Public Function PV_Alerta_AsociarArticulo(pConexion As String, pAlerta_Id As Integer, pData As DataSet) As String
        Dim Msg_Error As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Datos As New TPVAlerta(_Transaccion.Conexion)
                Datos.Col.Alerta_Id = pAlerta_Id
                If Not Datos.AsociarArticulo(pData) Then
                    Msg_Error = Datos.MSG_Error
                End If
            Else
                Msg_Error = "Conexión inválida"
            End If
        Catch ex As Exception
            Msg_Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Msg_Error
    End Function

#End Region

End Class
