' Stores and reads two kinds of child rows of a sponsor coupon promotion: the articles that can be
' redeemed with a cap on coupons, and the trade brands that take part. Each class keeps one
' current record in Col, which the caller fills before calling Insert, Remove or Lista, and runs
' every query on the connection held by the base class. Insert writes a row and then reads the
' generated identity back into Col.Id. Remove first writes a row into Bit_Tabla_Borrar naming the
' table and key, and only then deletes. Errors are caught, logged with Save_Msg and kept in
' _MsgError, and never rethrown.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES.Metodos

''' <summary>
''' Manages rows of Promocion_Patrocinador_Cupon_Articulo_Canje, each linking a promotion to an
''' article and a maximum coupon amount.
''' </summary>
Public Class TPromocionPatrocinadorCuponArticuloCanje
    Inherits TManagerTable

    ''' <summary>
    ''' The current record. Insert, Remove and Lista all read their keys and values from it, and
    ''' Insert writes the new Id back into it.
    ''' </summary>
    Dim _Cols As New TRegPromocionPatrocinadorCuponArticuloCanje
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    ''' <summary>
    ''' Replacing the record swaps the object the next Insert, Remove or Lista will read.
    ''' </summary>
    Public Property Col() As TRegPromocionPatrocinadorCuponArticuloCanje
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegPromocionPatrocinadorCuponArticuloCanje)
            _Cols = value
        End Set
    End Property
    ''' <summary>
    ''' Returns True only when both the insert and the identity read succeed; the article, the
    ''' promotion and the cap must already be set in Col.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim Query As New TInsert(_Transaccion.Conexion)
            Query.Table = "Promocion_Patrocinador_Cupon_Articulo_Canje"
            ' The promotion key goes into the column Promocion_Patrocinador_Cupon_Id.
            Query.Into("Promocion_Patrocinador_Cupon_Id", New TValue(_Cols.Promocion_Id))
            Query.Into("Articulo_Id", New TValue(_Cols.Articulo_Id))
            Query.Into("Monto_Maximo_Cupones", New TValue(_Cols.Monto_Maximo_Cupones))
            ' The update stamp comes from the local clock of the running machine, not from the
            ' database server.
            Query.Into("Promocion_Fec_Actualizacion", New TValue(Now))

            If Query.Execute Then
                Dim Query2 As New TQuery(_Transaccion.Conexion)
                ' Reads back the identity this connection generated so the caller
                ' gets the new row's Id. If this read fails, Insert returns False.
                Query2.Selected(New TField("@@IDENTITY"))
                If Query2.Open Then
                    ' Rows(0)(0) is the single value of the one-column identity query.
                    _Cols.Id = Query2.Data.Rows(0)(0)
                Else
                    Throw New Exception(Query2.MSG_Error)
                End If
                Return True
            Else
                Throw New Exception(Query.MSG_Error)
            End If
        Catch ex As Exception
            ' Errors are logged under the label Insert, and the message is kept so the caller can
            ' read it after a False result.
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
    ''' Needs both Col.Id and Col.Promocion_Id set, because the delete matches on both; a row whose
    ''' Id belongs to another promotion is left in place.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            ' The deletion is logged in Bit_Tabla_Borrar before the row is removed, so a logged
            ' key can exist without the delete having happened if the delete fails next.
            Dim qryTrack As New TInsert(_Transaccion.Conexion)
            qryTrack.Table = "Bit_Tabla_Borrar"
            qryTrack.Into("Tabla_Nombre", New TValue("Promocion_Patrocinador_Cupon_Articulo_Canje"))
            qryTrack.Into("Consecutivo", New TValue(_Cols.Id))
            qryTrack.Into("Tabla_Fec_Borra", New TValue(Now))
            ' A failed log insert throws, so the delete below is not attempted.
            If qryTrack.Execute = False Then Throw New Exception(qryTrack.MSG_Error)

            Dim Query As New TDelete(_Transaccion.Conexion)
            Query.Table = "Promocion_Patrocinador_Cupon_Articulo_Canje"
            Query.Where(New TField("Promocion_Patrocinador_Cupon_Articulo_Canje_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))
            Query.Where(New TField("Promocion_Patrocinador_Cupon_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Promocion_Id))
            If Query.Execute Then
                Return True
            Else
                Save_Msg(Me, Query.MSG_Error, "Remove")
                _MsgError = Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            ' The log label here is the exception's Source, not the method name used in Insert.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function ListKey() As Boolean
        Try
            Return False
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

    ''' <summary>
    ''' Returns every article row for Col.Promocion_Id with the article name added, an empty list
    ''' when there are none, and Nothing when the query fails.
    ''' </summary>
    Public Function Lista() As List(Of TRegPromocionPatrocinadorCuponArticuloCanje)
        Try
            Dim Reg As New List(Of TRegPromocionPatrocinadorCuponArticuloCanje)

            ' A left join keeps promotion rows whose article is missing from Articulo; their name
            ' comes back as DBNull.
            Dim Join_Articulo As New TJoin(TTipoJoin.Left, "Articulo", "B", True)
            Join_Articulo.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

            Dim Query As New TQuery(_Transaccion.Conexion)
            Query.Selected(New TField("A", "Promocion_Patrocinador_Cupon_Articulo_Canje_Id"))
            Query.Selected(New TField("A", "Promocion_Patrocinador_Cupon_Id"))
            Query.Selected(New TField("A", "Monto_Maximo_Cupones"))
            Query.Selected(New TField("A", "Articulo_Id"))
            Query.Selected(New TField("B", "Articulo_Nombre"))

            Query.From(New TFrom("Promocion_Patrocinador_Cupon_Articulo_Canje", "A", True))
            Query.From(Join_Articulo)

            ' Only Col.Promocion_Id filters the result, so it must be set before calling.
            Query.Where(New TField("A", "Promocion_Patrocinador_Cupon_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Promocion_Id))

            If Query.Open Then
                ' Each data row becomes a new record; a null article name becomes an empty string,
                ' while the other columns are assigned as read.
                Reg = (From A In Query.Data.Rows Select New TRegPromocionPatrocinadorCuponArticuloCanje With
                            {
                                .Articulo_Nombre = If(IsDBNull(A("Articulo_Nombre")), "", A("Articulo_Nombre")),
                                .Id = A("Promocion_Patrocinador_Cupon_Articulo_Canje_Id"),
                                .Articulo_Id = A("Articulo_Id"),
                                .Promocion_Id = A("Promocion_Patrocinador_Cupon_Id"),
                                .Monto_Maximo_Cupones = A("Monto_Maximo_Cupones")
                            }).ToList
            Else
                Throw New Exception(Query.MSG_Error)
            End If

            Return Reg

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Lista")
            _MsgError = ex.Message
            ' Returning Nothing, not an empty list, lets the caller tell a failed query from a
            ' promotion with no articles.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Loading a record here only resets Col to its initial values.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
    End Sub

    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function

End Class

''' <summary>
''' Manages rows of Promocion_Patrocinador_Cupon_Marca_Comercial, each linking a promotion to a
''' trade brand.
''' </summary>
Public Class TPromocionPatrocinadorCuponMarcaComercial
    Inherits TManagerTable

    Dim _Cols As New TRegPromocionPatrocinadorCuponMarcaComercial
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    Public Property Col() As TRegPromocionPatrocinadorCuponMarcaComercial
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegPromocionPatrocinadorCuponMarcaComercial)
            _Cols = value
        End Set
    End Property
    ''' <summary>
    ''' Same flow as the article Insert: write the row, then read the generated identity into
    ''' Col.Id.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim Query As New TInsert(_Transaccion.Conexion)
            Query.Table = "Promocion_Patrocinador_Cupon_Marca_Comercial"
            Query.Into("Promocion_Patrocinador_Cupon_Id", New TValue(_Cols.Promocion_Id))
            ' The brand key is taken from Col.Marca_Comercial.
            Query.Into("Marca_Comercial_Id", New TValue(_Cols.Marca_Comercial))
            Query.Into("Promocion_Fec_Actualizacion", New TValue(Now))

            If Query.Execute Then
                Dim Query2 As New TQuery(_Transaccion.Conexion)
                Query2.Selected(New TField("@@IDENTITY"))
                If Query2.Open Then
                    _Cols.Id = Query2.Data.Rows(0)(0)
                Else
                    Throw New Exception(Query2.MSG_Error)
                End If
                Return True
            Else
                Throw New Exception(Query.MSG_Error)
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
    ''' Identifies the row by the promotion and brand pair, not by Col.Id, so the caller needs only
    ''' those two values set.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try

            ' Looks up the row's own key first, because the deletion log needs that key and Col
            ' may not carry it.
            Dim Query0 As New TQuery(_Transaccion.Conexion)
            Query0.Selected(New TField("Promocion_Patrocinador_Cupon_Marca_Comercial_Id"))
            Query0.From(New TFrom("Promocion_Patrocinador_Cupon_Marca_Comercial", True))
            Query0.Where(New TField("Promocion_Patrocinador_Cupon_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Promocion_Id))
            Query0.Where(New TField("Marca_Comercial_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Marca_Comercial))
            Dim consecutivo As Integer = 0
            If Query0.Open Then
                ' The key is read from the first row of the first table in _Data; with several
                ' rows for the same pair, only that one key is logged.
                If Query0.RowCount > 0 Then
                    _Eof = False
                    _Data.Tables.Add(Query0.Data)
                    Dim Data As DataRow = _Data.Tables(0).Rows(0)
                    consecutivo = Data("Promocion_Patrocinador_Cupon_Marca_Comercial_Id")
                Else
                    ' When no row matches the pair, Col is reset and the method returns False with
                    ' the message No hay datos, before anything is logged or deleted.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                ' Failures of this lookup are logged under the label ListKey.
                Save_Msg(Me, Query0.MSG_Error, "ListKey")
                _MsgError = Query0.MSG_Error
                Return False
            End If


            Dim qryTrack As New TInsert(_Transaccion.Conexion)
            qryTrack.Table = "Bit_Tabla_Borrar"
            qryTrack.Into("Tabla_Nombre", New TValue("Promocion_Patrocinador_Cupon_Marca_Comercial"))
            ' The key logged is the one found by the lookup above.
            qryTrack.Into("Consecutivo", New TValue(consecutivo))
            qryTrack.Into("Tabla_Fec_Borra", New TValue(Now))
            ' A failed log insert throws, so the delete below is not attempted.
            If qryTrack.Execute = False Then Throw New Exception(qryTrack.MSG_Error)


            Dim Query As New TDelete(_Transaccion.Conexion)
            Query.Table = "Promocion_Patrocinador_Cupon_Marca_Comercial"
            ' The delete matches the promotion and brand pair, so every row with that pair is
            ' removed.
            Query.Where(New TField("Marca_Comercial_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Marca_Comercial))
            Query.Where(New TField("Promocion_Patrocinador_Cupon_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Promocion_Id))
            If Query.Execute Then
                Return True
            Else
                Save_Msg(Me, Query.MSG_Error, "Remove")
                _MsgError = Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function ListKey() As Boolean
        Try
            Return False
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

    ''' <summary>
    ''' Returns the brand rows of Col.Promocion_Id with brand names, an empty list when there are
    ''' none, and Nothing when the query fails.
    ''' </summary>
    Public Function Lista() As List(Of TRegPromocionPatrocinadorCuponMarcaComercial)
        Try
            Dim Reg As New List(Of TRegPromocionPatrocinadorCuponMarcaComercial)

            ' A left join keeps rows whose brand is missing from Marca_Comercial; their name
            ' becomes an empty string below.
            Dim Join_Marca As New TJoin(TTipoJoin.Left, "Marca_Comercial", "B", True)
            Join_Marca.Where(New TField("B", "Marca_Comercial_Id"), OperadoresFiltros.Igual, New TField("A", "Marca_Comercial_Id"))

            Dim Query As New TQuery(_Transaccion.Conexion)
            Query.Selected(New TField("A", "Marca_Comercial_Id"))
            Query.Selected(New TField("A", "Promocion_Patrocinador_Cupon_Marca_Comercial_Id"))
            Query.Selected(New TField("A", "Marca_Comercial_Id"))
            Query.Selected(New TField("B", "Marca_Nombre"))

            Query.From(New TFrom("Promocion_Patrocinador_Cupon_Marca_Comercial", "A", True))
            Query.From(Join_Marca)

            ' Col.Promocion_Id must be set before calling, since it is the only filter.
            Query.Where(New TField("A", "Promocion_Patrocinador_Cupon_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Promocion_Id))

            If Query.Open Then
                ' Each record gets the brand key, the brand name and its own Id; the promotion key
                ' is not copied into the records.
                Reg = (From A In Query.Data.Rows Select New TRegPromocionPatrocinadorCuponMarcaComercial With
                            {
                                .Marca_Comercial_Nombre = If(IsDBNull(A("Marca_Nombre")), "", A("Marca_Nombre")),
                                .Marca_Comercial = A("Marca_Comercial_Id"),
                                .Id = A("Promocion_Patrocinador_Cupon_Marca_Comercial_Id")
                            }).ToList
            Else
                Throw New Exception(Query.MSG_Error)
            End If

            Return Reg

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Lista")
            _MsgError = ex.Message
            ' Nothing signals a failed query, and the message is left in _MsgError.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Loading a record here only resets Col to its initial values.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
    End Sub

    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function

End Class
