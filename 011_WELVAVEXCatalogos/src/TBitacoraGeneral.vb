' Writes one row to Bitacora_General per Insert call, copying the company, branch, warehouse,
' till, document, user and article ids, a type and three data fields from Col. The timestamp is
' the current time unless the record is flagged Sincroniza, in which case the date already carried
' in Col is kept. No TTransaction is built here, so commands use whatever _Transaccion the base
' constructor provides. Every other override throws NotImplementedException, so instances can only
' insert.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TBitacoraGeneral
    Inherits TManagerTable

    ''' <summary>
    ''' Created with the field, so Col is not Nothing unless a caller assigns Nothing.
    ''' </summary>
    Private _Cols As New TRegBitacoraGeneral
    Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Property Col As TRegBitacoraGeneral
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegBitacoraGeneral)
            _Cols = value
        End Set
    End Property
    Public Overrides Function Insert() As Boolean
        Try
            ' A record flagged Sincroniza keeps its original Fecha. Otherwise Fecha is overwritten
            ' with Now on the object Col refers to, so the caller sees the new value too.
            If Not _Cols.Sincroniza Then
                _Cols.Fecha = Now
            End If
            Dim oComando As New TInsert(_Transaccion.Conexion)
            oComando.Table = "Bitacora_General"
            oComando.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            oComando.Into("Suc_Id", New TValue(_Cols.Suc_Id))
            oComando.Into("Bodega_Id", New TValue(_Cols.Bodega_Id))
            oComando.Into("Caja_Id", New TValue(_Cols.Caja_Id))
            oComando.Into("TipoDoc_Id", New TValue(_Cols.TipoDoc_Id))
            oComando.Into("Documento_Id", New TValue(_Cols.Documento_Id))
            oComando.Into("Usuario_Id", New TValue(_Cols.Usuario_Id))
            oComando.Into("Articulo_Id", New TValue(_Cols.Articulo_Id))
            oComando.Into("Bitacora_Tipo", New TValue(_Cols.Tipo))
            oComando.Into("Bitacora_Fecha", New TValue(_Cols.Fecha))
            oComando.Into("Bitacora_Dato1", New TValue(_Cols.Dato1))
            oComando.Into("Bitacora_Dato2", New TValue(_Cols.Dato2))
            oComando.Into("Bitacora_Dato3", New TValue(_Cols.Dato3))
            ' A failed Execute becomes an exception, which is logged under "Insert" and turned
            ' into False.
            If Not oComando.Execute Then
                Throw New Exception(oComando.MSG_Error)
            End If
            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' These overrides throw, unlike the empty overrides elsewhere in the document that quietly
    ''' return default values.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Throw New NotImplementedException
    End Function
    Public Overrides Function Remove() As Boolean
        Throw New NotImplementedException
    End Function
    Public Overrides Function ListKey() As Boolean
        Throw New NotImplementedException
    End Function
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Throw New NotImplementedException
    End Function
    Protected Overrides Sub Record_Load()
        Throw New NotImplementedException
    End Sub
    Protected Overrides Function GetNext_Identity() As Long
        Throw New NotImplementedException
    End Function
End Class
