' Wraps customer, frequent-customer plan, loyalty-member and observation-type catalog operations
' behind one calling pattern. Each method passes pConexion to ValidarConexion and builds a
' TCliente, TClienteFrecuente or TClienteTipoObservacion on the shared _Transaccion.Conexion. It
' then loads key values into the object's Col record or Data, calls one catalog method, and turns
' that method's Boolean result and MSG_Error into the return value. No exception reaches the
' caller: record lookups return Nothing, loyalty lookups return a record carrying Msg_Error,
' DataSet queries return a GenereDSError DataSet, and commands return text where "" means success.
' Loyalty queries run on _Transaccion_Lealtad.Conexion, and every Finally closes
' _Transaccion.Conexion, so no call leaves it open.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Facturacion
Imports WELVAVEX.PlanLealtad

Partial Public Class TCatalogo
    Inherits TControlBusiness

    ''' <summary>
    ''' Looks up a frequent customer by company, chain and identification text; pCargar_Art_Puntos
    ''' is only passed through to ListFrecuenteKey. Returns the filled Col record on success, and
    ''' Nothing when validation fails, ListFrecuenteKey returns False or anything throws. MSG_Error
    ''' is dropped, so a caller cannot tell "not found" from an error.
    ''' </summary>
    Public Function Cliente_ListFrecuenteKey(pConexion As String, pEmp_Id As Integer, pCadena_Id As Integer,
                                             pIdentificacion_Id As String, pCargar_Art_Puntos As Boolean) As TRegCliente
        Cliente_ListFrecuenteKey = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim ObjCliente As New TCliente(_Transaccion.Conexion)
                ' These three keys are the only search input, because ListFrecuenteKey receives
                ' just the flag; they must be on Col before the call.
                ObjCliente.Col.Emp_Id = pEmp_Id
                ObjCliente.Col.Cliente_Identificacion = pIdentificacion_Id
                ObjCliente.Col.Cadena_Id = pCadena_Id
                ' On True, Col holds the loaded customer and is returned as is.
                If (ObjCliente.ListFrecuenteKey(pCargar_Art_Puntos)) Then
                    Cliente_ListFrecuenteKey = ObjCliente.Col
                End If
            End If
        Catch ex As Exception
            Cliente_ListFrecuenteKey = Nothing
        Finally
            ' Runs on every path, including a failed validation and a caught exception, so the
            ' connection is closed once per call.
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same pattern as Cliente_ListFrecuenteKey, keyed by Emp_Id and Cliente_Id instead of
    ''' identification and chain; Nothing covers both a missing customer and any failure.
    ''' </summary>
    Public Function Cliente_ListCliente(pConexion As String, pEmp_Id As Integer, pCliente_Id As Integer, pCargar_Art_Puntos As Boolean) As TRegCliente
        Cliente_ListCliente = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim ObjCliente As New TCliente(_Transaccion.Conexion)
                ObjCliente.Col.Emp_Id = pEmp_Id
                ObjCliente.Col.Cliente_Id = pCliente_Id
                If (ObjCliente.ListCliente(pCargar_Art_Puntos)) Then
                    Cliente_ListCliente = ObjCliente.Col
                End If
            End If
        Catch ex As Exception
            Cliente_ListCliente = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' On success returns the Data that ObtenerProgramasCFActivos filled. Otherwise it returns a
    ''' GenereDSError DataSet built from MSG_Error, from "Conexion invalid!" or from the exception
    ''' message, so callers inspect the DataSet for the error instead of testing for Nothing.
    ''' </summary>
    Public Function Cliente_ObtenerCFActivosXCliente(pConexion As String, pParam As ParamFilter) As DataSet
        Cliente_ObtenerCFActivosXCliente = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim mObjCliente As New TCliente(_Transaccion.Conexion)
                ' Nothing is set on Col here, so every selection criterion has to travel inside
                ' pParam.
                If (mObjCliente.ObtenerProgramasCFActivos(pParam)) Then
                    Cliente_ObtenerCFActivosXCliente = mObjCliente.Data
                Else
                    ' A False result is reported through MSG_Error, which the catalog object is
                    ' expected to have filled.
                    Cliente_ObtenerCFActivosXCliente = GenereDSError(mObjCliente.MSG_Error)
                End If
            Else
                Cliente_ObtenerCFActivosXCliente = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            Cliente_ObtenerCFActivosXCliente = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Command convention: "" means saved, any other text is the error. Only the first table of
    ''' pDatos is read. If pDatos is Nothing or has no tables, the exception is caught and its
    ''' message is returned.
    ''' </summary>
    Public Function Cliente_AsociarCFCliente(pConexion As String, pDatos As DataSet) As String
        Cliente_AsociarCFCliente = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim mObjCliente As New TCliente(_Transaccion.Conexion)
                If (Not mObjCliente.SalvarProgramaCFActivos(pDatos.Tables(0))) Then
                    Cliente_AsociarCFCliente = mObjCliente.MSG_Error
                End If
            Else
                Cliente_AsociarCFCliente = "Conexion invalid!"
            End If
        Catch ex As Exception
            Cliente_AsociarCFCliente = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Same DataSet convention as Cliente_ObtenerCFActivosXCliente; the whole filter is handed to
    ''' Lista_Sin_Cadena without setting any keys on Col.
    ''' </summary>
    Public Function Cliente_Lista_Sin_Cadena(pConexion As String, pParam As ParamFilter) As DataSet
        Cliente_Lista_Sin_Cadena = Nothing
        Try
            If ValidarConexion(pConexion) Then

                Dim mObjCliente As New TCliente(_Transaccion.Conexion)
                If (mObjCliente.Lista_Sin_Cadena(pParam)) Then
                    Cliente_Lista_Sin_Cadena = mObjCliente.Data
                Else
                    Cliente_Lista_Sin_Cadena = GenereDSError(mObjCliente.MSG_Error)
                End If
            Else
                Cliente_Lista_Sin_Cadena = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            Cliente_Lista_Sin_Cadena = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Emp_Id travels through Col while the search text pValor and pSuc_Id are passed as arguments.
    ''' There is no Else on the validation check, so a failed validation returns Nothing, while
    ''' catalog errors and exceptions return an error DataSet; callers must handle both.
    ''' </summary>
    Public Function Cliente_Lista_x_Id_Nombre(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pValor As String) As DataSet
        Cliente_Lista_x_Id_Nombre = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mObjCat As New WELVAVEX.Catalogos.TCliente(_Transaccion.Conexion)
                mObjCat.Col.Emp_Id = pEmp_Id
                If (mObjCat.Lista_x_Id_Nombre(pValor, pSuc_Id)) Then
                    Cliente_Lista_x_Id_Nombre = mObjCat.Data
                Else
                    Cliente_Lista_x_Id_Nombre = GenereDSError(mObjCat.MSG_Error)
                End If
            End If
        Catch ex As Exception
            Cliente_Lista_x_Id_Nombre = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Funcion nos indica si ya existe una cliente ligada a dicho codigo de interfaz
    ''' Esto es para evitar duplicados entre las cliente( termia master)
    ''' </summary>
    Public Function Cliente_ExisteCodigoInterfaz(pConexion As String, pEmp_Id As Integer, pCliente_Id As Integer, pCodigo_Interfaz As String) As Boolean
        ' True is both the default and the result of every failure path: a failed validation skips
        ' the If, exceptions are caught below, and lookup errors are rethrown into that Catch.
        ' Only a False from ExisteCodigoInterfaz with an empty MSG_Error yields False, so a caller
        ' that blocks duplicates on True also blocks when the check cannot run.
        Cliente_ExisteCodigoInterfaz = True
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mObjCat As New WELVAVEX.Catalogos.TCliente(_Transaccion.Conexion)
                mObjCat.Col.Emp_Id = pEmp_Id
                ' Cliente_Id and Codigo_Interfaz both go on Col, which is the only input
                ' ExisteCodigoInterfaz receives.
                mObjCat.Col.Cliente_Id = pCliente_Id
                mObjCat.Col.Codigo_Interfaz = pCodigo_Interfaz
                Cliente_ExisteCodigoInterfaz = mObjCat.ExisteCodigoInterfaz()
                ' A False that comes with a message means the check failed, not that no match was
                ' found. Throwing sends it to the Catch, which turns it back into True.
                If (Cliente_ExisteCodigoInterfaz = False AndAlso Not String.IsNullOrEmpty(mObjCat.MSG_Error)) Then
                    Throw New Exception(mObjCat.MSG_Error)
                End If
            End If
        Catch ex As Exception
            ' Implementacion conexion invalida en el momento de cargar la cadena
            ' La conexion invalida se usara para no validar en cierto sistema
            Cliente_ExisteCodigoInterfaz = True
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Two-step lookup. ListKey loads the local customer to get its Socio_Id, and that id then
    ''' drives the loyalty query. The result is never Nothing; failures set Msg_Error. When ListKey
    ''' returns False, the empty record comes back with no Msg_Error, so an empty Msg_Error does not
    ''' prove a member was found.
    ''' </summary>
    Public Function Cliente_Consulta_Socio_Lealtad_Id(pConexion As String, pEmp_Id As Integer, pCliente_Id As Integer) As TRegSocioLealtad
        Cliente_Consulta_Socio_Lealtad_Id = New TRegSocioLealtad
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mObjCatalogoInternal As New WELVAVEX.Catalogos.TCliente(_Transaccion.Conexion)
                mObjCatalogoInternal.Col.Emp_Id = pEmp_Id
                mObjCatalogoInternal.Col.Cliente_Id = pCliente_Id

                ' ListKey has to run first, because the Socio_Id used below is read from the Col
                ' record that ListKey loads.
                If mObjCatalogoInternal.ListKey Then
                    ' This object runs on _Transaccion_Lealtad.Conexion, not on the connection
                    ' checked by ValidarConexion. The Finally closes both connections.
                    Dim mObjCatalogoExternal As New WELVAVEX.Catalogos.TCliente(_Transaccion_Lealtad.Conexion)
                    ' If this call returns False, the empty record from the first line is kept and
                    ' only its Msg_Error is filled.
                    If (mObjCatalogoExternal.Consulta_Socio_Lealtad_Id(mObjCatalogoInternal.Col.Socio_Id)) Then
                        Cliente_Consulta_Socio_Lealtad_Id = mObjCatalogoExternal.RegSocio
                    Else
                        Cliente_Consulta_Socio_Lealtad_Id.Msg_Error = mObjCatalogoExternal.MSG_Error
                    End If
                End If
            Else
                ' This text is set only when validation fails; other failures carry the catalog or
                ' exception message.
                Cliente_Consulta_Socio_Lealtad_Id.Msg_Error = "Conexión invalida"
            End If
        Catch ex As Exception
            Cliente_Consulta_Socio_Lealtad_Id.Msg_Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
            _Transaccion_Lealtad.Conexion.Close()
        End Try
    End Function


    ''' <summary>
    ''' Searches the loyalty side directly by phone, email, card and identification, with no local
    ''' customer step. pConexion is validated, but the query runs on _Transaccion_Lealtad.Conexion.
    ''' When validation fails there is no Else, so an empty record with no Msg_Error is returned,
    ''' unlike Cliente_Consulta_Socio_Lealtad_Id, which sets "Conexión invalida".
    ''' </summary>
    Public Function Cliente_Consulta_Socio_Lealtad(pConexion As String, pSocio_Telefono As String, pSocio_Correo As String,
                                                   pSocio_Tarjeta As String, pSocio_Identificacion As String) As TRegSocioLealtad
        Cliente_Consulta_Socio_Lealtad = New TRegSocioLealtad
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mObjCat As New WELVAVEX.Catalogos.TCliente(_Transaccion_Lealtad.Conexion)
                If (mObjCat.Consulta_Socio_Lealtad(pSocio_Telefono, pSocio_Correo, pSocio_Tarjeta, pSocio_Identificacion)) Then
                    ' On success the whole record is replaced by RegSocio, so Msg_Error comes from
                    ' that object.
                    Cliente_Consulta_Socio_Lealtad = mObjCat.RegSocio
                Else
                    Cliente_Consulta_Socio_Lealtad.Msg_Error = mObjCat.MSG_Error
                End If
            End If
        Catch ex As Exception
            Cliente_Consulta_Socio_Lealtad.Msg_Error = ex.Message
        Finally
            ' Both connections are closed, even though only the loyalty one carried the query.
            _Transaccion.Conexion.Close()
            _Transaccion_Lealtad.Conexion.Close()
        End Try

    End Function

    ''' <summary>
    ''' Has three outcomes: an empty list when validation fails, Nothing when the listing or
    ''' anything else fails, and LstSocios on success. Unlike Cliente_Consulta_Socio_Lealtad, it
    ''' takes no card filter.
    ''' </summary>
    Public Function Cliente_Listar_Socios_Lealtad(pConexion As String, pSocio_Telefono As String, pSocio_Correo As String, pSocio_Identificacion As String) As List(Of TRegSocioLealtad)
        Cliente_Listar_Socios_Lealtad = New List(Of TRegSocioLealtad)
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mObjCat As New WELVAVEX.Catalogos.TCliente(_Transaccion_Lealtad.Conexion)
                ' A False result from Listar_Socios_Lealtad goes to the Catch, so the caller gets
                ' Nothing. LstSocios is returned only when the call succeeded.
                Try
                    If (Not mObjCat.Listar_Socios_Lealtad(pSocio_Telefono, pSocio_Correo, pSocio_Identificacion)) Then
                        Throw New Exception(mObjCat.MSG_Error)
                    End If
                    Cliente_Listar_Socios_Lealtad = mObjCat.LstSocios
                Finally
                    ' Closes the loyalty connection before control reaches the outer Catch or
                    ' Finally, and only when validation passed; the outer Finally closes
                    ' _Transaccion.Conexion on every path.
                    _Transaccion_Lealtad.Conexion.Close()
                End Try
            End If

        Catch ex As Exception
            Cliente_Listar_Socios_Lealtad = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

    End Function

    ''' <summary>
    ''' Writes pSocio_Id onto the local customer identified by Emp_Id and Cliente_Id, using
    ''' _Transaccion.Conexion rather than the loyalty connection. pSocio_Id is Long while the other
    ''' ids are Integer. Returns "" on success.
    ''' </summary>
    Public Function Cliente_Actualiza_Socio_Lealtad(pConexion As String, pEmp_Id As Integer, pCliente_Id As Integer, pSocio_Id As Long) As String
        Cliente_Actualiza_Socio_Lealtad = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mObjCat As New WELVAVEX.Catalogos.TCliente(_Transaccion.Conexion)
                mObjCat.Col.Emp_Id = pEmp_Id
                mObjCat.Col.Cliente_Id = pCliente_Id
                If (Not mObjCat.Actualiza_Socio_Lealtad(pSocio_Id)) Then
                    Cliente_Actualiza_Socio_Lealtad = mObjCat.MSG_Error
                End If
            Else
                Cliente_Actualiza_Socio_Lealtad = "Conexión invalida"
            End If
        Catch ex As Exception
            Cliente_Actualiza_Socio_Lealtad = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' On success returns "ID:" followed by Col.CF_Id as it stands after Insert; for example, CF_Id
    ''' 42 gives "ID:42". Any other text is an error, so callers test for that prefix rather than
    ''' for "", unlike the update and delete methods.
    ''' </summary>
    Public Function Cliente_Frecuente_Insert(pConexion As String, pDatos As TRegClienteFrecuente) As String
        Cliente_Frecuente_Insert = ""
        Try
            If (ValidarConexion(pConexion)) Then
                Dim mObjCat As New TClienteFrecuente(_Transaccion.Conexion)
                ' The whole record becomes Col, so every field Insert needs must already be filled
                ' by the caller.
                mObjCat.Col = pDatos
                If (Not mObjCat.Insert()) Then
                    Cliente_Frecuente_Insert = mObjCat.MSG_Error
                Else
                    Cliente_Frecuente_Insert = "ID:" & mObjCat.Col.CF_Id
                End If
            Else
                Cliente_Frecuente_Insert = "Conexion invalid!"
            End If
        Catch ex As Exception
            Cliente_Frecuente_Insert = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns "" on success; Modify works from the full pDatos record, keys included.
    ''' </summary>
    Public Function Cliente_Frecuente_Update(pConexion As String, pDatos As TRegClienteFrecuente) As String
        Cliente_Frecuente_Update = ""
        Try
            If (ValidarConexion(pConexion)) Then
                Dim mObjCat As New TClienteFrecuente(_Transaccion.Conexion)
                mObjCat.Col = pDatos
                If (Not mObjCat.Modify()) Then
                    Cliente_Frecuente_Update = mObjCat.MSG_Error
                End If
            Else
                Cliente_Frecuente_Update = "Conexion invalid!"
            End If
        Catch ex As Exception
            Cliente_Frecuente_Update = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes by Emp_Id and CF_Id alone; no other field of Col is set before Remove runs.
    ''' </summary>
    Public Function Cliente_Frecuente_Delete(pConexion As String, pEmp_Id As Integer, pCF_Id As Integer) As String
        Cliente_Frecuente_Delete = ""
        Try
            If (ValidarConexion(pConexion)) Then
                Dim mObjCat As New TClienteFrecuente(_Transaccion.Conexion)
                mObjCat.Col.Emp_Id = pEmp_Id
                mObjCat.Col.CF_Id = pCF_Id
                If (Not mObjCat.Remove()) Then
                    Cliente_Frecuente_Delete = mObjCat.MSG_Error
                End If
            Else
                Cliente_Frecuente_Delete = "Conexion invalid!"
            End If
        Catch ex As Exception
            Cliente_Frecuente_Delete = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns Col after ListKey fills it. Returns Nothing when the record is not found, validation
    ''' fails or an error occurs, and the message is discarded.
    ''' </summary>
    Public Function Cliente_Frecuente_ListKey(pConexion As String, pEmp_Id As Integer, pCF_Id As Integer) As TRegClienteFrecuente
        Cliente_Frecuente_ListKey = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim mObjCat As New TClienteFrecuente(_Transaccion.Conexion)
                mObjCat.Col.Emp_Id = pEmp_Id
                mObjCat.Col.CF_Id = pCF_Id
                If (mObjCat.ListKey()) Then
                    Cliente_Frecuente_ListKey = mObjCat.Col
                End If
            End If
        Catch ex As Exception
            Cliente_Frecuente_ListKey = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function


    ''' <summary>
    ''' Returns Lista's result directly, without a Boolean check or MSG_Error, so a failure inside
    ''' Lista surfaces as whatever Lista returns. Returns Nothing when validation fails or an
    ''' exception is thrown.
    ''' </summary>
    Public Function Cliente_Frecuente_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegClienteAfiliado)
        Cliente_Frecuente_Lista = Nothing
        Try
            If (ValidarConexion(pConexion)) Then
                Dim mCatalogo As New TClienteFrecuente(_Transaccion.Conexion)
                Cliente_Frecuente_Lista = mCatalogo.Lista(pParam)
            End If
        Catch ex As Exception
            Cliente_Frecuente_Lista = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same DataSet convention, but its connection text is "Conexión inválida", while earlier
    ''' methods use "Conexion invalid!"; callers that compare error text must accept both.
    ''' </summary>
    Public Function Cliente_Frecuente_Obtener_Sucursales(pConexion As String, pParam As ParamFilter) As DataSet
        Cliente_Frecuente_Obtener_Sucursales = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim mObjCliente As New TClienteFrecuente(_Transaccion.Conexion)
                If (mObjCliente.ObtenerLocalizacion(pParam)) Then
                    Cliente_Frecuente_Obtener_Sucursales = mObjCliente.Data
                Else
                    Cliente_Frecuente_Obtener_Sucursales = GenereDSError(mObjCliente.MSG_Error)
                End If
            Else
                Cliente_Frecuente_Obtener_Sucursales = GenereDSError("Conexión inválida")
            End If
        Catch ex As Exception
            Cliente_Frecuente_Obtener_Sucursales = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Emp_Id and Cliente_Id are passed to List_Cliente_Plan as arguments rather than through Col;
    ''' on success Col holds the plan record read back.
    ''' </summary>
    Public Function Cliente_Frecuente_Plan_List(pConexion As String, pEmp_Id As Integer, pCliente_Id As Integer) As TRegClienteFrecuente
        Cliente_Frecuente_Plan_List = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mObjCat As New TClienteFrecuente(_Transaccion.Conexion)
                If (mObjCat.List_Cliente_Plan(pEmp_Id, pCliente_Id)) Then
                    Cliente_Frecuente_Plan_List = mObjCat.Col
                End If
            End If
        Catch ex As Exception
            Cliente_Frecuente_Plan_List = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' As in Cliente_Lista_x_Id_Nombre, there is no Else: a failed validation returns Nothing,
    ''' while catalog errors and exceptions return an error DataSet.
    ''' </summary>
    Public Function Cliente_Frecuente_ObtenerClientesActivosXCF(pConexion As String, pParam As ParamFilter) As DataSet
        Cliente_Frecuente_ObtenerClientesActivosXCF = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim mObjCliente As New TClienteFrecuente(_Transaccion.Conexion)
                If (mObjCliente.ObtenerClientesActivos(pParam)) Then
                    Cliente_Frecuente_ObtenerClientesActivosXCF = mObjCliente.Data
                Else
                    Cliente_Frecuente_ObtenerClientesActivosXCF = GenereDSError(mObjCliente.MSG_Error)
                End If
            End If
        Catch ex As Exception
            Cliente_Frecuente_ObtenerClientesActivosXCF = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Mirror of Cliente_AsociarCFCliente seen from the plan side. Only Tables(0) reaches
    ''' SalvarClientesCFActivos, and a missing table surfaces as the caught exception message.
    ''' </summary>
    Public Function Cliente_Frecuente_AsociarClienteCF(pConexion As String, pDatos As DataSet) As String
        Cliente_Frecuente_AsociarClienteCF = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim mObjCliente As New TClienteFrecuente(_Transaccion.Conexion)
                If (Not mObjCliente.SalvarClientesCFActivos(pDatos.Tables(0))) Then
                    Cliente_Frecuente_AsociarClienteCF = mObjCliente.MSG_Error
                End If
            Else
                Cliente_Frecuente_AsociarClienteCF = "Conexión inválida"
            End If
        Catch ex As Exception
            Cliente_Frecuente_AsociarClienteCF = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Saves branches for a plan using the same ParamFilter type that
    ''' Cliente_Frecuente_Obtener_Sucursales reads with; all data to save travels in pParam. Returns
    ''' "" on success.
    ''' </summary>
    Public Function Cliente_Frecuente_Salvar_Sucursales(pConexion As String, pParam As ParamFilter) As String
        Cliente_Frecuente_Salvar_Sucursales = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim mObjCliente As New TClienteFrecuente(_Transaccion.Conexion)
                If (Not mObjCliente.SalvarLocalizacion(pParam)) Then
                    Cliente_Frecuente_Salvar_Sucursales = mObjCliente.MSG_Error
                End If
            Else
                Cliente_Frecuente_Salvar_Sucursales = "Conexión inválida"
            End If

        Catch ex As Exception
            Cliente_Frecuente_Salvar_Sucursales = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' DataSet convention again; the filter goes unchanged to Consultar_Articulos_Por_Asociar.
    ''' </summary>
    Public Function Cliente_Frecuente_Consultar_Articulos_x_Asociar(pConexion As String, pParam As ParamFilter) As DataSet
        Cliente_Frecuente_Consultar_Articulos_x_Asociar = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim mObjPla As New TClienteFrecuente(_Transaccion.Conexion)
                If (mObjPla.Consultar_Articulos_Por_Asociar(pParam)) Then
                    Cliente_Frecuente_Consultar_Articulos_x_Asociar = mObjPla.Data
                Else
                    Cliente_Frecuente_Consultar_Articulos_x_Asociar = GenereDSError(mObjPla.MSG_Error)
                End If
            Else
                Cliente_Frecuente_Consultar_Articulos_x_Asociar = GenereDSError("Conexión inválida")
            End If
        Catch ex As Exception
            Cliente_Frecuente_Consultar_Articulos_x_Asociar = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function


    Public Function Cliente_Frecuente_Salvar_Articulos(pConexion As String, pEmp_Id As Integer, pCF_Id As Integer, pTipo As Integer, pArticulos As DataSet) As String
        Cliente_Frecuente_Salvar_Articulos = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim mObjTor As New TClienteFrecuente(_Transaccion.Conexion)
                mObjTor.Col.Emp_Id = pEmp_Id
                mObjTor.Col.CF_Id = pCF_Id
                ' Emp_Id, CF_Id and Data must all be set before InsertarArticulosAsociados, which
                ' receives only pTipo and takes the articles from Data.
                mObjTor.Data = pArticulos
                If (Not mObjTor.InsertarArticulosAsociados(pTipo)) Then
                    Cliente_Frecuente_Salvar_Articulos = mObjTor.MSG_Error
                End If
            Else
                Cliente_Frecuente_Salvar_Articulos = "Conexión inválida"
            End If
        Catch ex As Exception
            Cliente_Frecuente_Salvar_Articulos = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Any return value of Articulo_Asociado is ignored. The result is whatever MSG_Error holds
    ''' afterwards, so "" means no message, and any text is passed back to the caller as is.
    ''' </summary>
    Public Function Cliente_Frecuente_Articulo_Asociado(pConexion As String, pEmp_Id As Integer, pCF_Id As Integer, pArticulo_Id As String) As String
        Cliente_Frecuente_Articulo_Asociado = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim mObjCF As New TClienteFrecuente(_Transaccion.Conexion)
                mObjCF.Col.Emp_Id = pEmp_Id
                mObjCF.Col.CF_Id = pCF_Id
                mObjCF.Articulo_Asociado(pArticulo_Id)
                Cliente_Frecuente_Articulo_Asociado = mObjCF.MSG_Error
            Else
                Cliente_Frecuente_Articulo_Asociado = "Conexión inválida"
            End If
        Catch ex As Exception
            Cliente_Frecuente_Articulo_Asociado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same DataSet convention as the other consult methods, with the filter passed whole to
    ''' ConsultarArticulosAsociados.
    ''' </summary>
    Public Function Cliente_Frecuente_ConsultaArticulosAsociados(pConexion As String, pParam As ParamFilter) As DataSet
        Cliente_Frecuente_ConsultaArticulosAsociados = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim mObjCat As New TClienteFrecuente(_Transaccion.Conexion)
                If (mObjCat.ConsultarArticulosAsociados(pParam)) Then
                    Cliente_Frecuente_ConsultaArticulosAsociados = mObjCat.Data
                Else
                    Cliente_Frecuente_ConsultaArticulosAsociados = GenereDSError(mObjCat.MSG_Error)
                End If
            Else
                Cliente_Frecuente_ConsultaArticulosAsociados = GenereDSError("Conexión inválida")
            End If
        Catch ex As Exception
            Cliente_Frecuente_ConsultaArticulosAsociados = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    Public Function Cliente_Frecuente_ActualizarTipos(pConexion As String, pDatos As DataSet) As String
        Cliente_Frecuente_ActualizarTipos = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim mObjCat As New TClienteFrecuente(_Transaccion.Conexion)
                ' ActualizarTipo receives only the first table of pDatos; other tables are
                ' ignored.
                If (Not mObjCat.ActualizarTipo(pDatos.Tables(0))) Then
                    Cliente_Frecuente_ActualizarTipos = mObjCat.MSG_Error
                End If
            Else
                Cliente_Frecuente_ActualizarTipos = "Conexión inválida"
            End If
        Catch ex As Exception
            Cliente_Frecuente_ActualizarTipos = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    '''<summary>Esta funcion permite eliminar un articulo asociado a un cliente frecuente</summary>
    Public Function Cliente_Frecuente_DeleteArticulo(pConexion As String, pEmp_id As Integer, pMonedero_id As Integer, pArticuloId As String) As String
        Cliente_Frecuente_DeleteArticulo = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim mObjPla As New TClienteFrecuente(_Transaccion.Conexion)
                mObjPla.Col.Emp_Id = pEmp_id
                ' pMonedero_id is stored as CF_Id, so it selects the TClienteFrecuente record
                ' whose article pArticuloId is removed.
                mObjPla.Col.CF_Id = pMonedero_id
                If (Not mObjPla.RemoveArticulo(pArticuloId)) Then
                    Cliente_Frecuente_DeleteArticulo = mObjPla.MSG_Error
                End If
            Else
                Cliente_Frecuente_DeleteArticulo = "Conexión inválida"
            End If
        Catch ex As Exception
            Cliente_Frecuente_DeleteArticulo = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function


    '''<summary>Esta funcion permite reiniciar o parametrizar un cliente frecuente asosciado a un cliente</summary>
    Public Function Cliente_Frecuente_Reiniciar(pConexion As String, pEmp_id As Integer, pPlanFrec As Integer) As String
        Cliente_Frecuente_Reiniciar = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim mObjPla As New TClienteFrecuente(_Transaccion.Conexion)
                mObjPla.Col.Emp_Id = pEmp_id
                ' pPlanFrec is stored as CF_Id; Reiniciar_Plan takes no arguments and acts on the
                ' Emp_Id and CF_Id left on Col.
                mObjPla.Col.CF_Id = pPlanFrec
                If Not mObjPla.Reiniciar_Plan() Then
                    Cliente_Frecuente_Reiniciar = mObjPla.MSG_Error
                End If
            Else
                Cliente_Frecuente_Reiniciar = "Conexión inválida"
            End If
        Catch ex As Exception
            Cliente_Frecuente_Reiniciar = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    'clientetipoobservacion

    Public Function ClienteTipoObservacion_Insert(pConexion As String, pDatos As TRegClienteTipoObservacion) As String
        ' Unlike Cliente_Frecuente_Insert, a successful insert yields "" with no id, so callers
        ' cannot learn the new key from this result.
        ClienteTipoObservacion_Insert = ""
        Try
            If (ValidarConexion(pConexion)) Then
                Dim mObjCat As New TClienteTipoObservacion(_Transaccion.Conexion)
                mObjCat.Col = pDatos
                If (Not mObjCat.Insert()) Then
                    ClienteTipoObservacion_Insert = mObjCat.MSG_Error
                Else
                    ClienteTipoObservacion_Insert = "" 'No regresamos nada ya que todos los respones se toman como mensaje al usuario
                End If
            Else
                ClienteTipoObservacion_Insert = "Conexion invalid!"
            End If
        Catch ex As Exception
            ClienteTipoObservacion_Insert = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    Public Function ClienteTipoObservacion_Update(pConexion As String, pDatos As TRegClienteTipoObservacion) As String
        ' Returns "" on success; Modify uses the complete pDatos record, so its keys must identify
        ' the row to change.
        ClienteTipoObservacion_Update = ""
        Try
            If (ValidarConexion(pConexion)) Then
                Dim mObjCat As New TClienteTipoObservacion(_Transaccion.Conexion)
                mObjCat.Col = pDatos
                If (Not mObjCat.Modify()) Then
                    ClienteTipoObservacion_Update = mObjCat.MSG_Error
                End If
            Else
                ClienteTipoObservacion_Update = "Conexion invalid!"
            End If
        Catch ex As Exception
            ClienteTipoObservacion_Update = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function


End Class
