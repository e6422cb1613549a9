' Records in Report_Bitacora_Accesos that a user opened a report. Callers fill the Col record and
' then call Insert, which writes its fields along with the server's current time. Every other
' table operation here throws NotImplementedException.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.AccesoTablas
Imports System.Data.SqlClient


Public Class TReportBitacoraAccesos
    Inherits TManagerTable

#Region "Metodos"

    Private _Cols As New TRegReportBitacoraAccesos

    Public Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)

    End Sub

    ''' <summary>
    ''' Overloads hides the base Col with this typed record, and Insert reads its fields from it.
    ''' </summary>
    Public Overloads Property Col() As TRegReportBitacoraAccesos
        Get
            Return _Cols
        End Get
        Set(value As TRegReportBitacoraAccesos)
            _Cols = value
        End Set
    End Property


    Public Overrides Function Insert() As Boolean

        ' Insert never throws. A failed Execute or any exception is logged through Save_Msg, kept
        ' in _MsgError and reported as False.
        Try
            Dim Operacion As New TInsert(_Transaccion.Conexion)

            With Operacion
                .Table = "Report_Bitacora_Accesos"
                ' The table column is Reporte_Id, while the record property is Report_Id.
                .Into("Reporte_Id", New TValue(_Cols.Report_Id))
                .Into("Reporte_Nombre", New TValue(_Cols.Reporte_Nombre))
                .Into("Usuario_Id", New TValue(_Cols.Usuario_Id))
                .Into("Modulo_Id", New TValue(_Cols.Modulo_Id))
                .Into("Menu_Id", New TValue(_Cols.Menu_Id))
                ' Getdate() is sent as an expression, so the timestamp comes from the database
                ' server rather than this machine.
                .Into("Fecha", New TField("Getdate()"))

                If .Execute Then
                    Return True
                Else
                    Save_Msg(Me, .MSG_Error, "Insert")
                    _MsgError = .MSG_Error
                    Return False
                End If

            End With

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    Public Overrides Function Remove() As Boolean
        Throw New NotImplementedException
    End Function

    Public Overrides Function Modify() As Boolean
        Throw New NotImplementedException
    End Function

    Public Overrides Function ListKey() As Boolean
        Throw New NotImplementedException
    End Function

    Public Overrides Function List(Param As ParamFilter) As Boolean
        Throw New NotImplementedException
    End Function

    Protected Overrides Sub Record_Load()
        Throw New NotImplementedException
    End Sub

    Protected Overrides Function GetNext_Identity() As Long
        Throw New NotImplementedException
    End Function

#End Region

End Class
