' Lists, for a dashboard, the distinct user-to-branch assignments of users who have at least one
' menu entry for module 38 in seg_menu_X_usuario. The flow matches the role version: it joins the
' assignment table to the per-user menu table, applies Distinct, and maps each row into a
' TRegSegSucursalXUsuarioDash. The inherited insert, modify, remove and list operations are stubs
' that return False. The only usable entry point is SegSucursalXUsuario_ListaDashboard, and
' _MsgError explains a Nothing result that comes from an exception.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Public Class TSegSucursalXUsuarioDash
    Inherits TManagerTable


    Private _Cols As New TRegSegSucursalXUsuarioDash

    Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Returns 0 because the class never creates rows, so no next identity is needed.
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

    Public Function SegSucursalXUsuario_ListaDashboard() As List(Of TRegSegSucursalXUsuarioDash)

        Try
            Dim listRegistros As New List(Of TRegSegSucursalXUsuarioDash)
            Dim oSel As New TQuery(_Transaccion.Conexion)

            ' The join matches on Usuario_Id and also requires Modulo_Id 38, so users without a
            ' menu entry in that module are excluded entirely.
            Dim oJoin As New TJoin(TTipoJoin.Inner, "seg_menu_X_usuario", "B", True)
            oJoin.Where(New TField("A", "Usuario_Id"), OperadoresFiltros.Igual, New TField("B", "Usuario_Id"))
            oJoin.Where(New TField("B", "Modulo_Id"), OperadoresFiltros.Igual, New TValue(38))

            ' When a user has several menu rows in module 38, the join repeats each assignment
            ' once per menu row. Distinct removes these repeats because only A's columns are
            ' selected.
            oSel.Distinct = True

            oSel.Selected(New TField("A", "Usuario_Id", "UsuarioId"))
            oSel.Selected(New TField("A", "Emp_Id", "EmpId"))
            oSel.Selected(New TField("A", "Suc_Id", "SuId"))
            oSel.Selected(New TField("A", "SxU_Fec_Actualizacion", "Fecha"))

            oSel.From(New TFrom("Seg_Sucursal_x_Usuario", "A", True))
            oSel.From(oJoin)

            ' A failed Open yields Nothing, while a successful Open with no rows leaves the empty
            ' list created above.
            If oSel.Open Then
                If oSel.RowCount > 0 Then


                    ' Rows whose UsuarioId converts to False, which for a numeric id is 0, are
                    ' left out. A null UsuarioId makes CBool throw, so the whole call returns
                    ' Nothing through the Catch.
                    listRegistros = (From p In oSel.Data.Rows Where CBool(p("UsuarioId")) Select New TRegSegSucursalXUsuarioDash With
                                  {
                                      .Usuario_Id = p("UsuarioId"),
                                      .Emp_Id = p("EmpId"),
                                      .Suc_Id = p("SuId"),
                                      .Fec_Actualizacion = p("Fecha")
                                  }).ToList

                End If
            Else
                listRegistros = Nothing
            End If

            Return listRegistros

        Catch ex As Exception
            ' The error is recorded through Save_Msg and copied to _MsgError, because the return
            ' value alone cannot carry it.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try

    End Function


End Class
