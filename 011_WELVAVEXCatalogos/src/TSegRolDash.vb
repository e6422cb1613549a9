' Lists roles from seg_rol as TRegSegRolDash records holding id, name, parent and level for a
' dashboard. SegRol_ListaDashboard builds a distinct TQuery over seg_rol left-joined to
' seg_menu_X_rol, opens it on the inherited _Transaccion.Conexion and maps the rows by alias. It
' returns Nothing on a failed open or an exception, and an empty list when no rows are returned.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES
Public Class TSegRolDash
    Inherits TManagerTable 'hereda lo sguiente 


    Private _Cols As New TRegSegRolDash

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Protected Overrides Function GetNext_Identity() As Long

    End Function

    Public Overrides Function Insert() As Boolean

    End Function

    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean

    End Function

    Public Overrides Function ListKey() As Boolean

    End Function

    Public Overrides Function Modify() As Boolean

    End Function

    Protected Overrides Sub Record_Load()

    End Sub

    Public Overrides Function Remove() As Boolean

    End Function

    Public Function SegRol_ListaDashboard() As List(Of TRegSegRolDash)
        Try
            Dim Lista As New List(Of TRegSegRolDash)

            Dim qConsulta As New TQuery(_Transaccion.Conexion)

            ' The module 38 test sits only in the join condition, and the outer query has no
            ' Where. So with a left join every role is returned whether it matches or not, and the
            ' join's only effect on the result is duplicated role rows, which Distinct removes.
            Dim jo As New TJoin(TTipoJoin.Left, "seg_menu_X_rol", "B", True)

            Call jo.Where(New TField("A", "rol_id"), OperadoresFiltros.Igual, New TField("B", "rol_id"))
            Call jo.Where(New TField("B", "Modulo_Id"), OperadoresFiltros.Igual, New TValue(38))

            qConsulta.Distinct = True

            qConsulta.Selected(New TField("A", "Rol_Id", "Id"))
            qConsulta.Selected(New TField("A", "Rol_Nombre", "Nombre"))
            qConsulta.Selected(New TField("A", "Rol_Padre", "Padre"))
            qConsulta.Selected(New TField("A", "Rol_Nivel", "Nivel"))

            Call qConsulta.From(New TFrom("seg_rol", "A", True))
            Call qConsulta.From(jo)

            If qConsulta.Open Then
                If qConsulta.RowCount > 0 Then
                    ' Rows with Id 0 fail the implicit Boolean test and are skipped, so a role
                    ' stored with id 0 never appears in the list.
                    Lista = (From DataRow As Object In qConsulta.Data.Rows
                             Where DataRow("Id")
                             Select New TRegSegRolDash With {
                                      .Rol_Id = DataRow("Id"),
                                      .Nombre = DataRow("Nombre"),
                                      .Padre = DataRow("Padre"),
                                      .Nivel = DataRow("Nivel")
                                      }).ToList
                End If

            Else
                Lista = Nothing
            End If


            Return Lista
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message

            Return Nothing
        End Try

    End Function


End Class
