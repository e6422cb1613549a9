' Keeps the Promocion_Volumen_Sucursal rows that assign branches to a volume promotion, using the
' keys held in the shared _Cols record for every command and query. Insertar_Lista_Sucursal
' reconciles a list of branches with the table. For each entry it asks ListDetalle_Sucursal
' whether the row exists, then calls Insert or Remove after loading the entry's keys into Col.
' Lista_Localizacion reads back the branches of one promotion. Errors are reported through
' Save_Msg and _MsgError, except that ListDetalle_Sucursal rethrows so the reconciling loop stops.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.BITACORASQL
Public Class TPromoVolumenSucursal
    Inherits WELVAVEX.AccesoTablas.TManagerTable
    ''' <summary>
    ''' Shared key record. Insertar_Lista_Sucursal writes each entry's keys here through Col just
    ''' before Insert or Remove reads them.
    ''' </summary>
    Private _Cols As New TRegPromoVolumenSucursal
    Private _Bitacora As TBitacoraSQL = New TBitacoraSQL()
    Public Sub New(pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    Public Property Col As WELVAVEX.AccesoTablas.TRegPromoVolumenSucursal
        Get
            Return _Cols
        End Get
        Set(value As WELVAVEX.AccesoTablas.TRegPromoVolumenSucursal)
            _Cols = value
        End Set
    End Property

    Protected Overrides Function GetNext_Identity() As Long

    End Function

    ''' <summary>
    ''' Adds one branch row, writing _Cols.Sucursal_Id to the Suc_ID column, and stamps the update
    ''' date with Now. Any failure returns False with _MsgError set.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim vDao As TInsert = New TInsert(_Transaccion.Conexion)
            vDao.Table = "Promocion_Volumen_Sucursal"
            vDao.Into("Emp_ID", New TValue(_Cols.Emp_Id))
            vDao.Into("Promocion_ID", New TValue(_Cols.Promocion_Id))
            vDao.Into("Suc_ID", New TValue(_Cols.Sucursal_Id))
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
    ''' Deletes only the row whose company, promotion and branch all match _Cols.
    ''' </summary>
    Public Overrides Function Remove() As Boolean


        Try
            Dim vDao As TDelete = New TDelete(_Transaccion.Conexion)
            vDao.Table = "Promocion_Volumen_Sucursal"
            vDao.Where(New TField("Emp_ID"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            vDao.Where(New TField("Promocion_ID"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(_Cols.Promocion_Id))
            vDao.Where(New TField("Suc_ID"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(_Cols.Sucursal_Id))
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
    ''' Lists the branches of the promotion in _Cols for its company. Suc_ID comes back under the
    ''' alias Suc_Id and Promocion_ID under Id, and the projection maps them to Sucursal_Id and
    ''' Promocion_Id. Emp_Id and Activo are not filled. On any failure the result is Nothing, not an
    ''' empty list.
    ''' </summary>
    Public Function Lista_Localizacion() As List(Of WELVAVEX.AccesoTablas.TRegPromoVolumenSucursal)
        Try
            Dim vData As New TQuery(_Transaccion.Conexion)
            Dim ls As New List(Of WELVAVEX.AccesoTablas.TRegPromoVolumenSucursal)
            vData.Selected(New TField("A", "Promocion_ID", "Id"))
            vData.Selected(New TField("A", "Suc_ID", "Suc_Id"))
            vData.Selected(New TField("A", "Consecutivo", "Consecutivo"))
            vData.From(New TFrom("Promocion_Volumen_Sucursal", "A", True))
            vData.Where(New TField("A", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            vData.Where(New TField("A", "Promocion_ID"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(_Cols.Promocion_Id))
            If vData.Open = True Then
                ls = (From dw In vData.Data.Rows Select New TRegPromoVolumenSucursal With {.Promocion_Id = dw("Id"),
                                                                                            .Sucursal_Id = dw("Suc_Id"),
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
    ''' Checks whether one branch is stored for one promotion. Returns True only when at least one
    ''' row matches. A query that does not open, or any exception, is raised to the caller with
    ''' the reason in _MsgError.
    ''' </summary>
    Private Function ListDetalle_Sucursal(pPromocion_Id As Long, pSuc_Id As Long, pEmp_Id As Long) As Boolean
        Try
            Dim vSql As New TQuery(_Transaccion.Conexion)
            vSql.Selected(New TField("A", "Promocion_ID"))
            vSql.Selected(New TField("A", "Suc_ID"))
            vSql.Selected(New TField("A", "Consecutivo"))
            vSql.Selected(New TField("A", "Promocion_Fec_Actualizacion"))
            vSql.From(New TFrom("Promocion_Volumen_Sucursal", "A", True))
            vSql.Where(New TField("A", "Promocion_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(pPromocion_Id))
            vSql.Where(New TField("A", "Suc_ID"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(pSuc_Id))
            vSql.Where(New TField("A", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(pEmp_Id))
            If vSql.Open = True Then
                ' Only the row count is used; the selected columns are never read.
                If vSql.RowCount > 0 Then
                    Return True
                Else
                    Return False
                End If
            Else
                Throw New Exception(vSql.MSG_Error)
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            ' Rethrowing instead of returning False keeps a lookup failure from being read as a
            ' missing row, which would send Insertar_Lista_Sucursal into an Insert.
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Brings the table in line with the list one entry at a time, using Activo as the wanted
    ''' state. An entry with Activo True and no stored row is inserted, and one with Activo False
    ''' and a stored row is removed. An active entry that is already stored, or an inactive one that
    ''' is not, is left alone. The first failed lookup, insert or remove ends the loop with False,
    ''' and changes already made by this call stay. An empty list returns True.
    ''' </summary>
    Public Function Insertar_Lista_Sucursal(pListaSuc As List(Of WELVAVEX.AccesoTablas.TRegPromoVolumenSucursal)) As Boolean
        Try

            For Each vSuc As WELVAVEX.AccesoTablas.TRegPromoVolumenSucursal In pListaSuc
                If Not ListDetalle_Sucursal(vSuc.Promocion_Id, vSuc.Sucursal_Id, vSuc.Emp_Id) Then


                    If vSuc.Activo Then
                        Col.Promocion_Id = vSuc.Promocion_Id
                        Col.Sucursal_Id = vSuc.Sucursal_Id
                        Col.Emp_Id = vSuc.Emp_Id
                        If Not Insert() Then
                            Throw New Exception(_MsgError)
                        End If
                    End If
                Else

                    ' A stored row is removed only when the entry is inactive; an active entry
                    ' that already exists needs no write.
                    If Not vSuc.Activo Then
                        Col.Promocion_Id = vSuc.Promocion_Id
                        Col.Sucursal_Id = vSuc.Sucursal_Id
                        Col.Emp_Id = vSuc.Emp_Id
                        If Not Remove() Then
                            Throw New Exception(_MsgError)
                        End If
                    End If
                End If
            Next
            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
End Class
