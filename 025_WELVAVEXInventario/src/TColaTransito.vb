' Writes one row to the Inv_Cola_Transito table from the values in a TRegColaTransito record,
' using a TInsert on the current transaction's connection. Callers fill Col before calling Insert.
' Modify, Remove, ListKey and List return False and touch no data.
Imports WELVAVEX.AccesoDatos

Public Class TColaTransito
    Inherits AccesoTablas.TManagerTable

#Region "Properties Privadas"

    Private _Cols As AccesoTablas.TRegColaTransito

#End Region

#Region "Properties Publicas"

    Public Sub New(pConexion As AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
        ' Starts with a new record so Insert has fields to read even before Col is set.
        _Cols = New AccesoTablas.TRegColaTransito()
    End Sub

    Public Property Col() As AccesoTablas.TRegColaTransito
        Get
            Return _Cols
        End Get
        Set(value As AccesoTablas.TRegColaTransito)
            _Cols = value
        End Set
    End Property

#End Region

#Region "Generados"

    Overrides Function Insert() As Boolean
        Try
            Dim myInsert As New AccesoDatos.TInsert(_Transaccion.Conexion)
            myInsert.Table = "Inv_Cola_Transito"
            ' Record fields map to columns by name, except that Fecha, Cantidad and Tipo go to the
            ' Cola_-prefixed columns.
            myInsert.Into("Emp_id", New TValue(_Cols.Emp_id))
            myInsert.Into("Suc_id", New TValue(_Cols.Suc_id))
            myInsert.Into("bodega_id", New TValue(_Cols.Bodega_id))
            myInsert.Into("Articulo_id", New TValue(_Cols.Articulo_id))
            myInsert.Into("Cola_Fecha", New TValue(_Cols.Fecha))
            myInsert.Into("Cola_Cantidad", New TValue(_Cols.Cantidad))
            myInsert.Into("Documento_tipo", New TValue(_Cols.Documento_Tipo))
            myInsert.Into("Documento_id", New TValue(_Cols.Documento_Id))
            myInsert.Into("Cola_Tipo", New TValue(_Cols.Tipo))


            If myInsert.Execute Then
                Return True
            Else
                ' A failed execute is logged and its message kept in _MsgError, so callers get
                ' False and can read the reason.
                MENSAJES.Metodos.Save_Msg(Me, myInsert.MSG_Error, "Insert")
                _MsgError = myInsert.MSG_Error
                Return False
            End If

        Catch ex As Exception
            ' Exceptions are handled the same way, so Insert returns False instead of throwing.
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

    Protected Overrides Function GetNext_Identity() As Long
        'No se utiliza
        Return 1

    End Function

#End Region

End Class
