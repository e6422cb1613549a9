' Maintains the Promocion_Volumen_Articulo rows that link articles to a volume promotion for a
' company, through the table manager's transaction connection. Every command and query reads its
' keys from the shared _Cols record. Callers therefore set Col before calling Insert, Remove,
' RemovePromo or Lista: Emp_Id and Promocion_Id, plus Articulo_Id for single rows.
' Insertar_Lista_Articulo drives Insert once per list entry by overwriting those same keys.
' Failures go to Save_Msg and _MsgError instead of being thrown to the caller.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.BITACORASQL
Public Class TPromoVolumenArticulo
    Inherits WELVAVEX.AccesoTablas.TManagerTable
    ''' <summary>
    ''' Holds the key values that every command and query here reads. Insertar_Lista_Articulo
    ''' overwrites it, so after a batch it holds the keys of the last entry attempted.
    ''' </summary>
    Private _Cols As New TRegPromoVolArt
    Private _Bitacora As TBitacoraSQL = New TBitacoraSQL()
    Public Sub New(pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    Public Property Col As WELVAVEX.AccesoTablas.TRegPromoVolArt
        Get
            Return _Cols
        End Get
        Set(value As WELVAVEX.AccesoTablas.TRegPromoVolArt)
            _Cols = value
        End Set
    End Property

    Protected Overrides Function GetNext_Identity() As Long

    End Function

    ''' <summary>
    ''' Adds one article row from _Cols and stamps Promocion_Fec_Actualizacion with the local time
    ''' from Now; Consecutivo is not supplied here. A False from Execute and an exception both end
    ''' in False, with the reason in _MsgError.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim vDao As TInsert = New TInsert(_Transaccion.Conexion)
            vDao.Table = "Promocion_Volumen_Articulo"
            vDao.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            vDao.Into("Promocion_Id", New TValue(_Cols.Promocion_Id))
            vDao.Into("Articulo_Id", New TValue(_Cols.Articulo_Id))
            vDao.Into("Promocion_Fec_Actualizacion", New TValue(Now))
            If vDao.Execute() = True Then
                Return (True)
            Else
                Save_Msg(Me, vDao.MSG_Error, "Insert")
                _MsgError = vDao.MSG_Error
                Return (False)
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return (False)
        End Try
    End Function

    Public Overrides Function List(Param As ParamFilter) As Boolean
    End Function

    Public Overrides Function ListKey() As Boolean
    End Function

    Public Overrides Function Modify() As Boolean
    End Function

    Protected Overrides Sub Record_Load()
    End Sub

    ''' <summary>
    ''' Deletes only the row that matches all three keys. RemovePromo leaves out Articulo_Id and so
    ''' clears every article of the promotion.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim vDao As TDelete = New TDelete(_Transaccion.Conexion)
            vDao.Table = "Promocion_Volumen_Articulo"
            vDao.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            vDao.Where(New TField("Promocion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Promocion_Id))
            vDao.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
            If vDao.Execute() = True Then
                Return (True)
            Else
                Save_Msg(Me, vDao.MSG_Error, "Remove")
                _MsgError = vDao.MSG_Error
                Return (False)
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' Returns the articles stored for the Emp_Id and Promocion_Id in _Cols. Promocion_Id is read
    ''' under the alias Id and mapped back, and Emp_Id is left unset on each result. A query that
    ''' fails to open is thrown and caught, so callers get Nothing rather than an empty list and
    ''' must check for it.
    ''' </summary>
    Public Function Lista() As List(Of WELVAVEX.AccesoTablas.TRegPromoVolArt)
        Try
            Dim vData As New TQuery(_Transaccion.Conexion)
            Dim ls As New List(Of WELVAVEX.AccesoTablas.TRegPromoVolArt)
            vData.Selected(New TField("A", "Promocion_Id", "Id"))
            vData.Selected(New TField("A", "Articulo_Id", "Articulo_Id"))
            vData.Selected(New TField("A", "Consecutivo", "Consecutivo"))
            vData.From(New TFrom("Promocion_Volumen_Articulo", "A", True))
            vData.Where(New TField("A", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            vData.Where(New TField("A", "Promocion_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(_Cols.Promocion_Id))
            If vData.Open = True Then
                ls = (From dw In vData.Data.Rows Select New TRegPromoVolArt With {.Promocion_Id = dw("Id"),
                                                                                  .Articulo_Id = dw("Articulo_Id"),
                                                                                  .Consecutivo = dw("Consecutivo")}).ToList
            Else
                Throw New Exception(vData.MSG_Error)
            End If
            Return (ls)
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return (Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Inserts each entry by copying its three keys into _Cols and calling Insert. The first
    ''' failure stops the loop and returns False, and rows inserted earlier in the same call are not
    ''' undone by this method. An empty list inserts nothing and returns True. Save_Msg is not
    ''' called here because Insert has already logged the failure.
    ''' </summary>
    Public Function Insertar_Lista_Articulo(pListaArt As List(Of WELVAVEX.AccesoTablas.TRegPromoVolArt)) As Boolean
        Try

            For Each vArt As WELVAVEX.AccesoTablas.TRegPromoVolArt In pListaArt
                _Cols.Articulo_Id = vArt.Articulo_Id
                _Cols.Promocion_Id = vArt.Promocion_Id
                _Cols.Emp_Id = vArt.Emp_Id
                If Not Insert() Then
                    Throw New Exception(_MsgError)
                End If
            Next
            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes every article row of the promotion for the company in _Cols, whatever Articulo_Id
    ''' holds. Failures are logged under the Remove tag.
    ''' </summary>
    Public Function RemovePromo() As Boolean
        Try
            Dim vDao As TDelete = New TDelete(_Transaccion.Conexion)
            vDao.Table = "Promocion_Volumen_Articulo"
            vDao.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            vDao.Where(New TField("Promocion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Promocion_Id))
            If vDao.Execute() = True Then
                Return (True)
            Else
                Save_Msg(Me, vDao.MSG_Error, "Remove")
                _MsgError = vDao.MSG_Error
                Return (False)
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return (False)
        End Try
    End Function
End Class
