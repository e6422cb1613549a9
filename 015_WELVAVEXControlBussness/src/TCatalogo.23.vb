' Exposes operations on promotion rules, general promotions, volume promotions and sponsor
' promotions. Each method takes a connection string and checks it with ValidarConexion, builds a
' table object over the shared _Transaccion.Conexion, makes one call on it, and closes that
' connection in Finally. Results follow three conventions: String methods return an empty string
' or a message, list and record methods return Nothing on any failure, and DataSet methods return
' either the table's Data or whatever GenereDSError builds from a message. Every exception is
' caught inside the method, so callers see failures only through these return values.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports Welvavex.Parametros

Partial Public Class TCatalogo
    Inherits TControlBusiness
    'Reglamento Promocional
    Public Function Reglamento_General_Lista(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegReglamentoPromocion)
        ' Stays Nothing when the connection fails validation. An invalid connection and a caught
        ' exception therefore both reach the caller as Nothing with no message, while a valid call
        ' returns whatever Tabla.Lista produces for pParam.
        Dim lista As List(Of TRegReglamentoPromocion) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                ' The table is constructed only after ValidarConexion(pConexion) returns True.
                ' Every method in this class keeps that order: validate first, then build the
                ' table object on _Transaccion.Conexion.
                Dim Tabla As New TReglamentoPromocion(_Transaccion.Conexion)
                lista = Tabla.Lista(pParam)
            End If
        Catch ex As Exception
            lista = Nothing
        Finally
            ' Runs on success, on failure and after an invalid connection alike.
            ' _Transaccion.Conexion is closed whichever path was taken, and every method below
            ' ends with the same Finally.
            _Transaccion.Conexion.Close()
        End Try
        Reglamento_General_Lista = lista
    End Function
    Public Function Reglamento_InsertarOrdenReglamento(ByVal pConexion As String, ByVal pDatos As DataSet) As String
        ' An empty string is the success value. Any non-empty text is the failure reason, taken
        ' from MSG_Error, the invalid-connection text or an exception message.
        Dim Msg As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Tabla As New TReglamentoPromocion(_Transaccion.Conexion)
                ' Only the first table of pDatos is passed to InsertarOrdenReglamento, and any
                ' further tables are ignored. A Nothing DataSet or one with no tables throws
                ' inside Try, and the exception's message becomes the return value.
                If Not Tabla.InsertarOrdenReglamento(pDatos.Tables(0)) Then
                    Msg = Tabla.MSG_Error
                End If
            Else
                ' Unlike Reglamento_General_Lista above, an invalid connection is reported here as
                ' text rather than as Nothing.
                Msg = "Conexion invalid!"
            End If
        Catch ex As Exception
            Msg = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Reglamento_InsertarOrdenReglamento = Msg
    End Function
    'Promocion General
    Public Function Promocion_General_Insert(ByVal pConexion As String, ByVal pDatos As TRegPromocionGeneral) As String
        ' The result has three shapes: MSG_Error when Insert returns False, "ID:" plus the
        ' promotion id when it succeeds, or the exception message.
        Dim Msg As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Tabla As New TPromocionGeneral(_Transaccion.Conexion)
                ' The caller's record becomes the table's Col, so Insert works on exactly the
                ' fields the caller filled in.
                Tabla.Col = pDatos
                If Not Tabla.Insert() Then
                    Msg = Tabla.MSG_Error
                Else
                    ' Promocion_Id is read back from Col after Insert, so the text reports
                    ' whatever id Insert leaves there. For an id of 57 the caller receives "ID:57"
                    ' and must strip the prefix to use the number. Success here is a non-empty
                    ' string, unlike Update and Delete, where success is the empty string.
                    Msg = "ID:" & Tabla.Col.Promocion_Id
                End If
            Else
                Msg = "Conexion invalid!"
            End If
        Catch ex As Exception
            Msg = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Promocion_General_Insert = Msg
    End Function
    Public Function Promocion_General_Update(ByVal pConexion As String, ByVal pDatos As TRegPromocionGeneral) As String
        ' Success returns the empty string, so callers test for "" to know that Modify went
        ' through.
        Dim Msg As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Tabla As New TPromocionGeneral(_Transaccion.Conexion)
                Tabla.Col = pDatos
                If Not Tabla.Modify() Then
                    Msg = Tabla.MSG_Error
                End If
            Else
                Msg = "Conexion invalid!"
            End If
        Catch ex As Exception
            Msg = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Promocion_General_Update = Msg
    End Function
    Public Function Promocion_General_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pPromocion_Id As Integer) As String
        Dim Msg As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Tabla As New TPromocionGeneral(_Transaccion.Conexion)
                ' Tabla.Col is not assigned here; only the two key fields are written into the
                ' record the table already holds before Remove runs.
                Tabla.Col.Emp_Id = pEmp_Id
                Tabla.Col.Promocion_Id = pPromocion_Id
                If Not Tabla.Remove Then
                    Msg = Tabla.MSG_Error
                End If
            Else
                ' From here on, an invalid connection is reported as "Conexión inválida", while
                ' the Insert and Update methods return "Conexion invalid!". Callers that match on
                ' the text must accept both forms.
                Msg = "Conexión inválida"
            End If
        Catch ex As Exception
            Msg = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Promocion_General_Delete = Msg
    End Function
    Public Function Promocion_General_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pPromocion_Id As Integer) As TRegPromocionGeneral
        ' Stays Nothing unless ListKey succeeds. A key with no row, an invalid connection and an
        ' exception all come back as the same Nothing.
        Dim mCol As TRegPromocionGeneral = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Tabla As New TPromocionGeneral(_Transaccion.Conexion)
                Tabla.Col.Emp_Id = pEmp_Id
                Tabla.Col.Promocion_Id = pPromocion_Id
                ' ListKey returns True only when the key was found, and only then is the table's
                ' Col handed back to the caller.
                If Tabla.ListKey Then
                    mCol = Tabla.Col
                End If
            End If
        Catch ex As Exception
            mCol = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Promocion_General_ListKey = mCol
    End Function
    Public Function Promocion_General_Lista(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegPromocionGeneral)
        ' Returns typed records. Promocion_General_List below runs List on the same table with the
        ' same filter and returns the raw DataSet instead.
        Dim lista As List(Of TRegPromocionGeneral) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Tabla As New TPromocionGeneral(_Transaccion.Conexion)
                lista = Tabla.Lista(pParam)
            End If
        Catch ex As Exception
            lista = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Promocion_General_Lista = lista
    End Function
    Public Function Promocion_General_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim mdata As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Tabla As New TPromocionGeneral(_Transaccion.Conexion)
                If Tabla.List(pParam) Then
                    mdata = Tabla.Data
                Else
                    ' When List returns False, MSG_Error is wrapped by GenereDSError. Failures
                    ' thus arrive as a DataSet built from the message rather than as Nothing, and
                    ' the caller must inspect it to tell an error from data.
                    mdata = GenereDSError(Tabla.MSG_Error)
                End If
            Else
                ' An invalid connection is wrapped in the same way, so all three failure paths
                ' share one result shape.
                mdata = GenereDSError("Conexión inválida")
            End If
        Catch ex As Exception
            mdata = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Promocion_General_List = mdata
    End Function
    Public Function Promocion_General_Obtener_Localizacion(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim mdata As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Tabla As New TPromocionGeneral(_Transaccion.Conexion)
                ' ObtenerLocalizacion fills Tabla.Data for the filter, with the same success and
                ' error wrapping as Promocion_General_List.
                If Tabla.ObtenerLocalizacion(pParam) Then
                    mdata = Tabla.Data
                Else
                    mdata = GenereDSError(Tabla.MSG_Error)
                End If
            Else
                mdata = GenereDSError("Conexión inválida")
            End If
        Catch ex As Exception
            mdata = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Promocion_General_Obtener_Localizacion = mdata
    End Function
    Public Function Promocion_General_Salvar_Localizacion(ByVal pConexion As String, ByVal pData As DataSet) As String
        Dim Msg As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Tabla As New TPromocionGeneral(_Transaccion.Conexion)
                ' Only pData.Tables(0) goes to SalvarLocalizacionGeneral. A DataSet with no tables
                ' ends in the Catch, which returns the exception's message.
                If Not Tabla.SalvarLocalizacionGeneral(pData.Tables(0)) Then
                    Msg = Tabla.MSG_Error
                End If
            Else
                Msg = "Conexión inválida"
            End If
        Catch ex As Exception
            Msg = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Promocion_General_Salvar_Localizacion = Msg
    End Function
    Public Function PromocionGeneral_ListaSucursal(ByVal pConexion As String, ByVal pEmpresa_Id As Long, ByVal pPromocion_Id As Long) As List(Of TRegPromocionDiariaSucursal)
        Dim Lista As List(Of TRegPromocionDiariaSucursal) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                ' Reads through TPromocionDiariaSucursal, with company and promotion set on its
                ' Col before Lista_Localizacion runs. The ids arrive here as Long, while the
                ' Delete and ListKey methods take Integer.
                Dim Tabla As New TPromocionDiariaSucursal(_Transaccion.Conexion)
                Tabla.Col.Promocion_Id = pPromocion_Id
                Tabla.Col.Emp_Id = pEmpresa_Id
                Lista = Tabla.Lista_Localizacion
            End If
        Catch ex As Exception
            ' A failure returns Nothing rather than an empty list, so callers must check for
            ' Nothing before iterating.
            Lista = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        PromocionGeneral_ListaSucursal = Lista
    End Function
    Public Function PromocionGeneral_InsertarListaSucursal(ByVal pConexion As String, ByVal pListaSuc As List(Of TRegPromocionDiariaSucursal)) As String
        Dim Msg As String = ""
        Try
            If ValidarConexion(pConexion) Then
                ' The write goes through TPromocionGeneral.Insertar_Lista_Sucursal, while the
                ' matching read above uses TPromocionDiariaSucursal. The volume and sponsor pairs
                ' below use their own sucursal table for both the read and the write.
                Dim Tabla As New TPromocionGeneral(_Transaccion.Conexion)
                If Not Tabla.Insertar_Lista_Sucursal(pListaSuc) Then
                    Msg = Tabla.MSG_Error
                End If
            Else
                Msg = "Conexión inválida"
            End If
        Catch ex As Exception
            Msg = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        PromocionGeneral_InsertarListaSucursal = Msg
    End Function
    'Promocion por volumen
    Public Function Promocion_Volumen_Insert(ByVal pConexion As String, ByVal pDatos As TRegPromocionVolumen) As String
        ' Same flow as Promocion_General_Insert, but on TPromocionVolumen.
        Dim Msg As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Tabla As New TPromocionVolumen(_Transaccion.Conexion)
                Tabla.Col = pDatos
                If Not Tabla.Insert() Then
                    Msg = Tabla.MSG_Error
                Else
                    ' Reports the id left in Col after Insert, for example "ID:12". The caller
                    ' needs this id to attach branches and articles through the methods further
                    ' down.
                    Msg = "ID:" & Tabla.Col.Promocion_Id
                End If
            Else
                Msg = "Conexion invalid!"
            End If
        Catch ex As Exception
            Msg = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Promocion_Volumen_Insert = Msg
    End Function
    Public Function Promocion_Volumen_Update(ByVal pConexion As String, ByVal pDatos As TRegPromocionVolumen) As String
        ' Empty on success, otherwise MSG_Error, the invalid-connection text or the exception
        ' message.
        Dim Msg As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Tabla As New TPromocionVolumen(_Transaccion.Conexion)
                Tabla.Col = pDatos
                If Not Tabla.Modify() Then
                    Msg = Tabla.MSG_Error
                End If
            Else
                Msg = "Conexion invalid!"
            End If
        Catch ex As Exception
            Msg = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Promocion_Volumen_Update = Msg
    End Function
    Public Function Promocion_Volumen_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pPromocion_Id As Integer) As String
        Dim Msg As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Tabla As New TPromocionVolumen(_Transaccion.Conexion)
                ' Only the company and promotion key is set on Col; Remove decides from those
                ' fields which row goes.
                Tabla.Col.Emp_Id = pEmp_Id
                Tabla.Col.Promocion_Id = pPromocion_Id
                If Not Tabla.Remove Then
                    Msg = Tabla.MSG_Error
                End If
            Else
                Msg = "Conexión inválida"
            End If
        Catch ex As Exception
            Msg = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Promocion_Volumen_Delete = Msg
    End Function
    Public Function Promocion_Volumen_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pPromocion_Id As Integer) As TRegPromocionVolumen
        ' As with the general promotion, a missing key and any failure both return Nothing.
        Dim mCol As TRegPromocionVolumen = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Tabla As New TPromocionVolumen(_Transaccion.Conexion)
                Tabla.Col.Emp_Id = pEmp_Id
                Tabla.Col.Promocion_Id = pPromocion_Id
                If Tabla.ListKey Then
                    mCol = Tabla.Col
                End If
            End If
        Catch ex As Exception
            mCol = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Promocion_Volumen_ListKey = mCol
    End Function
    Public Function Promocion_Volumen_Lista(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegPromocionVolumen)
        Dim lista As List(Of TRegPromocionVolumen) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Tabla As New TPromocionVolumen(_Transaccion.Conexion)
                ' pParam passes unchanged to the table's Lista, and an invalid connection or an
                ' exception yields Nothing.
                lista = Tabla.Lista(pParam)
            End If
        Catch ex As Exception
            lista = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Promocion_Volumen_Lista = lista
    End Function
    Public Function PromocionVolumen_ListaSucursal(ByVal pConexion As String, ByVal pEmpresa_Id As Long, ByVal pPromocion_Id As Long) As List(Of TRegPromoVolumenSucursal)
        Dim Lista As List(Of TRegPromoVolumenSucursal) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                ' Both reading and writing of branches for a volume promotion go through
                ' TPromoVolumenSucursal, keyed by the Col fields set here.
                Dim Tabla As New TPromoVolumenSucursal(_Transaccion.Conexion)
                Tabla.Col.Promocion_Id = pPromocion_Id
                Tabla.Col.Emp_Id = pEmpresa_Id
                Lista = Tabla.Lista_Localizacion
            End If
        Catch ex As Exception
            Lista = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        PromocionVolumen_ListaSucursal = Lista
    End Function
    Public Function PromocionVolumen_InsertarListaSucursal(ByVal pConexion As String, ByVal pListaSuc As List(Of TRegPromoVolumenSucursal)) As String
        Dim Msg As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Tabla As New TPromoVolumenSucursal(_Transaccion.Conexion)
                ' The whole list is handed over in one call, and a False result is relayed as
                ' MSG_Error.
                If Not Tabla.Insertar_Lista_Sucursal(pListaSuc) Then
                    Msg = Tabla.MSG_Error
                End If
            Else
                Msg = "Conexión inválida"
            End If
        Catch ex As Exception
            Msg = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        PromocionVolumen_InsertarListaSucursal = Msg
    End Function

    '### 234 Art Promocion-VOlumen ###
    Public Function PromocionVolumen_ListaArticulos(ByVal pConexion As String, ByVal pEmpresa_Id As Long, ByVal pPromocion_Id As Long) As List(Of TRegPromoVolArt)
        Dim Lista As List(Of TRegPromoVolArt) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                ' Articles attached to a volume promotion are read through TPromoVolumenArticulo.
                ' Lista is called without a filter argument, so the key set on Col is all this
                ' method supplies.
                Dim Tabla As New TPromoVolumenArticulo(_Transaccion.Conexion)
                Tabla.Col.Promocion_Id = pPromocion_Id
                Tabla.Col.Emp_Id = pEmpresa_Id
                Lista = Tabla.Lista()
            End If
        Catch ex As Exception
            Lista = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        PromocionVolumen_ListaArticulos = Lista
    End Function
    Public Function PromocionVolumen_InsertarListaArticulos(ByVal pConexion As String, ByVal pListaSuc As List(Of TRegPromoVolArt)) As String
        Dim Msg As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Tabla As New TPromoVolumenArticulo(_Transaccion.Conexion)
                ' The list is passed whole to Insertar_Lista_Articulo, and its False result
                ' becomes MSG_Error.
                If Not Tabla.Insertar_Lista_Articulo(pListaSuc) Then
                    Msg = Tabla.MSG_Error
                End If
            Else
                Msg = "Conexión inválida"
            End If
        Catch ex As Exception
            Msg = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        PromocionVolumen_InsertarListaArticulos = Msg
    End Function
    Public Function Promocion_Volumen_ArticuloDelete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pPromocion_Id As Integer, ByVal pArticulo_Id As String) As String
        Dim Msg As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Tabla As New TPromoVolumenArticulo(_Transaccion.Conexion)
                Tabla.Col.Emp_Id = pEmp_Id
                Tabla.Col.Promocion_Id = pPromocion_Id
                ' Articulo_Id is a String, unlike the numeric company and promotion ids. All three
                ' key fields go on Col before Remove.
                Tabla.Col.Articulo_Id = pArticulo_Id
                If Not Tabla.Remove Then
                    Msg = Tabla.MSG_Error
                End If
            Else
                Msg = "Conexión inválida"
            End If
        Catch ex As Exception
            Msg = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Promocion_Volumen_ArticuloDelete = Msg
    End Function

    Public Function Promocion_Volumen_ListArticulosXPromocion(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim mdata As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Tabla As New TPromocionVolumen(_Transaccion.Conexion)
                ' Unlike PromocionVolumen_ListaArticulos, this goes through TPromocionVolumen and
                ' returns a DataSet selected by pParam, with the usual GenereDSError wrapping.
                If Tabla.ListArticulosXPromocion(pParam) Then
                    mdata = Tabla.Data
                Else
                    mdata = GenereDSError(Tabla.MSG_Error)
                End If
            Else
                mdata = GenereDSError("Conexión inválida")
            End If
        Catch ex As Exception
            mdata = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Promocion_Volumen_ListArticulosXPromocion = mdata
    End Function
    Public Function Promocion_Volumen_AsociarArticulo(ByVal pConexion As String, ByVal pData As DataSet) As String
        Dim Msg As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Tabla As New TPromocionVolumen(_Transaccion.Conexion)
                ' The first table of pData goes to AsociarArticulo, and the DataSet's remaining
                ' tables are not read.
                If Not Tabla.AsociarArticulo(pData.Tables(0)) Then
                    Msg = Tabla.MSG_Error
                End If
            Else
                Msg = "Conexión inválida"
            End If
        Catch ex As Exception
            Msg = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Promocion_Volumen_AsociarArticulo = Msg
    End Function
    Public Function Promocion_Volumen_BorrarArticulo(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pPromocion_Id As Integer, ByVal pArticuloId As String) As String
        Dim Msg As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Tabla As New TPromocionVolumen(_Transaccion.Conexion)
                Tabla.Col.Emp_Id = pEmp_Id
                Tabla.Col.Promocion_Id = pPromocion_Id
                ' The promotion key sits on Col while the article id is passed as an argument to
                ' RemoveArticulo. Promocion_Volumen_ArticuloDelete reaches articles through
                ' TPromoVolumenArticulo.Remove instead.
                If Not Tabla.RemoveArticulo(pArticuloId) Then
                    Msg = Tabla.MSG_Error
                End If
            Else
                Msg = "Conexión inválida"
            End If
        Catch ex As Exception
            Msg = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Promocion_Volumen_BorrarArticulo = Msg
    End Function

    '### 234 PromocionPatrocinador ###
    Public Function Promocion_Patrocinador_Insert(ByVal pConexion As String, ByVal pDatos As TRegPromocionPatrocinador) As String
        ' The sponsor methods repeat the general-promotion pattern on TPromocionPatrocinador, with
        ' the same return conventions.
        Dim Msg As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Tabla As New TPromocionPatrocinador(_Transaccion.Conexion)
                Tabla.Col = pDatos
                If Not Tabla.Insert() Then
                    Msg = Tabla.MSG_Error
                Else
                    ' Success returns "ID:" plus the Promocion_Id left in Col after Insert, and
                    ' failure returns MSG_Error.
                    Msg = "ID:" & Tabla.Col.Promocion_Id
                End If
            Else
                Msg = "Conexion invalid!"
            End If
        Catch ex As Exception
            Msg = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Promocion_Patrocinador_Insert = Msg
    End Function
    Public Function Promocion_Patrocinador_Update(ByVal pConexion As String, ByVal pDatos As TRegPromocionPatrocinador) As String
        Dim Msg As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Tabla As New TPromocionPatrocinador(_Transaccion.Conexion)
                Tabla.Col = pDatos
                ' Modify works on the caller's record, assigned as Col just above, and an empty
                ' result means success.
                If Not Tabla.Modify() Then
                    Msg = Tabla.MSG_Error
                End If
            Else
                Msg = "Conexion invalid!"
            End If
        Catch ex As Exception
            Msg = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Promocion_Patrocinador_Update = Msg
    End Function
    Public Function Promocion_Patrocinador_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pPromocion_Id As Integer) As String
        Dim Msg As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Tabla As New TPromocionPatrocinador(_Transaccion.Conexion)
                ' The record is deleted by company and promotion key, written into the table's
                ' existing Col.
                Tabla.Col.Emp_Id = pEmp_Id
                Tabla.Col.Promocion_Id = pPromocion_Id
                If Not Tabla.Remove Then
                    Msg = Tabla.MSG_Error
                End If
            Else
                Msg = "Conexión inválida"
            End If
        Catch ex As Exception
            Msg = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Promocion_Patrocinador_Delete = Msg
    End Function
    Public Function Promocion_Patrocinador_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pPromocion_Id As Integer) As TRegPromocionPatrocinador
        Dim mCol As TRegPromocionPatrocinador = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Tabla As New TPromocionPatrocinador(_Transaccion.Conexion)
                Tabla.Col.Emp_Id = pEmp_Id
                Tabla.Col.Promocion_Id = pPromocion_Id
                ' Col is returned only when ListKey finds the key; otherwise the result is
                ' Nothing.
                If Tabla.ListKey Then
                    mCol = Tabla.Col
                End If
            End If
        Catch ex As Exception
            mCol = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Promocion_Patrocinador_ListKey = mCol
    End Function
    Public Function Promocion_Patrocinador_Lista(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegPromocionPatrocinador)
        Dim lista As List(Of TRegPromocionPatrocinador) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Tabla As New TPromocionPatrocinador(_Transaccion.Conexion)
                ' A failure gives Nothing rather than an empty list.
                lista = Tabla.Lista(pParam)
            End If
        Catch ex As Exception
            lista = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Promocion_Patrocinador_Lista = lista
    End Function
    Public Function PromocionPatrocinador_ListaSucursal(ByVal pConexion As String, ByVal pEmpresa_Id As Long, ByVal pPromocion_Id As Long) As List(Of TRegPromoPatrocinadorSucursal)
        Dim Lista As List(Of TRegPromoPatrocinadorSucursal) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                ' Sponsor branches are read through TPromoPatrocinadorSucursal, with company and
                ' promotion set on Col before Lista_Localizacion.
                Dim Tabla As New TPromoPatrocinadorSucursal(_Transaccion.Conexion)
                Tabla.Col.Promocion_Id = pPromocion_Id
                Tabla.Col.Emp_Id = pEmpresa_Id
                Lista = Tabla.Lista_Localizacion
            End If
        Catch ex As Exception
            Lista = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        PromocionPatrocinador_ListaSucursal = Lista
    End Function
    Public Function PromocionPatrocinador_InsertarListaSucursal(ByVal pConexion As String, ByVal pListaSuc As List(Of TRegPromoPatrocinadorSucursal)) As String
        Dim Msg As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Tabla As New TPromoPatrocinadorSucursal(_Transaccion.Conexion)
                ' Writes through the same TPromoPatrocinadorSucursal class that the read above
                ' uses.
                If Not Tabla.Insertar_Lista_Sucursal(pListaSuc) Then
                    Msg = Tabla.MSG_Error
                End If
            Else
                Msg = "Conexión inválida"
            End If
        Catch ex As Exception
            Msg = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        ' Empty on success, otherwise the error text; the connection has already been closed by
        ' Finally.
        PromocionPatrocinador_InsertarListaSucursal = Msg
    End Function
End Class
