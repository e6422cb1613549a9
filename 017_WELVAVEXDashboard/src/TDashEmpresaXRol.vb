' Maps the Seg_Empresa_x_Rol table, which links a Rol_Id to an Emp_Id, onto the TManagerTable
' operations, with Col holding the current pair. The working path is EmpresaXRol_Inserta: it calls
' Remove to clear the whole table, then copies each input pair into Col and calls Insert. If every
' step succeeds, the table ends up holding exactly the given list. Failures in the data methods
' are logged through Metodos.Save_Msg, kept in _MsgError and returned as False.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Public Class TDashEmpresaXRol
    Inherits TManagerTable

    Private _Cols As New TRegSegEmpresaXRolDash
    Private _Usuario As TRegSegUsuario

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Property Col() As TRegSegEmpresaXRolDash
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegSegEmpresaXRolDash)
            _Cols = value
        End Set
    End Property

    Public Property Usuario() As TRegSegUsuario
        Get
            Return _Usuario
        End Get
        Set(ByVal value As TRegSegUsuario)
            _Usuario = value
        End Set
    End Property

    ''' <summary>
    ''' Writes the current Col pair with a timestamp from the local clock. No duplicate check is
    ''' made, so repeated pairs in the input reach the database as given.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim QInsert As New TInsert(_Transaccion.Conexion)
            QInsert.Table = "Seg_Empresa_x_Rol"
            QInsert.Into("Rol_Id", New TValue(_Cols.Rol_Id))
            QInsert.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            QInsert.Into("ExR_Fec_Actualizacion", New TValue(Now))
            If QInsert.Execute Then
                Return True
            Else
                Call Metodos.Save_Msg(Me, QInsert.MSG_Error, "Insert")
                _MsgError = QInsert.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean
        Try
            Dim QUpDate As New TUpdate(_Transaccion.Conexion)
            If QUpDate.Execute Then
                Return True
            Else
                Call Metodos.Save_Msg(Me, QUpDate.MSG_Error, "Modify")
                _MsgError = QUpDate.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes with no Where clause, so every row of Seg_Empresa_x_Rol is removed, not just the
    ''' pair in Col. EmpresaXRol_Inserta relies on this.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim QDelete As New TDelete(_Transaccion.Conexion)
            QDelete.Table = "Seg_Empresa_x_Rol"
            If QDelete.Execute Then
                Return True
            Else
                Call Metodos.Save_Msg(Me, QDelete.MSG_Error, "Remove")
                _MsgError = QDelete.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function ListKey() As Boolean
        Return True
    End Function

    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Replaces all links with pListaEmpRol. A failed Remove, or the first failed Insert, throws
    ''' the stored message into the Catch, which logs it and returns False. Links removed or
    ''' inserted before that point are not rolled back here. An empty list clears the table and
    ''' returns True.
    ''' </summary>
    Public Function EmpresaXRol_Inserta(ByVal pListaEmpRol As List(Of TRegSegEmpresaXRolDash)) As Boolean
        Try
            If Remove() Then
                For Each RegEmpRol In pListaEmpRol
                    _Cols.Rol_Id = RegEmpRol.Rol_Id
                    _Cols.Emp_Id = RegEmpRol.Emp_Id
                    If Not Insert() Then
                        Throw New Exception(MSG_Error)
                    End If
                Next
            Else
                Throw New Exception(MSG_Error)
            End If
            Return True
        Catch ex As Exception
            Call Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Only resets Col; no row is read from the data set.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
    End Sub

    Protected Overrides Function GetNext_Identity() As Long
        Dim QTemp As New TQuery(_Transaccion.Conexion)
        QTemp.Selected(New TMax(New TField("A", "Nivel1_id"), "Maximo"))
        QTemp.From(New TFrom("Nivel1", "A", True))

        If QTemp.Open Then
            If IsDBNull(QTemp.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return QTemp.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            Return 1
        End If
    End Function
End Class
