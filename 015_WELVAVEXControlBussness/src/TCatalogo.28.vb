' Provides create, update, delete, key-lookup and list operations for ticket header formats,
' supplier file-format headers, supplier FTP entries and price lists, plus upkeep of price-list
' detail lines. Every public function follows the same path. It calls ValidarConexion with the
' caller's connection argument, then builds a table-access object on the shared
' _Transaccion.Conexion. It fills that object's Col record with keys or the caller's data and runs
' one data operation. Exceptions never escape: string results are empty or carry "ID:" on success
' and error text otherwise, record and list lookups yield Nothing, and DataSet results come from
' GenereDSError. Each Finally closes _Transaccion.Conexion, so every call must pass through
' ValidarConexion again before the connection is used.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos

Partial Public Class TCatalogo
    Inherits TControlBusiness

#Region "Format_Ticket_Encabezado"


    ''' <summary>
    ''' Success is marked by an "ID:" prefix, not an empty string. The key is read back from t.Col
    ''' after Insert, so if the insert leaves Formato_Id at 15 the caller gets "ID:15". On failure
    ''' the caller gets MSG_Error text.
    ''' </summary>
    Public Function Format_Ticket_Encabezado_Insert(ByVal pConexion As String, ByVal pDatos As TRegFormat_Ticket_Encabezado) As String
        Dim Respuesta As String = ""
        Try
            If ValidarConexion(pConexion) Then
                ' The table object is built on _Transaccion.Conexion only after ValidarConexion
                ' has returned True for the caller's connection argument.
                Dim t As TFormat_Ticket_Encabezado = New TFormat_Ticket_Encabezado(_Transaccion.Conexion)
                ' Col takes the caller's record whole, so every field of pDatos is what Insert
                ' works from.
                t.Col = pDatos
                If Not t.Insert Then Respuesta = t.MSG_Error Else Respuesta = "ID:" & t.Col.Formato_Id
            Else
                ' The price-list detail functions further down return "Conexión inválida" instead,
                ' so a caller matching on this text must allow for both spellings.
                Respuesta = "Conexion invalid!"
            End If
        Catch ex As Exception
            ' The exception message comes back as plain text, so a thrown error looks the same to
            ' the caller as a MSG_Error failure.
            Respuesta = ex.Message
        Finally
            ' Finally runs on every path, including failed validation and caught exceptions, so
            ' the shared connection is closed whatever the outcome.
            _Transaccion.Conexion.Close()
        End Try
        Return Respuesta
    End Function

    ''' <summary>
    ''' An empty result means Modify reported success. No ID is returned because the key already
    ''' travels inside pDatos.
    ''' </summary>
    Public Function Format_Ticket_Encabezado_Update(ByVal pConexion As String, ByVal pDatos As TRegFormat_Ticket_Encabezado) As String
        Dim Respuesta As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim t As TFormat_Ticket_Encabezado = New TFormat_Ticket_Encabezado(_Transaccion.Conexion)
                t.Col = pDatos
                If Not t.Modify Then Respuesta = t.MSG_Error
            Else
                Respuesta = "Conexion invalid!"
            End If
        Catch ex As Exception
            Respuesta = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Respuesta
    End Function

    ''' <summary>
    ''' The record is identified by Formato_Id alone, while the supplier and price-list deletes
    ''' below also set Emp_Id.
    ''' </summary>
    Public Function Format_Ticket_Encabezado_Delete(ByVal pConexion As String, ByVal pFormat_ticket_id As Integer) As String
        Dim Respuesta As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim t As TFormat_Ticket_Encabezado = New TFormat_Ticket_Encabezado(_Transaccion.Conexion)
                ' Only the key field is set on the object's own Col before Remove; no other fields
                ' are filled in.
                t.Col.Formato_Id = pFormat_ticket_id
                If Not t.Remove Then Respuesta = t.MSG_Error
            Else
                Respuesta = "Conexion invalid!"
            End If
        Catch ex As Exception
            Respuesta = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Respuesta
    End Function

    ''' <summary>
    ''' Returns the loaded record when ListKey reports success. A missing record, a failed
    ''' validation and an exception all yield Nothing, so the caller cannot tell them apart.
    ''' </summary>
    Public Function Format_Ticket_Encabezado_ListKey(ByVal pConexion As String, ByVal pFormato_Id As Integer) As WELVAVEX.AccesoTablas.TRegFormat_Ticket_Encabezado
        Dim Datos As TRegFormat_Ticket_Encabezado = Nothing

        Try
            If ValidarConexion(pConexion) Then

                Dim t As TFormat_Ticket_Encabezado = New TFormat_Ticket_Encabezado(_Transaccion.Conexion)

                t.Col.Formato_Id = pFormato_Id

                ' Datos takes Col only after ListKey returns True; otherwise it stays Nothing.
                If t.ListKey Then Datos = t.Col
            End If
        Catch ex As Exception
            Datos = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Datos
    End Function

    ''' <summary>
    ''' Returns a typed list, with Nothing for an invalid connection or an exception. Unlike the
    ''' DataSet List functions, no error text reaches the caller.
    ''' </summary>
    Public Function Format_Ticket_Encabezado_Lista(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Collections.Generic.List(Of WELVAVEX.AccesoTablas.TRegFormat_Ticket_Encabezado)
        Dim Datos As System.Collections.Generic.List(Of TRegFormat_Ticket_Encabezado) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Datos = (New TFormat_Ticket_Encabezado(_Transaccion.Conexion)).Lista(pParam)
            End If
        Catch ex As Exception
            Datos = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Datos
    End Function


    ''' <summary>
    ''' Although built on the header table object, this returns a single TRegFormat_Ticket_Detalle
    ''' chosen by format id and part name. It returns Nothing on any failure.
    ''' </summary>
    Public Function Format_Ticket_Encabezado_ListParte(ByVal pConexion As String, pFormatTicket_id As Integer, pFormato_Parte As String) As WELVAVEX.AccesoTablas.TRegFormat_Ticket_Detalle
        Dim Datos As TRegFormat_Ticket_Detalle = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Datos = (New TFormat_Ticket_Encabezado(_Transaccion.Conexion)).ListParte(pFormatTicket_id, pFormato_Parte)
            End If
        Catch ex As Exception
            Datos = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Datos
    End Function


#End Region

#Region "Proveedor_Formato_Archivo_Encabezado"


    ''' <summary>
    ''' On success the result is "ID:" plus Formato_Archivo_Id as read back from Col after Insert;
    ''' on failure it is the MSG_Error text.
    ''' </summary>
    Public Function Proveedor_Formato_Archivo_Encabezado_Insert(ByVal pConexion As String, ByVal pDatos As TRegProveedor_Formato_Archivo_Encabezado) As String
        Dim Respuesta As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim t As TProveedor_Formato_Archivo_Encabezado = New TProveedor_Formato_Archivo_Encabezado(_Transaccion.Conexion)
                t.Col = pDatos
                If Not t.Insert Then Respuesta = t.MSG_Error Else Respuesta = "ID:" & t.Col.Formato_Archivo_Id
            Else
                Respuesta = "Conexion invalid!"
            End If
        Catch ex As Exception
            Respuesta = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Respuesta
    End Function

    Public Function Proveedor_Formato_Archivo_Encabezado_Update(ByVal pConexion As String, ByVal pDatos As TRegProveedor_Formato_Archivo_Encabezado) As String
        Dim Respuesta As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim t As TProveedor_Formato_Archivo_Encabezado = New TProveedor_Formato_Archivo_Encabezado(_Transaccion.Conexion)
                t.Col = pDatos
                If Not t.Modify Then Respuesta = t.MSG_Error
            Else
                Respuesta = "Conexion invalid!"
            End If
        Catch ex As Exception
            Respuesta = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Respuesta
    End Function

    ''' <summary>
    ''' The key has two parts, so both Emp_Id and Formato_Archivo_Id must be set on Col before
    ''' Remove runs.
    ''' </summary>
    Public Function Proveedor_Formato_Archivo_Encabezado_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pFormato_Archivo_Id As Integer) As String
        Dim Respuesta As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim t As TProveedor_Formato_Archivo_Encabezado = New TProveedor_Formato_Archivo_Encabezado(_Transaccion.Conexion)
                t.Col.Emp_Id = pEmp_Id
                t.Col.Formato_Archivo_Id = pFormato_Archivo_Id
                If Not t.Remove Then Respuesta = t.MSG_Error
            Else
                Respuesta = "Conexion invalid!"
            End If
        Catch ex As Exception
            Respuesta = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Respuesta
    End Function

    ''' <summary>
    ''' Looks up by the same two-part key as the delete and returns Nothing on not-found, invalid
    ''' connection or exception.
    ''' </summary>
    Public Function Proveedor_Formato_Archivo_Encabezado_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pFormato_Archivo_Id As Integer) As WELVAVEX.AccesoTablas.TRegProveedor_Formato_Archivo_Encabezado
        Dim Datos As TRegProveedor_Formato_Archivo_Encabezado = Nothing

        Try
            If ValidarConexion(pConexion) Then

                Dim t As TProveedor_Formato_Archivo_Encabezado = New TProveedor_Formato_Archivo_Encabezado(_Transaccion.Conexion)

                t.Col.Emp_Id = pEmp_Id
                t.Col.Formato_Archivo_Id = pFormato_Archivo_Id

                If t.ListKey Then Datos = t.Col
            End If
        Catch ex As Exception
            Datos = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Datos
    End Function

    ''' <summary>
    ''' The caller always receives a DataSet. Failed validation, a False result from List and a
    ''' caught exception each become a DataSet built by GenereDSError from their message.
    ''' </summary>
    Public Function Proveedor_Formato_Archivo_Encabezado_List(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As DataSet
        Dim Datos As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim t As TProveedor_Formato_Archivo_Encabezado = New TProveedor_Formato_Archivo_Encabezado(_Transaccion.Conexion)
                ' t.Data is read only after List returns True; otherwise MSG_Error is wrapped
                ' instead.
                If t.List(pParam) Then Datos = t.Data Else Datos = GenereDSError(t.MSG_Error)
            Else
                Datos = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            Datos = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Datos
    End Function


#End Region

#Region "Proveedor_Ftp"


    ''' <summary>
    ''' Success returns "ID:" plus FTP_Id taken from Col after Insert, for example "ID:3" when
    ''' Insert leaves FTP_Id at 3.
    ''' </summary>
    Public Function Proveedor_Ftp_Insert(ByVal pConexion As String, ByVal pDatos As TRegProveedor_Ftp) As String
        Dim Respuesta As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim t As TProveedor_Ftp = New TProveedor_Ftp(_Transaccion.Conexion)
                t.Col = pDatos
                If Not t.Insert Then Respuesta = t.MSG_Error Else Respuesta = "ID:" & t.Col.FTP_Id
            Else
                Respuesta = "Conexion invalid!"
            End If
        Catch ex As Exception
            Respuesta = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Respuesta
    End Function

    Public Function Proveedor_Ftp_Update(ByVal pConexion As String, ByVal pDatos As TRegProveedor_Ftp) As String
        Dim Respuesta As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim t As TProveedor_Ftp = New TProveedor_Ftp(_Transaccion.Conexion)
                t.Col = pDatos
                If Not t.Modify Then Respuesta = t.MSG_Error
            Else
                Respuesta = "Conexion invalid!"
            End If
        Catch ex As Exception
            Respuesta = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Respuesta
    End Function

    ''' <summary>
    ''' FTP entries are keyed by company and FTP id together, and both are set before Remove.
    ''' </summary>
    Public Function Proveedor_Ftp_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pFtp_Id As Integer) As String
        Dim Respuesta As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim t As TProveedor_Ftp = New TProveedor_Ftp(_Transaccion.Conexion)
                t.Col.Emp_Id = pEmp_Id
                t.Col.FTP_Id = pFtp_Id
                If Not t.Remove Then Respuesta = t.MSG_Error
            Else
                Respuesta = "Conexion invalid!"
            End If
        Catch ex As Exception
            Respuesta = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Respuesta
    End Function

    ''' <summary>
    ''' Returns the loaded FTP record when ListKey succeeds. Every failure returns Nothing.
    ''' </summary>
    Public Function Proveedor_Ftp_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pFtp_Id As Integer) As WELVAVEX.AccesoTablas.TRegProveedor_Ftp
        Dim Datos As TRegProveedor_Ftp = Nothing

        Try
            If ValidarConexion(pConexion) Then

                Dim t As TProveedor_Ftp = New TProveedor_Ftp(_Transaccion.Conexion)

                t.Col.Emp_Id = pEmp_Id
                t.Col.FTP_Id = pFtp_Id

                If t.ListKey Then Datos = t.Col
            End If
        Catch ex As Exception
            Datos = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Datos
    End Function

    ''' <summary>
    ''' Uses the same DataSet-or-error-DataSet contract as the other List functions.
    ''' </summary>
    Public Function Proveedor_Ftp_List(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As DataSet
        Dim Datos As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim t As TProveedor_Ftp = New TProveedor_Ftp(_Transaccion.Conexion)
                If t.List(pParam) Then Datos = t.Data Else Datos = GenereDSError(t.MSG_Error)
            Else
                Datos = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            Datos = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Datos
    End Function


#End Region

#Region "Lista_Precios"


    ''' <summary>
    ''' Success returns "ID:" plus ListaP_Id read back from Col after Insert.
    ''' </summary>
    Public Function Lista_Precios_Insert(ByVal pConexion As String, ByVal pDatos As TRegListaPrecios) As String
        Dim Respuesta As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim t As TListaPrecios = New TListaPrecios(_Transaccion.Conexion)
                t.Col = pDatos
                If Not t.Insert Then Respuesta = t.MSG_Error Else Respuesta = "ID:" & t.Col.ListaP_Id
            Else
                Respuesta = "Conexion invalid!"
            End If
        Catch ex As Exception
            Respuesta = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Respuesta
    End Function

    Public Function Lista_Precios_Update(ByVal pConexion As String, ByVal pDatos As TRegListaPrecios) As String
        Dim Respuesta As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim t As TListaPrecios = New TListaPrecios(_Transaccion.Conexion)
                t.Col = pDatos
                If Not t.Modify Then Respuesta = t.MSG_Error
            Else
                Respuesta = "Conexion invalid!"
            End If
        Catch ex As Exception
            Respuesta = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Respuesta
    End Function

    ''' <summary>
    ''' A price list is keyed by Emp_Id and ListaP_Id, both set before Remove.
    ''' </summary>
    Public Function Lista_Precios_Delete(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pListaP_id As Integer) As String
        Dim Respuesta As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim t As TListaPrecios = New TListaPrecios(_Transaccion.Conexion)
                t.Col.Emp_Id = pEmp_id
                t.Col.ListaP_Id = pListaP_id
                If Not t.Remove Then Respuesta = t.MSG_Error
            Else
                Respuesta = "Conexion invalid!"
            End If
        Catch ex As Exception
            Respuesta = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Respuesta
    End Function

    ''' <summary>
    ''' Returns the loaded price-list record on success and Nothing on every failure path.
    ''' </summary>
    Public Function Lista_Precios_ListKey(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pListaP_id As Integer) As WELVAVEX.AccesoTablas.TRegListaPrecios
        Dim Datos As TRegListaPrecios = Nothing

        Try
            If ValidarConexion(pConexion) Then

                Dim t As TListaPrecios = New TListaPrecios(_Transaccion.Conexion)

                t.Col.Emp_Id = pEmp_id
                t.Col.ListaP_Id = pListaP_id

                If t.ListKey Then Datos = t.Col
            End If
        Catch ex As Exception
            Datos = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Datos
    End Function

    ''' <summary>
    ''' Uses the same filter as Lista_Precios_Lista below but returns a DataSet, with error text
    ''' wrapped by GenereDSError.
    ''' </summary>
    Public Function Lista_Precios_List(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As DataSet
        Dim Datos As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim t As TListaPrecios = New TListaPrecios(_Transaccion.Conexion)
                If t.List(pParam) Then Datos = t.Data Else Datos = GenereDSError(t.MSG_Error)
            Else
                Datos = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            Datos = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Datos
    End Function


    ''' <summary>
    ''' Gives the typed-list form of the price-list query. Failures return Nothing with no message.
    ''' </summary>
    Public Function Lista_Precios_Lista(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Collections.Generic.List(Of WELVAVEX.AccesoTablas.TRegListaPrecios)
        Dim Datos As System.Collections.Generic.List(Of TRegListaPrecios) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Datos = (New TListaPrecios(_Transaccion.Conexion)).Lista(pParam)
            End If
        Catch ex As Exception
            Datos = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Datos
    End Function

    ''' <summary>
    ''' Loads detail rows from pData into the list named by pEmp_Id and pListaP_Id by calling
    ''' InsertarArticulosAsociados with 0. This matches Lista_Precios_Generar_Detalle_TipoCarga with
    ''' pTipoCarga 0, where no existing detail is removed first.
    ''' </summary>
    Public Function Lista_Precios_Generar_Detalle(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pListaP_Id As Integer, ByVal pData As DataSet) As String
        Dim Respuesta As String = ""
        Try
            If ValidarConexion(pConexion) Then

                Dim t As TListaPrecios = New TListaPrecios(_Transaccion.Conexion)

                t.Col.Emp_Id = pEmp_Id
                t.Col.ListaP_Id = pListaP_Id
                ' InsertarArticulosAsociados receives only the load type, so the rows to insert
                ' must be placed in t.Data before the call.
                t.Data = pData


                If Not t.InsertarArticulosAsociados(0) Then Respuesta = t.MSG_Error

            Else
                Respuesta = "Conexión inválida"
            End If
        Catch ex As Exception
            Respuesta = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Respuesta
    End Function

    ''' <summary>
    ''' This overload runs Ejecutar_Articulos_Wizard with the whole filter instead of taking rows
    ''' from a DataSet.
    ''' </summary>
    Public Function Lista_Precios_Generar_Detalle(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As String
        Dim Respuesta As String = ""
        Try
            If ValidarConexion(pConexion) Then

                Dim t As TListaPrecios = New TListaPrecios(_Transaccion.Conexion)

                t.Col.Emp_Id = pEmp_Id
                ' The list id comes from pParam.Id, so Col and the filter passed to
                ' Ejecutar_Articulos_Wizard name the same list.
                t.Col.ListaP_Id = pParam.Id


                If Not t.Ejecutar_Articulos_Wizard(pParam) Then Respuesta = t.MSG_Error

            Else
                Respuesta = "Conexión inválida"
            End If
        Catch ex As Exception
            Respuesta = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Respuesta
    End Function


    ''' <summary>
    ''' pTipoCarga 1 first runs Remove_Lista_Detalle; if that succeeds, Respuesta stays empty and
    ''' InsertarArticulosAsociados runs with 1. If the removal fails, its error is returned and
    ''' nothing is inserted. Any other value, for example 2, skips the removal and passes 2 straight
    ''' to InsertarArticulosAsociados.
    ''' </summary>
    Public Function Lista_Precios_Generar_Detalle_TipoCarga(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pListaP_Id As Integer, ByVal pData As DataSet, ByVal pTipoCarga As Integer) As String
        Dim Respuesta As String = ""
        Try
            If ValidarConexion(pConexion) Then

                Dim t As TListaPrecios = New TListaPrecios(_Transaccion.Conexion)

                t.Col.Emp_Id = pEmp_Id
                t.Col.ListaP_Id = pListaP_Id
                t.Data = pData

                If pTipoCarga = 1 Then

                    If Not t.Remove_Lista_Detalle Then Respuesta = t.MSG_Error

                End If

                ' The empty-string check stops insertion from running after a failed removal.
                If Respuesta = "" Then

                    If Not t.InsertarArticulosAsociados(pTipoCarga) Then Respuesta = t.MSG_Error

                End If

            Else
                Respuesta = "Conexión inválida"
            End If
        Catch ex As Exception
            Respuesta = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Respuesta
    End Function

    ''' <summary>
    ''' No key is set on Col here, so the rows returned in t.Data are selected only by pParam.
    ''' Failures come back as a GenereDSError DataSet.
    ''' </summary>
    Public Function Lista_Precios_Consulta_Detalle(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As DataSet
        Dim Datos As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim t As TListaPrecios = New TListaPrecios(_Transaccion.Conexion)
                If t.Consultar_Lista_Articulos_En_Detalle(pParam) Then Datos = t.Data Else Datos = GenereDSError(t.MSG_Error)
            Else
                Datos = GenereDSError("Conexión inválida")
            End If
        Catch ex As Exception
            Datos = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Datos
    End Function

    ''' <summary>
    ''' Removes one article, identified by a string id, from the list set on Col through
    ''' Remover_Articulo.
    ''' </summary>
    Public Function Lista_Precios_Delete_Articulo(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pLista_id As Integer, pArticuloId As String) As String
        Dim Respuesta As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim t As TListaPrecios = New TListaPrecios(_Transaccion.Conexion)
                t.Col.Emp_Id = pEmp_id
                t.Col.ListaP_Id = pLista_id
                If Not t.Remover_Articulo(pArticuloId) Then Respuesta = t.MSG_Error
            Else
                Respuesta = "Conexión inválida"
            End If
        Catch ex As Exception
            Respuesta = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Respuesta
    End Function

    ''' <summary>
    ''' Only the first table of pDatos is passed to Actualizar_Articulo. A Nothing DataSet or one
    ''' with no tables throws, and the handler below returns that exception's message as the result.
    ''' </summary>
    Public Function Lista_Precios_Actualizar_Detalle(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pLista_Id As Integer, ByVal pDatos As DataSet) As String
        Dim Respuesta As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim t As TListaPrecios = New TListaPrecios(_Transaccion.Conexion)

                t.Col.Emp_Id = pEmp_Id
                t.Col.ListaP_Id = pLista_Id

                If Not t.Actualizar_Articulo(pDatos.Tables(0)) Then Respuesta = t.MSG_Error
            Else
                Respuesta = "Conexión inválida"
            End If
        Catch ex As Exception
            Respuesta = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Respuesta
    End Function

    ''' <summary>
    ''' The destination list goes on Col and the source list is passed as the argument. For example,
    ''' pListaDestino 4 and pListaFuente 2 set ListaP_Id to 4 and call Copiar_Detalle(2). Only one
    ''' Emp_Id is supplied for both lists.
    ''' </summary>
    Public Function Lista_Precio_Copiar_Detalle(ByVal pConexion As String, ByVal pEmp_Id As Integer, pListaDestino As Integer, pListaFuente As Integer) As String
        Dim Respuesta As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim t As TListaPrecios = New TListaPrecios(_Transaccion.Conexion)

                t.Col.Emp_Id = pEmp_Id
                t.Col.ListaP_Id = pListaDestino

                If Not t.Copiar_Detalle(pListaFuente) Then Respuesta = t.MSG_Error
            Else
                Respuesta = "Conexión inválida"
            End If
        Catch ex As Exception
            Respuesta = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Respuesta
    End Function

    ''' <summary>
    ''' Sets the list key on Col, then runs Consultar_Clientes. On success the DataSet comes from
    ''' t.Data; otherwise it is built by GenereDSError.
    ''' </summary>
    Public Function Lista_Precios_Consultar_Clientes(ByVal pConexion As String, ByVal pEmp_Id As Integer, pLista_Id As Integer) As DataSet
        Dim Datos As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim t As TListaPrecios = New TListaPrecios(_Transaccion.Conexion)

                t.Col.Emp_Id = pEmp_Id
                t.Col.ListaP_Id = pLista_Id

                If t.Consultar_Clientes() Then Datos = t.Data Else Datos = GenereDSError(t.MSG_Error)
            Else
                Datos = GenereDSError("Conexión inválida")
            End If
        Catch ex As Exception
            Datos = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Datos
    End Function

#End Region

End Class
