' Reloads the Nivel3 table from a list. Nivel3_Inserta empties the table with Remove, then copies
' each entry's Emp_id, Nivel1_id, Nivel2_id, Nivel3_id and Nombre into the shared _Cols record and
' calls Insert. Each row is stamped with the client's Now. GetNext_Identity offers the current
' maximum Nivel3_id plus one, while inserts keep the ids supplied in the list. Record_Load resets
' _Cols through Initialize.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas


Public Class TDashNivel3
    Inherits TManagerTable

    Private _Cols As TRegNivel3Dash
    Private _Usuario As TRegSegUsuario


    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        _Cols = New TRegNivel3Dash
    End Sub

    Public Property Col() As TRegNivel3Dash
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegNivel3Dash)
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
    ''' Writes one row keyed by Emp_id, Nivel1_id, Nivel2_id and Nivel3_id from _Cols. On a command
    ''' error or exception it logs the message, sets _MsgError and returns False.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try

            Dim Comm As New TInsert(_Transaccion.Conexion)
            Comm.Table = "Nivel3"
            Comm.Into("Emp_id", New TValue(_Cols.Emp_id))
            Comm.Into("Nivel1_id", New TValue(_Cols.Nivel1_id))
            Comm.Into("Nivel2_id", New TValue(_Cols.Nivel2_id))
            Comm.Into("Nivel3_id", New TValue(_Cols.Nivel3_id))
            Comm.Into("Nivel3_Nombre", New TValue(_Cols.Nombre))
            ' The update time is taken from the client clock when this insert is built.
            Comm.Into("Nivel3_Fec_Actualizacion", New TValue(Now))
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
    ''' No condition is set, so the delete targets the entire Nivel3 table. Nivel3_Inserta depends
    ''' on that before reloading.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim Comm As New TDelete(_Transaccion.Conexion)
            Comm.Table = "Nivel3"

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
    ''' Clears the table, then inserts pListaNivel3 in order. An empty list leaves it empty and
    ''' returns True. A failed insert stops the loop, keeping earlier rows and skipping later ones.
    ''' </summary>
    Public Function Nivel3_Inserta(ByVal pListaNivel3 As List(Of WELVAVEX.AccesoTablas.TRegNivel3Dash)) As Boolean
        Try

            If Not Remove() Then
                Throw New Exception(MSG_Error)
            End If

            For Each Reg As TRegNivel3Dash In pListaNivel3
                ' All five fields Insert reads are refreshed here, so no value from a previous
                ' entry carries over.
                _Cols.Emp_id = Reg.Emp_id
                _Cols.Nivel1_id = Reg.Nivel1_id
                _Cols.Nivel2_id = Reg.Nivel2_id
                _Cols.Nivel3_id = Reg.Nivel3_id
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
    ''' Queries MAX(Nivel3_id) as Maximo. DBNull from an empty table returns 1, a maximum of 12
    ''' returns 13, and a query that fails to open also returns 1.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim Consulta As New TQuery(_Transaccion.Conexion)
        Consulta.Selected(New TMax(New TField("A", "Nivel3_id"), "Maximo"))
        Consulta.From(New TFrom("Nivel3", "A", True))
        If Consulta.Open Then
            If IsDBNull(Consulta.Data.Rows(0).Item("Maximo")) Then Return 1L Else Return Consulta.Data.Rows(0).Item("Maximo") + 1
        Else
            Return 1
        End If
    End Function
End Class
