' Wraps the catalog classes for branch taxes, picking-list printers, discounts and their client
' and client-type links behind one method per operation. Almost every method checks the caller's
' connection string with ValidarConexion, builds a catalog object on the shared
' _Transaccion.Conexion, loads the input into its Col or Data property, runs one operation and
' turns the Boolean result plus MSG_Error into the return value. Every method catches its own
' exceptions, and its Finally closes _Transaccion.Conexion on every path, so no call leaves that
' connection open for the next one. String results are empty on success and hold a message
' otherwise. DataSet results carry failures through GenereDSError, and lists and single records
' come back as Nothing on any failure.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Partial Public Class TCatalogo
    Inherits TControlBusiness

    ''' <summary>
    ''' Saves a whole DataSet of branch-tax rows in one Modify call. Use
    ''' Impuesto_Sucursal_UpdateOneRow below to save a single typed record instead.
    ''' </summary>
    Public Function Impuesto_Sucursal_Update(
                    ByVal pConexion As String,
                    ByVal pDatos As DataSet) As String

        ' An empty string is the success value, so the string is only replaced when the connection
        ' check, Modify or an exception fails.
        Dim vResult As String = ""

        Try
            ' _Transaccion.Conexion is only read after this check returns True, so the catalog
            ' object is never built for a rejected connection string.
            If ValidarConexion(pConexion) Then
                Dim Sel As New WELVAVEX.Catalogos.TImpuestoSucursal(_Transaccion.Conexion)
                ' Modify works on Data, so it must be assigned before the call.
                Sel.Data = pDatos
                If Not Sel.Modify() Then
                    vResult = Sel.MSG_Error
                End If
            Else
                vResult = "Conexion invalid!"
            End If

        Catch ex As Exception
            ' Any exception, including one thrown inside the catalog object, reaches the caller
            ' only as its message text.
            vResult = ex.Message
        Finally
            ' Runs on success, failure and the invalid-connection branch alike, so each call ends
            ' with the shared connection closed.
            _Transaccion.Conexion.Close()
        End Try
        Return vResult
    End Function

    ''' <summary>
    ''' Single-row counterpart of Impuesto_Sucursal_Update. It feeds one typed record through Col
    ''' instead of a DataSet, plus the pAsociado text that ModifyOneRow reads from the Asociado
    ''' property.
    ''' </summary>
    Public Function Impuesto_Sucursal_UpdateOneRow(
                    ByVal pConexion As String,
                    ByVal pDatos As TRegImpuestoSucursal,
                    ByVal pAsociado As String) As String

        Dim vResult As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim Instancia As New WELVAVEX.Catalogos.TImpuestoSucursal(_Transaccion.Conexion)
                Instancia.Col = pDatos
                ' Set together with Col before ModifyOneRow, because both properties are read by
                ' that single call.
                Instancia.Asociado = pAsociado
                If Not Instancia.ModifyOneRow() Then
                    vResult = Instancia.MSG_Error
                End If
            Else
                vResult = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResult = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResult
    End Function

    ''' <summary>
    ''' DataSet form of the branch-tax listing. Callers always receive a DataSet, even on failure,
    ''' and must tell a real result from one built by GenereDSError.
    ''' </summary>
    Public Function Impuesto_Sucursal_List(
                    ByVal pConexion As String,
                    ByVal pParam As ParamFilter) As DataSet

        Dim vResult As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim Sel As New WELVAVEX.Catalogos.TImpuestoSucursal(_Transaccion.Conexion)
                If Sel.List(pParam) Then
                    vResult = Sel.Data
                Else
                    ' The catalog's own error text is wrapped as a DataSet, so the return type
                    ' stays the same for success and failure.
                    vResult = GenereDSError(Sel.MSG_Error)
                End If
            Else
                vResult = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            vResult = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResult
    End Function

    ''' <summary>
    ''' Typed-list form of Impuesto_Sucursal_List. Unlike it, this one gives no error text: an
    ''' invalid connection and an exception both return Nothing.
    ''' </summary>
    Public Function Impuesto_Sucursal_Lista(
                    ByVal pConexion As String,
                    ByVal pParam As ParamFilter) As List(Of TRegImpuestoSucursal)

        Dim vResult As List(Of TRegImpuestoSucursal) = Nothing

        Try
            If ValidarConexion(pConexion) Then
                ' The catalog object is built and used in one expression and is not kept, so only
                ' the returned list leaves the method.
                vResult = New WELVAVEX.Catalogos.TImpuestoSucursal(_Transaccion.Conexion).Lista(pParam)
            End If
        Catch ex As Exception
            ' The exception is dropped. A Nothing result therefore cannot be told apart from a
            ' rejected connection.
            vResult = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResult
    End Function

    ''' <summary>
    ''' Inserts one printer record. On success it returns the text "ID:" followed by the new key
    ''' instead of an empty string, so callers must check for that prefix rather than for emptiness.
    ''' </summary>
    Public Function Impresor_PickinList_Insert(
                    ByVal pConexion As String,
                    ByVal pDatos As TRegImpresor_PickinList) As String

        Dim vResult As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim _Impresor As New WELVAVEX.Catalogos.TImpresor_PickinList(_Transaccion.Conexion)
                _Impresor.Col = pDatos
                If Not _Impresor.Insert() Then
                    vResult = _Impresor.MSG_Error
                Else
                    ' The key is read from Col after Insert returns, so it is whatever value
                    ' Insert left there; for example, an Impresor_Id of 12 gives "ID:12".
                    vResult = "ID:" & CStr(_Impresor.Col.Impresor_Id)
                End If
            Else
                vResult = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResult = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResult
    End Function

    ''' <summary>
    ''' Updates one printer record from the typed record. Success is an empty string, as in the
    ''' other update methods.
    ''' </summary>
    Public Function Impresor_PickinList_Update(
                    ByVal pConexion As String,
                    ByVal pDatos As TRegImpresor_PickinList) As String

        Dim vResult As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim _Impresor As New WELVAVEX.Catalogos.TImpresor_PickinList(_Transaccion.Conexion)
                _Impresor.Col = pDatos
                If Not _Impresor.Modify() Then
                    vResult = _Impresor.MSG_Error
                End If
            Else
                vResult = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResult = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResult
    End Function

    ''' <summary>
    ''' Deletes one printer by its three-part key. Impresor_PickinList_Eliminar runs the same steps.
    ''' </summary>
    Public Function Impresor_PickinList_Delete(
                    ByVal pConexion As String,
                    ByVal pEmp_Id As Integer,
                    ByVal pSuc_Id As Integer,
                    ByVal pImpresor_Id As Integer) As String

        Dim vResult As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim _Impresor As New WELVAVEX.Catalogos.TImpresor_PickinList(_Transaccion.Conexion)
                ' Remove takes no arguments, so the key must be written into Col first. Col is
                ' used without being assigned, so it must already exist after construction;
                ' otherwise the resulting exception comes back as the message.
                _Impresor.Col.Emp_Id = pEmp_Id
                _Impresor.Col.Suc_Id = pSuc_Id
                _Impresor.Col.Impresor_Id = pImpresor_Id
                If Not _Impresor.Remove() Then
                    vResult = _Impresor.MSG_Error
                End If
            Else
                vResult = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResult = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResult
    End Function

    ''' <summary>
    ''' Loads one printer by key and returns the filled Col record. Not found, an invalid connection
    ''' and an exception all return Nothing.
    ''' </summary>
    Public Function Impresor_PickinList_ListKey(
                    ByVal pConexion As String,
                    ByVal pEmp_Id As Integer,
                    ByVal pSuc_Id As Integer,
                    ByVal pImpresor_Id As Integer) As TRegImpresor_PickinList

        Dim vResult As TRegImpresor_PickinList = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim _Impresor As New WELVAVEX.Catalogos.TImpresor_PickinList(_Transaccion.Conexion)
                _Impresor.Col.Emp_Id = pEmp_Id
                _Impresor.Col.Suc_Id = pSuc_Id
                _Impresor.Col.Impresor_Id = pImpresor_Id
                If _Impresor.ListKey() Then
                    ' The returned record is the same Col object that ListKey filled, not a
                    ' separate instance built here.
                    vResult = _Impresor.Col
                End If
            End If
        Catch ex As Exception
            vResult = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResult
    End Function

    ''' <summary>
    ''' Takes no connection string and makes no ValidarConexion call, so it runs on whatever
    ''' _Transaccion.Conexion currently holds. The Finally still closes that connection afterwards.
    ''' </summary>
    Public Function Impresor_PickinList_List_Sin_Ingresar(ByVal pParam As ParamFilter) As DataSet

        Dim vResult As DataSet = Nothing

        Try
            ' With no validation step before it, a connection that was not set up surfaces only as
            ' an exception message inside the error DataSet.
            Dim _Impresor As New WELVAVEX.Catalogos.TImpresor_PickinList(_Transaccion.Conexion)
            If _Impresor.List(pParam) Then
                vResult = _Impresor.Data
            Else
                vResult = GenereDSError(_Impresor.MSG_Error)
            End If
        Catch ex As Exception
            vResult = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResult
    End Function

    ''' <summary>
    ''' Typed-list version of the printer listing. As with Impuesto_Sucursal_Lista, every failure
    ''' collapses to Nothing.
    ''' </summary>
    Public Function Impresor_PickinList_Lista(
                    ByVal pConexion As String,
                    ByVal pParam As ParamFilter) As List(Of TRegImpresor_PickinList)

        Dim vResult As List(Of TRegImpresor_PickinList) = Nothing

        Try
            If ValidarConexion(pConexion) Then
                vResult = New WELVAVEX.Catalogos.TImpresor_PickinList(_Transaccion.Conexion).Lista(pParam)
            End If
        Catch ex As Exception
            vResult = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResult
    End Function

    ''' <summary>
    ''' Saves a printer by name for one company and branch. Only Emp_Id and Suc_Id go through Col;
    ''' the name is passed as an argument.
    ''' </summary>
    Public Function Impresor_PickinList_Salvar(
                    ByVal pConexion As String,
                    ByVal pEmp_Id As Integer,
                    ByVal pSuc_Id As Integer,
                    ByVal pNombre As String) As String

        Dim vResult As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim _Impresor As New WELVAVEX.Catalogos.TImpresor_PickinList(_Transaccion.Conexion)
                _Impresor.Col.Emp_Id = pEmp_Id
                _Impresor.Col.Suc_Id = pSuc_Id

                ' No Impresor_Id is set before this call, so the printer is identified only by
                ' company, branch and pNombre.
                If Not _Impresor.Salvar_Impresor_PickinList_Registro(pNombre) Then
                    vResult = _Impresor.MSG_Error
                End If
            Else
                vResult = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResult = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResult
    End Function

    ''' <summary>
    ''' Same steps and results as Impresor_PickinList_Delete, with the printer key passed as
    ''' pIdImpresor.
    ''' </summary>
    Public Function Impresor_PickinList_Eliminar(
                    ByVal pConexion As String,
                    ByVal pEmp_Id As Integer,
                    ByVal pSuc_Id As Integer,
                    ByVal pIdImpresor As Integer) As String

        Dim vResult As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim _Impresor As New WELVAVEX.Catalogos.TImpresor_PickinList(_Transaccion.Conexion)
                _Impresor.Col.Emp_Id = pEmp_Id
                _Impresor.Col.Suc_Id = pSuc_Id
                _Impresor.Col.Impresor_Id = pIdImpresor
                If Not _Impresor.Remove() Then
                    vResult = _Impresor.MSG_Error
                End If
            Else
                vResult = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResult = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResult
    End Function

    'PROYECTO: Descuentos
    Public Function Descuento_Insert(ByVal pConexion As String, ByVal pDatos As TRegDescuento) As String
        ' The discount insert can take either a bare record or a record carrying a DataSet in
        ' Datos, and the branch below picks the catalog method that matches.
        Dim vResult As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim Descuento As New WELVAVEX.Catalogos.TDescuento(_Transaccion.Conexion)
                Descuento.Col = pDatos
                ' With no Datos attached, the single-record Insert is used. Otherwise the DataSet
                ' goes to Data and Insertar runs, so Datos alone decides which path is taken.
                If IsNothing(pDatos.Datos) Then
                    If Not Descuento.Insert() Then
                        vResult = Descuento.MSG_Error
                    Else
                        ' Both branches build the same "ID:" reply from Col.Descuento_Id after the
                        ' insert; a discount saved with id 57 returns "ID:57".
                        vResult = "ID:" & CStr(Descuento.Col.Descuento_Id)
                    End If
                Else
                    ' Data has to be assigned before Insertar, because Insertar is called with no
                    ' arguments.
                    Descuento.Data = pDatos.Datos
                    If Not Descuento.Insertar() Then
                        vResult = Descuento.MSG_Error
                    Else
                        vResult = "ID:" & CStr(Descuento.Col.Descuento_Id)
                    End If
                End If
            Else
                vResult = "Conexion invalid!"
            End If

        Catch ex As Exception
            vResult = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResult
    End Function

    'PROYECTO: Descuentos
    Public Function Descuento_Update(ByVal pConexion As String, ByVal pDatos As TRegDescuento) As String
        ' Updates a discount from the typed record through Modify. The connection-failure text
        ' here is "Conexion invalid!", while Descuento_Delete uses "Conexión inválida".
        Dim vResult As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim Descuento As New WELVAVEX.Catalogos.TDescuento(_Transaccion.Conexion)
                Descuento.Col = pDatos

                If Not Descuento.Modify() Then
                    vResult = Descuento.MSG_Error
                End If
            Else
                vResult = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResult = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResult
    End Function

    'PROYECTO: Descuentos
    Public Function Descuento_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pDescuento_Id As Integer) As String
        ' Deletes a discount by company and discount id, which are written into Col before Remove
        ' runs.
        Dim vResult As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim Descuento As New WELVAVEX.Catalogos.TDescuento(_Transaccion.Conexion)
                Descuento.Col.Emp_Id = pEmp_Id
                Descuento.Col.Descuento_Id = pDescuento_Id
                If Not Descuento.Remove Then
                    vResult = Descuento.MSG_Error
                End If
            Else
                ' Several discount methods in this file use this accented text for a rejected
                ' connection, and the printer and tax methods use "Conexion invalid!". Any caller
                ' that compares the text must accept both forms.
                vResult = "Conexión inválida"
            End If
        Catch ex As Exception
            vResult = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResult
    End Function

    'PROYECTO: Descuentos
    Public Function Descuento_ListKey(pConexion As String, ByVal pEmp_Id As Integer, ByVal pDescuento_Id As Integer) As TRegDescuento
        ' Looks up one discount by company and id and returns the filled Col record, or Nothing
        ' when it is not found or anything fails.
        Dim vResult As TRegDescuento = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim Descuento As New WELVAVEX.Catalogos.TDescuento(_Transaccion.Conexion)
                Descuento.Col.Emp_Id = pEmp_Id
                Descuento.Col.Descuento_Id = pDescuento_Id
                If Descuento.ListKey() Then
                    vResult = Descuento.Col
                End If
            End If
        Catch ex As Exception
            vResult = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResult
    End Function

    'PROYECTO: Descuentos
    Public Function Descuento_Lista(pConexion As String, pParam As ParamFilter, pTipoId As Integer) As List(Of TRegDescuento)
        ' Lists discounts of one type. The type is not passed to Lista directly; it travels
        ' through Col.Tipo_Id.
        Dim vResult As List(Of TRegDescuento) = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim Descuento As New WELVAVEX.Catalogos.TDescuento(_Transaccion.Conexion)
                ' Must be set before Lista, which receives only pParam and reads the type from
                ' Col.
                Descuento.Col.Tipo_Id = pTipoId
                vResult = Descuento.Lista(pParam)
            End If
        Catch ex As Exception
            vResult = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResult
    End Function

    ''' <summary>
    ''' DataSet listing of discounts filtered through pParam. Failures come back as a GenereDSError
    ''' DataSet, not as Nothing.
    ''' </summary>
    Public Function Descuento_ListXEmpresa(ByVal pConexion As String, pParam As ParamFilter) As DataSet
        Dim vResult As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim Descuento As New WELVAVEX.Catalogos.TDescuento(_Transaccion.Conexion)
                If Descuento.ListXEmpresa(pParam) Then
                    vResult = Descuento.Data
                Else
                    vResult = GenereDSError(Descuento.MSG_Error)
                End If
            Else
                vResult = GenereDSError("Conexión inválida")
            End If
        Catch ex As Exception
            vResult = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResult
    End Function

    ''' <summary>
    ''' Asks the discount catalog to build data from a discount record and returns what it leaves in
    ''' Data.
    ''' </summary>
    Public Function Descuento_Generar_Datos(ByVal pConexion As String, ByVal pDatos As TRegDescuento) As DataSet
        Dim vResult As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim Descuento As New WELVAVEX.Catalogos.TDescuento(_Transaccion.Conexion)
                ' pDatos is passed to Generar_Datos as an argument rather than assigned to Col, so
                ' this object's Col is not filled from it here.
                If Descuento.Generar_Datos(pDatos) Then
                    vResult = Descuento.Data
                Else
                    vResult = GenereDSError(Descuento.MSG_Error)
                End If
            Else
                vResult = GenereDSError("Conexión inválida")
            End If
        Catch ex As Exception
            vResult = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResult
    End Function

    ''' <summary>
    ''' Returns the DataSet produced by Consultar_Articulos_Por_Asociar for the filter in pParam, or
    ''' an error DataSet on any failure.
    ''' </summary>
    Public Function Descuento_Consultar_Articulos_x_Asociar(pConexion As String, pParam As ParamFilter) As DataSet
        Dim vResult As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim Descuento As New WELVAVEX.Catalogos.TDescuento(_Transaccion.Conexion)
                If Descuento.Consultar_Articulos_Por_Asociar(pParam) Then
                    vResult = Descuento.Data
                Else
                    vResult = GenereDSError(Descuento.MSG_Error)
                End If
            Else
                vResult = GenereDSError("Conexión inválida")
            End If
        Catch ex As Exception
            vResult = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResult
    End Function

    ''' <summary>
    ''' Runs the client wizard through TDescuentoVentaCliente, not TDescuento, on the same shared
    ''' connection. pParam and pTipo go straight to the wizard.
    ''' </summary>
    Public Function Descuento_Clientes_Wizard(ByVal pConexion As String, ByVal pParam As ParamFilter, pTipo As String) As String
        Dim vResult As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim DescuentoVentaCliente As New WELVAVEX.Catalogos.TDescuentoVentaCliente(_Transaccion.Conexion)

                ' A False result leaves MSG_Error as the reply. True falls through to the explicit
                ' empty string below.
                If Not DescuentoVentaCliente.Ejecutar_Clientes_Wizard(pParam, pTipo) Then
                    vResult = DescuentoVentaCliente.MSG_Error
                Else
                    ' Same as the initial value, so the result is empty on success either way.
                    vResult = String.Empty
                End If

            Else
                vResult = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResult = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResult
    End Function

    ''' <summary>
    ''' Returns the client rows linked to one discount of one company through Lista_Clientes_Wizard,
    ''' or Nothing on any failure.
    ''' </summary>
    Public Function DescuentoVentaCliente_Lista(pConexion As String, pEmpresaId As Integer, pDescuentoId As Integer) As List(Of TRegDescuentoVentaCliente)
        Dim vResult As List(Of TRegDescuentoVentaCliente) = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim Precio As New WELVAVEX.Catalogos.TDescuentoVentaCliente(_Transaccion.Conexion)
                ' The two ids are passed as arguments rather than loaded into Col, unlike most
                ' discount methods in this file.
                vResult = Precio.Lista_Clientes_Wizard(pEmpresaId, pDescuentoId)
            End If
        Catch ex As Exception
            vResult = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResult
    End Function

    ''' <summary>
    ''' Reads the client-type rows for the filter through TDescuentoVentaTipoCliente. Errors return
    ''' Nothing with no message.
    ''' </summary>
    Public Function DescuentoVenta_ListaTipoCLiente(
                                                    ByVal pConexion As String,
                                                    ByVal pParamFilter As ParamFilter) As List(Of TRegDescuentoVentaTipoCliente)

        Dim vResult As List(Of TRegDescuentoVentaTipoCliente) = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim _Precio As New WELVAVEX.Catalogos.TDescuentoVentaTipoCliente(_Transaccion.Conexion)
                vResult = _Precio.Lista(pParamFilter)
            End If
        Catch ex As Exception
            vResult = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResult
    End Function

    ''' <summary>
    ''' Saves a whole list of client-type rows in one catalog call and returns that catalog's
    ''' MSG_Error if the call fails.
    ''' </summary>
    Public Function DescuentoVenta_InsertarListaTipoCliente(
                    ByVal pConexion As String,
                    ByVal pListaTipos As List(Of TRegDescuentoVentaTipoCliente)) As String

        Dim vResult As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim _Precio As New WELVAVEX.Catalogos.TDescuentoVentaTipoCliente(_Transaccion.Conexion)
                ' The list is handed over unchanged; what an empty or Nothing list does is decided
                ' inside Insertar_Lista_TipoCliente.
                If Not _Precio.Insertar_Lista_TipoCliente(pListaTipos) Then
                    vResult = _Precio.MSG_Error
                End If
            Else
                vResult = "Conexión inválida"
            End If
        Catch ex As Exception
            vResult = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResult
    End Function

    ''' <summary>
    ''' Returns the detail rows of one discount for the given company, discount and type, or an
    ''' error DataSet on any failure.
    ''' </summary>
    Public Function DescuentoDetails_List(ByVal pConexion As String, ByVal pEmpId As Integer, ByVal pDescuendoID As Integer, pTipoId As Integer) As DataSet
        Dim vResult As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim av As New WELVAVEX.Catalogos.TDescuento(_Transaccion.Conexion)
                If av.ListDescuentoDetails(pEmpId, pDescuendoID, pTipoId) Then
                    vResult = av.Data
                Else
                    vResult = GenereDSError(av.MSG_Error)
                End If
            Else
                vResult = GenereDSError("Conexión inválida")
            End If
        Catch ex As Exception
            vResult = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResult
    End Function

    ''' <summary>
    ''' Saves edited detail rows: the DataSet goes in through Data, and the company, discount and
    ''' type ids are passed as arguments to DescuentoListSave.
    ''' </summary>
    Public Function DescuentoDetail_Save(ByVal pConexion As String, ByVal pData As DataSet, ByVal pEmpId As Integer, ByVal pDescuentoId As Integer, pTipoId As Integer) As String
        Dim vResult As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim av As New WELVAVEX.Catalogos.TDescuento(_Transaccion.Conexion)
                av.Data = pData
                ' Data is assigned before this call because DescuentoListSave receives no DataSet
                ' argument.
                If Not av.DescuentoListSave(pEmpId, pDescuentoId, pTipoId) Then
                    vResult = av.MSG_Error
                End If
            Else
                vResult = "Conexión inválida"
            End If

        Catch ex As Exception
            vResult = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResult
    End Function

    ''' <summary>
    ''' Runs the article wizard for one discount. The discount key comes from pParam (Empresa and
    ''' Id) and the rows come from pDatos, so all three must be set before the call.
    ''' </summary>
    Public Function DescuentoDetail_Save_Wizard(ByVal pConexion As String, ByVal pParam As ParamFilter, ByVal pDatos As DataSet) As String
        Dim vResult As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim av As New WELVAVEX.Catalogos.TDescuento(_Transaccion.Conexion)
                ' The same pParam is also passed to Ejecutar_Articulos_Wizard, so Col and the
                ' parameter carry matching company and discount values.
                av.Col.Emp_Id = pParam.Empresa
                av.Col.Descuento_Id = pParam.Id
                av.Data = pDatos
                If Not av.Ejecutar_Articulos_Wizard(pParam) Then
                    vResult = av.MSG_Error
                End If
            Else
                vResult = "Conexion invalid!"
            End If

        Catch ex As Exception
            vResult = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResult
    End Function

    ''' <summary>
    ''' Removes one article from a discount's details. The article id is a string, while the
    ''' department, category and supplier deletes below take integers.
    ''' </summary>
    Public Function DescuentoDetail_DeleteArticulo(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pDescuento_Id As Integer, pArticulo_Id As String) As String
        Dim vResult As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim av As New WELVAVEX.Catalogos.TDescuento(_Transaccion.Conexion)
                av.Col.Emp_Id = pEmp_Id
                av.Col.Descuento_Id = pDescuento_Id
                ' Company and discount identify the discount through Col, and only the article id
                ' is passed to Remove_Articulo.
                If Not av.Remove_Articulo(pArticulo_Id) Then
                    vResult = av.MSG_Error
                End If
            Else
                vResult = "Conexión inválida"
            End If

        Catch ex As Exception
            vResult = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResult
    End Function

    ''' <summary>
    ''' Removes one department from a discount's details, using the same Col key setup as the
    ''' article delete.
    ''' </summary>
    Public Function DescuentoDetail_DeleteDepto(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pDescuento_Id As Integer, pDepto_Id As Integer) As String
        Dim vResult As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim av As New WELVAVEX.Catalogos.TDescuento(_Transaccion.Conexion)
                av.Col.Emp_Id = pEmp_Id
                av.Col.Descuento_Id = pDescuento_Id
                If Not av.Remove_Depto(pDepto_Id) Then
                    vResult = av.MSG_Error
                End If
            Else
                vResult = "Conexión inválida"
            End If

        Catch ex As Exception
            vResult = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResult
    End Function

    ''' <summary>
    ''' Removes one category from a discount's details. The company and discount go through Col and
    ''' the category id goes to Remove_Categoria.
    ''' </summary>
    Public Function DescuentoDetail_DeleteCategoria(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pDescuento_Id As Integer, pCategoria_Id As Integer) As String
        Dim vResult As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim av As New WELVAVEX.Catalogos.TDescuento(_Transaccion.Conexion)
                av.Col.Emp_Id = pEmp_Id
                av.Col.Descuento_Id = pDescuento_Id
                If Not av.Remove_Categoria(pCategoria_Id) Then
                    vResult = av.MSG_Error
                End If
            Else
                vResult = "Conexión inválida"
            End If

        Catch ex As Exception
            vResult = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResult
    End Function

    ''' <summary>
    ''' Removes one supplier from a discount's details. It returns an empty string on success and
    ''' the catalog, connection or exception message otherwise.
    ''' </summary>
    Public Function DescuentoDetail_DeleteProveedor(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pDescuento_Id As Integer, pProv_Id As Integer) As String
        Dim vResult As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim av As New WELVAVEX.Catalogos.TDescuento(_Transaccion.Conexion)
                av.Col.Emp_Id = pEmp_Id
                av.Col.Descuento_Id = pDescuento_Id
                If Not av.Remove_Proveedor(pProv_Id) Then
                    vResult = av.MSG_Error
                End If
            Else
                vResult = "Conexión inválida"
            End If

        Catch ex As Exception
            vResult = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResult
    End Function

End Class
