' Exposes the Comision_Rango, Comision_Utilidad, ClienteAfiliado, ClienteXArticulo and
' FormatoIdentificacion operations of TCatalogo as thin wrappers over table classes from
' WELVAVEX.AccesoTablas. Each public function first passes the connection string to
' ValidarConexion. It then builds a new table object on the connection held in _Transaccion, loads
' keys or data into its Col or Data, calls one table operation and turns the outcome into a return
' value. Most writes report success as an empty string and failure as MSG_Error, the exception
' message or a fixed invalid-connection text. DataSet reads mostly wrap errors with GenereDSError,
' while record and List reads collapse every failure to Nothing. Every function closes the shared
' connection in its Finally block, so no table object or open connection outlives a call.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos

Partial Public Class TCatalogo
    Inherits TControlBusiness

#Region "Comision_Rango"

    ''' <summary>
    ''' Inserts the rows carried in pDatos for company pEmp_Id and returns an empty string on
    ''' success or a message otherwise, so callers test the result for an empty string rather than a
    ''' Boolean.
    ''' </summary>
    Public Function Comision_Rango_Insert(ByVal pConexion As String, pEmp_Id As Integer, ByVal pDatos As DataSet) As String
        ' Setting the function name to an empty string first makes success the default outcome,
        ' and only the failure branches below overwrite it.
        Comision_Rango_Insert = ""
        Try

            ' ValidarConexion gates all work here: when it returns False the table is never
            ' created and the caller gets the fixed text in the Else branch.
            If ValidarConexion(pConexion) Then
                Dim mTable As New TComisionRango(Me._Transaccion.Conexion)
                ' The company key goes on Col while the rows go on Data, and Insert reads both
                ' from the same table object, so both are assigned before the call.
                mTable.Col.Emp_Id = pEmp_Id
                mTable.Data = pDatos
                ' Insert signals failure by returning False; its reason is read from MSG_Error and
                ' passed to the caller unchanged.
                If (Not mTable.Insert()) Then
                    Comision_Rango_Insert = mTable.MSG_Error
                End If
            Else
                Comision_Rango_Insert = "Conexion invalid!"
            End If

        Catch ex As Exception
            ' Any exception raised inside the Try, including one from constructing TComisionRango,
            ' becomes its message, so errors from this block reach the caller as text instead of
            ' being thrown.
            Comision_Rango_Insert = ex.Message
        Finally
            ' Runs on success, failure and exception alike, so the connection taken from
            ' _Transaccion is closed before the function returns and nothing stays open between
            ' calls.
            Me._Transaccion.Conexion.Close()
        End Try

    End Function

    ''' <summary>
    ''' Takes a whole TRegComisionRango and hands it to Modify as Col, so every key and value field
    ''' Modify sees comes from the caller's record.
    ''' </summary>
    Public Function Comision_Rango_Update(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegComisionRango) As String
        Comision_Rango_Update = ""
        Try

            If ValidarConexion(pConexion) Then
                Dim mTable As New TComisionRango(Me._Transaccion.Conexion)
                ' Col is replaced by the caller's object rather than filled field by field, so the
                ' key columns of the row to change must already be set in pDatos.
                mTable.Col = pDatos
                If (Not mTable.Modify()) Then
                    Comision_Rango_Update = mTable.MSG_Error
                End If
            Else
                Comision_Rango_Update = "Conexion invalid!"
            End If

        Catch ex As Exception
            Comision_Rango_Update = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

    End Function

    ''' <summary>
    ''' Deletes one range identified by the pair pEmp_Id and pRango_Id; for example, Emp_Id 1 with
    ''' Rango_Id 3 are the only values this method puts on Col before Remove.
    ''' </summary>
    Public Function Comision_Rango_Delete(ByVal pConexion As String, pEmp_Id As Integer, pRango_Id As Integer) As String
        Comision_Rango_Delete = ""
        Try

            If ValidarConexion(pConexion) Then
                Dim mTable As New TComisionRango(Me._Transaccion.Conexion)
                mTable.Col.Emp_Id = pEmp_Id
                ' Both key parts are set before Remove runs, and every other Col field keeps
                ' whatever a freshly constructed TComisionRango holds.
                mTable.Col.Rango_Id = pRango_Id
                If (Not mTable.Remove()) Then
                    Comision_Rango_Delete = mTable.MSG_Error
                End If
            Else
                Comision_Rango_Delete = "Conexion invalid!"
            End If

        Catch ex As Exception
            Comision_Rango_Delete = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

    End Function

    ''' <summary>
    ''' Looks up one range by its two key parts and returns the Col record. An invalid connection, a
    ''' False from ListKey or an exception all yield Nothing, and the caller can't tell these cases
    ''' apart.
    ''' </summary>
    Public Function Comision_Rango_ListKey(ByVal pConexion As String, pEmp_Id As Integer, pRango_Id As Integer) As WELVAVEX.AccesoTablas.TRegComisionRango
        Comision_Rango_ListKey = Nothing
        Try

            If ValidarConexion(pConexion) Then
                Dim mTable As New TComisionRango(Me._Transaccion.Conexion)
                mTable.Col.Emp_Id = pEmp_Id
                mTable.Col.Rango_Id = pRango_Id
                ' On True, Col itself is returned, so whatever ListKey left in it reaches the
                ' caller as the result object.
                If mTable.ListKey = True Then
                    Comision_Rango_ListKey = mTable.Col
                End If
            End If
        Catch ex As Exception
            ' The exception is dropped without keeping its message, so callers only ever see
            ' Nothing.
            Comision_Rango_ListKey = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns a DataSet for the filter in pParam. On failure it returns a DataSet built by
    ''' GenereDSError around the message instead of Nothing, so callers must inspect the returned
    ''' DataSet to tell data from an error.
    ''' </summary>
    Public Function Comision_Rango_List(pConexion As String, pParam As ParamFilter) As DataSet
        Comision_Rango_List = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim mTable As New TComisionRango(Me._Transaccion.Conexion)
                If mTable.List(pParam) Then
                    ' On success the result is the Data property left on the table object after
                    ' List returned True.
                    Comision_Rango_List = mTable.Data

                Else
                    Comision_Rango_List = GenereDSError(mTable.MSG_Error)
                End If
            Else
                ' An invalid connection is reported the same way as a query failure, through
                ' GenereDSError, but with a fixed text.
                Comision_Rango_List = GenereDSError("Conexion invalid!")
            End If

        Catch ex As Exception
            Comision_Rango_List = GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserta una lista de datos de tipo TRegComisionRango
    ''' </summary>
    ''' <param name="pConexion"></param>
    ''' <param name="pDatos"></param>
    ''' <returns></returns>
    Public Function Comision_Rango_Insert_List(pConexion As String, pEmp_Id As Integer, ByVal pDatos As List(Of TRegComisionRango)) As String
        ' Hands the whole pDatos list to a single InsertaLista call. The company key is put on Col
        ' first, so the table object carries pEmp_Id alongside the list.
        Comision_Rango_Insert_List = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim mTable As New TComisionRango(Me._Transaccion.Conexion)
                mTable.Col.Emp_Id = pEmp_Id
                ' One False from InsertaLista yields MSG_Error; the returned string doesn't say
                ' which items of the list, if any, were stored.
                If mTable.InsertaLista(pDatos) = False Then Comision_Rango_Insert_List = mTable.MSG_Error
            Else
                Comision_Rango_Insert_List = "Conexion invalid!"
            End If
        Catch ex As Exception
            Comision_Rango_Insert_List = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

    'Util cuando se requira solo obtener datos sin necesidad de manipularlo mediante DataSet
    ''' <summary>
    ''' Obtiene una lista de datos segun parametros definidos.
    ''' </summary>
    ''' <param name="pConexion"></param>
    ''' <param name="pParam"></param>
    ''' <returns></returns>
    Public Function Comision_Rango_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegComisionRango)
        ' Starts as Nothing and stays Nothing when validation fails or an exception is raised, so
        ' Nothing covers both an unusable connection and a failed read.
        Comision_Rango_Lista = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim mTable As New TComisionRango(Me._Transaccion.Conexion)
                ' Whatever Lista returns is passed through untouched; unlike Comision_Rango_List,
                ' this wrapper adds no error text.
                Comision_Rango_Lista = mTable.Lista(pParam)
            End If
        Catch ex As Exception
            Comision_Rango_Lista = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Passes pData with company pEmp_Id to Insertar_Utilidad under the same
    ''' empty-string-or-message contract as the other writes. The invalid-connection text here is
    ''' Conexión invalida rather than Conexion invalid!, so callers matching exact text must allow
    ''' for both.
    ''' </summary>
    Public Function Comision_Rango_Agregar_Utilidad(pConexion As String, pEmp_Id As Integer, pData As DataSet) As String
        Comision_Rango_Agregar_Utilidad = ""
        Try

            If ValidarConexion(pConexion) Then
                ' _Transaccion is used without Me, which names the same inherited member the other
                ' methods reach through Me.
                Dim folTable As New TComisionRango(_Transaccion.Conexion)
                folTable.Col.Emp_Id = pEmp_Id
                folTable.Data = pData
                If Not folTable.Insertar_Utilidad Then
                    Comision_Rango_Agregar_Utilidad = folTable.MSG_Error
                End If
            Else
                Comision_Rango_Agregar_Utilidad = "Conexión invalida"
            End If

        Catch ex As Exception
            Comision_Rango_Agregar_Utilidad = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function


    ''' <summary>
    ''' Reads with Lista_Utilidad, which takes no filter object, so pEmp_Id set on Col is the only
    ''' input this method gives it.
    ''' </summary>
    Public Function Comision_Rango_Lista_Utilidad(pConexion As String, pEmp_Id As Integer) As DataSet
        Comision_Rango_Lista_Utilidad = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim mTable As New TComisionRango(Me._Transaccion.Conexion)
                mTable.Col.Emp_Id = pEmp_Id
                If mTable.Lista_Utilidad Then
                    Comision_Rango_Lista_Utilidad = mTable.Data

                Else
                    ' On failure the caller still receives a DataSet, built by GenereDSError from
                    ' MSG_Error.
                    Comision_Rango_Lista_Utilidad = GenereDSError(mTable.MSG_Error)
                End If
            Else
                Comision_Rango_Lista_Utilidad = GenereDSError("Conexion invalid!")
            End If

        Catch ex As Exception
            Comision_Rango_Lista_Utilidad = GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

#End Region

#Region "Comision_Utilidad"

    ''' <summary>
    ''' Inserta una lista de datos de tipo TRegComisionUtilidad
    ''' </summary>
    ''' <param name="pConexion"></param>
    ''' <param name="pDatos"></param>
    ''' <returns></returns>
    Public Function Comision_Utilidad_Insert_X_Categoria(pConexion As String, pEmpresaId As Integer, pCategoriaId As Integer, ByVal pDatos As List(Of TRegComisionUtilidad)) As String
        ' Sets the company and category keys on Col before handing pDatos to Inserta_X_Categoria;
        ' for example, pEmpresaId 2 and pCategoriaId 7 are both on Col when the list is passed in.
        Comision_Utilidad_Insert_X_Categoria = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim mTable As New TComisionUtilidad(Me._Transaccion.Conexion)
                mTable.Col.Emp_Id = pEmpresaId
                mTable.Col.Categoria_Id = pCategoriaId
                ' Returns MSG_Error when Inserta_X_Categoria returns False and keeps the empty
                ' string otherwise.
                If mTable.Inserta_X_Categoria(pDatos) = False Then Comision_Utilidad_Insert_X_Categoria = mTable.MSG_Error
            Else
                Comision_Utilidad_Insert_X_Categoria = "Conexion invalid!"
            End If
        Catch ex As Exception
            Comision_Utilidad_Insert_X_Categoria = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Obtiene una lista de datos segun parametros definidos.
    ''' </summary>
    ''' <param name="pConexion"></param>
    ''' <param name="pParam"></param>
    ''' <returns></returns>
    Public Function Comision_Utilidad_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegComisionUtilidad)
        ' Same contract as Comision_Rango_Lista: Nothing on an invalid connection or an exception,
        ' otherwise whatever Lista returned for pParam.
        Comision_Utilidad_Lista = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim mTable As New TComisionUtilidad(Me._Transaccion.Conexion)
                Comision_Utilidad_Lista = mTable.Lista(pParam)
            End If
        Catch ex As Exception
            Comision_Utilidad_Lista = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

#End Region

#Region "ClienteAfiliado"
    ''' <summary>
    ''' Inserts one TRegClienteAfiliado supplied whole as Col, returning an empty string on success
    ''' or a message on failure.
    ''' </summary>
    Public Function ClienteAfiliado_Insert(ByVal pConexion As String, pDatos As TRegClienteAfiliado) As String
        ClienteAfiliado_Insert = ""
        Try

            If ValidarConexion(pConexion) Then
                Dim mTable As New TClienteAfiliado(Me._Transaccion.Conexion)
                mTable.Col = pDatos
                If (Not mTable.Insert()) Then
                    ClienteAfiliado_Insert = mTable.MSG_Error
                Else
                    ' Sets the result to empty again on success; it already held an empty string,
                    ' so the outcome matches the other inserts.
                    ClienteAfiliado_Insert = ""
                End If
            Else
                ClienteAfiliado_Insert = "Conexion invalid!"
            End If

        Catch ex As Exception
            ClienteAfiliado_Insert = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

    End Function

    ''' <summary>
    ''' Modify works on the caller's record as Col, so pDatos supplies every field Modify sees,
    ''' including Emp_Id, Cliente_Id and Afiliado_Id.
    ''' </summary>
    Public Function ClienteAfiliado_Update(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegClienteAfiliado) As String
        ClienteAfiliado_Update = ""
        Try

            If ValidarConexion(pConexion) Then
                Dim mTable As New TClienteAfiliado(Me._Transaccion.Conexion)
                mTable.Col = pDatos
                If (Not mTable.Modify()) Then
                    ClienteAfiliado_Update = mTable.MSG_Error
                End If
            Else
                ClienteAfiliado_Update = "Conexion invalid!"
            End If

        Catch ex As Exception
            ClienteAfiliado_Update = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

    End Function

    ''' <summary>
    ''' Deletes by three key parts set on Col, taking Cliente_Id as a Long.
    ''' </summary>
    Public Function ClienteAfiliado_Delete(ByVal pConexion As String, pEmp_Id As Integer, pCliente_Id As Long, pAfiliado As Integer) As String
        ClienteAfiliado_Delete = ""
        Try

            If ValidarConexion(pConexion) Then
                Dim mTable As New TClienteAfiliado(Me._Transaccion.Conexion)
                mTable.Col.Emp_Id = pEmp_Id
                mTable.Col.Cliente_Id = pCliente_Id
                mTable.Col.Afiliado_Id = pAfiliado
                If (Not mTable.Remove()) Then
                    ClienteAfiliado_Delete = mTable.MSG_Error
                End If
            Else
                ClienteAfiliado_Delete = "Conexion invalid!"
            End If

        Catch ex As Exception
            ClienteAfiliado_Delete = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

    End Function

    ''' <summary>
    ''' Calls CargaArchivoInicio for one company and client pair with only Emp_Id and Cliente_Id set
    ''' on Col, and reports its result under the empty-string-or-message contract.
    ''' </summary>
    Public Function ClienteAfiliado_CargaArchivoInicio(ByVal pConexion As String, pEmp_Id As Integer, pCliente_Id As Long) As String
        ClienteAfiliado_CargaArchivoInicio = ""
        Try

            If ValidarConexion(pConexion) Then
                Dim mTable As New TClienteAfiliado(Me._Transaccion.Conexion)
                mTable.Col.Emp_Id = pEmp_Id
                mTable.Col.Cliente_Id = pCliente_Id
                If (Not mTable.CargaArchivoInicio()) Then
                    ClienteAfiliado_CargaArchivoInicio = mTable.MSG_Error
                End If
            Else
                ClienteAfiliado_CargaArchivoInicio = "Conexion invalid!"
            End If

        Catch ex As Exception
            ClienteAfiliado_CargaArchivoInicio = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

    End Function

    ''' <summary>
    ''' Counterpart of ClienteAfiliado_CargaArchivoInicio with the same inputs, calling
    ''' CargaArchivoFinal instead. Each call builds its own table object and closes the connection
    ''' in its own Finally, so nothing on the table object carries over between the two calls.
    ''' </summary>
    Public Function ClienteAfiliado_CargaArchivoFinal(ByVal pConexion As String, pEmp_Id As Integer, pCliente_Id As Long) As String
        ClienteAfiliado_CargaArchivoFinal = ""
        Try

            If ValidarConexion(pConexion) Then
                Dim mTable As New TClienteAfiliado(Me._Transaccion.Conexion)
                mTable.Col.Emp_Id = pEmp_Id
                mTable.Col.Cliente_Id = pCliente_Id
                If (Not mTable.CargaArchivoFinal()) Then
                    ClienteAfiliado_CargaArchivoFinal = mTable.MSG_Error
                End If
            Else
                ClienteAfiliado_CargaArchivoFinal = "Conexion invalid!"
            End If

        Catch ex As Exception
            ClienteAfiliado_CargaArchivoFinal = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

    End Function

    ''' <summary>
    ''' Returns Col when ListKey succeeds for the three keys. It returns Nothing when the connection
    ''' is invalid, nothing matches or an exception occurs.
    ''' </summary>
    Public Function ClienteAfiliado_ListKey(ByVal pConexion As String, pEmp_Id As Integer, pCliente_Id As Integer, pAfiliado_Id As Integer) As TRegClienteAfiliado
        ClienteAfiliado_ListKey = Nothing
        Try

            If ValidarConexion(pConexion) Then
                Dim mTable As New TClienteAfiliado(Me._Transaccion.Conexion)
                mTable.Col.Emp_Id = pEmp_Id
                mTable.Col.Cliente_Id = pCliente_Id
                mTable.Col.Afiliado_Id = pAfiliado_Id
                If mTable.ListKey = True Then ClienteAfiliado_ListKey = mTable.Col
            End If
        Catch ex As Exception
            ClienteAfiliado_ListKey = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

    Public Function ClienteAfiliado_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegClienteAfiliado)
        ClienteAfiliado_Lista = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim mTable As New TClienteAfiliado(Me._Transaccion.Conexion)
                ClienteAfiliado_Lista = mTable.Lista(pParam)
            End If
        Catch ex As Exception
            ClienteAfiliado_Lista = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Takes no filter and returns the Data left by ListaParetesco. Unlike the other DataSet reads,
    ''' an invalid connection leaves the result as Nothing rather than a GenereDSError DataSet, so
    ''' callers must check for Nothing as well.
    ''' </summary>
    Public Function ClienteAfiliado_ListaParentesco(pConexion As String) As DataSet
        ClienteAfiliado_ListaParentesco = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim mTable As New TClienteAfiliado(_Transaccion.Conexion)
                If mTable.ListaParetesco Then
                    ClienteAfiliado_ListaParentesco = mTable.Data
                Else
                    ClienteAfiliado_ListaParentesco = GenereDSError(mTable.MSG_Error)
                End If
            End If
        Catch ex As Exception
            ClienteAfiliado_ListaParentesco = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

#End Region

#Region "ClienteXArticulo"

    ''' <summary>
    ''' Inserts one TRegClienteXArticulo supplied whole as Col, following the same pattern and
    ''' return contract as ClienteAfiliado_Insert.
    ''' </summary>
    Public Function ClienteXArticulo_Insert(ByVal pConexion As String, pDatos As TRegClienteXArticulo) As String
        ClienteXArticulo_Insert = ""
        Try

            If ValidarConexion(pConexion) Then
                Dim mTable As New TClienteXArticulo(Me._Transaccion.Conexion)
                mTable.Col = pDatos
                If (Not mTable.Insert()) Then
                    ClienteXArticulo_Insert = mTable.MSG_Error
                Else
                    ClienteXArticulo_Insert = ""
                End If
            Else
                ClienteXArticulo_Insert = "Conexion invalid!"
            End If

        Catch ex As Exception
            ClienteXArticulo_Insert = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

    End Function

    ''' <summary>
    ''' pDatos becomes Col as is, so all fields Modify reads, key fields included, come from the
    ''' caller's record.
    ''' </summary>
    Public Function ClienteXArticulo_Update(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegClienteXArticulo) As String
        ClienteXArticulo_Update = ""
        Try

            If ValidarConexion(pConexion) Then
                Dim mTable As New TClienteXArticulo(Me._Transaccion.Conexion)
                mTable.Col = pDatos
                If (Not mTable.Modify()) Then
                    ClienteXArticulo_Update = mTable.MSG_Error
                End If
            Else
                ClienteXArticulo_Update = "Conexion invalid!"
            End If

        Catch ex As Exception
            ClienteXArticulo_Update = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

    End Function

    ''' <summary>
    ''' The article key is passed as a String, while the company and client key parts are Integers.
    ''' </summary>
    Public Function ClienteXArticulo_Delete(ByVal pConexion As String, pEmp_Id As Integer, pCliente_Id As Integer, pArticulo_id As String) As String
        ClienteXArticulo_Delete = ""
        Try

            If ValidarConexion(pConexion) Then
                Dim mTable As New TClienteXArticulo(Me._Transaccion.Conexion)
                mTable.Col.Emp_Id = pEmp_Id
                mTable.Col.Cliente_Id = pCliente_Id
                mTable.Col.Articulo_id = pArticulo_id
                If (Not mTable.Remove()) Then
                    ClienteXArticulo_Delete = mTable.MSG_Error
                End If
            Else
                ClienteXArticulo_Delete = "Conexion invalid!"
            End If

        Catch ex As Exception
            ClienteXArticulo_Delete = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

    End Function

    ''' <summary>
    ''' Returns the Col record when ListKey succeeds for the three keys, and Nothing on any other
    ''' outcome or on an exception.
    ''' </summary>
    Public Function ClienteXArticulo_ListKey(ByVal pConexion As String, pEmp_Id As Integer, pCliente_Id As Integer, pArticulo_Id As String) As TRegClienteXArticulo
        ClienteXArticulo_ListKey = Nothing
        Try

            If ValidarConexion(pConexion) Then
                Dim mTable As New TClienteXArticulo(Me._Transaccion.Conexion)
                mTable.Col.Emp_Id = pEmp_Id
                mTable.Col.Cliente_Id = pCliente_Id
                mTable.Col.Articulo_id = pArticulo_Id
                If mTable.ListKey = True Then ClienteXArticulo_ListKey = mTable.Col
            End If
        Catch ex As Exception
            ClienteXArticulo_ListKey = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same shape as the ClienteAfiliado file-load calls but runs on TClienteXArticulo, setting
    ''' only Emp_Id and Cliente_Id before CargaArchivoInicio.
    ''' </summary>
    Public Function ClienteXArticulo_CargaArchivoInicio(ByVal pConexion As String, pEmp_Id As Integer, pCliente_Id As Long) As String
        ClienteXArticulo_CargaArchivoInicio = ""
        Try

            If ValidarConexion(pConexion) Then
                Dim mTable As New TClienteXArticulo(Me._Transaccion.Conexion)
                mTable.Col.Emp_Id = pEmp_Id
                mTable.Col.Cliente_Id = pCliente_Id
                If (Not mTable.CargaArchivoInicio()) Then
                    ClienteXArticulo_CargaArchivoInicio = mTable.MSG_Error
                End If
            Else
                ClienteXArticulo_CargaArchivoInicio = "Conexion invalid!"
            End If

        Catch ex As Exception
            ClienteXArticulo_CargaArchivoInicio = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

    End Function

    ''' <summary>
    ''' Pairs with ClienteXArticulo_CargaArchivoInicio, using the same two keys and calling
    ''' CargaArchivoFinal on a new table object.
    ''' </summary>
    Public Function ClienteXArticulo_CargaArchivoFinal(ByVal pConexion As String, pEmp_Id As Integer, pCliente_Id As Long) As String
        ClienteXArticulo_CargaArchivoFinal = ""
        Try

            If ValidarConexion(pConexion) Then
                Dim mTable As New TClienteXArticulo(Me._Transaccion.Conexion)
                mTable.Col.Emp_Id = pEmp_Id
                mTable.Col.Cliente_Id = pCliente_Id
                If (Not mTable.CargaArchivoFinal()) Then
                    ClienteXArticulo_CargaArchivoFinal = mTable.MSG_Error
                End If
            Else
                ClienteXArticulo_CargaArchivoFinal = "Conexion invalid!"
            End If

        Catch ex As Exception
            ClienteXArticulo_CargaArchivoFinal = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

    End Function

    ''' <summary>
    ''' Returns Lista's result for pParam, or Nothing when the connection is invalid or an exception
    ''' occurs.
    ''' </summary>
    Public Function ClienteXArticulo_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegClienteXArticulo)
        ClienteXArticulo_Lista = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim mTable As New TClienteXArticulo(Me._Transaccion.Conexion)
                ClienteXArticulo_Lista = mTable.Lista(pParam)
            End If
        Catch ex As Exception
            ClienteXArticulo_Lista = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Differs from ClienteXArticulo_Lista only in calling List_Cliente instead of Lista with the
    ''' same pParam; both return Nothing on an invalid connection or an exception.
    ''' </summary>
    Public Function ClienteXArticulo_Lista_Cliente(pConexion As String, pParam As ParamFilter) As List(Of TRegClienteXArticulo)
        ClienteXArticulo_Lista_Cliente = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim mTable As New TClienteXArticulo(Me._Transaccion.Conexion)
                ClienteXArticulo_Lista_Cliente = mTable.List_Cliente(pParam)
            End If
        Catch ex As Exception
            ClienteXArticulo_Lista_Cliente = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

#End Region

#Region "FormatoIdentificacion"

    ''' <summary>
    ''' Unlike the other inserts, success doesn't return an empty string but ID: followed by Col.Id.
    ''' For example, Id 15 gives ID:15, so callers must treat a result starting with ID: as success
    ''' rather than testing for empty.
    ''' </summary>
    Public Function FormatoIdent_Insert(ByVal pConexion As String, pDatos As TRegFormatoIdentificacion) As String
        FormatoIdent_Insert = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim mTable As New TFormatoIdentificacion(Me._Transaccion.Conexion)
                mTable.Col = pDatos
                If (Not mTable.Insert()) Then
                    FormatoIdent_Insert = mTable.MSG_Error
                Else
                    ' Col.Id is read after Insert has run, so the returned number is whatever Id
                    ' the record holds at that point.
                    FormatoIdent_Insert = "ID:" & mTable.Col.Id
                End If
            Else
                FormatoIdent_Insert = "Conexion invalid!"
            End If
        Catch ex As Exception
            FormatoIdent_Insert = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

    Public Function FormatoIdent_Update(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegFormatoIdentificacion) As String
        FormatoIdent_Update = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim mTable As New TFormatoIdentificacion(Me._Transaccion.Conexion)
                mTable.Col = pDatos
                If (Not mTable.Modify()) Then
                    FormatoIdent_Update = mTable.MSG_Error
                End If
            Else
                FormatoIdent_Update = "Conexion invalid!"
            End If
        Catch ex As Exception
            FormatoIdent_Update = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' The format key is Emp_Id plus Id: pFormato_id goes into Col.Id, the same field
    ''' FormatoIdent_Insert reports back.
    ''' </summary>
    Public Function FormatoIdent_Delete(ByVal pConexion As String, pEmp_id As Integer, pFormato_id As Integer) As String
        FormatoIdent_Delete = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim mTable As New TFormatoIdentificacion(Me._Transaccion.Conexion)
                mTable.Col.Emp_Id = pEmp_id
                mTable.Col.Id = pFormato_id
                If (Not mTable.Remove()) Then
                    FormatoIdent_Delete = mTable.MSG_Error
                End If
            Else
                FormatoIdent_Delete = "Conexion invalid!"
            End If
        Catch ex As Exception
            FormatoIdent_Delete = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the Col record when ListKey succeeds for the Emp_Id and Id pair, and Nothing
    ''' otherwise or on any exception.
    ''' </summary>
    Public Function FormatoIdent_ListKey(ByVal pConexion As String, pEmp_id As Integer, pFormato_id As Integer) As TRegFormatoIdentificacion
        FormatoIdent_ListKey = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim mTable As New TFormatoIdentificacion(Me._Transaccion.Conexion)
                mTable.Col.Emp_Id = pEmp_id
                mTable.Col.Id = pFormato_id
                If mTable.ListKey = True Then FormatoIdent_ListKey = mTable.Col
            End If
        Catch ex As Exception
            FormatoIdent_ListKey = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns Lista's result for pParam, or Nothing on an invalid connection or an exception, with
    ''' no error text kept.
    ''' </summary>
    Public Function FormatoIdent_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegFormatoIdentificacion)
        FormatoIdent_Lista = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim mTable As New TFormatoIdentificacion(Me._Transaccion.Conexion)
                FormatoIdent_Lista = mTable.Lista(pParam)
            End If
        Catch ex As Exception
            FormatoIdent_Lista = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

#End Region


End Class
