' Thin service wrappers over catalog tables: DUN-14 codes, article bonuses, future-price headers,
' article sheets, stock per warehouse, article types, and supplier-order prices by article type.
' Every method has the same shape: it checks pConexion with ValidarConexion, builds a table object
' on the inherited _Transaccion.Conexion, fills key fields on its Col record, calls one table
' operation and turns the outcome into a return value. The connection held in _Transaccion is the
' only state the methods share, and every Finally closes it, so each call stands alone and none
' relies on another having run. Failures are never rethrown: string methods return "" on success
' or a message, record and list methods return Nothing, and DataSet methods return the output of
' GenereDSError.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos

Partial Public Class TCatalogo
    Inherits TControlBusiness

#Region "DUN14"
    ''' <summary>
    ''' Looks up one DUN-14 record by the full key of company, article and DUN code, and returns the
    ''' table's own Col record when ListKey succeeds.
    ''' </summary>
    Public Function Dum14_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArticulo_Id As String, ByVal pDum_Id As String) As TRegDum14
        Dim Reg As TRegDum14 = Nothing

        Try
            ' The table object is built from _Transaccion.Conexion only after ValidarConexion
            ' returns True; when it returns False the method falls straight through to Finally.
            If ValidarConexion(pConexion) Then
                Dim _Table As New TDum14(_Transaccion.Conexion)
                _Table.Col.Emp_Id = pEmp_Id
                _Table.Col.Articulo_Id = pArticulo_Id
                _Table.Col.Dum_Id = pDum_Id
                ' ListKey fills _Table.Col from the stored row, so the returned record is that
                ' populated Col; a False result leaves Reg as Nothing.
                If _Table.ListKey Then
                    Reg = _Table.Col
                End If
            End If
        Catch ex As Exception
            ' The exception is swallowed, so a caller gets the same Nothing for "not found",
            ' "invalid connection" and "database error".
            Reg = Nothing
        Finally
            ' Finally runs on every path, including a failed ValidarConexion, so the connection is
            ' closed after each call and no later call can reuse it open.
            _Transaccion.Conexion.Close()
        End Try
        Return Reg
    End Function

    ''' <summary>
    ''' Unlike Dum14_ListKey, this sets only company and DUN code and leaves Articulo_Id unset, so
    ''' Consultar_DUN finds the record from the code alone and reveals which article owns it.
    ''' </summary>
    Public Function Dum14_Consultar(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pDum_Id As String) As TRegDum14
        Dim Reg As TRegDum14 = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim _Table As New TDum14(_Transaccion.Conexion)
                _Table.Col.Emp_Id = pEmp_Id
                _Table.Col.Dum_Id = pDum_Id
                If _Table.Consultar_DUN() Then
                    Reg = _Table.Col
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
    ''' Passes the caller's ParamFilter unchanged to TDum14.Lista; the result is Nothing when the
    ''' connection is invalid or an exception occurs, and otherwise whatever Lista returned.
    ''' </summary>
    Public Function Dum14_Lista(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegDum14)
        Dim _Table As TDum14
        Dim Lista As List(Of TRegDum14) = Nothing

        Try
            If ValidarConexion(pConexion) Then
                _Table = New TDum14(_Transaccion.Conexion)
                Lista = _Table.Lista(pParam)
            End If
        Catch ex As Exception
            Lista = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Lista
    End Function

    ''' <summary>
    ''' Checks whether a DUN code is already in use for a company and returns a string code rather
    ''' than a Boolean: "" means the check passed with no owning article, "EX:" plus an article id
    ''' means the code already belongs to that article, and anything else is an error message.
    ''' </summary>
    Public Function Dum14_Verificar_Codigo(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pCodigo As String) As String
        Dim RetVal As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim _Table As New TDum14(_Transaccion.Conexion)
                _Table.Col.Emp_Id = pEmp_Id
                _Table.Col.Dum_Id = pCodigo
                If _Table.Verificar_Codigo Then
                    ' Worked case: if Verificar_Codigo returns True and leaves Articulo_Id as
                    ' "A100" in Col, the result is "EX:A100"; if Articulo_Id is "", RetVal stays
                    ' "".
                    If _Table.Col.Articulo_Id <> "" Then
                        RetVal = "EX:" + _Table.Col.Articulo_Id
                    End If
                Else
                    RetVal = _Table.MSG_Error
                End If
            Else
                ' This message is spelled "Conexión inválida", while most other methods here use
                ' "Conexion invalid!", so a caller that matches on the text must allow for both.
                RetVal = "Conexión inválida"
            End If
        Catch ex As Exception
            RetVal = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return RetVal
    End Function
#End Region

#Region "BONIFICACION"
    ''' <summary>
    ''' Inserts a bonus row from the caller's record; the return is "" on success and otherwise the
    ''' table's MSG_Error, the invalid-connection text or the exception message.
    ''' </summary>
    Public Function Bonificacion_Insert(ByVal pConexion As String, ByVal pDatos As TRegArticuloBonificacion) As String
        Dim RetVal As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim _Table As New TArticuloBonificacion(_Transaccion.Conexion)
                _Table.Col = pDatos
                If Not _Table.Insert Then
                    RetVal = _Table.MSG_Error
                End If
            Else
                RetVal = "Conexion invalid!"
            End If
        Catch ex As Exception
            RetVal = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' Sets company, supplier and article on Col as the common key, then hands only the first table
    ''' of pDatos to GuardarBonificaciones; any further tables in the DataSet are ignored.
    ''' </summary>
    Public Function Bonificacion_GuardarBonificaciones(ByVal pConexion As String, pEmp_Id As Integer, ByVal pProv_Id As Integer, ByVal pArticulo_Id As String, pDatos As DataSet) As String
        Dim RetVal As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim _Table As New TArticuloBonificacion(_Transaccion.Conexion)
                _Table.Col.Emp_Id = pEmp_Id
                _Table.Col.Prov_Id = pProv_Id
                _Table.Col.Articulo_id = pArticulo_Id
                ' If pDatos is Nothing or has no tables, Tables(0) throws, and the Catch returns
                ' that exception's message as the result string.
                If Not _Table.GuardarBonificaciones(pDatos.Tables(0)) Then
                    RetVal = _Table.MSG_Error
                End If
            Else
                RetVal = "Conexion invalid!"
            End If
        Catch ex As Exception
            RetVal = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' Same inputs and result rules as Bonificacion_GuardarBonificaciones, but it calls
    ''' GuardarBonificacionesPorRegistro on the first table of pDatos.
    ''' </summary>
    Public Function Bonificacion_GuardarBonificacionesPorRegistro(ByVal pConexion As String, pEmp_Id As Integer, ByVal pProv_Id As Integer, ByVal pArticulo_Id As String, pDatos As DataSet) As String
        Dim RetVal As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim _Table As New TArticuloBonificacion(_Transaccion.Conexion)
                _Table.Col.Emp_Id = pEmp_Id
                _Table.Col.Prov_Id = pProv_Id
                _Table.Col.Articulo_id = pArticulo_Id
                If Not _Table.GuardarBonificacionesPorRegistro(pDatos.Tables(0)) Then
                    RetVal = _Table.MSG_Error
                End If
            Else
                RetVal = "Conexion invalid!"
            End If
        Catch ex As Exception
            RetVal = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' Replaces Col with the caller's record and calls Modify; "" means success, and any other text
    ''' is the error to show.
    ''' </summary>
    Public Function Bonificacion_Update(ByVal pConexion As String, ByVal pDatos As TRegArticuloBonificacion) As String
        Dim RetVal As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim _Table As New TArticuloBonificacion(_Transaccion.Conexion)
                _Table.Col = pDatos
                If Not _Table.Modify Then
                    RetVal = _Table.MSG_Error
                End If
            Else
                RetVal = "Conexion invalid!"
            End If
        Catch ex As Exception
            RetVal = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return RetVal
    End Function

    ''' <summary>
    ''' A bonus row is keyed by company, article, supplier and quantity, so all four must match the
    ''' stored row for Remove to find it.
    ''' </summary>
    Public Function Bonificacion_Delete(ByVal pConexion As String, ByVal pemp_id As Integer, ByVal pArticulo_id As String, ByVal pProv_Id As Integer, ByVal pCantidad As Integer) As String
        Dim RetVal As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim _Table As New TArticuloBonificacion(_Transaccion.Conexion)
                _Table.Col.Emp_Id = pemp_id
                _Table.Col.Articulo_id = pArticulo_id
                _Table.Col.Prov_Id = pProv_Id
                _Table.Col.Cantidad = pCantidad
                If Not _Table.Remove Then
                    RetVal = _Table.MSG_Error
                End If
            Else
                ' Like Dum14_Verificar_Codigo, this uses the accented "Conexión inválida" text
                ' rather than "Conexion invalid!".
                RetVal = "Conexión inválida"
            End If
        Catch ex As Exception
            RetVal = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' Reads one bonus by the same four-part key used by Bonificacion_Delete; Nothing covers "not
    ''' found", an invalid connection and any exception.
    ''' </summary>
    Public Function Bonificacion_ListKey(ByVal pConexion As String, ByVal pemp_id As Integer, ByVal pArticulo_id As String, ByVal pProv_Id As Integer, ByVal pCantidad As Integer) As TRegArticuloBonificacion
        Dim regTable As TRegArticuloBonificacion = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim _Table As New TArticuloBonificacion(_Transaccion.Conexion)
                _Table.Col.Emp_Id = pemp_id
                _Table.Col.Articulo_id = pArticulo_id
                _Table.Col.Prov_Id = pProv_Id
                _Table.Col.Cantidad = pCantidad

                If _Table.ListKey Then
                    regTable = _Table.Col
                End If
            End If
        Catch ex As Exception
            regTable = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return regTable
    End Function

    ''' <summary>
    ''' The table object is built and used inline; Nothing is returned when the connection is
    ''' invalid or Lista throws.
    ''' </summary>
    Public Function Bonificacion_Lista(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegArticuloBonificacion)
        Dim Lista As List(Of TRegArticuloBonificacion) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Lista = New TArticuloBonificacion(_Transaccion.Conexion).Lista(pParam)
            End If
        Catch ex As Exception
            Lista = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Lista
    End Function

    ''' <summary>
    ''' Takes supplier as Long and quantity as Double, unlike Bonificacion_ListKey, and asks
    ''' ObtieneSiguienteBonificacion for the bonus row that follows the given quantity; the
    ''' populated Col is returned only when that call returns True.
    ''' </summary>
    Public Function Bonificacion_ObtieneSiguiente(ByVal pConexion As String, ByVal pemp_id As Integer, ByVal pArticulo_id As String, ByVal pProv_Id As Long, ByVal pCantidad As Double) As TRegArticuloBonificacion
        Dim regTable As TRegArticuloBonificacion = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim _Table As New TArticuloBonificacion(_Transaccion.Conexion)
                _Table.Col.Emp_Id = pemp_id
                _Table.Col.Articulo_id = pArticulo_id
                _Table.Col.Prov_Id = pProv_Id
                _Table.Col.Cantidad = pCantidad

                If _Table.ObtieneSiguienteBonificacion() Then
                    regTable = _Table.Col
                End If
            End If
        Catch ex As Exception
            regTable = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return regTable
    End Function


#End Region

#Region "PRECIOS FUTUROS"
    ''' <summary>
    ''' On success the returned string is not empty but holds the PF_Id found in Col after Insert,
    ''' so a caller reads the new header id from it; on failure it holds an error message instead.
    ''' </summary>
    Public Function Articulo_Precio_Futuro_Encabezado_Insert(ByVal pConexion As String, ByVal pDatos As TRegArticuloPrecioFuturoEncabezado) As String
        Dim RetVal As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim _Table As New Catalogos.TArticuloPrecioFuturo(_Transaccion.Conexion)
                _Table.Col = pDatos
                If Not _Table.Insert Then
                    RetVal = _Table.MSG_Error
                Else
                    ' PF_Id is assigned to a String, so a value of 25 comes back as "25".
                    RetVal = _Table.Col.PF_Id
                End If
            Else
                RetVal = "Conexion invalid!"
            End If
        Catch ex As Exception
            RetVal = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' Updates a future-price header from the caller's record; "" means Modify succeeded.
    ''' </summary>
    Public Function Articulo_Precio_Futuro_Encabezado_Update(ByVal pConexion As String, ByVal pDatos As TRegArticuloPrecioFuturoEncabezado) As String
        Dim RetVal As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim _Table As New TArticuloPrecioFuturo(_Transaccion.Conexion)
                _Table.Col = pDatos
                If Not _Table.Modify Then
                    RetVal = _Table.MSG_Error
                End If
            Else
                RetVal = "Conexion invalid!"
            End If
        Catch ex As Exception
            RetVal = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return RetVal
    End Function

    ''' <summary>
    ''' Delete is keyed by company, branch and PF_Id, so a wrong branch makes Remove miss the header
    ''' even when the id is correct.
    ''' </summary>
    Public Function Articulo_Precio_Futuro_Encabezado_Delete(ByVal pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pPF_Id As Integer) As String
        Dim RetVal As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim _Table As New TArticuloPrecioFuturo(_Transaccion.Conexion)
                _Table.Col.Emp_Id = pEmp_Id
                _Table.Col.Suc_Id = pSuc_Id
                _Table.Col.PF_Id = pPF_Id

                If Not _Table.Remove Then
                    RetVal = _Table.MSG_Error
                End If
            Else
                RetVal = "Conexion invalid!"
            End If
        Catch ex As Exception
            RetVal = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return RetVal
    End Function

    ''' <summary>
    ''' The lookup sets only company and PF_Id and leaves Suc_Id unset, unlike the delete key.
    ''' </summary>
    Public Function Articulo_Precio_Futuro_Encabezado_ListKey(ByVal pConexion As String, pEmp_Id As Integer, pPF_Id As Integer) As TRegArticuloPrecioFuturoEncabezado
        Dim regTable As TRegArticuloPrecioFuturoEncabezado = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim _Table As New TArticuloPrecioFuturo(_Transaccion.Conexion)
                _Table.Col.Emp_Id = pEmp_Id
                _Table.Col.PF_Id = pPF_Id
                If _Table.ListKey Then
                    regTable = _Table.Col
                End If
            End If
        Catch ex As Exception
            regTable = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return regTable
    End Function

    ''' <summary>
    ''' Returns the table's Data DataSet on success; on every failure path, including an invalid
    ''' connection, it returns a DataSet built by GenereDSError, so the result is never Nothing
    ''' unless GenereDSError returns Nothing.
    ''' </summary>
    Public Function Articulo_Precio_Futuro_Encabezado_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim Ds As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim _Table As New TArticuloPrecioFuturo(_Transaccion.Conexion)
                If _Table.List(pParam) Then
                    Ds = _Table.Data
                Else
                    Ds = GenereDSError(_Table.MSG_Error)
                End If
            Else
                Ds = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            Ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Ds
    End Function

    ''' <summary>
    ''' Only pParam.Empresa is used: it goes into Col.Emp_Id and Lista is called without arguments,
    ''' so any other filter values in pParam have no effect.
    ''' </summary>
    Public Function Articulo_Precio_Futuro_Encabezado_Lista(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegArticuloPrecioFuturoEncabezado)
        Dim Lista As List(Of TRegArticuloPrecioFuturoEncabezado) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim _Table As New TArticuloPrecioFuturo(_Transaccion.Conexion)
                ' A Nothing pParam throws here, and the Catch turns that into a Nothing result.
                _Table.Col.Emp_Id = pParam.Empresa
                Lista = _Table.Lista()
            End If
        Catch ex As Exception
            Lista = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Lista
    End Function


    ''' <summary>
    ''' Lists future prices for one branch by id alone; no company is set on the table before
    ''' ListaXSucursal runs.
    ''' </summary>
    Public Function Articulo_Precio_Futuro_Sucursal_X_Sucursal(ByVal pConexion As String, ByVal pSucursalId As Integer) As List(Of TRegArticuloPrecioFuturoSucursal)
        Dim Lista As List(Of TRegArticuloPrecioFuturoSucursal) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim _Table As New TArticuloPrecioFuturo(_Transaccion.Conexion)

                Lista = _Table.ListaXSucursal(pSucursalId)
            End If
        Catch ex As Exception
            Lista = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Lista
    End Function

#End Region

#Region "Ficha_Articulo"
    ''' <summary>
    ''' The whole incoming DataSet becomes the table's Data, and on success that same Data property
    ''' is returned, so the caller receives whatever Insert left in it.
    ''' </summary>
    Public Function Ficha_Articulo_Insertar(ByVal pConexion As String, ByVal pDatos As DataSet) As DataSet
        Dim Ds As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim _Table As New TFichaArticulo(_Transaccion.Conexion)
                _Table.Data = pDatos
                ' If the connection is invalid, the result is Nothing with no error DataSet. A
                ' False result from Insert or an exception produces a DataSet from GenereDSError.
                If _Table.Insert Then
                    Ds = _Table.Data
                Else
                    Ds = GenereDSError(_Table.MSG_Error)
                End If
            End If
        Catch ex As Exception
            Ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Ds
    End Function

    ''' <summary>
    ''' Uses the same DataSet in, DataSet out flow as Ficha_Articulo_Insertar, but with
    ''' Insert_Inv_Web as the write operation.
    ''' </summary>
    Public Function Ficha_Articulo_Insertar_Inv_Web(ByVal pConexion As String, ByVal pDatos As DataSet) As DataSet
        Dim Ds As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim _Table As New TFichaArticulo(_Transaccion.Conexion)
                _Table.Data = pDatos
                ' This follows the same rule as Ficha_Articulo_Insertar: Nothing on an invalid
                ' connection, and an error DataSet on a refused insert or an exception.
                If _Table.Insert_Inv_Web Then
                    Ds = _Table.Data
                Else
                    Ds = GenereDSError(_Table.MSG_Error)
                End If
            End If
        Catch ex As Exception
            Ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Ds
    End Function
#End Region

#Region "Existencias por Bodega"

    ''' <summary>
    ''' Finds stock per warehouse for an article, using company, article id and child code as the
    ''' key.
    ''' </summary>
    Public Function Articulo_Existencias_x_Bodega(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArticulo_Id As String, ByVal pArticulo_IdHijo As String) As List(Of TRegArtxBodegaExistencia)
        ' The list starts empty rather than Nothing, so an invalid connection or a False result
        ' from Existencias_x_Bodega returns an empty list, and only an exception returns Nothing.
        Dim Lista As New List(Of TRegArtxBodegaExistencia)
        Try
            If ValidarConexion(pConexion) Then
                Dim _Table As New TArticulo(_Transaccion.Conexion)
                _Table.Col.Emp_Id = pEmp_Id
                _Table.Col.Articulo_Id = pArticulo_Id
                _Table.Col.Codigo_Hijo = pArticulo_IdHijo

                If _Table.Existencias_x_Bodega Then
                    Lista = _Table.Existencia_Bodegas
                End If
            End If
        Catch ex As Exception
            ' This is the only path in the method that yields Nothing, which lets a caller tell an
            ' exception apart from "no stock rows".
            Lista = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Lista
    End Function

#End Region

#Region "Tipo_Articulo"
    ''' <summary>
    ''' On success the result carries the type id with an "ID:" prefix; any other text is an error
    ''' message.
    ''' </summary>
    Public Function Tipo_Articulo_Insert(ByVal pConexion As String, ByVal pDatos As TRegTipo_Articulo) As String
        Dim RetVal As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim _Table As New TTipo_Articulo(_Transaccion.Conexion)
                _Table.Col = pDatos
                If Not _Table.Insert Then
                    RetVal = _Table.MSG_Error
                Else
                    ' Worked case: if Col.Tipo_Articulo_Id is 7 after Insert, the result is
                    ' "ID:7".
                    RetVal = "ID:" & _Table.Col.Tipo_Articulo_Id
                End If
            Else
                RetVal = "Conexion invalid!"
            End If
        Catch ex As Exception
            RetVal = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' Updates an article type from the caller's record; "" means Modify succeeded.
    ''' </summary>
    Public Function Tipo_Articulo_Update(ByVal pConexion As String, ByVal pDatos As TRegTipo_Articulo) As String
        Dim RetVal As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim _Table As New TTipo_Articulo(_Transaccion.Conexion)
                _Table.Col = pDatos
                If Not _Table.Modify Then
                    RetVal = _Table.MSG_Error
                End If
            Else
                RetVal = "Conexion invalid!"
            End If
        Catch ex As Exception
            RetVal = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return RetVal
    End Function

    ''' <summary>
    ''' An article type is keyed by company and type id; both are set on Col before Remove.
    ''' </summary>
    Public Function Tipo_Articulo_Delete(ByVal pConexion As String, pEmp_Id As Integer, pTipo_Articulo_Id As Integer) As String
        Dim RetVal As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim _Table As New TTipo_Articulo(_Transaccion.Conexion)
                _Table.Col.Emp_id = pEmp_Id
                _Table.Col.Tipo_Articulo_Id = pTipo_Articulo_Id

                If Not _Table.Remove Then
                    RetVal = _Table.MSG_Error
                End If
            Else
                RetVal = "Conexion invalid!"
            End If
        Catch ex As Exception
            RetVal = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return RetVal
    End Function

    ''' <summary>
    ''' Reads one article type by company and type id, returning the populated Col or Nothing.
    ''' </summary>
    Public Function Tipo_Articulo_ListKey(ByVal pConexion As String, pEmp_Id As Integer, pTipo_Articulo_Id As Integer) As TRegTipo_Articulo
        Dim regTable As TRegTipo_Articulo = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim _Table As New TTipo_Articulo(_Transaccion.Conexion)
                _Table.Col.Emp_id = pEmp_Id
                _Table.Col.Tipo_Articulo_Id = pTipo_Articulo_Id
                If _Table.ListKey Then
                    regTable = _Table.Col
                End If
            End If
        Catch ex As Exception
            regTable = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return regTable
    End Function

    ''' <summary>
    ''' Forwards the filter to TTipo_Articulo.Lista; Nothing means an invalid connection or an
    ''' exception.
    ''' </summary>
    Public Function Tipo_Articulo_Lista(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegTipo_Articulo)
        Dim Lista As List(Of TRegTipo_Articulo) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Lista = New TTipo_Articulo(_Transaccion.Conexion).Lista(pParam)
            End If
        Catch ex As Exception
            Lista = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Lista
    End Function

    ''' <summary>
    ''' Builds a DataSet for a text export from company, branch, date and article type by calling
    ''' GeneraArchivoTexto.
    ''' </summary>
    Public Function Genera_Archivo_texto(ByVal pConexion As String, ByVal pEmpresa As Integer, ByVal pSucursal As Integer, ByVal pFecha As Date, pTipoArticulo As Integer) As DataSet
        Dim _Table As TTipo_Articulo
        Dim ds As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) Then
                _Table = New TTipo_Articulo(_Transaccion.Conexion)
                ' The DataSet from GeneraArchivoTexto is passed through unchanged; only an invalid
                ' connection or an exception is turned into GenereDSError output here.
                ds = _Table.GeneraArchivoTexto(pEmpresa, pSucursal, pFecha, pTipoArticulo)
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
    ''' Same shape as Articulo_Precio_Futuro_Encabezado_List: List fills Data on success, and every
    ''' failure is returned as a GenereDSError DataSet.
    ''' </summary>
    Public Function Tipo_Articulo_ListXEmpresa(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim _Table As TTipo_Articulo
        Dim ds As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) Then
                _Table = New TTipo_Articulo(_Transaccion.Conexion)
                If _Table.List(pParam) Then
                    ds = _Table.Data
                Else
                    ds = GenereDSError(_Table.MSG_Error)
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

#Region "Precio de Tipo-Articulo Proveedor"
    ''' <summary>
    ''' Inserts a supplier-order price row for an article type; "" means success, and any other text
    ''' is the error.
    ''' </summary>
    Public Function PrecioTipoArticuloXProveedorOrden_Insert(ByVal pConexion As String, ByVal pDatos As TRegPrecioTipoArticuloXProveedorOrden) As String
        Dim RetVal As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim _Table As New Precio.TPrecioTipoArticuloXProveedorOrden(_Transaccion.Conexion)
                _Table.Col = pDatos
                If Not _Table.Insert Then
                    RetVal = _Table.MSG_Error
                End If
            Else
                RetVal = "Conexion invalid!"
            End If
        Catch ex As Exception
            RetVal = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' Returns only a Boolean, so False does not say whether the connection was invalid,
    ''' Eliminar_Unitario refused the delete or an exception was thrown; no message reaches the
    ''' caller.
    ''' </summary>
    Public Function PrecioTipoArticuloXProveedorOrden_Eliminar_Unitario(ByVal pConexion As String, pEmp_Id As Integer, pTipoArticulo_Id As Long, ByVal pProvId As Integer,
                                                     ByVal pDs As DataSet) As Boolean
        Dim bln = False
        Try
            If ValidarConexion(pConexion) Then
                Dim _Table As New Precio.TPrecioTipoArticuloXProveedorOrden(_Transaccion.Conexion)

                bln = _Table.Eliminar_Unitario(pEmp_Id, pTipoArticulo_Id, pProvId, pDs)
            End If
        Catch ex As Exception
            ' The exception is discarded, with no MSG_Error or message returned, so its cause is
            ' lost to the caller.
            bln = False
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return bln
    End Function

#End Region


End Class
