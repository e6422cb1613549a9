' Writes one row to Inv_Cola_Comprometido from the values held in Col. Insert is the only method
' here that runs a statement. Modify, Remove, ListKey and List return False without touching the
' database, and the identity hook returns 1. Callers fill Col, or replace it, before calling
' Insert.
Imports WELVAVEX.AccesoDatos

Public Class TColaComprometido
    Inherits AccesoTablas.TManagerTable

#Region "Properties Privadas"

    Private _Cols As AccesoTablas.TRegColaComprometido

#End Region

#Region "Properties Publicas"

    Public Sub New(pConexion As AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
        ' Col starts as a fresh record, so Insert can read every field even when the caller set
        ' only some of them.
        _Cols = New AccesoTablas.TRegColaComprometido()
    End Sub

    Public Property Col() As AccesoTablas.TRegColaComprometido
        Get
            Return _Cols
        End Get
        Set(value As AccesoTablas.TRegColaComprometido)
            _Cols = value
        End Set
    End Property

#End Region

#Region "Generados"

    Overrides Function Insert() As Boolean
        Try
            ' The insert runs on the connection of the inherited transaction, so the row is
            ' written inside whatever transaction that connection carries.
            Dim myInsert As New AccesoDatos.TInsert(_Transaccion.Conexion)
            myInsert.Table = "Inv_Cola_Comprometido"
            myInsert.Into("Emp_id", New TValue(_Cols.Emp_id))
            myInsert.Into("Suc_id", New TValue(_Cols.Suc_id))
            myInsert.Into("bodega_id", New TValue(_Cols.Bodega_id))
            myInsert.Into("Articulo_id", New TValue(_Cols.Articulo_id))
            ' Cola_Fecha is taken from Col.Fecha as given; unlike other inserts in this code, it
            ' is not stamped with Now.
            myInsert.Into("Cola_Fecha", New TValue(_Cols.Fecha))
            myInsert.Into("Cola_Cantidad", New TValue(_Cols.Cantidad))
            myInsert.Into("Documento_tipo", New TValue(_Cols.Documento_Tipo))
            myInsert.Into("Documento_id", New TValue(_Cols.Documento_Id))


            ' On failure the message is both logged and kept in _MsgError, so the caller can read
            ' it after the False return.
            If myInsert.Execute Then
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, myInsert.MSG_Error, "Insert")
                _MsgError = myInsert.MSG_Error
                Return False
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False

        End Try
    End Function


    Overrides Function Modify() As Boolean
        Return False
    End Function


    Overrides Function Remove() As Boolean
        Return False

    End Function
    Overrides Function ListKey() As Boolean
        Return False

    End Function


    Overrides Function List(ByVal Param As AccesoTablas.ParamFilter) As Boolean
        Return False

    End Function


#End Region

#Region "Eventos"

    Protected Overrides Sub Record_Load()
    End Sub

    ''' <summary>
    ''' Insert never calls this, because every key column of the row comes from Col.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        'No se utiliza
        Return 1

    End Function

#End Region

End Class
