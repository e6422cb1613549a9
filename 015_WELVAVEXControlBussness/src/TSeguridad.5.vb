' Exposes business-layer entry points over the security tables: schedules, schedule details,
' user-schedule links, password history, the option-validation log, per-user menu permission and
' temporary records, and module version and updater data. Each entry point builds one
' WELVAVEX.Seguridad control object on _Transaccion.Conexion, loads a record or key into its Col,
' calls one operation and turns the Boolean outcome into error text, a record, a Boolean or a
' DataSet. Most methods first check the connection string with ValidarConexion, but several
' Seg_Modulo methods use the held connection directly. Every method closes _Transaccion.Conexion
' before returning, so each call stands alone.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Parametros

Partial Public Class TSeguridad : Inherits WELVAVEX.ControlBussness.TControlBusiness

    ''' <summary>
    ''' Inserts one schedule from pDatos. On success it answers "ID:" followed by Col.Horario_Id as
    ''' read after Insert, so a Horario_Id of 42 gives "ID:42". On failure it answers MSG_Error, and
    ''' on a rejected connection string it answers a fixed text. Callers tell success apart by the
    ''' "ID:" prefix, not by an empty result.
    ''' </summary>
    Public Function Seg_Horario_Insert(ByVal pConexion As String,
                                  ByVal pDatos As WELVAVEX.AccesoTablas.TRegSegHorario) As String
        Dim X_Msg = ""

        ' The control object is only built inside this branch, so the table is never touched when
        ' ValidarConexion rejects pConexion.
        If Me.ValidarConexion(pConexion) Then
            ' The control shares the connection held by _Transaccion, so it works on the same
            ' connection that ValidarConexion has just checked.
            Dim Ctrl = New WELVAVEX.Seguridad.TSegHorario(_Transaccion.Conexion)
            Ctrl.Col = pDatos

            ' Insert reports only True or False; the reason for a failure is read afterwards from
            ' MSG_Error on the same control.
            If Not Ctrl.Insert() Then
                X_Msg = Ctrl.MSG_Error
            Else
                ' Col is read after Insert returns, so the id reported is the value on the record
                ' at that point, not necessarily the one passed in pDatos.
                X_Msg = "ID:" & CType(Ctrl.Col.Horario_Id, String)
            End If
        Else
            X_Msg = "Conexion invalid!"
        End If
        ' Close runs after both branches, including the rejected-connection one, so the next call
        ' always starts from a closed connection.
        _Transaccion.Conexion.Close()

        Seg_Horario_Insert = X_Msg
    End Function
    ''' <summary>
    ''' Updates one schedule. Unlike the insert, success is an empty string, and only a failure or a
    ''' rejected connection produces text.
    ''' </summary>
    Public Function Seg_Horario_Update(ByVal pConexion As String,
                                  ByVal pDatos As WELVAVEX.AccesoTablas.TRegSegHorario) As String
        Dim X_Msg = ""

        If Me.ValidarConexion(pConexion) Then
            Dim Ctrl = New WELVAVEX.Seguridad.TSegHorario(_Transaccion.Conexion)
            Ctrl.Col = pDatos

            If Not Ctrl.Modify() Then
                X_Msg = Ctrl.MSG_Error
            End If
        Else
            X_Msg = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()

        Seg_Horario_Update = X_Msg
    End Function
    ''' <summary>
    ''' Deletes by Horario_Id alone; only that field is set on the freshly built Col before Remove.
    ''' The rejected-connection text here is "Conexión inválida", not the "Conexion invalid!" used
    ''' by insert and update, so callers should test for a non-empty result rather than compare the
    ''' text.
    ''' </summary>
    Public Function Seg_Horario_Delete(ByVal pConexion As String, ByVal pHorario_ID As Integer) As String
        Dim X_Msg = ""

        If Me.ValidarConexion(pConexion) Then
            Dim Ctrl = New WELVAVEX.Seguridad.TSegHorario(_Transaccion.Conexion)

            Ctrl.Col.Horario_Id = pHorario_ID

            If Not Ctrl.Remove() Then
                X_Msg = Ctrl.MSG_Error
            End If

        Else
            X_Msg = "Conexión inválida"
        End If
        _Transaccion.Conexion.Close()
        Seg_Horario_Delete = X_Msg
    End Function
    ''' <summary>
    ''' Looks up one schedule by Horario_Id and returns the loaded Col on a hit. A miss and a
    ''' rejected connection both return Nothing with no error text, so the result alone cannot tell
    ''' the two apart.
    ''' </summary>
    Public Function Seg_Horario_ListKey(ByVal pConexion As String, ByVal pHorario_ID As Integer) As WELVAVEX.AccesoTablas.TRegSegHorario
        Dim X_Reg As WELVAVEX.AccesoTablas.TRegSegHorario = Nothing

        If Me.ValidarConexion(pConexion) Then

            Dim Ctrl = New WELVAVEX.Seguridad.TSegHorario(_Transaccion.Conexion)

            Ctrl.Col.Horario_Id = pHorario_ID

            ' ListKey fills Col in place, so the record returned is the control's own Col object
            ' after the lookup.
            If Ctrl.ListKey() Then
                X_Reg = Ctrl.Col
            End If
        End If
        _Transaccion.Conexion.Close()
        Seg_Horario_ListKey = X_Reg
    End Function
    ''' <summary>
    ''' Returns the control's Data on success. A failed query or a rejected connection returns the
    ''' DataSet built by GenereDSError instead of leaving X_DS as Nothing, so the caller has to look
    ''' inside the DataSet for the error.
    ''' </summary>
    Public Function Seg_Horario_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim X_DS As DataSet = Nothing

        If Me.ValidarConexion(pConexion) Then

            Dim Ctrl = New WELVAVEX.Seguridad.TSegHorario(_Transaccion.Conexion)

            If Ctrl.List(pParam) Then
                X_DS = Ctrl.Data
            Else
                ' The control's MSG_Error is passed into the error DataSet, so the failure reason
                ' reaches callers that only receive DataSets.
                X_DS = Me.GenereDSError(Ctrl.MSG_Error)
            End If
        Else
            X_DS = Me.GenereDSError("Conexión inválida")
        End If
        _Transaccion.Conexion.Close()
        Seg_Horario_List = X_DS
    End Function
    ''' <summary>
    ''' Saves schedules handed over as a whole DataSet through GuardarHorario. Whether each row
    ''' becomes an insert or an update is decided inside that control method. An empty string means
    ''' success.
    ''' </summary>
    Public Function Seg_Horario_Guardar(ByVal pConexion As String,
                                        ByVal pDatos As System.Data.DataSet) As String
        Dim X_Msg = ""
        If Me.ValidarConexion(pConexion) Then
            Dim Ctrl = New WELVAVEX.Seguridad.TSegHorario(_Transaccion.Conexion)
            If Not Ctrl.GuardarHorario(pDatos) Then
                X_Msg = Ctrl.MSG_Error
            End If
        Else
            X_Msg = "Conexión inválida"
        End If
        _Transaccion.Conexion.Close()
        Seg_Horario_Guardar = X_Msg
    End Function
    ''' <summary>
    ''' Typed-list counterpart of Seg_Horario_List that returns whatever Ctrl.Lista yields for
    ''' pParam and has no error path of its own. A rejected connection returns Nothing rather than
    ''' an error DataSet.
    ''' </summary>
    Public Function Seg_Horario_Lista(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegSegHorario)
        Dim X_Res As List(Of WELVAVEX.AccesoTablas.TRegSegHorario) = Nothing

        If Me.ValidarConexion(pConexion) Then
            Dim Ctrl = New WELVAVEX.Seguridad.TSegHorario(_Transaccion.Conexion)
            X_Res = Ctrl.Lista(pParam)

        End If
        _Transaccion.Conexion.Close()
        Seg_Horario_Lista = X_Res
    End Function
    ''' <summary>
    ''' Saves a schedule's detail rows in one call. The owning schedule's id goes on the control's
    ''' Col while the rows themselves arrive in pDetalles.
    ''' </summary>
    Public Function Seg_Horario_Detalle_Guardar(ByVal pConexion As String,
                                        ByVal pHorarioId As Integer, ByVal pDetalles As List(Of WELVAVEX.AccesoTablas.TRegSegHorarioDetalle)) As String
        Dim X_Msg = ""

        If Me.ValidarConexion(pConexion) Then
            Dim Ctrl = New WELVAVEX.Seguridad.TSegHorarioDetalle(_Transaccion.Conexion)
            ' Horario_Id is set before Guardar_Detalles runs, so the control already knows which
            ' schedule the rows in pDetalles belong to.
            Ctrl.Col.Horario_Id = pHorarioId
            If Not Ctrl.Guardar_Detalles(pDetalles) Then
                X_Msg = Ctrl.MSG_Error
            End If
        Else
            X_Msg = "Conexion invalid!"
        End If

        _Transaccion.Conexion.Close()
        Seg_Horario_Detalle_Guardar = X_Msg
    End Function
    ''' <summary>
    ''' Inserts one detail row. Unlike the schedule insert, success is an empty string and no "ID:"
    ''' text is produced.
    ''' </summary>
    Public Function Seg_Horario_Detalle_Insert(ByVal pConexion As String,
                                  ByVal pDatos As WELVAVEX.AccesoTablas.TRegSegHorarioDetalle) As String
        Dim X_Msg = ""

        If Me.ValidarConexion(pConexion) Then
            Dim Ctrl = New WELVAVEX.Seguridad.TSegHorarioDetalle(_Transaccion.Conexion)
            Ctrl.Col = pDatos

            If Not Ctrl.Insert() Then
                X_Msg = Ctrl.MSG_Error
            End If
        Else
            X_Msg = "Conexion invalid!"
        End If

        _Transaccion.Conexion.Close()
        Seg_Horario_Detalle_Insert = X_Msg

    End Function
    ''' <summary>
    ''' Updates one detail row from pDatos; the result is "" on success, otherwise MSG_Error or the
    ''' rejected-connection text.
    ''' </summary>
    Public Function Seg_Horario_Detalle_Update(ByVal pConexion As String,
                                  ByVal pDatos As WELVAVEX.AccesoTablas.TRegSegHorarioDetalle) As String
        Dim X_Msg = ""

        If Me.ValidarConexion(pConexion) Then
            Dim Ctrl = New WELVAVEX.Seguridad.TSegHorarioDetalle(_Transaccion.Conexion)
            Ctrl.Col = pDatos

            If Not Ctrl.Modify() Then
                X_Msg = Ctrl.MSG_Error
            End If
        Else
            X_Msg = "Conexion invalid!"
        End If

        _Transaccion.Conexion.Close()
        Seg_Horario_Detalle_Update = X_Msg

    End Function
    ''' <summary>
    ''' A detail row is addressed by three parts: Horario_Id, Dia and Hora_Entrada. All three are
    ''' written to Col before Remove, and Hora_Entrada is passed as a full DateTime with its date
    ''' part included.
    ''' </summary>
    Public Function Seg_Horario_Detalle_Delete(ByVal pConexion As String, ByVal pHorario_ID As Integer, ByVal pHorario_Dia As Integer, ByVal pHorario_HoraEntrada As DateTime) As String
        Dim X_Msg = ""

        If Me.ValidarConexion(pConexion) Then
            Dim Ctrl = New WELVAVEX.Seguridad.TSegHorarioDetalle(_Transaccion.Conexion)

            Ctrl.Col.Horario_Id = pHorario_ID
            Ctrl.Col.Dia = pHorario_Dia
            Ctrl.Col.Hora_Entrada = pHorario_HoraEntrada

            If Not Ctrl.Remove() Then
                X_Msg = Ctrl.MSG_Error
            End If

        Else
            X_Msg = "Conexión inválida"
        End If
        _Transaccion.Conexion.Close()

        Seg_Horario_Detalle_Delete = X_Msg

    End Function
    ''' <summary>
    ''' Uses the same three-part key as the detail delete. It returns the loaded Col on a hit and
    ''' Nothing on a miss or a rejected connection.
    ''' </summary>
    Public Function Seg_Horario_Detalle_ListKey(ByVal pConexion As String, ByVal pHorario_ID As Integer, ByVal pHorario_Dia As Integer, ByVal pHorario_HoraEntrada As DateTime) As WELVAVEX.AccesoTablas.TRegSegHorarioDetalle
        Dim X_Reg As WELVAVEX.AccesoTablas.TRegSegHorarioDetalle = Nothing

        If Me.ValidarConexion(pConexion) Then

            Dim Ctrl = New WELVAVEX.Seguridad.TSegHorarioDetalle(_Transaccion.Conexion)

            Ctrl.Col.Horario_Id = pHorario_ID
            Ctrl.Col.Dia = pHorario_Dia
            Ctrl.Col.Hora_Entrada = pHorario_HoraEntrada

            If Ctrl.ListKey() Then
                X_Reg = Ctrl.Col
            End If
        End If
        _Transaccion.Conexion.Close()
        Seg_Horario_Detalle_ListKey = X_Reg

    End Function
    ''' <summary>
    ''' Follows the same error-DataSet rule as Seg_Horario_List: a failed query or a rejected
    ''' connection yields GenereDSError output instead of Nothing.
    ''' </summary>
    Public Function Seg_Horario_Detalle_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim X_DS As DataSet = Nothing

        If Me.ValidarConexion(pConexion) Then

            Dim Ctrl = New WELVAVEX.Seguridad.TSegHorarioDetalle(_Transaccion.Conexion)

            If Ctrl.List(pParam) Then
                X_DS = Ctrl.Data
            Else
                X_DS = Me.GenereDSError(Ctrl.MSG_Error)
            End If
        Else
            X_DS = Me.GenereDSError("Conexión inválida")
        End If
        _Transaccion.Conexion.Close()
        Seg_Horario_Detalle_List = X_DS

    End Function
    ''' <summary>
    ''' Returns Nothing on a rejected connection and otherwise passes Ctrl.Lista's result through
    ''' unchanged.
    ''' </summary>
    Public Function Seg_Horario_Detalle_Lista(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegSegHorarioDetalle)
        Dim X_Res As List(Of WELVAVEX.AccesoTablas.TRegSegHorarioDetalle) = Nothing

        If Me.ValidarConexion(pConexion) Then
            Dim Ctrl = New WELVAVEX.Seguridad.TSegHorarioDetalle(_Transaccion.Conexion)
            X_Res = Ctrl.Lista(pParam)

        End If
        _Transaccion.Conexion.Close()
        Seg_Horario_Detalle_Lista = X_Res
    End Function

    ''' <summary>
    ''' Links a schedule to a user from pDatos. Success is an empty string; no id is echoed back.
    ''' </summary>
    Public Function Seg_Horario_x_Usuario_Insert(ByVal pConexion As String,
                                  ByVal pDatos As WELVAVEX.AccesoTablas.TRegSegHorarioXUsuario) As String
        Dim X_Msg = ""

        If Me.ValidarConexion(pConexion) Then
            Dim Ctrl = New WELVAVEX.Seguridad.TSegHorarioXUsuario(_Transaccion.Conexion)
            Ctrl.Col = pDatos

            If Not Ctrl.Insert() Then
                X_Msg = Ctrl.MSG_Error
            End If
        Else
            X_Msg = "Conexion invalid!"
        End If

        _Transaccion.Conexion.Close()
        Seg_Horario_x_Usuario_Insert = X_Msg

    End Function
    ''' <summary>
    ''' Updates a user-schedule link; "" on success, MSG_Error on failure.
    ''' </summary>
    Public Function Seg_Horario_x_Usuario_Update(ByVal pConexion As String,
                                  ByVal pDatos As WELVAVEX.AccesoTablas.TRegSegHorarioXUsuario) As String
        Dim X_Msg = ""

        If Me.ValidarConexion(pConexion) Then
            Dim Ctrl = New WELVAVEX.Seguridad.TSegHorarioXUsuario(_Transaccion.Conexion)
            Ctrl.Col = pDatos

            If Not Ctrl.Modify() Then
                X_Msg = Ctrl.MSG_Error
            End If
        Else
            X_Msg = "Conexion invalid!"
        End If

        _Transaccion.Conexion.Close()
        Seg_Horario_x_Usuario_Update = X_Msg

    End Function
    ''' <summary>
    ''' A user-schedule link is keyed by Usuario_Id together with Horario_Id, and both are set on
    ''' Col before Remove.
    ''' </summary>
    Public Function Seg_Horario_x_Usuario_Delete(ByVal pConexion As String, ByVal pUsuario_Id As Integer, ByVal pHorario_Id As Integer) As String
        Dim X_Msg = ""

        If Me.ValidarConexion(pConexion) Then
            Dim Ctrl = New WELVAVEX.Seguridad.TSegHorarioXUsuario(_Transaccion.Conexion)

            Ctrl.Col.Usuario_Id = pUsuario_Id
            Ctrl.Col.Horario_Id = pHorario_Id

            If Not Ctrl.Remove() Then
                X_Msg = Ctrl.MSG_Error
            End If

        Else
            X_Msg = "Conexion invalid!"
        End If

        _Transaccion.Conexion.Close()
        Seg_Horario_x_Usuario_Delete = X_Msg

    End Function
    ''' <summary>
    ''' Uses the same two-part key as the delete. It returns Nothing on a miss or a rejected
    ''' connection.
    ''' </summary>
    Public Function Seg_Horario_x_Usuario_ListKey(ByVal pConexion As String, ByVal pUsuario_Id As Integer, ByVal pHorario_Id As Integer) As WELVAVEX.AccesoTablas.TRegSegHorarioXUsuario
        Dim X_Reg As WELVAVEX.AccesoTablas.TRegSegHorarioXUsuario = Nothing

        If Me.ValidarConexion(pConexion) Then

            Dim Ctrl = New WELVAVEX.Seguridad.TSegHorarioXUsuario(_Transaccion.Conexion)

            Ctrl.Col.Usuario_Id = pUsuario_Id
            Ctrl.Col.Horario_Id = pHorario_Id

            If Ctrl.ListKey() Then
                X_Reg = Ctrl.Col
            End If
        End If
        _Transaccion.Conexion.Close()
        Seg_Horario_x_Usuario_ListKey = X_Reg

    End Function
    ''' <summary>
    ''' Here the rejected-connection DataSet carries "Conexion invalid!", not the "Conexión
    ''' inválida" used by the schedule and detail lists.
    ''' </summary>
    Public Function Seg_Horario_x_Usuario_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim X_DS As DataSet = Nothing

        If Me.ValidarConexion(pConexion) Then

            Dim Ctrl = New WELVAVEX.Seguridad.TSegHorarioXUsuario(_Transaccion.Conexion)

            If Ctrl.List(pParam) Then
                X_DS = Ctrl.Data
            Else
                X_DS = Me.GenereDSError(Ctrl.MSG_Error)
            End If
        Else
            X_DS = Me.GenereDSError("Conexion invalid!")
        End If
        _Transaccion.Conexion.Close()
        Seg_Horario_x_Usuario_List = X_DS

    End Function

    ''' <summary>
    ''' Password history entries follow the same pattern as the others: Col receives pDatos, a
    ''' failed Insert reports through MSG_Error, and an empty string means success.
    ''' </summary>
    Public Function Seg_Password_Historico_Insert(ByVal pConexion As String,
                                  ByVal pDatos As WELVAVEX.AccesoTablas.TRegSegPasswordHistorico) As String
        Dim X_Msg = ""

        If Me.ValidarConexion(pConexion) Then
            Dim Ctrl = New WELVAVEX.Seguridad.TSegPasswordHistorico(_Transaccion.Conexion)
            Ctrl.Col = pDatos

            If Not Ctrl.Insert() Then
                X_Msg = Ctrl.MSG_Error
            End If
        Else
            X_Msg = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()

        Seg_Password_Historico_Insert = X_Msg
    End Function
    ''' <summary>
    ''' Updates one password history entry; "" on success.
    ''' </summary>
    Public Function Seg_Password_Historico_Update(ByVal pConexion As String,
                                  ByVal pDatos As WELVAVEX.AccesoTablas.TRegSegPasswordHistorico) As String
        Dim X_Msg = ""

        If Me.ValidarConexion(pConexion) Then
            Dim Ctrl = New WELVAVEX.Seguridad.TSegPasswordHistorico(_Transaccion.Conexion)
            Ctrl.Col = pDatos

            If Not Ctrl.Modify() Then
                X_Msg = Ctrl.MSG_Error
            End If
        Else
            X_Msg = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()

        Seg_Password_Historico_Update = X_Msg
    End Function
    ''' <summary>
    ''' Password history rows are addressed by Historia_Id together with Usuario_Id, and both are
    ''' placed on Col before Remove.
    ''' </summary>
    Public Function Seg_Password_Historico_Delete(ByVal pConexion As String, ByVal pHistoria_Id As Integer, ByVal pUsuario_Id As Integer) As String
        Dim X_Msg = ""

        If Me.ValidarConexion(pConexion) Then
            Dim Ctrl = New WELVAVEX.Seguridad.TSegPasswordHistorico(_Transaccion.Conexion)

            Ctrl.Col.Historia_Id = pHistoria_Id
            Ctrl.Col.Usuario_Id = pUsuario_Id

            If Not Ctrl.Remove() Then
                X_Msg = Ctrl.MSG_Error
            End If

        Else
            X_Msg = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Seg_Password_Historico_Delete = X_Msg
    End Function
    ''' <summary>
    ''' Uses the same two-part key as the delete. It returns the loaded Col on a hit and Nothing
    ''' otherwise.
    ''' </summary>
    Public Function Seg_Password_Historico_ListKey(ByVal pConexion As String, ByVal pHistoria_Id As Integer, ByVal pUsuario_Id As Integer) As WELVAVEX.AccesoTablas.TRegSegPasswordHistorico
        Dim X_Reg As WELVAVEX.AccesoTablas.TRegSegPasswordHistorico = Nothing

        If Me.ValidarConexion(pConexion) Then

            Dim Ctrl = New WELVAVEX.Seguridad.TSegPasswordHistorico(_Transaccion.Conexion)

            Ctrl.Col.Historia_Id = pHistoria_Id
            Ctrl.Col.Usuario_Id = pUsuario_Id

            If Ctrl.ListKey() Then
                X_Reg = Ctrl.Col
            End If
        End If
        _Transaccion.Conexion.Close()
        Seg_Password_Historico_ListKey = X_Reg
    End Function
    ''' <summary>
    ''' A failed query or a rejected connection returns a GenereDSError DataSet carrying the
    ''' message.
    ''' </summary>
    Public Function Seg_Password_Historico_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim X_DS As DataSet = Nothing

        If Me.ValidarConexion(pConexion) Then

            Dim Ctrl = New WELVAVEX.Seguridad.TSegPasswordHistorico(_Transaccion.Conexion)

            If Ctrl.List(pParam) Then
                X_DS = Ctrl.Data
            Else
                X_DS = Me.GenereDSError(Ctrl.MSG_Error)
            End If
        Else
            X_DS = Me.GenereDSError("Conexion invalid!")
        End If
        _Transaccion.Conexion.Close()
        Seg_Password_Historico_List = X_DS
    End Function

    ''' <summary>
    ''' Inserts one option-validation log entry; an empty string means success.
    ''' </summary>
    Public Function Seg_Bitacora_Validacion_Opcion_Insert(ByVal pConexion As String,
                                  ByVal pDatos As WELVAVEX.AccesoTablas.TRegSegBitacoraValidacionOpcion) As String
        Dim X_Msg = ""

        If Me.ValidarConexion(pConexion) Then
            Dim Ctrl = New WELVAVEX.Seguridad.TSegBitacoraValidacionOpcion(_Transaccion.Conexion)
            Ctrl.Col = pDatos

            If Not Ctrl.Insert() Then
                X_Msg = Ctrl.MSG_Error
            End If
        Else
            X_Msg = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()

        Seg_Bitacora_Validacion_Opcion_Insert = X_Msg
    End Function
    ''' <summary>
    ''' Updates one option-validation log entry; "" on success, MSG_Error on failure.
    ''' </summary>
    Public Function Seg_Bitacora_Validacion_Opcion_Update(ByVal pConexion As String,
                                  ByVal pDatos As WELVAVEX.AccesoTablas.TRegSegBitacoraValidacionOpcion) As String
        Dim X_Msg = ""

        If Me.ValidarConexion(pConexion) Then
            Dim Ctrl = New WELVAVEX.Seguridad.TSegBitacoraValidacionOpcion(_Transaccion.Conexion)
            Ctrl.Col = pDatos

            If Not Ctrl.Modify() Then
                X_Msg = Ctrl.MSG_Error
            End If
        Else
            X_Msg = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()

        Seg_Bitacora_Validacion_Opcion_Update = X_Msg
    End Function
    ''' <summary>
    ''' A log entry is addressed by five parts: Modulo_Id, Menu_Id, Opcion_Id, Usuario_Id and
    ''' Fecha_Validacion. All five are set on Col before Remove, and Fecha_Validacion is passed
    ''' through as the given Date.
    ''' </summary>
    Public Function Seg_Bitacora_Validacion_Opcion_Delete(ByVal pConexion As String, ByVal pModulo_Id As Integer, ByVal pMenu_Id As Integer, ByVal pOpcion_Id As Integer, ByVal pUsuario_Id As Integer, ByVal pFecha_Validacion As Date) As String
        Dim X_Msg = ""

        If Me.ValidarConexion(pConexion) Then
            Dim Ctrl = New WELVAVEX.Seguridad.TSegBitacoraValidacionOpcion(_Transaccion.Conexion)

            Ctrl.Col.Modulo_Id = pModulo_Id
            Ctrl.Col.Menu_Id = pMenu_Id
            Ctrl.Col.Opcion_Id = pOpcion_Id
            Ctrl.Col.Usuario_Id = pUsuario_Id
            Ctrl.Col.Fecha_Validacion = pFecha_Validacion

            If Not Ctrl.Remove() Then
                X_Msg = Ctrl.MSG_Error
            End If

        Else
            X_Msg = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()

        Seg_Bitacora_Validacion_Opcion_Delete = X_Msg
    End Function
    ''' <summary>
    ''' Uses the same five-part key as the delete. It returns Col on a hit and Nothing on a miss or
    ''' a rejected connection.
    ''' </summary>
    Public Function Seg_Bitacora_Validacion_Opcion_ListKey(ByVal pConexion As String, ByVal pModulo_Id As Integer, ByVal pMenu_Id As Integer, ByVal pOpcion_Id As Integer, ByVal pUsuario_Id As Integer, ByVal pFecha_Validacion As Date) As WELVAVEX.AccesoTablas.TRegSegBitacoraValidacionOpcion
        Dim X_Reg As WELVAVEX.AccesoTablas.TRegSegBitacoraValidacionOpcion = Nothing

        If Me.ValidarConexion(pConexion) Then

            Dim Ctrl = New WELVAVEX.Seguridad.TSegBitacoraValidacionOpcion(_Transaccion.Conexion)

            Ctrl.Col.Modulo_Id = pModulo_Id
            Ctrl.Col.Menu_Id = pMenu_Id
            Ctrl.Col.Opcion_Id = pOpcion_Id
            Ctrl.Col.Usuario_Id = pUsuario_Id
            Ctrl.Col.Fecha_Validacion = pFecha_Validacion

            If Ctrl.ListKey() Then
                X_Reg = Ctrl.Col
            End If
        End If
        _Transaccion.Conexion.Close()
        Seg_Bitacora_Validacion_Opcion_ListKey = X_Reg
    End Function
    ''' <summary>
    ''' Uses the same error-DataSet convention as the other List methods.
    ''' </summary>
    Public Function Seg_Bitacora_Validacion_Opcion_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim X_DS As DataSet = Nothing

        If Me.ValidarConexion(pConexion) Then

            Dim Ctrl = New WELVAVEX.Seguridad.TSegBitacoraValidacionOpcion(_Transaccion.Conexion)

            If Ctrl.List(pParam) Then
                X_DS = Ctrl.Data
            Else
                X_DS = Me.GenereDSError(Ctrl.MSG_Error)
            End If
        Else
            X_DS = Me.GenereDSError("Conexion invalid!")
        End If
        _Transaccion.Conexion.Close()
        Seg_Bitacora_Validacion_Opcion_List = X_DS
    End Function

    ''' <summary>
    ''' Writes module version data from pReg through Actualizar_Version. No connection string is
    ''' taken or checked; it runs on whatever connection _Transaccion already holds and closes it
    ''' afterwards. Returns "" on success, otherwise MSG_Error.
    ''' </summary>
    Public Function Seg_Modulo_Actualizar_Version(pReg As TRegSegModulo) As String
        Dim x_error = ""
        Dim Ctrl As New Seguridad.TSegModulo(_Transaccion.Conexion)
        Ctrl.Col = pReg
        If Not Ctrl.Actualizar_Version Then
            x_error = Ctrl.MSG_Error
        End If
        _Transaccion.Conexion.Close()

        Return x_error
    End Function
    ''' <summary>
    ''' Updates the version for one module, company and branch through the control's own method. It
    ''' takes no connection string and, like Seg_Modulo_Actualizar_Version, closes the held
    ''' connection when done.
    ''' </summary>
    Public Function Seg_Modulo_Actualizar_Version_Sucursal(ByVal pModulo_Id As Integer,
                                                          ByVal pEmp_Id As Integer,
                                                          ByVal pSuc_id As Integer) As String
        Dim x_error = ""
        Dim Ctrl As New Seguridad.TSegModulo(_Transaccion.Conexion)

        If Not Ctrl.Actualizar_Version_Sucursal(pModulo_Id, pEmp_Id, pSuc_id) Then
            x_error = Ctrl.MSG_Error
        End If
        _Transaccion.Conexion.Close()

        Return x_error
    End Function
    ''' <summary>
    ''' Applies the branch version update to each id in pSucursales in order, reusing one control
    ''' object. It stops at the first failure that carries a non-empty MSG_Error and returns that
    ''' text. For example, with {1, 2, 3} and a failure with a message on 2, it returns that message
    ''' and branch 3 is never updated. An empty list makes no calls and returns "".
    ''' </summary>
    Public Function Seg_Modulo_Actualizar_Version_Sucursales(ByVal pConexion As String,
                                                             ByVal pModulo_Id As Integer,
                                                          ByVal pEmp_Id As Integer,
                                                          ByVal pSucursales As List(Of Integer)) As String
        Dim x_error = ""

        If Me.ValidarConexion(pConexion) Then
            Dim Ctrl As New Seguridad.TSegModulo(_Transaccion.Conexion)
            For Each x As Integer In pSucursales
                If Not Ctrl.Actualizar_Version_Sucursal(pModulo_Id, pEmp_Id, x) Then
                    x_error = Ctrl.MSG_Error
                    ' A failure whose MSG_Error is empty does not stop the loop and leaves x_error
                    ' empty, so in the result that failure looks the same as success.
                    If String.IsNullOrEmpty(x_error) = False Then
                        Exit For
                    End If
                End If
            Next
        Else
            x_error = "Conexión inválida"
        End If
        _Transaccion.Conexion.Close()

        Return x_error
    End Function

    ''' <summary>
    ''' Reads updater settings for one company, branch and module triple, set on Col before ListKey.
    ''' It returns the loaded Col on a hit and Nothing on a miss. No connection string is checked
    ''' here.
    ''' </summary>
    Public Function Seg_Modulo_Datos_Actualizador(ByVal pEmpId As Integer, ByVal pSucId As Integer, ByVal pModuloId As Integer) As WELVAVEX.AccesoTablas.TRegDatosActualizador
        Dim x_res As WELVAVEX.AccesoTablas.TRegDatosActualizador = Nothing

        Dim Ctrl As New Seguridad.TSegDatosActualizador(_Transaccion.Conexion)
        Ctrl.Col.Emp_Id = pEmpId
        Ctrl.Col.Suc_id = pSucId
        Ctrl.Col.Modulo_Id = pModuloId

        If Ctrl.ListKey() Then
            x_res = Ctrl.Col
        End If

        _Transaccion.Conexion.Close()
        Return x_res
    End Function
    ''' <summary>
    ''' Calls LimpiarForzarActualizador for the three-part key and reduces its outcome to a Boolean.
    ''' No MSG_Error is passed back, so a False carries no reason.
    ''' </summary>
    Public Function Seg_Modulo_DatosActualiza_LimpiarForzado(pEmpId As Integer, pSucId As Integer, pModuloId As Integer) As Boolean
        Dim x_resp = False

        Dim Ctrl As New Seguridad.TSegDatosActualizador(_Transaccion.Conexion)
        Ctrl.Col.Emp_Id = pEmpId
        Ctrl.Col.Suc_id = pSucId
        Ctrl.Col.Modulo_Id = pModuloId
        If Ctrl.LimpiarForzarActualizador Then
            x_resp = True
        End If
        _Transaccion.Conexion.Close()

        Return x_resp
    End Function
    ''' <summary>
    ''' Hands pReg to AsignarConfiguracionAll as Col and returns that method's Boolean directly,
    ''' without surfacing MSG_Error.
    ''' </summary>
    Public Function Seg_Modulo_DatosActualiza_AsignarTodo(ByVal pReg As WELVAVEX.AccesoTablas.TRegDatosActualizador) As Boolean
        Dim x_res As Boolean
        Dim Ctrl As New Seguridad.TSegDatosActualizador(_Transaccion.Conexion)
        Ctrl.Col = pReg
        x_res = Ctrl.AsignarConfiguracionAll
        _Transaccion.Conexion.Close()

        Return x_res
    End Function
    ''' <summary>
    ''' Only Emp_Id and Suc_id are set before ListKey_x_Sucursal, so this lookup is made per branch
    ''' without a module id. It returns the loaded Col or Nothing.
    ''' </summary>
    Public Function Seg_Modulo_DatosActualiza_ListSucursal(ByVal pEmpId As Integer, ByVal pSucId As Integer) As WELVAVEX.AccesoTablas.TRegDatosActualizador
        Dim x_res As WELVAVEX.AccesoTablas.TRegDatosActualizador = Nothing
        Dim Ctrl As New Seguridad.TSegDatosActualizador(_Transaccion.Conexion)

        Ctrl.Col.Emp_Id = pEmpId
        Ctrl.Col.Suc_id = pSucId


        If Ctrl.ListKey_x_Sucursal() Then
            x_res = Ctrl.Col
        End If

        _Transaccion.Conexion.Close()

        Return x_res
    End Function
    ''' <summary>
    ''' Same shape as Seg_Modulo_DatosActualiza_AsignarTodo, but it goes through
    ''' AsignarConfiguracionxSucursal and returns its Boolean unchanged.
    ''' </summary>
    Public Function Seg_Modulo_DatosActualiza_AsignarxSucursal(ByVal pReg As WELVAVEX.AccesoTablas.TRegDatosActualizador) As Boolean
        Dim x_res As Boolean
        Dim Ctrl As New Seguridad.TSegDatosActualizador(_Transaccion.Conexion)

        Ctrl.Col = pReg
        x_res = Ctrl.AsignarConfiguracionxSucursal
        _Transaccion.Conexion.Close()

        Return x_res
    End Function
    ''' <summary>
    ''' Runs AsignarForzarActualizador for one company, branch and module and reports only True or
    ''' False.
    ''' </summary>
    Public Function Seg_Modulo_DatosActualiza_AsignarForzado(ByVal pEmpId As Integer, pSucId As Integer, pModuloId As Integer) As Boolean
        Dim x_resp = False

        Dim Ctrl As New Seguridad.TSegDatosActualizador(_Transaccion.Conexion)
        Ctrl.Col.Emp_Id = pEmpId
        Ctrl.Col.Suc_id = pSucId
        Ctrl.Col.Modulo_Id = pModuloId
        If Ctrl.AsignarForzarActualizador Then
            x_resp = True
        End If
        _Transaccion.Conexion.Close()

        Return x_resp
    End Function

    ''' <summary>
    ''' Runs AsignarForzarActualizador once for each branch in pSucursales on a single control.
    ''' Emp_Id and Modulo_Id are set once before the loop, and only Suc_id changes on each pass. Col
    ''' is not rebuilt between passes, so other fields the control leaves on it carry into the next
    ''' branch. It stops at the first failure with a non-empty MSG_Error.
    ''' </summary>
    Public Function Seg_Modulo_DatosActualizador_Forzar_Actualizacion_Sucursales(ByVal pConexion As String,
                                                             ByVal pModulo_Id As Integer,
                                                          ByVal pEmp_Id As Integer,
                                                          ByVal pSucursales As List(Of Integer)) As String
        Dim x_error = ""

        If Me.ValidarConexion(pConexion) Then
            Dim Ctrl As New Seguridad.TSegDatosActualizador(_Transaccion.Conexion)
            Ctrl.Col.Emp_Id = pEmp_Id
            Ctrl.Col.Modulo_Id = pModulo_Id
            For Each x As Integer In pSucursales
                Ctrl.Col.Suc_id = x
                If Not Ctrl.AsignarForzarActualizador Then
                    x_error = Ctrl.MSG_Error
                    ' As in Seg_Modulo_Actualizar_Version_Sucursales, a failure with an empty
                    ' MSG_Error lets the loop continue and leaves the result empty.
                    If String.IsNullOrEmpty(x_error) = False Then
                        Exit For
                    End If
                End If
            Next


        Else
            x_error = "Conexión inválida"
        End If
        _Transaccion.Conexion.Close()

        Return x_error
    End Function

    ''' <summary>
    ''' Inserts one per-user permission on a menu option. On success it answers "ID:" plus
    ''' Col.Usuario_Id read after Insert, so user 7 gives "ID:7"; the id echoed is the user's, not
    ''' one belonging to the permission row.
    ''' </summary>
    Public Function Seg_Menu_Opciones_X_Usuario_Permiso_Insert(ByVal pConexion As String,
                                  ByVal pDatos As WELVAVEX.AccesoTablas.TRegSegMenuOpcionesXUsuarioPermiso) As String
        Dim X_Msg = ""

        If Me.ValidarConexion(pConexion) Then
            Dim Ctrl = New WELVAVEX.Seguridad.TSegMenuOpcionesXUsuarioPermiso(_Transaccion.Conexion)
            Ctrl.Col = pDatos

            If Not Ctrl.Insert() Then
                X_Msg = Ctrl.MSG_Error
            Else
                X_Msg = "ID:" & CType(Ctrl.Col.Usuario_Id, String)
            End If
        Else
            X_Msg = "Conexion invalid!"
        End If

        _Transaccion.Conexion.Close()

        Seg_Menu_Opciones_X_Usuario_Permiso_Insert = X_Msg
    End Function
    ''' <summary>
    ''' Updates one permission record; "" on success, MSG_Error on failure.
    ''' </summary>
    Public Function Seg_Menu_Opciones_X_Usuario_Permiso_Update(ByVal pConexion As String,
                                  ByVal pDatos As WELVAVEX.AccesoTablas.TRegSegMenuOpcionesXUsuarioPermiso) As String
        Dim X_Msg = ""

        If Me.ValidarConexion(pConexion) Then
            Dim Ctrl = New WELVAVEX.Seguridad.TSegMenuOpcionesXUsuarioPermiso(_Transaccion.Conexion)
            Ctrl.Col = pDatos

            If Not Ctrl.Modify() Then
                X_Msg = Ctrl.MSG_Error
            End If
        Else
            X_Msg = "Conexion invalid!"
        End If

        _Transaccion.Conexion.Close()

        Seg_Menu_Opciones_X_Usuario_Permiso_Update = X_Msg
    End Function
    ''' <summary>
    ''' Permission rows are addressed by module, menu, option and user, and all four go on Col
    ''' before Remove.
    ''' </summary>
    Public Function Seg_Menu_Opciones_XUsuario_Permiso_Delete(ByVal pConexion As String, ByVal pModulo_Id As Integer, ByVal pMenu_Id As Integer, ByVal pOpcion_Id As Integer, ByVal pUsuario_Id As Integer) As String
        Dim X_Msg = ""

        If Me.ValidarConexion(pConexion) Then
            Dim Ctrl = New WELVAVEX.Seguridad.TSegMenuOpcionesXUsuarioPermiso(_Transaccion.Conexion)

            Ctrl.Col.Modulo_Id = pModulo_Id
            Ctrl.Col.Menu_Id = pMenu_Id
            Ctrl.Col.Opcion_Id = pOpcion_Id
            Ctrl.Col.Usuario_Id = pUsuario_Id

            If Not Ctrl.Remove() Then
                X_Msg = Ctrl.MSG_Error
            End If

        Else
            X_Msg = "Conexion invalid!"
        End If

        _Transaccion.Conexion.Close()

        Seg_Menu_Opciones_XUsuario_Permiso_Delete = X_Msg
    End Function
    ''' <summary>
    ''' Returns Nothing on a miss or a rejected connection.
    ''' </summary>
    Public Function Seg_Menu_Opciones_X_Usuario_Permiso_ListKey(ByVal pConexion As String, ByVal pModulo_Id As Integer, ByVal pMenu_Id As Integer, ByVal pOpcion_Id As Integer, ByVal pUsuario_Id As Integer) As WELVAVEX.AccesoTablas.TRegSegMenuOpcionesXUsuarioPermiso
        Dim X_Reg As WELVAVEX.AccesoTablas.TRegSegMenuOpcionesXUsuarioPermiso = Nothing

        If Me.ValidarConexion(pConexion) Then

            Dim Ctrl = New WELVAVEX.Seguridad.TSegMenuOpcionesXUsuarioPermiso(_Transaccion.Conexion)
            Ctrl.Col.Modulo_Id = pModulo_Id
            Ctrl.Col.Menu_Id = pMenu_Id
            Ctrl.Col.Opcion_Id = pOpcion_Id
            Ctrl.Col.Usuario_Id = pUsuario_Id

            ' The lookup runs with the full four-part key set. After a hit, the requested Modulo_Id,
            ' Menu_Id and Opcion_Id are written onto Col, so the returned record always carries
            ' the key the caller asked for, whatever ListKey loaded into those fields.
            If Ctrl.ListKey() Then
                Ctrl.Col.Modulo_Id = pModulo_Id
                Ctrl.Col.Menu_Id = pMenu_Id
                Ctrl.Col.Opcion_Id = pOpcion_Id
                ' Usuario_Id is rewritten the same way, so all four key fields of the returned
                ' record equal the arguments.
                Ctrl.Col.Usuario_Id = pUsuario_Id

                X_Reg = Ctrl.Col
            End If
        End If
        _Transaccion.Conexion.Close()

        Seg_Menu_Opciones_X_Usuario_Permiso_ListKey = X_Reg
    End Function
    ''' <summary>
    ''' A failed query or a rejected connection yields a GenereDSError DataSet rather than Nothing.
    ''' </summary>
    Public Function Seg_Menu_Opciones_X_Usuario_Permiso_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim X_DS As DataSet = Nothing

        If Me.ValidarConexion(pConexion) Then

            Dim Ctrl = New WELVAVEX.Seguridad.TSegMenuOpcionesXUsuarioPermiso(_Transaccion.Conexion)

            If Ctrl.List(pParam) Then
                X_DS = Ctrl.Data
            Else
                X_DS = Me.GenereDSError(Ctrl.MSG_Error)
            End If
        Else
            X_DS = Me.GenereDSError("Conexion invalid!")
        End If

        _Transaccion.Conexion.Close()

        Seg_Menu_Opciones_X_Usuario_Permiso_List = X_DS
    End Function
    ''' <summary>
    ''' Returns Nothing on a rejected connection, otherwise Ctrl.Lista's result for pParam.
    ''' </summary>
    Public Function Seg_Menu_Opciones_X_Usuario_Permiso_Lista(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegSegMenuOpcionesXUsuarioPermiso)
        Dim X_Res As List(Of WELVAVEX.AccesoTablas.TRegSegMenuOpcionesXUsuarioPermiso) = Nothing

        If Me.ValidarConexion(pConexion) Then
            Dim Ctrl = New WELVAVEX.Seguridad.TSegMenuOpcionesXUsuarioPermiso(_Transaccion.Conexion)
            X_Res = Ctrl.Lista(pParam)

        End If
        _Transaccion.Conexion.Close()
        Seg_Menu_Opciones_X_Usuario_Permiso_Lista = X_Res
    End Function
    ''' <summary>
    ''' Temporary per-user option records go through TSegMenuOpcionesXUsuaroTemporal with
    ''' TRegSegMenuOpcionesXUsuarioTemporal rows. As with permissions, success returns "ID:" plus
    ''' Col.Usuario_Id read after Insert.
    ''' </summary>
    Public Function Seg_Menu_Opciones_X_Usuario_Temporal_Insert(ByVal pConexion As String,
                                  ByVal pDatos As WELVAVEX.AccesoTablas.TRegSegMenuOpcionesXUsuarioTemporal) As String
        Dim X_Msg = ""

        If Me.ValidarConexion(pConexion) Then
            Dim Ctrl = New WELVAVEX.Seguridad.TSegMenuOpcionesXUsuaroTemporal(_Transaccion.Conexion)
            Ctrl.Col = pDatos

            If Not Ctrl.Insert() Then
                X_Msg = Ctrl.MSG_Error
            Else
                X_Msg = "ID:" & CType(Ctrl.Col.Usuario_Id, String)
            End If
        Else
            X_Msg = "Conexion invalid!"
        End If

        _Transaccion.Conexion.Close()

        Seg_Menu_Opciones_X_Usuario_Temporal_Insert = X_Msg
    End Function
    ''' <summary>
    ''' Updates one temporary record from pDatos, reporting "" on success and MSG_Error or the
    ''' rejected-connection text otherwise.
    ''' </summary>
    Public Function Seg_Menu_Opciones_X_Usuario_Temporal_Update(ByVal pConexion As String,
                                  ByVal pDatos As WELVAVEX.AccesoTablas.TRegSegMenuOpcionesXUsuarioTemporal) As String
        Dim X_Msg = ""

        If Me.ValidarConexion(pConexion) Then
            Dim Ctrl = New WELVAVEX.Seguridad.TSegMenuOpcionesXUsuaroTemporal(_Transaccion.Conexion)
            Ctrl.Col = pDatos

            If Not Ctrl.Modify() Then
                X_Msg = Ctrl.MSG_Error
            End If
        Else
            X_Msg = "Conexion invalid!"
        End If

        _Transaccion.Conexion.Close()

        Seg_Menu_Opciones_X_Usuario_Temporal_Update = X_Msg
    End Function

End Class
