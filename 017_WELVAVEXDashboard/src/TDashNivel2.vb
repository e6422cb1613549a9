' Reloads the Nivel2 table from a list. Nivel2_Inserta clears the table through Remove, then
' copies each entry's Emp_id, Nivel1_id, Nivel2_id and Nombre into the shared _Cols record and
' inserts it. Row update times come from the client clock through Now. GetNext_Identity computes
' the next Nivel2_id as the current maximum plus one, while the insert path writes the ids
' supplied in the list. Record_Load resets _Cols through its Initialize method.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas


Public Class TDashNivel2
    Inherits TManagerTable

    Private _Cols As TRegNivel2Dash
    Private _Usuario As TRegSegUsuario


    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        _Cols = New TRegNivel2Dash
    End Sub

    Public Property Col() As TRegNivel2Dash
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegNivel2Dash)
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
    ''' Inserts one row from _Cols. It returns True on success, or logs the error, stores it in
    ''' _MsgError and returns False.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try

            Dim Comm As New TInsert(_Transaccion.Conexion)
            Comm.Table = "Nivel2"
            Comm.Into("Emp_id", New TValue(_Cols.Emp_id))
            Comm.Into("Nivel1_id", New TValue(_Cols.Nivel1_id))
            Comm.Into("Nivel2_id", New TValue(_Cols.Nivel2_id))
            Comm.Into("Nivel2_Nombre", New TValue(_Cols.Nombre))
            ' Now is read on the client each time Insert runs, unlike the Getdate() expression the
            ' dashboard tables send to the server.
            Comm.Into("Nivel2_Fec_Actualizacion", New TValue(Now))
            If Comm.Execute() Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Comm.MSG_Error, "Insert")
                _MsgError = Comm.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean
        Try

            Dim Comm As New TUpdate(_Transaccion.Conexion)
            If Comm.Execute() Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Comm.MSG_Error, "Modify")
                _MsgError = Comm.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The delete carries no condition, so it covers the whole Nivel2 table. Nivel2_Inserta depends
    ''' on that to empty it before reloading.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim Comm As New TDelete(_Transaccion.Conexion)
            Comm.Table = "Nivel2"

            If Comm.Execute() Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Comm.MSG_Error, "Remove")
                _MsgError = Comm.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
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
    ''' Returns False as soon as the delete or any insert fails, leaving rows inserted before the
    ''' failure in place. An empty list clears the table and returns True.
    ''' </summary>
    Public Function Nivel2_Inserta(ByVal pListaNivel2 As List(Of WELVAVEX.AccesoTablas.TRegNivel2Dash)) As Boolean
        Try

            If Not Remove() Then
                Throw New Exception(MSG_Error)
            End If

            For Each Reg As TRegNivel2Dash In pListaNivel2
                ' Only these four fields are copied, matching the columns Insert writes.
                _Cols.Emp_id = Reg.Emp_id
                _Cols.Nivel1_id = Reg.Nivel1_id
                _Cols.Nivel2_id = Reg.Nivel2_id
                _Cols.Nombre = Reg.Nombre

                If Not Insert() Then Throw New Exception(MSG_Error)
            Next

            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
    End Sub

    ''' <summary>
    ''' Reads MAX(Nivel2_id) under the alias Maximo. An empty table gives DBNull and returns 1, a
    ''' maximum of 7 returns 8, and a failed query also returns 1.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim Consulta As New TQuery(_Transaccion.Conexion)
        Consulta.Selected(New TMax(New TField("A", "Nivel2_id"), "Maximo"))
        Consulta.From(New TFrom("Nivel2", "A", True))

        If Consulta.Open Then
            If IsDBNull(Consulta.Data.Rows(0).Item("Maximo")) Then Return 1L Else Return Consulta.Data.Rows(0).Item("Maximo") + 1
        Else
            Return 1
        End If
    End Function
End Class
