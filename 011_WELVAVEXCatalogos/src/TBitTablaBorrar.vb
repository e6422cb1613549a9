Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

''' <summary>
''' Records which table was purged: its name, its Consecutivo and the deletion time.
''' </summary>
Public Class TBitTablaBorrar
    Inherits TManagerTable

    Private _Cols As TRegBitTablaBorrar
    Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        _Transaccion = New TTransaction(pConexion)
        _Cols = New TRegBitTablaBorrar
    End Sub
    ''' <summary>
    ''' After Free, _Transaccion and Col are Nothing. A later Insert on this instance fails in its
    ''' Catch and returns False.
    ''' </summary>
    Public Sub Free()
        Try
            _Transaccion.Conexion.Close()
            _Transaccion = Nothing
            _Cols = Nothing
        Catch ex As Exception

        End Try
    End Sub
    Public Property Col As TRegBitTablaBorrar
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegBitTablaBorrar)
            _Cols = value
        End Set
    End Property
    Public Overrides Function Insert() As Boolean
        Try
            Dim oCommand As New TInsert(_Transaccion.Conexion)
            oCommand.Table = "Bit_Tabla_Borrar"
            oCommand.Into("Tabla_Nombre", New TValue(_Cols.Tabla_Nombre))
            oCommand.Into("Consecutivo", New TValue(_Cols.Consecutivo))
            ' The deletion time is taken from the clock, not from Col.
            oCommand.Into("Tabla_Fec_Borra", New TValue(Now))
            If oCommand.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, oCommand.MSG_Error, "Insert")
                _MsgError = oCommand.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    Public Overrides Function Modify() As Boolean

    End Function
    Public Overrides Function Remove() As Boolean

    End Function
    Public Overrides Function ListKey() As Boolean

    End Function
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean

    End Function
    Protected Overrides Function GetNext_Identity() As Long

    End Function
    Protected Overrides Sub Record_Load()

    End Sub
End Class
