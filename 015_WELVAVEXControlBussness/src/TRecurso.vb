' Exposes resource operations as a flat set of functions. Each one takes a connection string,
' checks it through the inherited ValidarConexion, and builds one data object from the RECURSOS
' namespace on the shared _Transaccion.Conexion. It then loads the request into that object's Col
' or Col_Detalle record, runs a single operation, and closes the connection in Finally. Results
' come back in three shapes: write functions return an empty string or error text, key lookups
' return the filled record or Nothing, and list functions return a DataSet that is either real
' data or one built by GenereDSError. The Nivel1, Nivel2, Nivel3 and Recurso list functions take
' progressively longer key chains. The later regions handle use records, log entries, their
' observation details and the files attached to those details.
Imports WELVAVEX.AccesoTablas

''' <summary>
''' Declares no fields of its own, so all shared state lives in TControlBusiness. Every public
''' function validates and then closes the inherited connection, which keeps calls independent of
''' one another.
''' </summary>
Public Class TRecurso
    Inherits TControlBusiness

    ''' <summary>
    ''' Hands the GalvoVel.Recurso value to the base constructor; ValidarConexion, _Transaccion and
    ''' GenereDSError, used throughout, come from that base class.
    ''' </summary>
    Public Sub New()
        MyBase.New(WELVAVEX.AccesoDatos.GalvoVel.Recurso)
    End Sub

    '------------------------------------------------------------------------------------------------
#Region "Recurso_Nivel1"
    ''' <summary>
    ''' Inserts a first-level record and returns an empty string when Insert succeeds. It returns
    ''' MSG_Error when Insert reports False, "Conexion invalid!" when validation fails, or the
    ''' exception message if anything throws, so callers treat any non-empty result as failure.
    ''' </summary>
    Public Function Nivel1_Insert(ByVal pConexion As String, ByVal pDatos As TRegRecursoNivel1) As String
        Dim vResultado As String = ""
        Try
            'Valida que este conectado al servidor
            If ValidarConexion(pConexion) Then
                ' The data object is bound to _Transaccion.Conexion, which is closed in Finally,
                ' so it is only usable inside this call and must not be kept around.
                Dim vObjeto As New RECURSOS.TRecursoNivel1(_Transaccion.Conexion)
                ' Replacing Col wholesale means every field of pDatos, key and data alike, is what
                ' Insert sees, so the caller must fill the full record.
                vObjeto.Col = pDatos
                ' Only a False result sets the message; a True result leaves vResultado empty, and
                ' that empty string is the success signal.
                If vObjeto.Insert = False Then vResultado = vObjeto.MSG_Error
            Else
                ' This literal is the only error text the class writes itself; every other message
                ' comes from MSG_Error or from an exception.
                vResultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            ' Exceptions are turned into their message text rather than rethrown, so a data-layer
            ' failure reaches the caller as the same kind of string as a validation error.
            vResultado = ex.Message
        Finally
            ' Runs on every exit path, including a failed validation and a caught exception, so
            ' the shared connection is not left open between calls.
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' Same result contract as Nivel1_Insert, with Modify called on the full record taken from
    ''' pDatos.
    ''' </summary>
    Public Function Nivel1_Update(ByVal pConexion As String, ByVal pDatos As TRegRecursoNivel1) As String
        Dim vResultado As String = ""
        Try
            'Valida que este conectado al servidor
            If ValidarConexion(pConexion) Then
                Dim vObjeto As New RECURSOS.TRecursoNivel1(_Transaccion.Conexion)
                vObjeto.Col = pDatos
                If vObjeto.Modify = False Then vResultado = vObjeto.MSG_Error
            Else
                vResultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' Deletes by the composite key of Emp_id and Nivel1_id, and returns an empty string on
    ''' success.
    ''' </summary>
    Public Function Nivel1_Delete(ByVal pConexion As String, ByVal pEmp_id As Integer, pNivel1_id As Integer) As String
        Dim vResultado As String = ""
        Try
            'Valida que este conectado al servidor
            If ValidarConexion(pConexion) Then
                Dim vObjeto As New RECURSOS.TRecursoNivel1(_Transaccion.Conexion)
                ' Fields are written onto the Col the data object already holds instead of
                ' replacing it, so all other fields keep whatever the data object gave them.
                vObjeto.Col.Emp_id = pEmp_id
                vObjeto.Col.Nivel1_id = pNivel1_id
                If vObjeto.Remove = False Then vResultado = vObjeto.MSG_Error
            Else
                vResultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' Returns the filled record when ListKey reports True and Nothing otherwise. An invalid
    ''' connection and an exception also yield Nothing, so a caller cannot tell a missing row from a
    ''' failure.
    ''' </summary>
    Public Function Nivel1_ListKey(ByVal pConexion As String, ByVal pEmp_id As Integer, pNivel1_id As Integer) As TRegRecursoNivel1
        Dim vResultado As TRegRecursoNivel1 = Nothing
        Try
            'Valida que este conectado al servidor
            If ValidarConexion(pConexion) Then
                Dim vObjeto As New RECURSOS.TRecursoNivel1(_Transaccion.Conexion)
                vObjeto.Col.Emp_id = pEmp_id
                vObjeto.Col.Nivel1_id = pNivel1_id
                ' The returned record is the data object's own Col after ListKey has loaded it,
                ' keyed by the two ids set above.
                If vObjeto.ListKey = True Then vResultado = vObjeto.Col
            End If
        Catch ex As Exception
            vResultado = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' Generic filtered listing: the ParamFilter goes straight to List. On each failure path the
    ''' result is built by GenereDSError rather than left at its initial Nothing.
    ''' </summary>
    Public Function Nivel1_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As System.Data.DataSet
        Dim vResultado As System.Data.DataSet = Nothing
        Try
            'Valida que este conectado al servidor
            If ValidarConexion(pConexion) Then
                Dim vObjeto As New RECURSOS.TRecursoNivel1(_Transaccion.Conexion)
                If vObjeto.List(pParam) = True Then
                    vResultado = vObjeto.Data
                Else
                    ' Errors travel inside a DataSet so every list function has one return type;
                    ' callers must inspect it to tell an error set from real data.
                    vResultado = GenereDSError(vObjeto.MSG_Error)
                End If
            Else
                vResultado = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            ' Exceptions raised in the Try block are wrapped the same way, so they reach the
            ' caller as an error DataSet instead of propagating.
            vResultado = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' First step of the level chain: lists the first-level entries for one Emp_id; for example,
    ''' pEmp_Id 3 returns whatever Lista yields for Emp_id 3.
    ''' </summary>
    Public Function Nivel1_Lista(ByVal pConexion As String, ByVal pEmp_Id As Integer) As System.Data.DataSet
        Dim vResultado As System.Data.DataSet = Nothing
        Try
            'Valida que este conectado al servidor
            If ValidarConexion(pConexion) Then
                Dim vObjeto As New RECURSOS.TRecursoNivel1(_Transaccion.Conexion)
                ' Only Emp_id is set; any other fields of the fresh Col stay as the data object
                ' created them.
                vObjeto.Col.Emp_id = pEmp_Id
                If vObjeto.Lista = True Then
                    vResultado = vObjeto.Data
                Else
                    vResultado = GenereDSError(vObjeto.MSG_Error)
                End If
            Else
                vResultado = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            vResultado = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' Second step: filters TRecursoNivel2 by Emp_id plus a Nivel1 id, narrowing by one more key
    ''' than Nivel1_Lista.
    ''' </summary>
    Public Function Nivel2_Lista(ByVal pConexion As String, ByVal pEmp_Id As Integer, pNivel1_Id As Integer) As System.Data.DataSet
        Dim vResultado As System.Data.DataSet = Nothing
        Try
            'Valida que este conectado al servidor
            If ValidarConexion(pConexion) Then
                Dim vObjeto As New RECURSOS.TRecursoNivel2(_Transaccion.Conexion)
                vObjeto.Col.Emp_id = pEmp_Id
                vObjeto.Col.Nivel1_id = pNivel1_Id
                If vObjeto.Lista = True Then
                    vResultado = vObjeto.Data
                Else
                    vResultado = GenereDSError(vObjeto.MSG_Error)
                End If
            Else
                vResultado = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            vResultado = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' Third step: for example, Emp 1, Nivel1 2 and Nivel2 5 set exactly those three fields on the
    ''' TRecursoNivel3 record before Lista runs.
    ''' </summary>
    Public Function Nivel3_Lista(ByVal pConexion As String, ByVal pEmp_Id As Integer, pNivel1_Id As Integer, pNivel2_Id As Integer) As System.Data.DataSet
        Dim vResultado As System.Data.DataSet = Nothing
        Try
            'Valida que este conectado al servidor
            If ValidarConexion(pConexion) Then
                Dim vObjeto As New RECURSOS.TRecursoNivel3(_Transaccion.Conexion)
                vObjeto.Col.Emp_id = pEmp_Id
                vObjeto.Col.Nivel1_id = pNivel1_Id
                vObjeto.Col.Nivel2_id = pNivel2_Id
                If vObjeto.Lista = True Then
                    vResultado = vObjeto.Data
                Else
                    vResultado = GenereDSError(vObjeto.MSG_Error)
                End If
            Else
                vResultado = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            vResultado = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function
#End Region
    '------------------------------------------------------------------------------------------------
#Region "Recurso"
    ''' <summary>
    ''' Lists resources under a four-part key: Emp_id and the three level ids all go into the
    ''' TRecurso record that Lista reads.
    ''' </summary>
    Public Function Recurso_Lista(ByVal pConexion As String, ByVal pEmp_Id As Integer, pNivel1_Id As Integer, pNivel2_Id As Integer, pNivel3_Id As Integer) As System.Data.DataSet
        Dim vResultado As System.Data.DataSet = Nothing
        Try
            'Valida que este conectado al servidor
            If ValidarConexion(pConexion) Then
                Dim vObjeto As New RECURSOS.TRecurso(_Transaccion.Conexion)
                vObjeto.Col.Emp_id = pEmp_Id
                vObjeto.Col.Nivel1_id = pNivel1_Id
                vObjeto.Col.Nivel2_id = pNivel2_Id
                vObjeto.Col.Nivel3_id = pNivel3_Id
                If vObjeto.Lista = True Then
                    vResultado = vObjeto.Data
                Else
                    vResultado = GenereDSError(vObjeto.MSG_Error)
                End If
            Else
                vResultado = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            vResultado = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' Loads one resource by Emp_id and Recurso_id. The result comes from Col_Consulta, a record
    ''' type separate from Col, and is Nothing for not found, invalid connection or exception alike.
    ''' </summary>
    Public Function Recurso_Consultar(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pRecurso_Id As Integer) As TRegConsultarRecurso
        Dim vResultado As TRegConsultarRecurso = Nothing
        Try
            'Valida que este conectado al servidor
            If ValidarConexion(pConexion) Then
                Dim vObjeto As New RECURSOS.TRecurso(_Transaccion.Conexion)
                vObjeto.Col.Emp_id = pEmp_Id
                vObjeto.Col.Recurso_id = pRecurso_Id
                ' Only a True result copies Col_Consulta out; otherwise the initial Nothing is
                ' returned and no error text is exposed.
                If vObjeto.Consultar_Recurso() Then
                    vResultado = vObjeto.Col_Consulta
                End If
            End If
        Catch ex As Exception
            vResultado = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' Passes the whole TRegRecurso to Recurso_Solicitar, following the same empty-on-success
    ''' string contract as the other write functions.
    ''' </summary>
    Public Function Recurso_Solicitar(ByVal pConexion As String, pRecurso As TRegRecurso) As String
        Dim vResultado As String = ""
        Try
            'Valida que este conectado al servidor
            If ValidarConexion(pConexion) Then
                Dim vObjeto As New RECURSOS.TRecurso(_Transaccion.Conexion)
                vObjeto.Col = pRecurso
                If vObjeto.Recurso_Solicitar() = False Then vResultado = vObjeto.MSG_Error
            Else
                vResultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' Pendiente, Autorizar and Denegar share one shape: the full resource record goes into Col,
    ''' and pBitacora_Id is passed to the matching TRecurso method. Only the method called differs.
    ''' </summary>
    Public Function Recurso_Pendiente(ByVal pConexion As String, pRecurso As TRegRecurso, pBitacora_Id As Integer) As String
        Dim vResultado As String = ""
        Try
            'Valida que este conectado al servidor
            If ValidarConexion(pConexion) Then
                Dim vObjeto As New RECURSOS.TRecurso(_Transaccion.Conexion)
                vObjeto.Col = pRecurso
                If vObjeto.Recurso_Pendiente(pBitacora_Id) = False Then vResultado = vObjeto.MSG_Error
            Else
                vResultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' Same flow as Recurso_Pendiente, calling Recurso_Autorizar with the given log id.
    ''' </summary>
    Public Function Recurso_Autorizar(ByVal pConexion As String, pRecurso As TRegRecurso, pBitacora_Id As Integer) As String
        Dim vResultado As String = ""
        Try
            'Valida que este conectado al servidor
            If ValidarConexion(pConexion) Then
                Dim vObjeto As New RECURSOS.TRecurso(_Transaccion.Conexion)
                vObjeto.Col = pRecurso
                If vObjeto.Recurso_Autorizar(pBitacora_Id) = False Then vResultado = vObjeto.MSG_Error
            Else
                vResultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' Same flow as Recurso_Pendiente, calling Recurso_Denegar with the given log id.
    ''' </summary>
    Public Function Recurso_Denegar(ByVal pConexion As String, pRecurso As TRegRecurso, ByVal pBitacora_Id As Integer) As String
        Dim vResultado As String = ""
        Try
            'Valida que este conectado al servidor
            If ValidarConexion(pConexion) Then
                Dim vObjeto As New RECURSOS.TRecurso(_Transaccion.Conexion)
                vObjeto.Col = pRecurso
                If vObjeto.Recurso_Denegar(pBitacora_Id) = False Then vResultado = vObjeto.MSG_Error
            Else
                vResultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' Like the other state functions, but it also forwards pCambiar_Version unchanged to
    ''' Recurso_Devolver; this layer attaches no logic to the flag.
    ''' </summary>
    Public Function Recurso_Devolver(ByVal pConexion As String, pRecurso As TRegRecurso, ByVal pBitacora_Id As Integer, ByVal pCambiar_Version As Boolean) As String
        Dim vResultado As String = ""
        Try
            'Valida que este conectado al servidor
            If ValidarConexion(pConexion) Then
                Dim vObjeto As New RECURSOS.TRecurso(_Transaccion.Conexion)
                vObjeto.Col = pRecurso
                If vObjeto.Recurso_Devolver(pBitacora_Id, pCambiar_Version) = False Then vResultado = vObjeto.MSG_Error
            Else
                vResultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' Sets only Usuario_id_Actual before Registrar_Primer_Ingreso, so no resource key reaches the
    ''' operation, just the user id.
    ''' </summary>
    Public Function Recurso_Usuario_Registrar_Ingreso(ByVal pConexion As String, pUsuario_Id As Integer) As String
        Dim vResultado As String = ""
        Try
            'Valida que este conectado al servidor
            If ValidarConexion(pConexion) Then
                Dim vObjeto As New RECURSOS.TRecurso(_Transaccion.Conexion)
                vObjeto.Col.Usuario_id_Actual = pUsuario_Id
                If vObjeto.Registrar_Primer_Ingreso = False Then vResultado = vObjeto.MSG_Error
            Else
                vResultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function
#End Region
    '------------------------------------------------------------------------------------------------
#Region "Recurso_Uso"
    ''' <summary>
    ''' Use records follow the Nivel1_Insert contract, but they are keyed by a single Uso_id rather
    ''' than a composite key.
    ''' </summary>
    Public Function Recurso_Uso_Insert(ByVal pConexion As String, ByVal pDatos As TRegRecursoUso) As String
        Dim vResultado As String = ""
        Try
            'Valida que este conectado al servidor
            If ValidarConexion(pConexion) Then
                Dim vObjeto As New RECURSOS.TRecursoUso(_Transaccion.Conexion)
                vObjeto.Col = pDatos
                If vObjeto.Insert = False Then vResultado = vObjeto.MSG_Error
            Else
                vResultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' Calls Modify on the full use record from pDatos; returns an empty string on success.
    ''' </summary>
    Public Function Recurso_Uso_Update(ByVal pConexion As String, ByVal pDatos As TRegRecursoUso) As String
        Dim vResultado As String = ""
        Try
            'Valida que este conectado al servidor
            If ValidarConexion(pConexion) Then
                Dim vObjeto As New RECURSOS.TRecursoUso(_Transaccion.Conexion)
                vObjeto.Col = pDatos
                If vObjeto.Modify = False Then vResultado = vObjeto.MSG_Error
            Else
                vResultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' Deletes one use record identified only by Uso_id.
    ''' </summary>
    Public Function Recurso_Uso_Delete(ByVal pConexion As String, ByVal pUso_id As Integer) As String
        Dim vResultado As String = ""
        Try
            'Valida que este conectado al servidor
            If ValidarConexion(pConexion) Then
                Dim vObjeto As New RECURSOS.TRecursoUso(_Transaccion.Conexion)
                vObjeto.Col.Uso_id = pUso_id
                If vObjeto.Remove = False Then vResultado = vObjeto.MSG_Error
            Else
                vResultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' Looks up by Uso_id; Nothing covers not found, invalid connection and exception.
    ''' </summary>
    Public Function Recurso_Uso_ListKey(ByVal pConexion As String, ByVal pUso_id As Integer) As TRegRecursoUso
        Dim vResultado As TRegRecursoUso = Nothing
        Try
            'Valida que este conectado al servidor
            If ValidarConexion(pConexion) Then
                Dim vObjeto As New RECURSOS.TRecursoUso(_Transaccion.Conexion)
                vObjeto.Col.Uso_id = pUso_id
                If vObjeto.ListKey = True Then vResultado = vObjeto.Col
            End If
        Catch ex As Exception
            vResultado = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' Filtered listing of use records, with the same GenereDSError wrapping as Nivel1_List.
    ''' </summary>
    Public Function Recurso_Uso_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As System.Data.DataSet
        Dim vResultado As System.Data.DataSet = Nothing
        Try
            'Valida que este conectado al servidor
            If ValidarConexion(pConexion) Then
                Dim vObjeto As New RECURSOS.TRecursoUso(_Transaccion.Conexion)
                If vObjeto.List(pParam) = True Then
                    vResultado = vObjeto.Data
                Else
                    vResultado = GenereDSError(vObjeto.MSG_Error)
                End If
            Else
                vResultado = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            vResultado = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function
#End Region
    '------------------------------------------------------------------------------------------------
#Region "Recurso Bitacora"
    ''' <summary>
    ''' Log entries are keyed by a Long Consecutivo_id, unlike the Integer keys of the level and use
    ''' functions; same insert string contract.
    ''' </summary>
    Public Function Recurso_Bitacora_Insert(ByVal pConexion As String, ByVal pDatos As TRegRecursoBitacora) As String
        Dim vResultado As String = ""
        Try
            'Valida que este conectado al servidor
            If ValidarConexion(pConexion) Then
                Dim vObjeto As New RECURSOS.TRecursoBitacora(_Transaccion.Conexion)
                vObjeto.Col = pDatos
                If vObjeto.Insert = False Then vResultado = vObjeto.MSG_Error
            Else
                vResultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' Calls Modify on the full log record; returns an empty string on success.
    ''' </summary>
    Public Function Recurso_Bitacora_Update(ByVal pConexion As String, ByVal pDatos As TRegRecursoBitacora) As String
        Dim vResultado As String = ""
        Try
            'Valida que este conectado al servidor
            If ValidarConexion(pConexion) Then
                Dim vObjeto As New RECURSOS.TRecursoBitacora(_Transaccion.Conexion)
                vObjeto.Col = pDatos
                If vObjeto.Modify = False Then vResultado = vObjeto.MSG_Error
            Else
                vResultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' Removes a log entry by its Long Consecutivo_id alone.
    ''' </summary>
    Public Function Recurso_Bitacora_Delete(ByVal pConexion As String, ByVal pConsecutivo_id As Long) As String
        Dim vResultado As String = ""
        Try
            'Valida que este conectado al servidor
            If ValidarConexion(pConexion) Then
                Dim vObjeto As New RECURSOS.TRecursoBitacora(_Transaccion.Conexion)
                vObjeto.Col.Consecutivo_id = pConsecutivo_id
                If vObjeto.Remove = False Then vResultado = vObjeto.MSG_Error
            Else
                vResultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' Returns the loaded log record, or Nothing on not found, invalid connection or exception.
    ''' </summary>
    Public Function Recurso_Bitacora_ListKey(ByVal pConexion As String, ByVal pConsecutivo_id As Long) As TRegRecursoBitacora
        Dim vResultado As TRegRecursoBitacora = Nothing
        Try
            'Valida que este conectado al servidor
            If ValidarConexion(pConexion) Then
                Dim vObjeto As New RECURSOS.TRecursoBitacora(_Transaccion.Conexion)
                vObjeto.Col.Consecutivo_id = pConsecutivo_id
                If vObjeto.ListKey = True Then vResultado = vObjeto.Col
            End If
        Catch ex As Exception
            vResultado = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' Filtered log listing; failures come back wrapped by GenereDSError.
    ''' </summary>
    Public Function Recurso_Bitacora_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As System.Data.DataSet
        Dim vResultado As System.Data.DataSet = Nothing
        Try
            'Valida que este conectado al servidor
            If ValidarConexion(pConexion) Then
                Dim vObjeto As New RECURSOS.TRecursoBitacora(_Transaccion.Conexion)
                If vObjeto.List(pParam) = True Then
                    vResultado = vObjeto.Data
                Else
                    vResultado = GenereDSError(vObjeto.MSG_Error)
                End If
            Else
                vResultado = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            vResultado = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

#End Region
    '------------------------------------------------------------------------------------------------
#Region "Recurso Bitacora_Detalle"
    ''' <summary>
    ''' Observations live on Col_Detalle of the same TRecursoBitacora class rather than in a class
    ''' of their own. This insert's success result is not empty but an ID prefix followed by the new
    ''' Detalle_id.
    ''' </summary>
    Public Function Recurso_Bitacora_Detalle_Insert(ByVal pConexion As String, ByVal pDatos As TRegBitacoraObservacion) As String
        Dim vResultado As String = ""
        Try
            'Valida que este conectado al servidor
            If ValidarConexion(pConexion) Then
                Dim vObjeto As New RECURSOS.TRecursoBitacora(_Transaccion.Conexion)
                vObjeto.Col_Detalle = pDatos
                If vObjeto.Insert_Observacion = False Then
                    vResultado = vObjeto.MSG_Error
                Else
                    ' Reads Detalle_id back from Col_Detalle after Insert_Observacion, so a new
                    ' detail 12 yields "ID:12". Callers must test for the ID: prefix, because an
                    ' error message is also a non-empty string.
                    vResultado = "ID:" & vObjeto.Col_Detalle.Detalle_id
                End If
            Else
                vResultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' Updates an observation; unlike its insert, success here returns an empty string.
    ''' </summary>
    Public Function Recurso_Bitacora_Detalle_Update(ByVal pConexion As String, ByVal pDatos As TRegBitacoraObservacion) As String
        Dim vResultado As String = ""
        Try
            'Valida que este conectado al servidor
            If ValidarConexion(pConexion) Then
                Dim vObjeto As New RECURSOS.TRecursoBitacora(_Transaccion.Conexion)
                vObjeto.Col_Detalle = pDatos
                If vObjeto.Modify_Observacion = False Then vResultado = vObjeto.MSG_Error
            Else
                vResultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' The observation key is the pair of Consecutivo_id, the same key name the log entries use,
    ''' and Detalle_id.
    ''' </summary>
    Public Function Recurso_Bitacora_Detalle_Delete(ByVal pConexion As String, ByVal pConsecutivo_id As Long, pDetalle_id As Integer) As String
        Dim vResultado As String = ""
        Try
            'Valida que este conectado al servidor
            If ValidarConexion(pConexion) Then
                Dim vObjeto As New RECURSOS.TRecursoBitacora(_Transaccion.Conexion)
                vObjeto.Col_Detalle.Consecutivo_id = pConsecutivo_id
                vObjeto.Col_Detalle.Detalle_id = pDetalle_id
                If vObjeto.Remove_Observacion = False Then vResultado = vObjeto.MSG_Error
            Else
                vResultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' Looks up one observation by that pair and returns the loaded Col_Detalle, or Nothing.
    ''' </summary>
    Public Function Recurso_Bitacora_Detalle_ListKey(ByVal pConexion As String, ByVal pConsecutivo_id As Long, pDetalle_id As Integer) As TRegBitacoraObservacion
        Dim vResultado As TRegBitacoraObservacion = Nothing
        Try
            'Valida que este conectado al servidor
            If ValidarConexion(pConexion) Then
                Dim vObjeto As New RECURSOS.TRecursoBitacora(_Transaccion.Conexion)
                vObjeto.Col_Detalle.Consecutivo_id = pConsecutivo_id
                vObjeto.Col_Detalle.Detalle_id = pDetalle_id
                If vObjeto.ListKey_Observacion = True Then vResultado = vObjeto.Col_Detalle
            End If
        Catch ex As Exception
            vResultado = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' Lists the observations filed under one log entry.
    ''' </summary>
    Public Function Recurso_Bitacora_Detalle_List(ByVal pConexion As String, ByVal pBitacora_Id As Integer) As System.Data.DataSet
        Dim vResultado As System.Data.DataSet = Nothing
        Try
            'Valida que este conectado al servidor
            If ValidarConexion(pConexion) Then
                Dim vObjeto As New RECURSOS.TRecursoBitacora(_Transaccion.Conexion)
                ' The Integer pBitacora_Id widens into the Long Consecutivo_id used as the filter,
                ' so 45 becomes 45L.
                vObjeto.Col_Detalle.Consecutivo_id = pBitacora_Id
                If vObjeto.List_Observacion = True Then
                    vResultado = vObjeto.Data
                Else
                    vResultado = GenereDSError(vObjeto.MSG_Error)
                End If
            Else
                vResultado = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            vResultado = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function
#End Region
    '------------------------------------------------------------------------------------------------

    Public Function Recurso_Bitacora_Detalle_Archivo_Insert(ByVal pConexion As String, ByVal pDatos As TRegRecursoBitacoraArchivo) As String
        ' File attachments use their own TRecursoBitacoraArchivo class, keyed by log id, detail id
        ' and file id. On success the result packs the new Archivo_id and Nombre_Almacenado into
        ' one string.
        Dim vResultado As String = ""
        Try
            'Valida que este conectado al servidor
            If ValidarConexion(pConexion) Then
                Dim vObjeto As New RECURSOS.TRecursoBitacoraArchivo(_Transaccion.Conexion)
                vObjeto.Col = pDatos
                If vObjeto.Insert = False Then
                    vResultado = vObjeto.MSG_Error
                Else
                    ' Both values are read from Col after Insert, so Archivo_id 7 with stored name
                    ' abc.pdf gives "ID:7|abc.pdf", which callers split after the ID: prefix.
                    vResultado = "ID:" & vObjeto.Col.Archivo_id & "|" & vObjeto.Col.Nombre_Almacenado
                End If
            Else
                vResultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' Updates an attachment record; success returns an empty string, not the ID form the insert
    ''' uses.
    ''' </summary>
    Public Function Recurso_Bitacora_Detalle_Archivo_Update(ByVal pConexion As String, ByVal pDatos As TRegRecursoBitacoraArchivo) As String
        Dim vResultado As String = ""
        Try
            'Valida que este conectado al servidor
            If ValidarConexion(pConexion) Then
                Dim vObjeto As New RECURSOS.TRecursoBitacoraArchivo(_Transaccion.Conexion)
                vObjeto.Col = pDatos
                If vObjeto.Modify = False Then
                    vResultado = vObjeto.MSG_Error
                End If
            Else
                vResultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' Removal is driven by the three key fields set on Col: Consecutivo_id, Detalle_id and
    ''' Archivo_id.
    ''' </summary>
    Public Function Recurso_Bitacora_Detalle_Archivo_Delete(ByVal pConexion As String, ByVal pConsecutivo_id As Long, pDetalle_id As Integer, pArchivo_id As Integer) As String
        Dim vResultado As String = ""
        Try
            'Valida que este conectado al servidor
            If ValidarConexion(pConexion) Then
                Dim vObjeto As New RECURSOS.TRecursoBitacoraArchivo(_Transaccion.Conexion)
                vObjeto.Col.Consecutivo_id = pConsecutivo_id
                vObjeto.Col.Detalle_id = pDetalle_id
                vObjeto.Col.Archivo_id = pArchivo_id
                If vObjeto.Remove = False Then vResultado = vObjeto.MSG_Error
            Else
                vResultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' Returns the attachment record for the three-part key, or Nothing on not found, invalid
    ''' connection or exception.
    ''' </summary>
    Public Function Recurso_Bitacora_Detalle_Archivo_ListKey(ByVal pConexion As String, ByVal pConsecutivo_id As Long, pDetalle_id As Integer, pArchivo_id As Integer) As TRegRecursoBitacoraArchivo
        Dim vResultado As TRegRecursoBitacoraArchivo = Nothing
        Try
            'Valida que este conectado al servidor
            If ValidarConexion(pConexion) Then
                Dim vObjeto As New RECURSOS.TRecursoBitacoraArchivo(_Transaccion.Conexion)
                vObjeto.Col.Consecutivo_id = pConsecutivo_id
                vObjeto.Col.Detalle_id = pDetalle_id
                vObjeto.Col.Archivo_id = pArchivo_id
                If vObjeto.ListKey = True Then vResultado = vObjeto.Col
            End If
        Catch ex As Exception
            vResultado = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' Filtered attachment listing through ParamFilter, with GenereDSError wrapping any failure
    ''' into the returned DataSet.
    ''' </summary>
    Public Function Recurso_Bitacora_Detalle_Archivo_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As System.Data.DataSet
        Dim vResultado As System.Data.DataSet = Nothing
        Try
            'Valida que este conectado al servidor
            If ValidarConexion(pConexion) Then
                Dim vObjeto As New RECURSOS.TRecursoBitacoraArchivo(_Transaccion.Conexion)
                If vObjeto.List(pParam) = True Then
                    vResultado = vObjeto.Data
                Else
                    vResultado = GenereDSError(vObjeto.MSG_Error)
                End If
            Else
                vResultado = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            vResultado = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

End Class
