' Stores one record of the Bitacora_Conteo_Tablas log through the connection held by the inherited
' TManagerTable. The values come from the TRegBitacoraConteoTablas record exposed as Col. Callers
' fill Col and then call Insert, which also stamps the row with the current time. When Insert
' fails, the message is logged through Metodos.Save_Msg and left in _MsgError, so callers can read
' it after a False result.
Imports WELVAVEX.MENSAJES
Public Class TBitacoraConteoTablas
    Inherits WELVAVEX.AccesoTablas.TManagerTable
    ''' <summary>
    ''' Record shared by two methods: Insert reads its column values from here, and Record_Load
    ''' writes into it.
    ''' </summary>
    Private _Cols As New WELVAVEX.AccesoTablas.TRegBitacoraConteoTablas
    Public Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    Public Property Col As WELVAVEX.AccesoTablas.TRegBitacoraConteoTablas
        Get
            Return _Cols
        End Get
        Set(ByVal Value As WELVAVEX.AccesoTablas.TRegBitacoraConteoTablas)
            _Cols = Value
        End Set
    End Property
    Public Overrides Function Insert() As Boolean
        Try
            Dim Iny As New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)
            With Iny
                .Table = "Bitacora_Conteo_Tablas"
                .Into("Emp_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_id))
                .Into("Suc_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Suc_id))
                .Into("Caja_id", New WELVAVEX.AccesoDatos.TValue(_Cols.Caja_id))
                .Into("Tabla", New WELVAVEX.AccesoDatos.TValue(_Cols.Tabla))
                .Into("Conteo_Online", New WELVAVEX.AccesoDatos.TValue(_Cols.Conteo_Online))
                .Into("Conteo_Local", New WELVAVEX.AccesoDatos.TValue(_Cols.Conteo_Local))
                .Into("Estado", New WELVAVEX.AccesoDatos.TValue(_Cols.Estado))
                ' The timestamp column takes Now at the moment of insert rather than any value
                ' held in Col.
                .Into("Bitacora_Conteo_Tablas_Fec_Actualizacion", New WELVAVEX.AccesoDatos.TValue(Now))

                ' When Execute reports False, its message is logged with "Insert" as the source
                ' and copied to _MsgError. A thrown exception takes the Catch path below and ends
                ' the same way, with a False result.
                If .Execute() Then
                    Return True
                End If
                Metodos.Save_Msg(Me, .MSG_Error, "Insert")
                _MsgError = .MSG_Error
                Return False
            End With

        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean
        Return True
    End Function

    Public Overrides Function Remove() As Boolean
        Return False
    End Function

    Public Overrides Function List(Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            Return False
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function ListKey() As Boolean
        Try
            Return False

        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Protected Overrides Sub Record_Load()
        Dim Row As DataRow
        ' The record is reset first, then filled from row 0 of the first table in _Data. That row
        ' must exist, or the indexing throws.
        _Cols.Initialize()
        Row = _Data.Tables(0).Rows(0)
        With _Cols
            .Emp_id = Row("Emp_id")
            .Suc_id = Row("Suc_id")
            .Caja_id = Row("Caja_id")
        End With
        Row = Nothing
    End Sub
    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function
End Class
