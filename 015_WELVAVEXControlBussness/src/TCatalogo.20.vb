' Exposes catalog operations for custom fields, their predefined values and taxes as thin wrappers
' over data objects. Each method checks the connection with ValidarConexion, builds a
' TCampoCustom, TCampoCustomPredefinido, TImpuesto or TImpuestoSucursal on
' Me._Transaccion.Conexion, loads the arguments into that object's Col record or Data, and calls
' one operation. Exceptions raised inside the Try blocks are caught and turned into a return
' value. Write methods return an empty string on success and error text otherwise. DataSet readers
' return an error DataSet from GenereDSError. Every method closes Me._Transaccion.Conexion in its
' Finally block, so each call is a complete open, use and close cycle.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Compras
Partial Public Class TCatalogo
    Inherits TControlBusiness


#Region "Campos Custom"
    ''' <summary>
    ''' Returns the custom-field items matching pParam. When ValidarConexion fails, no Return runs,
    ''' so the function yields Nothing, the same value the Catch gives on an exception; callers
    ''' cannot tell the two cases apart.
    ''' </summary>
    Function Custom_ListaItems(pConexion As String, pParam As ParamFilter) As List(Of TRegCampoCustom)
        Try
            If ValidarConexion(pConexion) Then
                ' The list is fully built by ListCamposCustomItems before the Finally block closes
                ' the connection, because Return evaluates its expression first.
                Return (New TCampoCustom(Me._Transaccion.Conexion).ListCamposCustomItems(pParam))
            End If
        Catch ex As Exception
            Return (Nothing)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Saves a DataSet of custom-field values for a module, role and user. An empty string means
    ''' success; any other text is the error to show.
    ''' </summary>
    Function Custom_ActualizarCamposCustom(pConexion As String, pDatos As DataSet, pModulo_Id As Integer, pRolId As Integer, pUsuarioId As Integer) As String
        Custom_ActualizarCamposCustom = ""
        Try
            If ValidarConexion(pConexion) Then
                With New TCampoCustom(Me._Transaccion.Conexion)
                    ' The rows travel through the Data property instead of a method argument, so
                    ' Data must be set before ActualizarCamposCustom is called.
                    .Data = pDatos
                    If Not .ActualizarCamposCustom(pModulo_Id, pRolId, pUsuarioId) Then Custom_ActualizarCamposCustom = .MSG_Error
                End With
            Else
                Custom_ActualizarCamposCustom = "Conexión inválida"
            End If
        Catch ex As Exception
            Custom_ActualizarCamposCustom = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

    End Function
    ''' <summary>
    ''' Clears a single custom field described by pReg within module pModulo_Id, using the same
    ''' empty-string-means-success convention as the save method above.
    ''' </summary>
    Function Custom_LimpiarCampoCustom(pConexion As String, pReg As TRegCampoCustom, pModulo_Id As Integer) As String
        Custom_LimpiarCampoCustom = ""
        Try
            If ValidarConexion(pConexion) Then
                With New TCampoCustom(Me._Transaccion.Conexion)
                    .Col = pReg
                    If Not .LimpiarCampoCustom(pModulo_Id) Then Custom_LimpiarCampoCustom = .MSG_Error
                End With
            Else
                Custom_LimpiarCampoCustom = "Conexión inválida"
            End If
        Catch ex As Exception
            Custom_LimpiarCampoCustom = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

    End Function
#End Region

#Region "Campos Custom Predefinidos"

    ''' <summary>
    ''' Inserts a predefined value for a custom field. On success it returns "ID:" followed by the
    ''' key taken from Col after Insert. For example, a new value with Predefinido_Id 7 yields
    ''' "ID:7". On failure it returns the error text.
    ''' </summary>
    Function Custom_Predefinido_Insert(ByVal pConexion As String, ByVal pDatos As TRegCampoCustomPredefinido) As String
        Custom_Predefinido_Insert = ""
        Try
            If ValidarConexion(pConexion) Then
                With New TCampoCustomPredefinido(Me._Transaccion.Conexion)
                    .Col = pDatos
                    If Not .[Insert]() Then
                        Custom_Predefinido_Insert = .MSG_Error
                    Else
                        ' Predefinido_Id is read from .Col after Insert, so any key that Insert
                        ' places in the record is what the caller receives.
                        Custom_Predefinido_Insert = "ID:" & .Col.Predefinido_Id
                    End If
                End With
            Else
                Custom_Predefinido_Insert = "Conexion invalid!"
            End If
        Catch ex As Exception
            Custom_Predefinido_Insert = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Updates a predefined value. Unlike Insert, success returns an empty string rather than an
    ''' ID, so callers must compare against "" and not look for the "ID:" prefix.
    ''' </summary>
    Function Custom_Predefinido_Update(ByVal pConexion As String, ByVal pDatos As TRegCampoCustomPredefinido) As String
        Custom_Predefinido_Update = ""
        Try
            If ValidarConexion(pConexion) Then
                With New TCampoCustomPredefinido(Me._Transaccion.Conexion)
                    .Col = pDatos
                    If Not .Modify Then
                        Custom_Predefinido_Update = .MSG_Error
                    End If
                End With
            Else
                Custom_Predefinido_Update = "Conexion invalid!"
            End If
        Catch ex As Exception
            Custom_Predefinido_Update = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes a predefined value identified by the four-part key of company, table, field and
    ''' predefined id.
    ''' </summary>
    Function Custom_Predefinido_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pTabla_Id As Integer, ByVal pCampo_Id As Integer, ByVal pPredefinido_Id As Integer) As String
        Custom_Predefinido_Delete = ""
        Try
            If ValidarConexion(pConexion) Then
                With New TCampoCustomPredefinido(Me._Transaccion.Conexion)
                    ' The key parts are written into the Col instance that the constructor created
                    ' rather than replacing Col, so this relies on the new object already having a
                    ' non-null Col.
                    .Col.Emp_Id = pEmp_Id
                    .Col.Tabla_Id = pTabla_Id
                    .Col.Campo_Id = pCampo_Id
                    .Col.Predefinido_Id = pPredefinido_Id

                    If Not .Remove Then
                        Custom_Predefinido_Delete = .MSG_Error
                    End If
                End With
            Else
                Custom_Predefinido_Delete = "Conexion invalid!"
            End If
        Catch ex As Exception
            Custom_Predefinido_Delete = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Loads one predefined value by its full key. It returns the filled Col only when ListKey
    ''' succeeds. A missing row, a failed connection check or an exception all give Nothing.
    ''' </summary>
    Public Function Custom_Predefinido_ListKey(ByVal pConexion As String, pEmp_Id As Integer, pTabla_Id As Integer, pCampo_Id As Integer, pPredefinido_Id As Integer) As TRegCampoCustomPredefinido
        Try
            If ValidarConexion(pConexion) Then
                With New TCampoCustomPredefinido(Me._Transaccion.Conexion)
                    .Col.Emp_Id = pEmp_Id
                    .Col.Tabla_Id = pTabla_Id
                    .Col.Campo_Id = pCampo_Id
                    .Col.Predefinido_Id = pPredefinido_Id
                    If (.ListKey()) Then Return (.Col)
                End With
            End If
        Catch ex As Exception
            Return (Nothing)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' The initial Nothing is never what the caller receives: every path Returns either o.Data or a
    ''' DataSet built by GenereDSError from the relevant message.
    ''' </summary>
    Function Custom_Predefinido_List(ByVal pConexion As String, pParam As ParamFilter) As DataSet
        Custom_Predefinido_List = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim o As New TCampoCustomPredefinido(Me._Transaccion.Conexion)

                If o.List(pParam) Then
                    Return (o.Data)
                Else
                    Return (GenereDSError(o.MSG_Error))
                End If
            Else
                Return (GenereDSError("Conexión inválida"))
            End If
        Catch ex As Exception
            Return (GenereDSError(ex.Message))
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Lists the predefined values of every custom field in one table of one company. Only Emp_Id
    ''' and Tabla_Id are set on Col before ListaPorTabla runs.
    ''' </summary>
    Function Custom_Predefinido_Lista_Por_Tabla(ByVal pConexion As String, pEmp_Id As Integer, pTabla_Id As Integer) As DataSet
        Custom_Predefinido_Lista_Por_Tabla = Nothing
        Try
            If ValidarConexion(pConexion) Then
                With New TCampoCustomPredefinido(Me._Transaccion.Conexion)
                    .Col.Emp_Id = pEmp_Id
                    .Col.Tabla_Id = pTabla_Id
                    If (.ListaPorTabla()) Then
                        Custom_Predefinido_Lista_Por_Tabla = .Data
                    Else
                        Custom_Predefinido_Lista_Por_Tabla = GenereDSError(.MSG_Error)
                    End If
                End With
            Else
                Custom_Predefinido_Lista_Por_Tabla = GenereDSError("Conexión inválida")
            End If
        Catch ex As Exception
            Custom_Predefinido_Lista_Por_Tabla = GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

#End Region

#Region "Impuesto"

    ''' <summary>
    ''' Inserts a tax. It returns "ID:" followed by Col.Impuesto_Id as read after Insert, for
    ''' example "ID:12", or the error text on failure.
    ''' </summary>
    Function Impuesto_Insert(ByVal pConexion As String, pDatos As TRegImpuesto) As String
        Impuesto_Insert = ""
        Try
            If ValidarConexion(pConexion) Then
                With New TImpuesto(Me._Transaccion.Conexion)
                    .Col = pDatos
                    If Not .Insert Then
                        Impuesto_Insert = .MSG_Error
                    Else
                        Impuesto_Insert = "ID:" & .Col.Impuesto_Id
                    End If
                End With
            Else
                Impuesto_Insert = "Conexion invalid!"
            End If
        Catch ex As Exception
            Impuesto_Insert = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Modifies a tax and then, only when Modify succeeds, updates the associated branch records
    ''' through TImpuestoSucursal using the same pDatos.
    ''' </summary>
    Function Impuesto_Update(ByVal pConexion As String, pDatos As TRegImpuesto) As String
        Impuesto_Update = ""
        Try
            If ValidarConexion(pConexion) Then
                With New TImpuesto(Me._Transaccion.Conexion)
                    .Col = pDatos
                    If Not .Modify Then
                        Impuesto_Update = .MSG_Error
                    Else
                        ' The result of ModificarSucursalesAsociadas is not checked, so the method
                        ' still returns "" whatever it reports. If it throws, the Catch returns
                        ' the exception text even though Modify has already run.
                        Dim objDatosI As New TImpuestoSucursal(Me._Transaccion.Conexion)
                        objDatosI.ModificarSucursalesAsociadas(pDatos)
                    End If
                End With
            Else
                Impuesto_Update = "Conexion invalid!"
            End If
        Catch ex As Exception
            Impuesto_Update = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes a tax by company and tax id, filling the key on the existing Col before calling
    ''' Remove.
    ''' </summary>
    Function Impuesto_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pImpuesto_Id As Integer) As String
        Impuesto_Delete = ""
        Try
            If ValidarConexion(pConexion) Then
                With New TImpuesto(Me._Transaccion.Conexion)
                    .Col.Emp_Id = pEmp_Id
                    .Col.Impuesto_Id = pImpuesto_Id

                    If Not .Remove Then
                        Impuesto_Delete = .MSG_Error
                    End If
                End With
            Else
                Impuesto_Delete = "Conexion invalid!"
            End If
        Catch ex As Exception
            Impuesto_Delete = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the tax record for the given company and id when ListKey finds it. A failed lookup,
    ''' an invalid connection or an exception all give Nothing.
    ''' </summary>
    Public Function Impuesto_ListKey(ByVal pConexion As String, pEmp_Id As Integer, pImpuesto_Id As Integer) As TRegImpuesto
        Try
            If ValidarConexion(pConexion) Then
                With New TImpuesto(Me._Transaccion.Conexion)
                    .Col.Emp_Id = pEmp_Id
                    .Col.Impuesto_Id = pImpuesto_Id
                    If (.ListKey()) Then Return (.Col)
                End With
            End If
        Catch ex As Exception
            Return (Nothing)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the tax list filtered by pParam, or Nothing on an invalid connection or an
    ''' exception. The assignment of Nothing only covers the path where ValidarConexion is False.
    ''' </summary>
    Function Impuesto_Lista(ByVal pConexion As String, pParam As ParamFilter) As List(Of TRegImpuesto)
        Impuesto_Lista = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Return (New TImpuesto(Me._Transaccion.Conexion).Lista(pParam))
            End If
        Catch ex As Exception
            Return (Nothing)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same pattern as Impuesto_Lista but delegates to Lista_SoloVenta, so only the result set
    ''' differs.
    ''' </summary>
    Function Impuesto_Lista_SoloVenta(ByVal pConexion As String, pParam As ParamFilter) As List(Of TRegImpuesto)
        Impuesto_Lista_SoloVenta = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Return (New TImpuesto(Me._Transaccion.Conexion).Lista_SoloVenta(pParam))
            End If
        Catch ex As Exception
            Return (Nothing)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the taxes tied to a client as a typed list. A Nothing result covers both connection
    ''' failure and exceptions.
    ''' </summary>
    Function Impuesto_ObtenerListaXCliente(ByVal pConexion As String, pParam As ParamFilter) As List(Of TRegImpuesto)
        Impuesto_ObtenerListaXCliente = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Return (New TImpuesto(Me._Transaccion.Conexion).ObtenerListaImpuestosXCliente(pParam))
            End If
        Catch ex As Exception
            Return (Nothing)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' DataSet counterpart for client types. A failed query returns a GenereDSError DataSet
    ''' carrying MSG_Error instead of Nothing.
    ''' </summary>
    Function Impuesto_ObtenerListaXTipoCliente(ByVal pConexion As String, pParam As ParamFilter) As DataSet
        Impuesto_ObtenerListaXTipoCliente = Nothing
        Try
            If ValidarConexion(pConexion) Then
                With New TImpuesto(Me._Transaccion.Conexion)
                    If .ObtenerListaImpuestosXTipoCliente(pParam) Then
                        Impuesto_ObtenerListaXTipoCliente = .Data
                    Else
                        Impuesto_ObtenerListaXTipoCliente = GenereDSError(.MSG_Error)
                    End If
                End With
            Else
                Impuesto_ObtenerListaXTipoCliente = GenereDSError("Conecion invalida")
            End If
        Catch ex As Exception
            Impuesto_ObtenerListaXTipoCliente = GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

    End Function

    ''' <summary>
    ''' Saves client tax exemptions from the first table of pData only; any other tables are
    ''' ignored. A Nothing pData or a DataSet with no tables throws inside the Try, so the exception
    ''' text is returned.
    ''' </summary>
    Function Impuesto_GuardarListaXCliente(ByVal pConexion As String, pData As DataSet) As String
        Impuesto_GuardarListaXCliente = ""
        Try
            If ValidarConexion(pConexion) Then
                With New TImpuesto(Me._Transaccion.Conexion)
                    If Not .SalvarImpuestosExoneradosXCliente(pData.Tables(0)) Then
                        Impuesto_GuardarListaXCliente = .MSG_Error
                    End If
                End With
            Else
                Impuesto_GuardarListaXCliente = "Conexión inválida"
            End If
        Catch ex As Exception
            Impuesto_GuardarListaXCliente = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same as the client variant but passes the first table to
    ''' SalvarImpuestosExoneradosXTipoCliente; the empty-string-on-success rule is unchanged.
    ''' </summary>
    Function Impuesto_GuardarListaXTipoCliente(ByVal pConexion As String, pData As DataSet) As String
        Impuesto_GuardarListaXTipoCliente = ""
        Try
            If ValidarConexion(pConexion) Then
                With New TImpuesto(Me._Transaccion.Conexion)
                    If Not .SalvarImpuestosExoneradosXTipoCliente(pData.Tables(0)) Then
                        Impuesto_GuardarListaXTipoCliente = .MSG_Error
                    End If
                End With
            Else
                Impuesto_GuardarListaXTipoCliente = "Conexión inválida"
            End If
        Catch ex As Exception
            Impuesto_GuardarListaXTipoCliente = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Fills .Data through ObtenerListaImpuestosXArticulo and returns it, or an error DataSet built
    ''' from MSG_Error, the connection message or the exception text.
    ''' </summary>
    Function Impuesto_ObtenerListaXArticulo(ByVal pConexion As String, pParam As ParamFilter) As DataSet
        Impuesto_ObtenerListaXArticulo = Nothing
        Try
            If ValidarConexion(pConexion) Then
                With New TImpuesto(Me._Transaccion.Conexion)
                    If .ObtenerListaImpuestosXArticulo(pParam) Then
                        Impuesto_ObtenerListaXArticulo = .Data
                    Else
                        Impuesto_ObtenerListaXArticulo = GenereDSError(.MSG_Error)
                    End If
                End With
            Else
                Impuesto_ObtenerListaXArticulo = GenereDSError("Conexión inválida")
            End If
        Catch ex As Exception
            Impuesto_ObtenerListaXArticulo = GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Expense counterpart of the article list. The control flow is identical, and only the
    ''' TImpuesto query differs.
    ''' </summary>
    Function Impuesto_ObtenerListaXGasto(pConexion As String, pParam As ParamFilter) As DataSet
        Impuesto_ObtenerListaXGasto = Nothing
        Try
            If ValidarConexion(pConexion) Then
                With New TImpuesto(Me._Transaccion.Conexion)
                    If .ObtenerListaImpuestosXGasto(pParam) Then
                        Impuesto_ObtenerListaXGasto = .Data
                    Else
                        Impuesto_ObtenerListaXGasto = GenereDSError(.MSG_Error)
                    End If
                End With
            Else
                Impuesto_ObtenerListaXGasto = GenereDSError("Conexión inválida")
            End If
        Catch ex As Exception
            Impuesto_ObtenerListaXGasto = GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the tax percentage of one article at one branch, read from column PorcImpuesto of
    ''' the first row of the first result table. It falls back to 0 when the lookup reports failure,
    ''' when the connection check fails (the Double default), or on any exception.
    ''' </summary>
    Function Impuesto_ObtenerPorcentajeXArticulo(pConexion As String, pEmpId As Integer, pSuc_Id As Integer, pArticuloId As String) As Double
        Dim oImpuestoArticulo As Double = 0.0F
        Try
            If ValidarConexion(pConexion) Then
                Dim oImpuesto As TImpuesto = New TImpuesto(Me._Transaccion.Conexion)
                If oImpuesto.ObtenerPorcentajeImpuestoXArticulo(pEmpId, pSuc_Id, pArticuloId) Then
                    ' An empty result table makes Rows(0) throw, and a DBNull value fails the
                    ' conversion to Double. Both reach the Catch and produce 0, so a 0 result does
                    ' not prove the article is tax-free.
                    oImpuestoArticulo = oImpuesto.Data.Tables(0).Rows(0)("PorcImpuesto")
                    Return (oImpuestoArticulo)
                Else
                    Return (oImpuestoArticulo)
                End If
            End If
        Catch ex As Exception
            Return (0.0F)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the DataSet of taxes for a company, branch and article from
    ''' ObtenerImpuestoXArticulo, or an error DataSet on any failure.
    ''' </summary>
    Function Impuesto_ObtenerImpuestosXArticulo(pConexion As String, pEmpId As Integer, pSuc_Id As Integer, pArticuloId As String) As DataSet
        Impuesto_ObtenerImpuestosXArticulo = Nothing
        Try
            If ValidarConexion(pConexion) Then
                With New TImpuesto(Me._Transaccion.Conexion)
                    If .ObtenerImpuestoXArticulo(pEmpId, pSuc_Id, pArticuloId) Then
                        Impuesto_ObtenerImpuestosXArticulo = .Data
                    Else
                        Impuesto_ObtenerImpuestosXArticulo = GenereDSError(.MSG_Error)
                    End If
                End With
            Else
                Impuesto_ObtenerImpuestosXArticulo = GenereDSError("Conexión inválida")
            End If
        Catch ex As Exception
            Impuesto_ObtenerImpuestosXArticulo = GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Saves article tax assignments from the first table of pData through
    ''' SalvarImpuestosXArticulo. It returns "" on success.
    ''' </summary>
    Function Impuesto_GuardarListaXArticulo(pConexion As String, pData As DataSet) As String
        Impuesto_GuardarListaXArticulo = ""
        Try
            If ValidarConexion(pConexion) Then
                With New TImpuesto(Me._Transaccion.Conexion)
                    If Not .SalvarImpuestosXArticulo(pData.Tables(0)) Then
                        Impuesto_GuardarListaXArticulo = .MSG_Error
                    End If
                End With
            Else
                Impuesto_GuardarListaXArticulo = "Conexión inválida"
            End If
        Catch ex As Exception
            Impuesto_GuardarListaXArticulo = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Service counterpart of the article tax list, following the same DataSet-or-error-DataSet
    ''' pattern.
    ''' </summary>
    Function Impuesto_ObtenerListaXServicio(pConexion As String, pParam As ParamFilter) As DataSet
        Impuesto_ObtenerListaXServicio = Nothing
        Try
            If ValidarConexion(pConexion) Then
                With New TImpuesto(Me._Transaccion.Conexion)
                    If .ObtenerListaImpuestosXServicio(pParam) Then
                        Impuesto_ObtenerListaXServicio = .Data
                    Else
                        Impuesto_ObtenerListaXServicio = GenereDSError(.MSG_Error)
                    End If
                End With
            Else
                Impuesto_ObtenerListaXServicio = GenereDSError("Conexión inválida")
            End If
        Catch ex As Exception
            Impuesto_ObtenerListaXServicio = GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' The service id is passed to ObtenerImpuestoXArticulo as its article argument, so services
    ''' and articles are looked up through the same TImpuesto call.
    ''' </summary>
    Function Impuesto_ObtenerImpuestosXServicio(pConexion As String, pEmpId As Integer, pSuc_Id As Integer, pServicioId As String) As DataSet
        Impuesto_ObtenerImpuestosXServicio = Nothing
        Try
            If ValidarConexion(pConexion) Then
                With New TImpuesto(Me._Transaccion.Conexion)
                    If .ObtenerImpuestoXArticulo(pEmpId, pSuc_Id, pServicioId) Then
                        Impuesto_ObtenerImpuestosXServicio = .Data
                    Else
                        Impuesto_ObtenerImpuestosXServicio = GenereDSError(.MSG_Error)
                    End If
                End With
            Else
                Impuesto_ObtenerImpuestosXServicio = GenereDSError("Conexión inválida")
            End If
        Catch ex As Exception
            Impuesto_ObtenerImpuestosXServicio = GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the company-wide tax percentage computed by Obtener_Porcentaje_General_X_Empresa
    ''' after setting Col.Emp_Id. Assigning Nothing to a Double stores 0, so an invalid connection
    ''' also gives 0, as does an exception.
    ''' </summary>
    Function Impuesto_Obtener_Porcentaje_General(pConexion As String, pEmp_Id As Integer) As Double
        Impuesto_Obtener_Porcentaje_General = Nothing
        Try
            If ValidarConexion(pConexion) Then
                With New TImpuesto(Me._Transaccion.Conexion)
                    .Col.Emp_Id = pEmp_Id
                    Return (.Obtener_Porcentaje_General_X_Empresa())
                End With
            End If
        Catch ex As Exception
            Return (0.0F)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the purchase-side taxes of an article for a company and branch, or an error DataSet
    ''' built by GenereDSError.
    ''' </summary>
    Function Impuesto_ObtenerImpuestoArticuloCompra(pConexion As String, pEmpId As Integer, pSuc_Id As Integer, pArticuloId As String) As DataSet
        Impuesto_ObtenerImpuestoArticuloCompra = Nothing
        Try
            If ValidarConexion(pConexion) Then
                With New TImpuesto(Me._Transaccion.Conexion)
                    If .ObtenerImpuestoArticuloCompra(pEmpId, pSuc_Id, pArticuloId) Then
                        Impuesto_ObtenerImpuestoArticuloCompra = .Data
                    Else
                        Impuesto_ObtenerImpuestoArticuloCompra = GenereDSError(.MSG_Error)
                    End If
                End With
            Else
                Impuesto_ObtenerImpuestoArticuloCompra = GenereDSError("Conexión inválida")
            End If
        Catch ex As Exception
            Impuesto_ObtenerImpuestoArticuloCompra = GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the sales tax of an article for a company and branch. It uses -1 rather than 0 as
    ''' the failure value, both for an invalid connection and for an exception, so a genuine 0 rate
    ''' stays distinguishable from an error.
    ''' </summary>
    Function Impuesto_ObtenerImpuestoArticuloVenta(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pArticuloId As String) As Double
        Impuesto_ObtenerImpuestoArticuloVenta = -1
        Try
            If ValidarConexion(pConexion) Then
                ' The sales tax is resolved through TImpuestoSucursal rather than TImpuesto, with
                ' company and branch set on its Col and the article passed as an argument.
                With New TImpuestoSucursal(Me._Transaccion.Conexion)
                    .Col.Emp_Id = pEmp_Id
                    .Col.Suc_Id = pSuc_Id
                    Return (.ObtenerImpuestoArticuloVenta(pArticuloId))
                End With
            End If
        Catch ex As Exception
            Return (-1)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Checks for a duplicate tax. It returns "" when VerificaExiste is False. Otherwise it returns
    ''' a message ending with the Impuesto_Id that Col holds after the check, for example "...
    ''' características: 5".
    ''' </summary>
    Function Impuesto_VerificaExiste(ByVal pConexion As String, pDatos As TRegImpuesto) As String
        Impuesto_VerificaExiste = ""
        Try
            If ValidarConexion(pConexion) Then
                With New TImpuesto(Me._Transaccion.Conexion)
                    .Col = pDatos
                    If .VerificaExiste Then Impuesto_VerificaExiste = "Ya existe un impuesto con esas características: " & .Col.Impuesto_Id
                End With
            Else
                Impuesto_VerificaExiste = "Conexion invalid!"
            End If
        Catch ex As Exception
            Impuesto_VerificaExiste = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' DataSet version of the sales-only tax list, built through ListSoloVenta. It differs from
    ''' Impuesto_Lista_SoloVenta, which returns a typed list and gives Nothing on failure.
    ''' </summary>
    Function Impuesto_ListaSoloVenta(pConexion As String, pParam As ParamFilter) As DataSet
        Impuesto_ListaSoloVenta = Nothing
        Try
            If ValidarConexion(pConexion) Then
                With New TImpuesto(Me._Transaccion.Conexion)
                    If .ListSoloVenta(pParam) Then
                        Impuesto_ListaSoloVenta = .Data
                    Else
                        Impuesto_ListaSoloVenta = GenereDSError(.MSG_Error)
                    End If
                End With
            Else
                Impuesto_ListaSoloVenta = GenereDSError("Conexión inválida")
            End If
        Catch ex As Exception
            Impuesto_ListaSoloVenta = GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

#End Region


End Class
