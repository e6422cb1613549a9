' Exposes create, update, delete, key lookup and list operations for supplier article prices,
' per-warehouse article stock, substitute or suggested articles, equivalents, compositions and
' Dum14 records, one public method per operation. Every method first passes the connection string
' to ValidarConexion, then builds a fresh data object on the shared _Transaccion.Conexion, loads
' key fields or a whole record into its Col, and calls a single operation on it. Write methods
' return an empty string on success and an error text otherwise. Key lookups return a record or
' Nothing, and DataSet queries return the object's Data or a DataSet built by GenereDSError. Each
' method closes _Transaccion.Conexion in its Finally block, so no call leaves that connection open
' for the next one.
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Compras
Imports WELVAVEX.Inventario

Partial Public Class TCatalogo
    Inherits TControlBusiness

    ''' <summary>
    ''' Deletes the supplier price row identified by company, article and supplier through
    ''' Remove_Unitario. An empty return string means success; any other value is either the
    ''' object's MSG_Error, the invalid-connection text or an exception message.
    ''' </summary>
    Public Function PrecioArticuloXProveedor_Delete_Unitario(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArticulo_Id As String, ByVal pProv_Id As Integer) As String
        Dim MSGError As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim objeto As New WELVAVEX.Precio.TPrecioArticuloXProveedor(_Transaccion.Conexion)
                objeto.Col.Emp_Id = pEmp_Id
                objeto.Col.Articulo_Id = pArticulo_Id
                objeto.Col.Prov_Id = pProv_Id
                ' The data object reports failure by returning False and leaving its reason in
                ' MSG_Error, so the text is copied out before the object goes out of scope.
                If objeto.Remove_Unitario = False Then
                    MSGError = objeto.MSG_Error
                End If
            Else
                ' This Spanish text is one of two invalid-connection messages used in this class;
                ' other methods return "Conexion invalid!", so a caller that compares message text
                ' must accept both.
                MSGError = "Conexión inválida"
            End If
        Catch ex As Exception
            MSGError = ex.Message
        Finally
            ' Close sits in Finally, so it also runs when ValidarConexion returned False or when
            ' the operation threw.
            _Transaccion.Conexion.Close()
        End Try
        Return MSGError
    End Function

    ''' <summary>
    ''' Looks up one supplier price by its three-part key. Nothing is returned when the row is not
    ''' found, when the connection is invalid and when an exception occurs, so a caller cannot tell
    ''' these cases apart from the result alone.
    ''' </summary>
    Public Function PrecioArticuloXProveedor_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArticulo_Id As String, ByVal pProv_Id As Integer) As TRegPrecioArticuloXProveedor
        Dim Reg As TRegPrecioArticuloXProveedor = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim objeto As New WELVAVEX.Precio.TPrecioArticuloXProveedor(_Transaccion.Conexion)
                objeto.Col.Emp_Id = pEmp_Id
                objeto.Col.Articulo_Id = pArticulo_Id
                objeto.Col.Prov_Id = pProv_Id
                If objeto.ListKey Then
                    ' ListKey fills objeto.Col from the database, so the filled Col is what the
                    ' caller receives; it is only handed out when ListKey reports True.
                    Reg = objeto.Col
                End If
            End If
        Catch ex As Exception
            ' The exception text is discarded here, unlike in the string-returning methods, which
            ' pass ex.Message back to the caller.
            Reg = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Reg
    End Function

    ''' <summary>
    ''' Typed-list counterpart of PrecioArticuloXProveedor_List. All filtering is left to Lista
    ''' through pParam, and an invalid connection yields Nothing rather than an error message.
    ''' </summary>
    Public Function PrecioArticuloXProveedor_Lista(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegPrecioArticuloXProveedor)
        Dim Reg As List(Of TRegPrecioArticuloXProveedor) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim objeto As New WELVAVEX.Precio.TPrecioArticuloXProveedor(_Transaccion.Conexion)
                Reg = objeto.Lista(pParam)
            End If
        Catch ex As Exception
            Reg = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Reg
    End Function

    ''' <summary>
    ''' DataSet version of the supplier price listing. Whenever List fails, the connection is
    ''' invalid or an exception is caught, the message goes to GenereDSError, so the caller receives
    ''' an error DataSet in place of Nothing.
    ''' </summary>
    Public Function PrecioArticuloXProveedor_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim DS As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim objeto As New WELVAVEX.Precio.TPrecioArticuloXProveedor(_Transaccion.Conexion)
                If objeto.List(pParam) Then
                    DS = objeto.Data
                Else
                    DS = GenereDSError(objeto.MSG_Error)
                End If
            Else
                DS = GenereDSError("Conexión inválida")
            End If
        Catch ex As Exception
            DS = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return DS
    End Function

    ''' <summary>
    ''' Reads the stock record keyed by company, branch, warehouse and article. All four key parts
    ''' must be set on Col before ListKey runs, because ListKey takes its key only from Col.
    ''' </summary>
    Public Function AXBXS_ListKey(ByVal pConexion As String, ByVal pEmpId As Integer, ByVal pSucId As Integer, ByVal pBodegaId As Integer, ByVal pArticulo_Id As String) As TRegAXBXS
        Dim Reg As TRegAXBXS = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim objeto As New WELVAVEX.Inventario.TAXBXS(_Transaccion.Conexion)
                objeto.Col.Emp_Id = pEmpId
                objeto.Col.Suc_Id = pSucId
                objeto.Col.Bodega_Id = pBodegaId
                objeto.Col.Articulo_Id = pArticulo_Id
                If objeto.ListKey Then
                    Reg = objeto.Col
                End If
            End If
        Catch ex As Exception
            Reg = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Reg
    End Function

    ''' <summary>
    ''' Queries article stock by company, warehouse and article. Suc_Id is never assigned, so it
    ''' keeps whatever value a new TAXBXS starts with in Col. DS starts as an empty DataSet and
    ''' there is no Else branch, so an invalid connection returns that empty DataSet instead of an
    ''' error DataSet.
    ''' </summary>
    Public Function AxB_Existencia(ByVal pConexion As String, ByVal pEmpId As Integer, ByVal pBodegaId As Integer, ByVal pArticuloId As String) As DataSet
        Dim DS As New DataSet
        Try
            If ValidarConexion(pConexion) Then
                Dim Objeto As New WELVAVEX.Inventario.TAXBXS(_Transaccion.Conexion)
                Objeto.Col.Emp_Id = pEmpId
                Objeto.Col.Bodega_Id = pBodegaId
                Objeto.Col.Articulo_Id = pArticuloId
                ' AxB_Existencia reports success by returning True and leaves its result in Data,
                ' which is handed back as is.
                If Objeto.AxB_Existencia Then
                    DS = Objeto.Data
                Else
                    DS = GenereDSError(Objeto.MSG_Error)
                End If
            End If
        Catch ex As Exception
            DS = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return DS
    End Function

    ''' <summary>
    ''' Inserts a substitute-article record supplied whole by the caller. On success it returns
    ''' "ID:" followed by Col.Sustituto_Id as read after Insert, for example "ID:A100" when
    ''' Sustituto_Id is "A100"; callers rely on that prefix to tell success from an error text.
    ''' </summary>
    Public Function Sustituto_Insert(ByVal pConexion As String, ByVal pDatos As TRegArticuloSugerido) As String
        Dim MSGError As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim objeto As New WELVAVEX.Catalogos.TArticuloSugerido(_Transaccion.Conexion)
                ' The caller's record, key fields included, becomes Col, so Insert works only from
                ' what pDatos carries.
                objeto.Col = pDatos
                If objeto.Insert = False Then
                    MSGError = objeto.MSG_Error
                Else
                    ' Sustituto_Id is read after Insert returns, so the returned id is whatever
                    ' Col holds once Insert has run.
                    MSGError = "ID:" & objeto.Col.Sustituto_Id
                End If
            Else
                MSGError = "Conexion invalid!"
            End If
        Catch ex As Exception
            MSGError = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return MSGError
    End Function
    ''' <summary>
    ''' Updates a substitute-article record from the caller's full record. Unlike Sustituto_Insert,
    ''' success returns an empty string with no id.
    ''' </summary>
    Public Function Sustituto_Update(ByVal pConexion As String, ByVal pDatos As TRegArticuloSugerido) As String
        Dim MSGError As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim objeto As New WELVAVEX.Catalogos.TArticuloSugerido(_Transaccion.Conexion)
                objeto.Col = pDatos
                If objeto.Modify = False Then
                    MSGError = objeto.MSG_Error
                End If
            Else
                MSGError = "Conexion invalid!"
            End If
        Catch ex As Exception
            MSGError = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return MSGError
    End Function
    ''' <summary>
    ''' Removes the substitute entry keyed by company, article and substitute id using Remove, the
    ''' non-unitario removal of this object.
    ''' </summary>
    Public Function Sustituto_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArticulo_Id As String, ByVal pSustituto_Id As String) As String
        Dim MSGError As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim objeto As New WELVAVEX.Catalogos.TArticuloSugerido(_Transaccion.Conexion)
                objeto.Col.Emp_Id = pEmp_Id
                objeto.Col.Articulo_Id = pArticulo_Id
                objeto.Col.Sustituto_Id = pSustituto_Id
                If objeto.Remove = False Then
                    MSGError = objeto.MSG_Error
                End If
            Else
                MSGError = "Conexión inválida"
            End If
        Catch ex As Exception
            MSGError = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return MSGError
    End Function
    ''' <summary>
    ''' Fetches one substitute entry by the same three-part key that Sustituto_Delete uses. It
    ''' returns Nothing when the row is missing, when the connection is invalid or on any exception.
    ''' </summary>
    Public Function Sustituto_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArticulo_Id As String, ByVal pSustituto_Id As String) As TRegArticuloSugerido
        Dim Reg As TRegArticuloSugerido = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim objeto As New WELVAVEX.Catalogos.TArticuloSugerido(_Transaccion.Conexion)
                objeto.Col.Emp_Id = pEmp_Id
                objeto.Col.Articulo_Id = pArticulo_Id
                objeto.Col.Sustituto_Id = pSustituto_Id
                If objeto.ListKey Then
                    Reg = objeto.Col
                End If
            End If
        Catch ex As Exception
            Reg = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Reg
    End Function
    ''' <summary>
    ''' Returns substitute entries as a typed list filtered by pParam. An invalid connection or an
    ''' exception yields Nothing.
    ''' </summary>
    Public Function Sustituto_Lista(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegArticuloSugerido)
        Dim Reg As List(Of TRegArticuloSugerido) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim objeto As New WELVAVEX.Catalogos.TArticuloSugerido(_Transaccion.Conexion)
                Reg = objeto.Lista(pParam)
            End If
        Catch ex As Exception
            Reg = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Reg
    End Function

    ''' <summary>
    ''' Runs the detailed suggestion query with the filter in pParam and returns its Data. Every
    ''' failure path returns a DataSet built by GenereDSError.
    ''' </summary>
    Public Function Sugerido_ObtenerSugerenciaDetalle(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim DS As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim objeto As New WELVAVEX.Catalogos.TArticuloSugerido(_Transaccion.Conexion)
                If objeto.ObtenerSugerenciaDetalle(pParam) Then
                    DS = objeto.Data
                Else
                    DS = GenereDSError(objeto.MSG_Error)
                End If
            Else
                DS = GenereDSError("Conexión inválida")
            End If
        Catch ex As Exception
            DS = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return DS
    End Function
    ''' <summary>
    ''' Summary counterpart of Sugerido_ObtenerSugerenciaDetalle, using the same connection and
    ''' error handling but calling ObtenerSugerencia.
    ''' </summary>
    Public Function Sugerido_ObtenerSugerencia(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim DS As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim objeto As New WELVAVEX.Catalogos.TArticuloSugerido(_Transaccion.Conexion)
                If objeto.ObtenerSugerencia(pParam) Then
                    DS = objeto.Data
                Else
                    DS = GenereDSError(objeto.MSG_Error)
                End If
            Else
                DS = GenereDSError("Conexión inválida")
            End If
        Catch ex As Exception
            DS = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return DS
    End Function
    ''' <summary>
    ''' Saves suggested articles in two steps. AgregarSugeridos receives the first table of pDatos,
    ''' and only when it succeeds does ActualizarSugerencia run with the company, article and
    ''' message from pParam. A failure in either step returns that step's MSG_Error, and an empty
    ''' string means both steps succeeded.
    ''' </summary>
    Public Function Sugerido_AgregarSugerencia(ByVal pConexion As String, ByVal pParam As ParamFilter, ByVal pDatos As DataSet) As String
        Dim MSGError As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim objeto As New WELVAVEX.Catalogos.TArticuloSugerido(_Transaccion.Conexion)
                ' Company and article are copied from pParam into Col before AgregarSugeridos, so
                ' the rows are added for that article.
                objeto.Col.Emp_Id = pParam.Empresa
                objeto.Col.Articulo_Id = pParam.Articulo
                ' Only Tables(0) is passed on, so any later tables in pDatos are ignored. A
                ' DataSet with no tables, or a Nothing pDatos, throws here, and the Catch returns
                ' the exception message.
                If objeto.AgregarSugeridos(pDatos.Tables(0)) Then
                    ' This call receives its keys as arguments rather than through Col, and it is
                    ' skipped entirely when AgregarSugeridos returns False.
                    If objeto.ActualizarSugerencia(pParam.Empresa, pParam.Articulo, pParam.Mensaje) = False Then MSGError = objeto.MSG_Error
                Else
                    MSGError = objeto.MSG_Error
                End If
            Else
                MSGError = "Conexión inválida"
            End If
        Catch ex As Exception
            MSGError = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return MSGError
    End Function


    ''' <summary>
    ''' Inserts an equivalent-code record and, as Sustituto_Insert does, signals success with "ID:"
    ''' plus Col.Equivalente_Id as read after Insert.
    ''' </summary>
    Public Function Equivalente_Insert(ByVal pConexion As String, ByVal pDatos As TRegEquivalente) As String
        Dim MSGError As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim objeto As New WELVAVEX.Catalogos.TEquivalente(_Transaccion.Conexion)
                objeto.Col = pDatos
                If objeto.Insert = False Then
                    MSGError = objeto.MSG_Error
                Else
                    MSGError = "ID:" & objeto.Col.Equivalente_Id
                End If
            Else
                MSGError = "Conexion invalid!"
            End If
        Catch ex As Exception
            MSGError = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return MSGError
    End Function
    ''' <summary>
    ''' Updates an equivalent-code record from the caller's full record and returns an empty string
    ''' on success.
    ''' </summary>
    Public Function Equivalente_Update(ByVal pConexion As String, ByVal pDatos As TRegEquivalente) As String
        Dim MSGError As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim objeto As New WELVAVEX.Catalogos.TEquivalente(_Transaccion.Conexion)
                objeto.Col = pDatos
                If objeto.Modify = False Then
                    MSGError = objeto.MSG_Error
                End If
            Else
                MSGError = "Conexion invalid!"
            End If
        Catch ex As Exception
            MSGError = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return MSGError
    End Function
    ''' <summary>
    ''' Deletes an equivalent code identified by company, article and equivalent id.
    ''' </summary>
    Public Function Equivalente_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArticulo_Id As String, ByVal pEquivalente_Id As String) As String
        Dim MSGError As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim objeto As New WELVAVEX.Catalogos.TEquivalente(_Transaccion.Conexion)
                objeto.Col.Emp_Id = pEmp_Id
                objeto.Col.Articulo_Id = pArticulo_Id
                objeto.Col.Equivalente_Id = pEquivalente_Id
                If objeto.Remove = False Then
                    MSGError = objeto.MSG_Error
                End If
            Else
                MSGError = "Conexión inválida"
            End If
        Catch ex As Exception
            MSGError = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return MSGError
    End Function
    ''' <summary>
    ''' Looks up an equivalent by company and equivalent id only; Articulo_Id is not set on Col,
    ''' unlike in Equivalente_Delete, so the lookup does not narrow the search by article.
    ''' </summary>
    Public Function Equivalente_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pEquivalente_Id As String) As TRegEquivalente
        Dim Reg As TRegEquivalente = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim objeto As New WELVAVEX.Catalogos.TEquivalente(_Transaccion.Conexion)
                objeto.Col.Emp_Id = pEmp_Id
                objeto.Col.Equivalente_Id = pEquivalente_Id
                If objeto.ListKey Then
                    Reg = objeto.Col
                End If
            End If
        Catch ex As Exception
            Reg = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Reg
    End Function
    ''' <summary>
    ''' Returns equivalent codes as a typed list filtered by pParam, or Nothing on an invalid
    ''' connection or an exception.
    ''' </summary>
    Public Function Equivalente_Lista(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegEquivalente)
        Dim Reg As List(Of TRegEquivalente) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim objeto As New WELVAVEX.Catalogos.TEquivalente(_Transaccion.Conexion)
                Reg = objeto.Lista(pParam)
            End If
        Catch ex As Exception
            Reg = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Reg
    End Function

    ''' <summary>
    ''' Saves a set of equivalent codes for one article in a single call. Company and article go
    ''' into Col and the caller's DataSet into Data, and both must be set before
    ''' Guardar_Equivalentes, which reads them from the object.
    ''' </summary>
    Public Function Equivalente_Guardar_Codigos(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArticulo_Id As String, ByVal pDatos As DataSet) As String
        Dim MSGError As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim objeto As New WELVAVEX.Catalogos.TEquivalente(_Transaccion.Conexion)
                objeto.Col.Emp_Id = pEmp_Id
                objeto.Col.Articulo_Id = pArticulo_Id
                objeto.Data = pDatos
                If objeto.Guardar_Equivalentes = False Then
                    MSGError = objeto.MSG_Error
                End If
            Else
                MSGError = "Conexion invalid!"
            End If
        Catch ex As Exception
            MSGError = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return MSGError
    End Function


    ''' <summary>
    ''' Inserts a composition record. Unlike the substitute and equivalent inserts, success returns
    ''' an empty string with no id.
    ''' </summary>
    Public Function Composicion_Insert(ByVal pConexion As String, ByVal pDatos As TRegComposicion) As String
        Dim MSGError As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim objeto As New WELVAVEX.Catalogos.TComposicion(_Transaccion.Conexion)
                objeto.Col = pDatos
                If objeto.Insert = False Then
                    MSGError = objeto.MSG_Error
                End If
            Else
                MSGError = "Conexion invalid!"
            End If
        Catch ex As Exception
            MSGError = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return MSGError
    End Function
    ''' <summary>
    ''' Updates a composition record from the caller's full record and returns an empty string on
    ''' success.
    ''' </summary>
    Public Function Composicion_Update(ByVal pConexion As String, ByVal pDatos As TRegComposicion) As String
        Dim MSGError As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim objeto As New WELVAVEX.Catalogos.TComposicion(_Transaccion.Conexion)
                objeto.Col = pDatos
                If objeto.Modify = False Then
                    MSGError = objeto.MSG_Error
                End If
            Else
                MSGError = "Conexion invalid!"
            End If
        Catch ex As Exception
            MSGError = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return MSGError
    End Function
    ''' <summary>
    ''' Deletes the composition entry keyed by company, article and Primario_Id.
    ''' </summary>
    Public Function Composicion_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArticulo_Id As String, ByVal pPrimario_Id As String) As String
        Dim MSGError As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim objeto As New WELVAVEX.Catalogos.TComposicion(_Transaccion.Conexion)
                objeto.Col.Emp_Id = pEmp_Id
                objeto.Col.Articulo_Id = pArticulo_Id
                objeto.Col.Primario_Id = pPrimario_Id
                If objeto.Remove = False Then
                    MSGError = objeto.MSG_Error
                End If
            Else
                MSGError = "Conexión inválida"
            End If
        Catch ex As Exception
            MSGError = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return MSGError
    End Function
    ''' <summary>
    ''' Fetches one composition entry by the same three-part key used for deletion. It returns
    ''' Nothing when the entry is not found and in every failure case.
    ''' </summary>
    Public Function Composicion_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArticulo_Id As String, ByVal pPrimario_Id As String) As TRegComposicion
        Dim Reg As TRegComposicion = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim objeto As New WELVAVEX.Catalogos.TComposicion(_Transaccion.Conexion)
                objeto.Col.Emp_Id = pEmp_Id
                objeto.Col.Articulo_Id = pArticulo_Id
                objeto.Col.Primario_Id = pPrimario_Id
                If objeto.ListKey Then
                    Reg = objeto.Col
                End If
            End If
        Catch ex As Exception
            Reg = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Reg
    End Function

    ''' <summary>
    ''' Lists compositions as a DataSet filtered by pParam, with errors turned into a DataSet
    ''' through GenereDSError.
    ''' </summary>
    Public Function Composicion_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim DS As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim objeto As New WELVAVEX.Catalogos.TComposicion(_Transaccion.Conexion)
                If objeto.List(pParam) Then
                    DS = objeto.Data
                Else
                    DS = GenereDSError(objeto.MSG_Error)
                End If
            Else
                DS = GenereDSError("Conexión inválida")
            End If
        Catch ex As Exception
            DS = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return DS
    End Function

    ''' <summary>
    ''' Saves the composition rows in pDatos for one article. As in Equivalente_Guardar_Codigos, Col
    ''' carries the company and article and Data carries the rows before Guardar_Composicion runs.
    ''' </summary>
    Public Function Composicion_Guardar(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArticulo_Id As String, ByVal pDatos As DataSet) As String
        Dim MSGError As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim objeto As New WELVAVEX.Catalogos.TComposicion(_Transaccion.Conexion)
                objeto.Col.Emp_Id = pEmp_Id
                objeto.Col.Articulo_Id = pArticulo_Id
                objeto.Data = pDatos
                If objeto.Guardar_Composicion = False Then
                    MSGError = objeto.MSG_Error
                End If
            Else
                MSGError = "Conexión inválida"
            End If
        Catch ex As Exception
            MSGError = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return MSGError
    End Function

    ''' <summary>
    ''' Inserts a single Dum14 record from pReg through Insert_Unitario, without any accompanying
    ''' DataSet.
    ''' </summary>
    Public Function Dum14_Insert_Unitario(ByVal pConexion As String, ByVal pReg As TRegDum14) As String
        Dim MSGError As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim objeto As New WELVAVEX.Catalogos.TDum14(_Transaccion.Conexion)
                objeto.Col = pReg
                If objeto.Insert_Unitario = False Then
                    MSGError = objeto.MSG_Error
                End If
            Else
                MSGError = "Conexion invalid!"
            End If
        Catch ex As Exception
            MSGError = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return MSGError
    End Function

    ''' <summary>
    ''' Multi-row Dum14 insert. The header record goes into Col and the caller's DataSet into Data,
    ''' and both must be assigned before Insert, which reads them from the object.
    ''' </summary>
    Public Function Dum14_Insert(ByVal pConexion As String, ByVal pReg As TRegDum14, ByVal pDatos As DataSet) As String
        Dim MSGError As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim objeto As New WELVAVEX.Catalogos.TDum14(_Transaccion.Conexion)
                objeto.Col = pReg
                objeto.Data = pDatos
                If objeto.Insert = False Then
                    MSGError = objeto.MSG_Error
                End If
            Else
                MSGError = "Conexion invalid!"
            End If
        Catch ex As Exception
            MSGError = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return MSGError
    End Function

    ''' <summary>
    ''' Updates a Dum14 record from the caller's full record and returns an empty string on success.
    ''' </summary>
    Public Function Dum14_Update(ByVal pConexion As String, ByVal pDatos As TRegDum14) As String
        Dim MSGError As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim objeto As New WELVAVEX.Catalogos.TDum14(_Transaccion.Conexion)
                objeto.Col = pDatos
                If objeto.Modify = False Then
                    MSGError = objeto.MSG_Error
                End If
            Else
                MSGError = "Conexion invalid!"
            End If
        Catch ex As Exception
            MSGError = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return MSGError
    End Function


    ''' <summary>
    ''' Deletes by company, article and Dum_Id through Remove. Dum14_Delete_Unitario below takes the
    ''' same key but calls Remove_Unitario.
    ''' </summary>
    Public Function Dum14_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArticulo_Id As String, ByVal pDum_Id As String) As String
        Dim MSGError As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim objeto As New WELVAVEX.Catalogos.TDum14(_Transaccion.Conexion)
                objeto.Col.Emp_Id = pEmp_Id
                objeto.Col.Articulo_Id = pArticulo_Id
                objeto.Col.Dum_Id = pDum_Id
                If objeto.Remove = False Then
                    MSGError = objeto.MSG_Error
                End If
            Else
                MSGError = "Conexión inválida"
            End If
        Catch ex As Exception
            MSGError = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return MSGError
    End Function

    ''' <summary>
    ''' Same key as Dum14_Delete but goes through Remove_Unitario, the counterpart of
    ''' Dum14_Insert_Unitario.
    ''' </summary>
    Public Function Dum14_Delete_Unitario(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArticulo_Id As String, ByVal pDum_Id As String) As String
        Dim MSGError As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim objeto As New WELVAVEX.Catalogos.TDum14(_Transaccion.Conexion)
                objeto.Col.Emp_Id = pEmp_Id
                objeto.Col.Articulo_Id = pArticulo_Id
                objeto.Col.Dum_Id = pDum_Id
                If objeto.Remove_Unitario = False Then
                    MSGError = objeto.MSG_Error
                End If
            Else
                MSGError = "Conexión inválida"
            End If
        Catch ex As Exception
            MSGError = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return MSGError
    End Function

End Class
