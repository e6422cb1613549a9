' Reads module 38's menu-to-user assignments, with their role and user ids, into
' TRegSegMenuXUsuarioDash records for a dashboard. The constructor hands the connection to
' TManagerTable, and SegMenuXUsuario_ListaDashboard builds and opens a TQuery on the inherited
' _Transaccion.Conexion, mapping each row by its column aliases. A failed open or a thrown
' exception returns Nothing. Only the exception path also records the message in _MsgError and
' through Save_Msg.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES
Public Class TSegMenuXUsuarioDash
    Inherits TManagerTable 'hereda lo sguiente 


    Private _Cols As New TRegSegMenuXUsuarioDash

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

    Public Function SegMenuXUsuario_ListaDashboard() As List(Of TRegSegMenuXUsuarioDash)

        Try

            Dim Lista As New List(Of TRegSegMenuXUsuarioDash)

            Dim qConsulta As New TQuery(_Transaccion.Conexion)
            ' B is joined on role id and module 38, but none of its columns are selected. So the
            ' left join keeps every A row and can only duplicate it, once per matching B row, and
            ' Distinct removes those duplicates.
            Dim jo As New TJoin(TTipoJoin.Left, "seg_menu_X_usuario", "B", True)

            Call jo.Where(New TField("A", "Rol_Id"), OperadoresFiltros.Igual, New TField("B", "Rol_Id"))
            Call jo.Where(New TField("B", "Modulo_Id"), OperadoresFiltros.Igual, New TValue(38))

            qConsulta.Distinct = True

            qConsulta.Selected(New TField("A", "Modulo_Id", "ModuloId"))
            qConsulta.Selected(New TField("A", "Menu_Id", "MenuId"))
            qConsulta.Selected(New TField("A", "Rol_Id", "RolId"))
            qConsulta.Selected(New TField("A", "Usuario_Id", "UsuarioId"))
            qConsulta.Selected(New TField("A", "MxU_Fec_Actualizacion", "Fecha"))
            Call qConsulta.Where(New TField("A", "Modulo_Id"), OperadoresFiltros.Igual, New TValue(38))
            Call qConsulta.From(New TFrom("Seg_Menu_x_Usuario", "A", True))
            Call qConsulta.From(jo)

            If qConsulta.Open Then
                If qConsulta.RowCount > 0 Then


                    ' Only rows whose UsuarioId converts to True, that is a nonzero value, survive
                    ' this implicit Boolean test. Rows with user id 0 are left out of the list
                    ' even though the query returned them.
                    Lista = (From DataRow As Object In qConsulta.Data.Rows
                             Where DataRow("UsuarioId")
                             Select New TRegSegMenuXUsuarioDash With {
                                 .Modulo_Id = DataRow("ModuloId"),
                                 .Menu_Id = DataRow("MenuId"),
                                 .Rol_Id = DataRow("RolId"),
                                 .Usuario_Id = DataRow("UsuarioId"),
                                 .Fec_Actualizacion = DataRow("Fecha")
                                  }).ToList

                End If
            Else
                Lista = Nothing
            End If

            ' The caller gets Nothing when the query fails to open, an empty list when it opens
            ' with no rows, and the mapped records otherwise.
            Return Lista

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try

    End Function

End Class
