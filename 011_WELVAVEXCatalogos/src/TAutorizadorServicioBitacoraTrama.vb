' Writes one row into the Autorizador_Servicio_Bitacora_Trama table from the values held in the
' Col record object. Callers fill Col's fields and then call Insert, which copies each field into
' the column of the same name. Insert runs on the connection of the inherited transaction. On
' failure it returns False, logs the error through Save_Msg and keeps the message in _MsgError.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Public Class TAutorizadorServicioBitacoraTrama
    Inherits WELVAVEX.AccesoTablas.TManagerTable
    ''' <summary>
    ''' Single row buffer read by Insert and reset by Record_Load; assigning a new object through
    ''' Col changes which values the next Insert writes.
    ''' </summary>
    Private _Cols As TRegAutorizadorServicioBitacoraTrama = New TRegAutorizadorServicioBitacoraTrama
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    Public Property Col() As TRegAutorizadorServicioBitacoraTrama
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegAutorizadorServicioBitacoraTrama)
            _Cols = value
        End Set
    End Property
    Public Overrides Function Insert() As Boolean
        Try
            ' Uses the inherited transaction's connection, so the row is written within that
            ' transaction; if _Transaccion is not set, the resulting exception is caught below and
            ' Insert returns False.
            With New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)
                .Table = "Autorizador_Servicio_Bitacora_Trama"
                ' Every column comes straight from the record, Bitacora_Fecha included, so nothing
                ' is generated here.
                .Into("Emp_Id", New TValue(_Cols.Emp_Id))
                .Into("TipoDoc_Id", New TValue(_Cols.TipoDoc_Id))
                .Into("Suc_Id", New TValue(_Cols.Suc_Id))
                .Into("Caja_Id", New TValue(_Cols.Caja_Id))
                .Into("Documento_Id", New TValue(_Cols.Documento_Id))
                .Into("Autorizador_Id", New TValue(_Cols.Autorizador_Id))
                .Into("Servicio_Id", New TValue(_Cols.Servicio_Id))
                .Into("Documento_Serv_Externo", New TValue(_Cols.Documento_Serv_Externo))
                .Into("Bitacora_Trama", New TValue(_Cols.Bitacora_Trama))
                .Into("Bitacora_Estado", New TValue(_Cols.Bitacora_Estado))
                .Into("Bitacora_Codigo_Respuesta", New TValue(_Cols.Bitacora_Codigo_Respuesta))
                .Into("Bitacora_Referencia", New TValue(_Cols.Bitacora_Referencia))
                .Into("Bitacora_Usuario", New TValue(_Cols.Bitacora_Usuario))
                .Into("Bitacora_Fecha", New TValue(_Cols.Bitacora_Fecha))
                If .Execute Then
                    Return True
                Else
                    ' Turns a failed Execute into an exception so it takes the same catch path as
                    ' connection errors.
                    Throw New Exception(.MSG_Error)
                End If
            End With
        Catch ex As Exception
            ' The error is logged under the name "Insert", and the message is kept so a caller
            ' that gets False can read the reason.
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    Public Overrides Function Modify() As Boolean
        Try
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Overrides Function Remove() As Boolean
        Try
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Overrides Function ListKey() As Boolean
        Try
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Overrides Function List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
    End Sub
    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function
End Class
