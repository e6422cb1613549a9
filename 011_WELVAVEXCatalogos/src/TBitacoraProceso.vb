' Records a menu or process use in Bitacora_Proceso: the module, the menu id and name, the user,
' the current time and an XML string, all taken from Col except the time. The constructor gives
' the instance its own TTransaction on the supplied connection, and Insert is the only operation
' with a body. Failures are logged with Save_Msg and stored in _MsgError.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports System.Xml.Serialization
Public Class TBitacoraProceso
    Inherits TManagerTable

    Private _Cols As TRegBitacoraProceso
    Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        _Transaccion = New TTransaction(pConexion)
        _Cols = New TRegBitacoraProceso
    End Sub

    Public Property Col As TRegBitacoraProceso
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegBitacoraProceso)
            _Cols = value
        End Set
    End Property
    Public Overrides Function Insert() As Boolean
        Try
            Dim oCommand As New TInsert(_Transaccion.Conexion)
            oCommand.Table = "Bitacora_Proceso"
            oCommand.Into("Modulo_Id", New TValue(_Cols.Modulo_Id))
            oCommand.Into("Menu_Id", New TValue(_Cols.Menu_Id))
            oCommand.Into("Menu_Nombre", New TValue(_Cols.Menu_Nombre))
            oCommand.Into("Usuario_Id", New TValue(_Cols.Usuario_Id))
            ' The log time is always Now; Col has no date that is written here.
            oCommand.Into("Bitacora_Fecha", New TValue(Now))
            oCommand.Into("Bitacora_XML", New TValue(_Cols.XML))
            If oCommand.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, oCommand.MSG_Error, "Insert")
                _MsgError = oCommand.MSG_Error
                Return False
            End If
        Catch ex As Exception
            ' On an exception, ex.Source rather than the method name is passed as the location.
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Empty overrides: they return False or 0 and do nothing.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean

    End Function
    Public Overrides Function ListKey() As Boolean

    End Function
    Public Overrides Function Modify() As Boolean

    End Function
    Public Overrides Function Remove() As Boolean

    End Function
    Protected Overrides Function GetNext_Identity() As Long

    End Function
    Protected Overrides Sub Record_Load()

    End Sub

End Class
