' Reads, for a dashboard, the distinct role-to-branch assignments whose role has at least one menu
' entry for module 38, and returns them as typed records. The inherited table-manager operations
' are overridden to do nothing and report False or 0, so the dashboard query is the class's only
' working path. A caller builds the class on an Acceso_Generico connection, calls
' SegSucursalXRol_ListaDashboard, and reads _MsgError when it gets Nothing back.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Public Class TSegSucursalXRolDash
    Inherits TManagerTable


    Private _Cols As New TRegSegSucursalXRolDash

    Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' No key is generated here: 0 is returned, and Insert never writes a row.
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

    Public Function SegSucursalXRol_ListaDashboard() As List(Of TRegSegSucursalXRolDash)

        Try
            Dim listRegistros As New List(Of TRegSegSucursalXRolDash)
            Dim oSel As New TQuery(_Transaccion.Conexion)

            ' The inner join keeps only roles that seg_menu_X_rol links to module 38; a role with
            ' several menu entries in that module produces several joined rows per branch.
            Dim oJoin As New TJoin(TTipoJoin.Inner, "seg_menu_X_rol", "B", True)
            oJoin.Where(New TField("A", "rol_id"), OperadoresFiltros.Igual, New TField("B", "rol_id"))
            oJoin.Where(New TField("B", "Modulo_Id"), OperadoresFiltros.Igual, New TValue(38))

            ' Distinct collapses those repeats because no column of B is selected: a role with
            ' three menu rows in module 38 comes back once per branch.
            oSel.Distinct = True

            oSel.Selected(New TField("A", "Rol_Id", "RolId"))
            oSel.Selected(New TField("A", "Emp_Id", "EmpId"))
            oSel.Selected(New TField("A", "Suc_Id", "SuId"))
            oSel.Selected(New TField("A", "SxR_Fec_Actualizacion", "Fecha"))

            oSel.From(New TFrom("Seg_Sucursal_x_Rol", "A", True))
            oSel.From(oJoin)

            ' There are three outcomes: Nothing when Open fails, an empty list when no row
            ' matches, and otherwise one record per row.
            If oSel.Open Then
                If oSel.RowCount > 0 Then


                    ' CBool drops any row whose RolId converts to False, which for a numeric id
                    ' means 0; a null RolId makes CBool throw, and the Catch then returns Nothing.
                    listRegistros = (From p In oSel.Data.Rows Where CBool(p("RolId")) Select New TRegSegSucursalXRolDash With
                                  {
                                      .Rol_Id = p("RolId"),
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
            ' The error is logged and kept in _MsgError so that a caller receiving Nothing can
            ' read the reason.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function


End Class
