' Loads, for a dashboard, the full account records of users whose role has at least one menu entry
' for module 38, one record per distinct user and role. Account fields such as login, stored
' password value, expiry, lock state and password-policy flags are aliased in the query and copied
' by alias into TRegUsuarioDash. The overridden TManagerTable operations are empty stubs returning
' False or 0, so SegUsuario_ListaDashboard is the only method that reads data. It returns Nothing
' both on a failed Open and on an exception, and only the exception case sets _MsgError.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Public Class TSegUsuarioDash
    Inherits TManagerTable

    Private _Cols As New TRegUsuarioDash

    Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' This class never inserts, so there is no identity to compute and 0 is returned.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 0
    End Function

    Public Overrides Function Insert() As Boolean
        Return False
    End Function

    Public Overrides Function List(Param As ParamFilter) As Boolean
        Return False
    End Function

    Public Overrides Function ListKey() As Boolean
        Return False
    End Function

    Public Overrides Function Modify() As Boolean
        Return False
    End Function

    Protected Overrides Sub Record_Load()
    End Sub

    Public Overrides Function Remove() As Boolean
        Return False
    End Function

    Public Function SegUsuario_ListaDashboard() As List(Of TRegUsuarioDash)

        Try
            Dim oSel As New TQuery(_Transaccion.Conexion)
            Dim listRegistros As New List(Of TRegUsuarioDash)

            ' Users are reached through their Rol_Id: the join keeps a user only if seg_menu_X_rol
            ' holds at least one row for that role with Modulo_Id 38.
            Dim oJoin As New TJoin(TTipoJoin.Inner, "seg_menu_X_rol", "B", True)
            oJoin.Where(New TField("A", "Rol_Id"), OperadoresFiltros.Igual, New TField("B", "Rol_Id"))
            oJoin.Where(New TField("B", "Modulo_Id"), OperadoresFiltros.Igual, New TValue(38))


            ' Each of the role's menu rows in module 38 multiplies the user's row, and Distinct
            ' brings it back to one. This works only because every selected column comes from A;
            ' adding a column from B would bring the duplicates back.
            oSel.Distinct = True

            ' Each alias given here is the key read later in the LINQ projection. Renaming an
            ' alias on one side without the other makes the row lookup fail, and the call then
            ' returns Nothing through the Catch.
            oSel.Selected(New TField("A", "Usuario_Id", "Id"))
            oSel.Selected(New TField("A", "Rol_Id", "RolId"))
            oSel.Selected(New TField("A", "Usuario_Nombre", "Nombre"))
            oSel.Selected(New TField("A", "Usuario_Login", "Login"))
            ' The password column is copied into the record exactly as stored in Seg_Usuario, with
            ' no transformation in this method.
            oSel.Selected(New TField("A", "Usuario_Password", "Password"))
            oSel.Selected(New TField("A", "Usuario_Fecha_Exp_Pw", "FechaExpPw"))
            oSel.Selected(New TField("A", "Usuario_Corporativo", "Corporativo"))
            oSel.Selected(New TField("A", "Usuario_Email", "Email"))
            oSel.Selected(New TField("A", "Usuario_Expira", "Expira"))
            oSel.Selected(New TField("A", "Usuario_Forzar_Politica_Pw", "ForzarPoliticaPw"))
            oSel.Selected(New TField("A", "Usuario_Cambiar_Pw_Siguiente_Ingreso", "CambiarPwSiguienteIngreso"))
            oSel.Selected(New TField("A", "Usuario_Puede_Cambiar_Pw", "CambiarPw"))
            oSel.Selected(New TField("A", "Usuario_Cuenta_Deshabilitada", "CuentaDeshabilitada"))
            oSel.Selected(New TField("A", "Usuario_Cuenta_Bloqueada", "CuentaBloqueada"))
            oSel.Selected(New TField("A", "Usuario_Cuenta_Bloqueada_Hasta", "CuentaBloqueadaHasta"))
            oSel.Selected(New TField("A", "Usuario_Muestra_Costos", "MuestraCostos"))

            oSel.From(New TFrom("Seg_Usuario", "A", True))
            oSel.From(oJoin)

            ' If Open fails, the result is Nothing. If it succeeds with zero rows, the result is
            ' the empty list declared above, so callers must handle both cases.
            If oSel.Open Then
                If oSel.RowCount > 0 Then

                    ' CBool filters on the user id: an Id of 0 converts to False and the row is
                    ' skipped, while any non-zero Id is kept. A null Id throws inside CBool, and
                    ' the Catch then turns the whole result into Nothing.
                    listRegistros = (From p In oSel.Data.Rows Where CBool(p("Id")) Select New TRegUsuarioDash With
                                  {
                                      .Usuario_Id = p("Id"),
                                      .Rol_Id = p("RolId"),
                                      .Nombre = p("Nombre"),
                                      .Login = p("Login"),
                                      .Password = p("Password"),
                                      .Fecha_Exp_Pw = p("FechaExpPw"),
                                      .Corporativo = p("Corporativo"),
                                      .Email = p("Email"),
                                      .Expira = p("Expira"),
                                      .Forzar_Politica_Pw = p("ForzarPoliticaPw"),
                                      .Cambiar_Pw_Siguiente_Ingreso = p("CambiarPwSiguienteIngreso"),
                                      .Puede_Cambiar_Pw = p("CambiarPw"),
                                      .Cuenta_Deshabilitada = p("CuentaDeshabilitada"),
                                      .Cuenta_Bloqueada = p("CuentaBloqueada"),
                                      .Cuenta_Bloqueada_Hasta = p("CuentaBloqueadaHasta"),
                                      .Muestra_Costos = p("MuestraCostos")
                                  }).ToList
                End If
            Else
                listRegistros = Nothing
            End If

            Return listRegistros

        Catch ex As Exception
            ' Save_Msg logs the exception against this instance, and _MsgError keeps the message
            ' for the caller, who only receives Nothing.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try

    End Function

End Class
