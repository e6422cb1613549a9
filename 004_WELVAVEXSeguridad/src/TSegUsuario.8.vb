' Matches a fingerprint capture against templates stored in the user and employee tables, and runs
' two plain user lookups. Each fingerprint method reads every row that has a first template and
' turns the same capture into features through ExtractFeatures. It tries the row's first template
' and, only if that fails, its second. The two list methods collect every matching row into a new
' table added to the shared DataSet _Data. Valida_Usuario_Login_Huella instead stops at the first
' match in name order, copies that row into _Cols and applies the disabled, lock, attempt and
' schedule rules, reporting the outcome through _Cols.Mensaje. Lista_Con_RolesPorEmpresa and
' Usuario_Login build their queries through TQuery; every method returns False with the exception
' text in _MsgError when an exception is caught, so True only means the work ran.
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.AccesoTablas.TData
Imports System.Data
Imports System.IO
Imports WELVAVEX.AccesoDatos
Imports DPFP
Imports DPFP.Processing
Imports DPFP.Verification
Imports System.Data.SqlClient
Imports Welvavex.Parametros
Imports System.Security
Imports NITGEN.SDK.NBioBSP
Namespace WELVAVEX.Seguridad
Partial Public Class TSegUsuario
    Inherits WELVAVEX.AccesoTablas.TManagerTable
#Region "Metodos Accesor "
    ''' <summary>
    ''' Returns True once the scan finishes, whether or not any user matched. Matches appear as rows
    ''' of a new UsuarioHuella table in _Data, with ID, Nombre and Login, one row per matching user,
    ''' in name order. pHuella must hold a serialized DPFP sample, because it is rebuilt into a
    ''' Sample for every row.
    ''' </summary>
    Public Function Valida_Usuarios_HuellaVarbinay(ByVal pHuella As Byte()) As Boolean
        Try

            Dim Verificator As DPFP.Verification.Verification
            Dim Template1 As DPFP.Template
            Dim Template2 As DPFP.Template
            Dim objDtCand As DataTable

            Dim SampleNew As DPFP.Sample
            Dim Features As DPFP.FeatureSet

            Dim dsHuella1 As MemoryStream
            Dim dsHuella2 As MemoryStream
            Dim dsSampleNew As MemoryStream
            Dim objDtRow As DataRow


            objDtCand = New DataTable
            objDtCand = New DataTable("UsuarioHuella")
            objDtCand.Columns.Add("ID", System.Type.GetType("System.String"))
            objDtCand.Columns.Add("Nombre", System.Type.GetType("System.String"))
            objDtCand.Columns.Add("Login", System.Type.GetType("System.String"))

            ' The connection string comes from the transaction's connection, but the reader runs
            ' on a connection of its own, so this NOLOCK read sits outside whatever _Transaccion
            ' holds.
            Using Conn As New SqlConnection(_Transaccion.Conexion.StringDeConexion)
                ' Only rows whose first template column is not empty are read; the second template
                ' column is not filtered. The aliases Huella1_Varbinar and Huella2_Varbinar are
                ' the names the loop reads back.
                Dim Cmd As New SqlClient.SqlCommand("Select Usuario_Id Id, Usuario_Nombre Nombre, Usuario_Login Login, Usuario_Huella1 Huella1, Usuario_Huella2 Huella2, Usuario_Huella1_Varbinary Huella1_Varbinar, Usuario_Huella2_Varbinary Huella2_Varbinar From dbo.Seg_Usuario  WITH(NOLOCK)  where Usuario_Huella1_Varbinary <> '' Order by Usuario_Nombre Asc", Conn)
                Cmd.Connection.Open()
                Using Reader As SqlClient.SqlDataReader = Cmd.ExecuteReader
                    With Reader
                        If .HasRows Then
                            While .Read()
                                ' A fresh verifier is built, and the capture is turned into
                                ' features again, for every row. With a poor capture
                                ' ExtractFeatures gives Nothing each time, so no row is added and
                                ' the method still returns True.
                                Verificator = New DPFP.Verification.Verification()
                                Dim Huella1() As Byte = CType(.Item("Huella1_Varbinar"), Byte())
                                dsHuella1 = New MemoryStream(Huella1)
                                Template1 = New DPFP.Template(dsHuella1)
                                dsSampleNew = New MemoryStream(pHuella)
                                SampleNew = New DPFP.Sample(dsSampleNew)
                                Features = ExtractFeatures(SampleNew, DPFP.Processing.DataPurpose.Verification)
                                If Not Features Is Nothing Then
                                    Dim result As DPFP.Verification.Verification.Result
                                    result = New DPFP.Verification.Verification.Result()
                                    ' Compare the feature set with our template
                                    Verificator.Verify(Features, Template1, result)
                                    ' A match on the first template adds the row at once; the
                                    ' second template is read only when the first one does not
                                    ' match.
                                    If result.Verified Then
                                        objDtRow = objDtCand.NewRow
                                        objDtRow.Item("ID") = .Item("Id")
                                        objDtRow.Item("Nombre") = .Item("Nombre")
                                        objDtRow.Item("Login") = .Item("Login")
                                        objDtCand.Rows.Add(objDtRow)
                                    Else
                                        ' The query filters only on the first template, so a row
                                        ' with a null second template makes this cast fail. The
                                        ' Catch then ends the whole scan with False and no table
                                        ' added.
                                        Dim Huella2() As Byte = CType(.Item("Huella2_Varbinar"), Byte())
                                        dsHuella2 = New MemoryStream(Huella2)
                                        Template2 = New DPFP.Template(dsHuella2)
                                        Dim result2 As DPFP.Verification.Verification.Result
                                        result2 = New DPFP.Verification.Verification.Result()
                                        Verificator.Verify(Features, Template2, result2)

                                        If result2.Verified Then
                                            objDtRow = objDtCand.NewRow
                                            objDtRow.Item("ID") = .Item("Id")
                                            objDtRow.Item("Nombre") = .Item("Nombre")
                                            objDtRow.Item("Login") = .Item("Login")
                                            objDtCand.Rows.Add(objDtRow)
                                        End If
                                    End If
                                End If
                            End While
                        End If
                    End With
                End Using
                Cmd.Dispose()
                ' _Data must not already hold a table named UsuarioHuella, because a DataSet
                ' rejects a second table with the same name and control would go to the Catch.
                _Data.Tables.Add(objDtCand)
                _MsgError = ""
                ' _Cols is reinitialised only on this success path; when the Catch runs, it keeps
                ' its earlier contents.
                _Cols.Initialize()
            End Using
            Return True
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, "Lista_Usuarios_Huella")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Logs a user in by fingerprint alone. The first user in name order whose first or second
    ''' template matches is loaded into _Cols and checked for being disabled or locked, then for
    ''' password and schedule. True means the scan ran and the result is in _Cols.Mensaje, which
    ''' stays empty when the login is accepted; False only follows an exception.
    ''' </summary>
    Public Function Valida_Usuario_Login_Huella(ByVal pHuella As Byte()) As Boolean
        Try

            Dim Verificator As DPFP.Verification.Verification
            Dim Template1 As DPFP.Template
            Dim Template2 As DPFP.Template

            Dim SampleNew As DPFP.Sample
            Dim Features As DPFP.FeatureSet

            Dim dsHuella1 As MemoryStream
            Dim dsHuella2 As MemoryStream
            Dim dsSampleNew As MemoryStream


            Using Conn As New SqlConnection(_Transaccion.Conexion.StringDeConexion)

                ' Same row filter and name order as the list method, plus the account columns
                ' copied into _Cols on a match. If two users' prints match the capture, the one
                ' first by name wins.
                Dim Cmd As New SqlClient.SqlCommand("Select Usuario_Id,Usuario_Login,Usuario_Password,Rol_Id, Usuario_Nombre, Usuario_Fecha_Exp_Pw, Usuario_Corporativo, Usuario_Email,Usuario_Expira,Usuario_Forzar_Politica_Pw,Usuario_Muestra_Costos,Usuario_Cuenta_Deshabilitada,Usuario_Cuenta_Bloqueada_Hasta,Usuario_Cuenta_Bloqueada,Usuario_Cambiar_Pw_Siguiente_Ingreso,Usuario_Puede_Cambiar_Pw,Usuario_Intento, Usuario_Huella1_Varbinary Huella1_Varbinar, Usuario_Huella2_Varbinary Huella2_Varbinar From dbo.Seg_Usuario  WITH(NOLOCK)  where Usuario_Huella1_Varbinary <> '' Order by Usuario_Nombre Asc", Conn)
                Cmd.Connection.Open()
                Using Reader As SqlClient.SqlDataReader = Cmd.ExecuteReader
                    With Reader
                        If .HasRows Then
                            While .Read()
                                Verificator = New DPFP.Verification.Verification()
                                Dim Huella1() As Byte = CType(.Item("Huella1_Varbinar"), Byte())
                                dsHuella1 = New MemoryStream(Huella1)
                                Template1 = New DPFP.Template(dsHuella1)
                                dsSampleNew = New MemoryStream(pHuella)
                                SampleNew = New DPFP.Sample(dsSampleNew)
                                Features = ExtractFeatures(SampleNew, DPFP.Processing.DataPurpose.Verification)
                                ' When the capture yields no features, no template is compared and
                                ' Mensaje is not touched on that row.
                                If Not Features Is Nothing Then
                                    Dim result As DPFP.Verification.Verification.Result
                                    result = New DPFP.Verification.Verification.Result()
                                    ' Compare the feature set with our template

                                    Verificator.Verify(Features, Template1, result)
                                    If result.Verified Then
                                        ' Every account field is copied into _Cols before any
                                        ' check, so even a refused login leaves the matched user's
                                        ' data there for the caller.
                                        With _Cols
                                            .Usuario_Id = Reader.Item("Usuario_Id")
                                            .Login = Reader.Item("Usuario_Login")
                                            .Rol_Id = Reader.Item("Rol_Id")
                                            .Nombre = Reader.Item("Usuario_Nombre")
                                            .Fecha_Exp_Pw = Reader.Item("Usuario_Fecha_Exp_Pw")
                                            .Corporativo = Reader.Item("Usuario_Corporativo")
                                            .Email = Reader.Item("Usuario_Email")
                                            .Expira = Reader.Item("Usuario_Expira")
                                            .Forzar_Politica_Pw = Reader.Item("Usuario_Forzar_Politica_Pw")
                                            .Cambiar_Pw_Siguiente_Ingreso = Reader.Item("Usuario_Cambiar_Pw_Siguiente_Ingreso")
                                            .Puede_Cambiar_Pw = Reader.Item("Usuario_Puede_Cambiar_Pw")
                                            .Cuenta_Deshabilitada = Reader.Item("Usuario_Cuenta_Deshabilitada")
                                            .Cuenta_Bloqueada = Reader.Item("Usuario_Cuenta_Bloqueada")
                                            .Cuenta_Bloqueada_Hasta = Reader.Item("Usuario_Cuenta_Bloqueada_Hasta")
                                            .Muestra_Costos = Reader.Item("Usuario_Muestra_Costos")
                                            .Mensaje = ""
                                            ' A disabled account stops here, before the lock and
                                            ' password rules. Returning from inside the Using
                                            ' blocks still closes the reader and the connection.
                                            If .Cuenta_Deshabilitada Then
                                                _Cols.Mensaje = "Su Cuenta ha sido deshabilitada.  Comuníquese con el administrador del sistema"
                                                Return True

                                            End If
                                            ' Worked example: a lock until tomorrow compares
                                            ' greater than Now, so the login is refused. A lock
                                            ' until yesterday compares less, so control falls
                                            ' through to the unlock below. And evaluates both
                                            ' sides, so the date is compared even when the account
                                            ' is not locked.
                                            If .Cuenta_Bloqueada And (Date.Compare(.Cuenta_Bloqueada_Hasta, Now()) > 0) Then
                                                _Cols.Mensaje = "Su Cuenta ha sido Bloqueada hasta " + Format(.Cuenta_Bloqueada_Hasta, "dd/MM/yyyy") + ". Comuníquese con el administrador del sistema."
                                                Return True
                                            End If
                                            ' A lock that has ended is lifted, and the failed
                                            ' count below starts again from zero.
                                            If .Cuenta_Bloqueada Then DesBloqueoCuentaXIntenoFallido()

                                            'Aquí validamos el Password ingresado con el password encriptado en la BD
                                            Dim pass As String
                                            pass = Reader.Item("Usuario_Password")
                                            ' TipoValidacion is not filled from the row, so its
                                            ' value is whatever _Cols held before the call. With
                                            ' any value other than Password, no password, attempt
                                            ' or schedule check runs, and the fingerprint match
                                            ' alone is accepted with an empty Mensaje.
                                            If .TipoValidacion = TipoValidacion.Password Then
                                                If Not VerificarClave() Then
                                                    Dim ListParam As Welvavex.Parametros.TParametrosSeguridad
                                                    Dim Intento As Integer
                                                    ListParam = New Welvavex.Parametros.TParametrosSeguridad(_Transaccion.Conexion)
                                                    If ListParam.ListKey() Then
                                                        ' Worked example with a limit of 3: a stored count
                                                        ' of 2 gives 3, which reaches the limit and locks
                                                        ' the account; a stored count of 1 gives 2 and
                                                        ' reports 2 de 3. After an expired lock the stored
                                                        ' count is ignored, and counting starts again at 1.
                                                        Intento = IIf(.Cuenta_Bloqueada, 0, Reader.Item("Usuario_Intento")) + 1
                                                        If ListParam.Col.Bloquear_Cuenta_Intentos_Fallidos Then
                                                            ' The account is locked when the new count reaches
                                                            ' or passes the limit. On that path the count itself
                                                            ' is not written by this method.
                                                            If ListParam.Col.Cantidad_Intentos_Fallidos <= Intento Then
                                                                BloqueoCuentaXIntenoFallido(ListParam.Col.Tiempo_Bloqueo)
                                                                _Cols.Mensaje = "Ha excedido la cantidad máxima de intentos de logueo.  Su cuenta será bloqueada durante los siguientes " + ListParam.Col.Tiempo_Bloqueo.ToString + " minutos."
                                                                Return True
                                                            Else
                                                                _Cols.Mensaje = "El Password indicado es incorrecto, ha utilizado " + CType(Intento, String) + " de " + CType(ListParam.Col.Cantidad_Intentos_Fallidos, String) + " intentos posibles. Si alcanza el total de intentos su cuenta será bloqueada."
                                                                ' The new failed count is saved only on this
                                                                ' below-limit path.
                                                                AumentaIntento(Intento)
                                                                Return True
                                                            End If

                                                        Else
                                                            ' With locking switched off in the security
                                                            ' parameters, the count is neither shown nor saved;
                                                            ' only a plain wrong-password message is returned.
                                                            _Cols.Mensaje = "Password Incorrecto."
                                                            Return True
                                                        End If
                                                    Else
                                                        ' When the security parameters cannot be loaded, the
                                                        ' wrong password is reported as a parameter problem
                                                        ' and no count is saved.
                                                        _Cols.Mensaje = "Problemas al cargar Parametros de Seguridad."
                                                        Return True
                                                    End If

                                                Else
                                                    ' A correct password still has to pass the schedule
                                                    ' check. On success AumentaIntento(0) resets the
                                                    ' failed count; a schedule refusal sets the message
                                                    ' and leaves the count as it was.
                                                    If VerificarHorario() Then
                                                        AumentaIntento(0)
                                                    Else
                                                        _Cols.Mensaje = "El usuario no tiene permiso para ingresar a este horario. Comuníquese con el administrador del sistema."
                                                    End If
                                                End If

                                            End If
                                        End With
                                        ' The first matching user ends the scan, so later rows are
                                        ' never read.
                                        Return True
                                    Else
                                        ' The block below repeats the first-template branch step
                                        ' for step, so a change to one must be made to the other.
                                        ' As in the list method, a null second template makes this
                                        ' cast throw, and the method returns False.
                                        Dim Huella2() As Byte = CType(.Item("Huella2_Varbinar"), Byte())
                                        dsHuella2 = New MemoryStream(Huella2)
                                        Template2 = New DPFP.Template(dsHuella2)
                                        Dim result2 As DPFP.Verification.Verification.Result
                                        result2 = New DPFP.Verification.Verification.Result()
                                        Verificator.Verify(Features, Template2, result2)

                                        If result2.Verified Then
                                            With _Cols
                                                .Usuario_Id = Reader.Item("Usuario_Id")
                                                .Login = Reader.Item("Usuario_Login")
                                                .Rol_Id = Reader.Item("Rol_Id")
                                                .Nombre = Reader.Item("Usuario_Nombre")
                                                .Fecha_Exp_Pw = Reader.Item("Usuario_Fecha_Exp_Pw")
                                                .Corporativo = Reader.Item("Usuario_Corporativo")
                                                .Email = Reader.Item("Usuario_Email")
                                                .Expira = Reader.Item("Usuario_Expira")
                                                .Forzar_Politica_Pw = Reader.Item("Usuario_Forzar_Politica_Pw")
                                                .Cambiar_Pw_Siguiente_Ingreso = Reader.Item("Usuario_Cambiar_Pw_Siguiente_Ingreso")
                                                .Puede_Cambiar_Pw = Reader.Item("Usuario_Puede_Cambiar_Pw")
                                                .Cuenta_Deshabilitada = Reader.Item("Usuario_Cuenta_Deshabilitada")
                                                .Cuenta_Bloqueada = Reader.Item("Usuario_Cuenta_Bloqueada")
                                                .Cuenta_Bloqueada_Hasta = Reader.Item("Usuario_Cuenta_Bloqueada_Hasta")
                                                .Muestra_Costos = Reader.Item("Usuario_Muestra_Costos")
                                                .Mensaje = ""
                                                If .Cuenta_Deshabilitada Then
                                                    _Cols.Mensaje = "Su Cuenta ha sido deshabilitada.  Comuníquese con el administrador del sistema"
                                                    Return True
                                                End If
                                                If .Cuenta_Bloqueada And (Date.Compare(.Cuenta_Bloqueada_Hasta, Now()) > 0) Then
                                                    _Cols.Mensaje = "Su Cuenta ha sido Bloqueada hasta " + Format(.Cuenta_Bloqueada_Hasta, "dd/MM/yyyy") + ". Comuníquese con el administrador del sistema."
                                                    Return True
                                                End If
                                                ' Same expired-lock unlock as in the first-template
                                                ' branch, so the failed count below restarts from 1.
                                                If .Cuenta_Bloqueada Then DesBloqueoCuentaXIntenoFallido()
                                                Dim pass As String
                                                pass = Reader.Item("Usuario_Password")
                                                'Aquí validamos el Password ingresado con el password encriptado en la BD
                                                If .TipoValidacion = TipoValidacion.Password Then
                                                    If Not VerificarClave() Then
                                                        Dim ListParam As Welvavex.Parametros.TParametrosSeguridad
                                                        Dim Intento As Integer
                                                        ListParam = New Welvavex.Parametros.TParametrosSeguridad(_Transaccion.Conexion)
                                                        If ListParam.ListKey() Then
                                                            Intento = IIf(.Cuenta_Bloqueada, 0, Reader.Item("Usuario_Intento")) + 1
                                                            If ListParam.Col.Bloquear_Cuenta_Intentos_Fallidos Then
                                                                If ListParam.Col.Cantidad_Intentos_Fallidos <= Intento Then
                                                                    BloqueoCuentaXIntenoFallido(ListParam.Col.Tiempo_Bloqueo)
                                                                    _Cols.Mensaje = "Ha excedido la cantidad máxima de intentos de logueo.  Su cuenta será bloqueada durante los siguientes " + ListParam.Col.Tiempo_Bloqueo.ToString + " minutos."
                                                                    Return True
                                                                Else
                                                                    _Cols.Mensaje = "El Password indicado es incorrecto, ha utilizado " + CType(Intento, String) + " de " + CType(ListParam.Col.Cantidad_Intentos_Fallidos, String) + " intentos posibles. Si alcanza el total de intentos su cuenta será bloqueada."
                                                                    AumentaIntento(Intento)
                                                                    Return True
                                                                End If
                                                            Else
                                                                _Cols.Mensaje = "Password Incorrecto."
                                                                Return True
                                                            End If
                                                        Else
                                                            _Cols.Mensaje = "Problemas al cargar Parametros de Seguridad."
                                                            Return True
                                                        End If
                                                    Else
                                                        If VerificarHorario() Then
                                                            AumentaIntento(0)
                                                        Else
                                                            _Cols.Mensaje = "El usuario no tiene permiso para ingresar a este horario. Comuníquese con el administrador del sistema."
                                                        End If
                                                    End If
                                                End If
                                            End With
                                            Return True
                                        End If

                                        ' Written for each row where neither template matches. A
                                        ' later matching row overwrites it; if none matches, the
                                        ' caller sees this message with a True return.
                                        _Cols.Mensaje = "La huella escaneada no es válida, intente nuevamente."
                                    End If
                                End If

                            End While
                        End If
                    End With
                End Using
                Cmd.Dispose()
            End Using
            ' Reaching here means no user matched, and _Cols keeps its earlier data. When no row
            ' is read, or no features are extracted, Mensaje also keeps whatever it held before.
            Return True
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, "Lista_Usuarios_Huella")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Employee version of the user list method. It reads dbo.Empleado and adds an EmpleadoHuella
    ''' table with ID, Empleado_Nombre and Empleado_Identificador, the last two filled from the
    ''' aliases Nombre and Login. Its return value and its null second-template rule are those of
    ''' Valida_Usuarios_HuellaVarbinay.
    ''' </summary>
    Public Function Valida_Empleados_HuellaVarbinay(ByVal pHuella As Byte()) As Boolean
        Try

            Dim Verificator As DPFP.Verification.Verification
            Dim Template1 As DPFP.Template
            Dim Template2 As DPFP.Template
            Dim objDtCand As DataTable

            Dim SampleNew As DPFP.Sample
            Dim Features As DPFP.FeatureSet

            Dim dsHuella1 As MemoryStream
            Dim dsHuella2 As MemoryStream
            Dim dsSampleNew As MemoryStream
            Dim objDtRow As DataRow


            objDtCand = New DataTable
            objDtCand = New DataTable("EmpleadoHuella")
            objDtCand.Columns.Add("ID", System.Type.GetType("System.String"))
            objDtCand.Columns.Add("Empleado_Nombre", System.Type.GetType("System.String"))
            objDtCand.Columns.Add("Empleado_Identificador", System.Type.GetType("System.String"))

            Using Conn As New SqlConnection(_Transaccion.Conexion.StringDeConexion)
                Dim Cmd As New SqlClient.SqlCommand("Select Empleado_Id Id, Empleado_Nombre Nombre, Empleado_Identificador Login, Empleado_Huella1_Varbinary Huella1_Varbinar, Empleado_Huella2_Varbinary Huella2_Varbinar From dbo.Empleado  WITH(NOLOCK)  where Empleado_Huella1_Varbinary <> '' Order by Empleado_Nombre Asc", Conn)
                Cmd.Connection.Open()
                Using Reader As SqlClient.SqlDataReader = Cmd.ExecuteReader
                    With Reader
                        If .HasRows Then
                            While .Read()
                                Verificator = New DPFP.Verification.Verification()
                                Dim Huella1() As Byte = CType(.Item("Huella1_Varbinar"), Byte())
                                dsHuella1 = New MemoryStream(Huella1)
                                Template1 = New DPFP.Template(dsHuella1)
                                dsSampleNew = New MemoryStream(pHuella)
                                SampleNew = New DPFP.Sample(dsSampleNew)
                                Features = ExtractFeatures(SampleNew, DPFP.Processing.DataPurpose.Verification)
                                If Not Features Is Nothing Then
                                    Dim result As DPFP.Verification.Verification.Result
                                    result = New DPFP.Verification.Verification.Result()
                                    ' Compare the feature set with our template
                                    Verificator.Verify(Features, Template1, result)
                                    If result.Verified Then
                                        objDtRow = objDtCand.NewRow
                                        objDtRow.Item("ID") = .Item("Id")
                                        objDtRow.Item("Empleado_Nombre") = .Item("Nombre")
                                        objDtRow.Item("Empleado_Identificador") = .Item("Login")
                                        objDtCand.Rows.Add(objDtRow)
                                    Else
                                        Dim Huella2() As Byte = CType(.Item("Huella2_Varbinar"), Byte())
                                        dsHuella2 = New MemoryStream(Huella2)
                                        Template2 = New DPFP.Template(dsHuella2)
                                        Dim result2 As DPFP.Verification.Verification.Result
                                        result2 = New DPFP.Verification.Verification.Result()
                                        Verificator.Verify(Features, Template2, result2)

                                        If result2.Verified Then
                                            objDtRow = objDtCand.NewRow
                                            objDtRow.Item("ID") = .Item("Id")
                                            objDtRow.Item("Empleado_Nombre") = .Item("Nombre")
                                            objDtRow.Item("Empleado_Identificador") = .Item("Login")
                                            objDtCand.Rows.Add(objDtRow)
                                        End If
                                    End If
                                End If
                            End While
                        End If
                    End With
                End Using
                Cmd.Dispose()
                ' A second call without clearing _Data meets the duplicate table name
                ' EmpleadoHuella and ends in the Catch.
                _Data.Tables.Add(objDtCand)
                _MsgError = ""
                _Cols.Initialize()
            End Using
            Return True
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, "Lista_Usuarios_Huella")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
#End Region

#Region "Metodos Privados "
    ''' <summary>
    ''' Turns a capture into a feature set for the given purpose. It gives Nothing unless the
    ''' extractor reports Good feedback, and the fingerprint methods treat Nothing as no match for
    ''' that row.
    ''' </summary>
    Protected Function ExtractFeatures(ByVal Sample As DPFP.Sample, ByVal Purpose As DPFP.Processing.DataPurpose) As DPFP.FeatureSet
        Dim Extractor As New DPFP.Processing.FeatureExtraction   ' Create a feature extraction object
        ' Feedback starts at None and is overwritten by CreateFeatureSet; any result other than
        ' Good discards the features built.
        Dim feedback As DPFP.Capture.CaptureFeedback = DPFP.Capture.CaptureFeedback.None
        Dim features As New DPFP.FeatureSet

        Extractor.CreateFeatureSet(Sample, Purpose, feedback, features)
        If feedback = DPFP.Capture.CaptureFeedback.Good Then
            Return features
        Else
            Return Nothing
        End If
    End Function
#End Region
    ''' <summary>
    ''' Lists roles above a given level, with the users of one company who hold each role, as one
    ''' table added to _Data. Because the user query is left-joined to Seg_Rol, a role with no user
    ''' in that company still appears once with empty user columns, and a role held by several users
    ''' appears once per user.
    ''' </summary>
    Public Function Lista_Con_RolesPorEmpresa(ByVal pNivel_Padre As Integer, ByVal pEmpresa As Integer) As Boolean
        Dim QEmpresaXusuario As TQuery
        Dim QRoles As TQuery
        Dim JoinEmpresaXUsuario As TJoin
        Dim JoinRoles As TJoin
        Try

            QEmpresaXusuario = New TQuery(_Transaccion.Conexion)
            QRoles = New TQuery(_Transaccion.Conexion)

            ' The inner join keeps only users linked to company pEmpresa through
            ' Seg_Empresa_x_Usuario.
            JoinEmpresaXUsuario = New TJoin(TTipoJoin.Inner, "Seg_Empresa_x_Usuario", "C", True)
            JoinEmpresaXUsuario.Where(New TField("C", "Usuario_Id"), OperadoresFiltros.Igual, New TField("B", "Usuario_Id"))

            QEmpresaXusuario.Selected(New TField("B", "Rol_Id"))
            QEmpresaXusuario.Selected(New TField("B", "Usuario_id"))
            QEmpresaXusuario.Selected(New TField("B", "Usuario_Nombre"))
            QEmpresaXusuario.From(New TFrom("Seg_Usuario", "B", True))
            QEmpresaXusuario.From(JoinEmpresaXUsuario)
            QEmpresaXusuario.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpresa))

            ' The user query is opened first and is used as the derived table TMP only on success.
            ' A failure here logs the query error and returns False without setting _MsgError.
            If QEmpresaXusuario.Open Then
                JoinRoles = New TJoin(TTipoJoin.Left, QEmpresaXusuario, "TMP")
                JoinRoles.Where(New TField("tmp", "Rol_Id"), OperadoresFiltros.Igual, New TField("A", "Rol_Id"))

                QRoles.Selected(New TField("A", "Rol_Id"))
                QRoles.Selected(New TField("A", "Rol_Nombre"))
                QRoles.Selected(New TField("tmp", "Usuario_Id"))
                QRoles.Selected(New TField("tmp", "Usuario_Nombre"))
                QRoles.Selected(New TField("A", "Rol_Padre"))
                QRoles.From(New TFrom("Seg_Rol", "A", True))
                QRoles.From(JoinRoles)
                ' Only roles with Rol_Nivel strictly greater than pNivel_Padre are kept: with
                ' pNivel_Padre = 2, a level-2 role is left out and a level-3 role is listed.
                QRoles.Where(New TField("A", "Rol_Nivel"), OperadoresFiltros.Mayor, New TValue(pNivel_Padre))
                ' Ordering by parent, then role, then user keeps each role's users together and
                ' groups sibling roles under their parent.
                QRoles.OrdenBy("A", "Rol_Padre", TipoOrden.Ascendente)
                QRoles.OrdenBy("A", "Rol_Id", TipoOrden.Ascendente)
                QRoles.OrdenBy("tmp", "Usuario_Id", TipoOrden.Ascendente)

                If QRoles.Open Then
                    _Data.Tables.Add(QRoles.Data)
                    Return True

                Else
                    Metodos.Save_Msg(Me, QRoles.MSG_Error, "Lista_Con_Roles")
                    Return False
                End If


            Else
                Metodos.Save_Msg(Me, QEmpresaXusuario.MSG_Error, "Lista_Con_Roles")
                Return False
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Loads the Id, Nombre and Email of the user with the given login into _Cols. An unknown login
    ''' still returns True, marked by _Eof, the Usuario NO Existe message and No hay datos in
    ''' _MsgError. False means the query failed or threw.
    ''' </summary>
    Public Function Usuario_Login(ByVal pNombreUsuario As String) As Boolean
        Dim QUsuario As TQuery
        Try
            QUsuario = New TQuery(_Transaccion.Conexion)
            QUsuario.Selected(New TField("U", "Usuario_Id", "Id"))
            QUsuario.Selected(New TField("U", "Usuario_Nombre", "Nombre"))
            QUsuario.Selected(New TField("U", "Usuario_Email", "Correo"))

            QUsuario.From(New TFrom("Seg_Usuario", "U", True))
            QUsuario.Where(New TField("Usuario_Login"), OperadoresFiltros.Igual, New TValue(pNombreUsuario))

            If QUsuario.Open Then
                ' If several users share the login, only the first row is used; _Eof is not
                ' changed on this found path.
                If QUsuario.Data.Rows.Count > 0 Then
                    _Cols.Usuario_Id = CType(QUsuario.Data.Rows(0).Item("Id"), Integer)
                    _Cols.Nombre = CType(QUsuario.Data.Rows(0).Item("Nombre"), String)
                    ' CType on a null column throws, so a user with no email ends in the Catch and
                    ' the method returns False.
                    _Cols.Email = CType(QUsuario.Data.Rows(0).Item("Correo"), String)

                    Return True
                Else
                    _Cols.Mensaje = ""
                    _Cols.Mensaje = "Usuario NO Existe"
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return True
                End If
            Else
                _MsgError = QUsuario.MSG_Error
                Metodos.Save_Msg(Me, QUsuario.MSG_Error, "Usuario_Login")
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Metodos.Save_Msg(Me, ex.Message, "Usuario_Login")
            Return False
        End Try

    End Function
End Class
End Namespace
