' Keeps the set of customer types linked to a sponsor coupon promotion in table
' Promocion_Patrocinador_Cupon_Tipo_Cliente. Insertar_Lista_TipoCliente is the synchronising entry
' point. For each requested pair it checks whether a row exists, then calls Insert or Remove based
' on the item's Activo flag, placing each item into the shared _Cols first. Remove records each
' deletion in Bit_Tabla_Borrar before deleting. Lista returns the current links of a promotion,
' and ListKey loads one link's key into _Cols.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Public Class TPromoPatrocinadorCuponTipoClienteComercial
    Inherits TManagerTable
    ''' <summary>
    ''' This record is shared by all methods and is overwritten by Insertar_Lista_TipoCliente. After
    ''' a sync it holds the last item that was inserted or removed.
    ''' </summary>
    Private _Cols As TRegPromocionPatrocinadorCuponTipoCliente

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        _Cols = New TRegPromocionPatrocinadorCuponTipoCliente
    End Sub

    Public Property Col() As TRegPromocionPatrocinadorCuponTipoCliente
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegPromocionPatrocinadorCuponTipoCliente)
            _Cols = value
        End Set
    End Property

#Region "Base"

    ''' <summary>
    ''' Adds one link for the pair (_Cols.Promocion_Id, _Cols.Tipo_Cliente) and then reads the
    ''' generated key into _Cols.Id. It does not check for duplicates; Insertar_Lista_TipoCliente
    ''' does that before calling it.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim _iQuery As New TInsert(_Transaccion.Conexion)

            _iQuery.Table = "Promocion_Patrocinador_Cupon_Tipo_Cliente"

            _iQuery.Into("Promocion_Patrocinador_Cupon_Id", New TValue(_Cols.Promocion_Id))
            _iQuery.Into("Tipo_Cliente_Id", New TValue(_Cols.Tipo_Cliente))
            _iQuery.Into("Promocion_Fec_Actualizacion", New TValue(Now))

            If _iQuery.Execute Then
                Dim _Qid As New TQuery(_Transaccion.Conexion)
                ' @@IDENTITY gives the last identity value this connection generated.
                _Qid.Selected(New TField("@@IDENTITY"))
                If _Qid.Open Then
                    _Cols.Id = _Qid.Data.Rows(0).Item(0)
                Else
                    Throw New Exception(_Qid.MSG_Error)
                End If
                Return True
            Else
                Throw New Exception(_iQuery.MSG_Error)
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean
        Try

            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Modify")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the link for the pair in _Cols in three steps: find its key, write an audit row,
    ''' then delete. If no row matches, it returns False after resetting _Cols, and nothing is
    ''' logged or deleted.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            ' Replaces _Data, so any row loaded earlier by ListKey is discarded.
            _Data = New DataSet
            Dim _Qry As New TQuery(_Transaccion.Conexion)

            _Qry.Selected(New TField("Promocion_Patrocinador_Cupon_Tipo_Cliente_Id"))

            _Qry.From(New TFrom("Promocion_Patrocinador_Cupon_Tipo_Cliente", True))

            _Qry.Where(New TField("Tipo_Cliente_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo_Cliente))
            _Qry.Where(New TField("Promocion_Patrocinador_Cupon_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Promocion_Id))

            Dim _id As Integer = 0


            If _Qry.Open Then
                If _Qry.RowCount > 0 Then
                    _Eof = False
                    _Data.Tables.Add(_Qry.Data)

                    ' Only the first matching row's key is written to the audit table, even though
                    ' the delete below removes every row with this pair.
                    With _Data.Tables(0).Rows(0)
                        _id = .Item("Promocion_Patrocinador_Cupon_Tipo_Cliente_Id")
                    End With

                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, _Qry.MSG_Error, "ListKey")
                _MsgError = _Qry.MSG_Error
                Return False
            End If

            ' The audit insert runs before the delete. If it fails, the exception skips the
            ' delete, so a row is never removed without its audit entry.
            Dim _iQuery As New TInsert(_Transaccion.Conexion)
            _iQuery.Table = "Bit_Tabla_Borrar"
            _iQuery.Into("Tabla_Nombre", New TValue("Promocion_Patrocinador_Cupon_Tipo_Cliente"))
            _iQuery.Into("Consecutivo", New TValue(_id))
            _iQuery.Into("Tabla_Fec_Borra", New TValue(Now))
            If Not _iQuery.Execute Then
                Throw New Exception(_iQuery.MSG_Error)
            End If

            Dim _uQuery As New TDelete(_Transaccion.Conexion)

            _uQuery.Table = "Promocion_Patrocinador_Cupon_Tipo_Cliente"

            _uQuery.Where(New TField("Tipo_Cliente_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo_Cliente))
            _uQuery.Where(New TField("Promocion_Patrocinador_Cupon_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Promocion_Id))

            If _uQuery.Execute Then
                Return True
            Else
                Save_Msg(Me, _uQuery.MSG_Error, "Remove")
                _MsgError = _uQuery.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Finds the link for the pair in _Cols and loads its key through Record_Load. An empty result
    ''' sets _Eof, resets _Cols and returns False.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim _Qry As New TQuery(_Transaccion.Conexion)

            _Qry.Selected(New TField("Promocion_Patrocinador_Cupon_Tipo_Cliente_Id", "Id"))

            _Qry.From(New TFrom("Promocion_Patrocinador_Cupon_Tipo_Cliente", True))

            _Qry.Where(New TField("Tipo_Cliente_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo_Cliente))
            _Qry.Where(New TField("Promocion_Patrocinador_Cupon_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Promocion_Id))

            If _Qry.Open Then
                If _Qry.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(_Qry.Data)

                    Call Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, _Qry.MSG_Error, "ListKey")
                _MsgError = _Qry.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function List(ByVal pParam As ParamFilter) As Boolean
        Try
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Returns one record per link of _Cols.Promocion_Id, with only Id and Tipo_Cliente filled in.
    ''' A promotion with no links gives an empty list, while a query failure gives Nothing, so
    ''' callers must tell these two cases apart.
    ''' </summary>
    Public Function Lista() As List(Of TRegPromocionPatrocinadorCuponTipoCliente)
        Try
            Dim _Lista As New List(Of TRegPromocionPatrocinadorCuponTipoCliente)

            Dim _Qry As New TQuery(_Transaccion.Conexion)

            _Qry.Selected(New TField("A", "Promocion_Patrocinador_Cupon_Tipo_Cliente_Id"))
            _Qry.Selected(New TField("A", "Tipo_Cliente_Id"))

            _Qry.From(New TFrom("Promocion_Patrocinador_Cupon_Tipo_Cliente", "A", True))

            _Qry.Where(New TField("A", "Promocion_Patrocinador_Cupon_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Promocion_Id))

            If _Qry.Open Then
                _Lista = (From dr In CType(_Qry.Data.Rows, System.Collections.IEnumerable)
                          Select New TRegPromocionPatrocinadorCuponTipoCliente With {
                              .Id = dr.Item("Promocion_Patrocinador_Cupon_Tipo_Cliente_Id"),
                              .Tipo_Cliente = dr.Item("Tipo_Cliente_Id")
                              }).ToList
            Else
                Throw New Exception(_Qry.MSG_Error)
            End If
            Return _Lista

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Lista")
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Makes the table match the list item by item. Example: links exist for types 1 and 2, and the
    ''' list is (1, Activo False), (3, Activo True), (2, Activo True). Type 1 is removed, type 3 is
    ''' inserted, and type 2 is left unchanged. An inactive item with no row, or an active item that
    ''' already exists, is skipped. The first failure stops the loop, and changes made for earlier
    ''' items are not undone here.
    ''' </summary>
    Public Function Insertar_Lista_TipoCliente(ByVal pListaTipo As List(Of TRegPromocionPatrocinadorCuponTipoCliente)) As Boolean
        Try
            For Each S In pListaTipo
                ' A lookup error stops the loop and returns False.
                If ListDetalle_TipoCliente(S.Promocion_Id, S.Tipo_Cliente) = False Then 'INSERTANDO
                    If S.Activo = True Then
                        ' Insert and Remove read their keys from _Cols, so the item must be placed
                        ' there before either call. Each item carries its own Promocion_Id, which
                        ' may differ between items.
                        _Cols = S
                        If Insert() = False Then
                            Throw New Exception(_MsgError)
                        End If
                    End If
                Else
                    If S.Activo = False Then
                        _Cols = S
                        If Remove() = False Then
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

    ''' <summary>
    ''' Returns True only when a row exists for the pair. Query errors and exceptions are passed to
    ''' the caller and are not logged.
    ''' </summary>
    Private Function ListDetalle_TipoCliente(ByVal pPromoId As Long, ByVal pTipoCliente As Long) As Boolean
        Try

            ' Only the row count of this query is used; the selected columns are never read.
            Dim _Qry As New TQuery(_Transaccion.Conexion)
            _Qry.Selected(New TField("A", "Promocion_Patrocinador_Cupon_Id"))
            _Qry.Selected(New TField("A", "Tipo_Cliente_Id"))
            _Qry.Selected(New TField("A", "Promocion_Fec_Actualizacion"))

            _Qry.From(New TFrom("Promocion_Patrocinador_Cupon_Tipo_Cliente", "A", True))
            _Qry.Where(New TField("A", "Promocion_Patrocinador_Cupon_Id"), OperadoresFiltros.Igual, New TValue(pPromoId))
            _Qry.Where(New TField("A", "Tipo_Cliente_Id"), OperadoresFiltros.Igual, New TValue(pTipoCliente))

            If _Qry.Open Then
                If _Qry.RowCount > 0 Then
                    Return True
                Else
                    Return False
                End If
            Else
                Throw New Exception(_Qry.MSG_Error)
            End If

        Catch ex As Exception
            Throw
        End Try

    End Function


    ''' <summary>
    ''' Only the key is read back from the row. The other fields of _Cols keep whatever Initialize
    ''' leaves in them.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Id = .Item("Promocion_Patrocinador_Cupon_Tipo_Cliente_Id")
        End With
    End Sub

    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function
End Class
