' Serves a dashboard list of company-user pairs from Seg_Empresa_x_Usuario. Every inherited CRUD
' override is inert. The query runs on the base class's _Transaccion.Conexion and maps each row
' into a TRegSegEmpresaXUsuarioDash. Exceptions are logged and their message is kept in _MsgError.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Public Class TSegEmpresaXUsuarioDash
    Inherits TManagerTable
    Dim _Cols As New TRegSegEmpresaXUsuarioDash
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Protected Overrides Function GetNext_Identity() As Long
        Return 0
    End Function

    ''' <summary>
    ''' Insert, List, ListKey, Modify and Remove all report False, so records cannot be written or
    ''' listed through the standard manager path.
    ''' </summary>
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

    ''' <summary>
    ''' Returns an empty list when the query opens but finds no rows. It returns Nothing when Open
    ''' fails or an exception occurs, so callers must check for both.
    ''' </summary>
    Public Function SegEmpresaXUsuario_ListaDashboard() As List(Of TRegSegEmpresaXUsuarioDash)
        Try
            Dim _SegEmpresaXUsuario As New List(Of TRegSegEmpresaXUsuarioDash)
            Dim _SegEmpresaXUsuario_Cmd As New TQuery(_Transaccion.Conexion)
            '*************
            Dim _Join As New TJoin(TTipoJoin.Inner, "seg_menu_X_usuario", "B", True)
            ' The inner join keeps only users that also have a seg_menu_X_usuario row with
            ' Modulo_Id 38. Distinct collapses duplicates caused by several such menu rows.
            _Join.Where(New TField("A", "usuario_id"), OperadoresFiltros.Igual, New TField("B", "usuario_id"))
            _Join.Where(New TField("B", "Modulo_Id"), OperadoresFiltros.Igual, New TValue(38))
            '*************
            _SegEmpresaXUsuario_Cmd.Distinct = True
            ' The aliases EmpId, UsuarioId and Fecha are the column names read when mapping rows
            ' below.
            _SegEmpresaXUsuario_Cmd.Selected(New TField("A", "Emp_Id", "EmpId"))
            _SegEmpresaXUsuario_Cmd.Selected(New TField("A", "Usuario_Id", "UsuarioId"))
            _SegEmpresaXUsuario_Cmd.Selected(New TField("A", "ExU_Fec_Actualizacion", "Fecha"))
            _SegEmpresaXUsuario_Cmd.From(New TFrom("Seg_Empresa_x_Usuario", "A", True))
            _SegEmpresaXUsuario_Cmd.From(_Join)
            If _SegEmpresaXUsuario_Cmd.Open Then
                If _SegEmpresaXUsuario_Cmd.RowCount > 0 Then
                    _SegEmpresaXUsuario = (From Fila In _SegEmpresaXUsuario_Cmd.Data.Rows
                                Where (Fila("UsuarioId"))
                                Select New TRegSegEmpresaXUsuarioDash With {.Usuario_Id = Fila("UsuarioId"), .Emp_Id = Fila("EmpId"), .Fec_Actualizacion = Fila("Fecha")}).ToList()
                End If
            Else
                _SegEmpresaXUsuario = Nothing
            End If
            Return _SegEmpresaXUsuario
        Catch ex As Exception
            ' _MsgError keeps the message so a caller that receives Nothing can find out why.
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

End Class
