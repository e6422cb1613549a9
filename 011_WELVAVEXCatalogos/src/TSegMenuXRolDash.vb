' Reads the menu-to-role assignments of module 38 into TRegSegMenuXRolDash records for a
' dashboard. SegMenuXRol_ListaDashboard builds a TQuery on the _Transaccion.Conexion inherited
' from TManagerTable, opens it and copies each row into a record by its column aliases. If the
' query fails to open, or an exception is raised, the method returns Nothing.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES
Public Class TSegMenuXRolDash
    Inherits TManagerTable 'hereda lo sguiente 


    Private _Cols As New TRegSegMenuXRolDash

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Function SegMenuXRol_ListaDashboard() As List(Of TRegSegMenuXRolDash)

        Try

            Dim Lista As New List(Of TRegSegMenuXRolDash)

            Dim qConsulta As New TQuery(_Transaccion.Conexion)
            ' B is joined on the same role and on module 38, but none of its columns are selected.
            ' As a left join it keeps every A row and can only repeat it once per matching B row,
            ' so Distinct folds those copies back to one.
            Dim jo As New TJoin(TTipoJoin.Left, "seg_menu_X_rol", "B", True)

            Call jo.Where(New TField("A", "Rol_Id"), OperadoresFiltros.Igual, New TField("B", "Rol_Id"))
            Call jo.Where(New TField("B", "Modulo_Id"), OperadoresFiltros.Igual, New TValue(38))

            qConsulta.Distinct = True

            qConsulta.Selected(New TField("A", "Modulo_Id", "ModuloId"))
            qConsulta.Selected(New TField("A", "Menu_Id", "MenuId"))
            qConsulta.Selected(New TField("A", "Rol_Id", "RolId"))
            qConsulta.Selected(New TField("A", "MxR_Fec_Actualizacion", "Fecha"))
            Call qConsulta.Where(New TField("A", "Modulo_Id"), OperadoresFiltros.Igual, New TValue(38))
            Call qConsulta.From(New TFrom("Seg_Menu_x_Rol", "A", True))
            Call qConsulta.From(jo)

            If qConsulta.Open Then
                If qConsulta.RowCount > 0 Then


                    ' The Where clause converts RolId to Boolean through late binding, so a RolId
                    ' of 0 is dropped and any other value is kept. For ids 4, 0 and 9 the list
                    ' holds two records.
                    Lista = (From DataRow As Object In qConsulta.Data.Rows
                             Where DataRow("RolId")
                              Select New TRegSegMenuXRolDash With {
                                 .Modulo_Id = DataRow("ModuloId"),
                                 .Menu_Id = DataRow("MenuId"),
                                 .Rol_Id = DataRow("RolId"),
                                 .Fec_Actualizacion = DataRow("Fecha")
                                  }).ToList

                End If
            Else
                ' A failed open gives Nothing, while an open that returns zero rows gives the
                ' empty list created above, so callers can tell the two cases apart.
                Lista = Nothing
            End If

            Return Lista

        Catch ex As Exception
            ' Only the exception path logs through Save_Msg and stores the message in _MsgError.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try


    End Function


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

End Class
