' Manages rows of the Articulo_x_Temporada table, which link an article to a season within a
' company through the key columns Emp_Id, Articulo_Id and Temporada_Id. Callers fill the shared
' Col record with those keys and then call Insert, Modify, Remove, ListKey, List or Lista. Each
' data method takes its keys from that record and runs its statement on the connection of the
' inherited _Transaccion. Insert and Modify first run the private overlap check. That check loads
' the target season's dates through TTemporada and compares them with the other seasons already
' linked to the same article. Failures come back as False or Nothing, with the message left in
' _MsgError.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas


Public Class TArticuloXTemporada
    Inherits TManagerTable

    ''' <summary>
    ''' Current record: it supplies the keys for every statement and receives the row that ListKey
    ''' loads. List and an empty ListKey blank it again through Initialize.
    ''' </summary>
    Private _Cols As New WELVAVEX.AccesoTablas.TRegArticuloXTemporada

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Property Col As TRegArticuloXTemporada
        Get
            Return _Cols
        End Get
        Set(value As TRegArticuloXTemporada)
            _Cols = value
        End Set
    End Property

    Public Overrides Function Insert() As Boolean
        Try
            ' Whatever makes the validator fail, this line records the overlap text, replacing the
            ' message the validator left in _MsgError. A season that could not be read is
            ' therefore also reported to callers as an overlap.
            If ValidaTraslapeArticuloXTemporada() = False Then Throw New Exception("Se ha detectado traslape entre las temporadas que desea asociar al artículo. Por favor verifique e intente de nuevo.")

            Dim ins As New TInsert(Me._Transaccion.Conexion)
            ins.Table = "Articulo_x_Temporada"
            ins.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            ins.Into("Articulo_Id", New TValue(_Cols.Articulo_Id))
            ins.Into("Temporada_Id", New TValue(_Cols.Temporada_Id))
            ' The timestamp comes from the local clock at insert time, not from
            ' _Cols.Fec_Actualizacion.
            ins.Into("Articulo_Fec_Actualizacion", New TValue(Now))

            ' On a False result the builder's MSG_Error is logged under the operation name and
            ' kept in _MsgError. The catch block does the same for exceptions, so callers only
            ' need the Boolean and _MsgError.
            If ins.Execute = True Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ins.MSG_Error, "Insert")
                Me._MsgError = ins.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Insert")
            Me._MsgError = ex.Message
            Return False
        End Try

    End Function

    Public Overrides Function Modify() As Boolean

        Try

            ' The overlap check excludes the link's own Temporada_Id, so validating an existing
            ' row does not collide with itself.
            If ValidaTraslapeArticuloXTemporada() = False Then Throw New Exception("Se ha detectado traslape entre las temporadas que desea asociar al artículo. Por favor verifique e intente de nuevo.")
            Dim Upd As New TUpdate(Me._Transaccion.Conexion)
            Upd.Table = "Articulo_x_Temporada"
            ' Only the timestamp changes, because the three key columns serve as the WHERE filter.
            ' Moving an article to another season therefore takes a Remove followed by an Insert.
            Upd.SetValue("Articulo_Fec_Actualizacion", New TValue(Now))

            Upd.Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
            Upd.Where(New TField("Articulo_Id"), , New TValue(_Cols.Articulo_Id))
            Upd.Where(New TField("Temporada_Id"), , New TValue(_Cols.Temporada_Id))

            If Upd.Execute = True Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Upd.MSG_Error, "Update")
                Me._MsgError = Upd.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Update")
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Remove() As Boolean

        Try

            ' Delete runs without the overlap check and matches the row on all three keys.
            Dim del As New TDelete(Me._Transaccion.Conexion)
            del.Table = "Articulo_x_Temporada"
            del.Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
            del.Where(New TField("Articulo_Id"), , New TValue(_Cols.Articulo_Id))
            del.Where(New TField("Temporada_Id"), , New TValue(_Cols.Temporada_Id))

            If del.Execute = True Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, del.MSG_Error, "Remove")
                Me._MsgError = del.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Remove")
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function ListKey() As Boolean
        Try
            Dim Qy As New TQuery(Me._Transaccion.Conexion)
            Qy.Selected(New TField("A", "Emp_Id"))
            Qy.Selected(New TField("A", "Articulo_Id"))
            Qy.Selected(New TField("A", "Temporada_Id"))
            Qy.Selected(New TField("A", "Articulo_Fec_Actualizacion"))

            Qy.From(New TFrom("Articulo_x_Temporada", "A", True))

            Qy.Where(New TField("A", "Emp_Id"), , New TValue(_Cols.Emp_Id))
            Qy.Where(New TField("A", "Articulo_Id"), , New TValue(_Cols.Articulo_Id))
            Qy.Where(New TField("A", "Temporada_Id"), , New TValue(_Cols.Temporada_Id))

            ' Only a non-empty result is loaded: the rows go into _Data and Record_Load copies the
            ' first one into _Cols. An empty result sets _Eof, stores "No hay datos" and blanks
            ' _Cols, so False here does not always mean a database error.
            If Qy.Open = True Then
                If Qy.RowCount > 0 Then
                    _Eof = False
                    Me.Clear()
                    Me._Data.Tables.Add(Qy.Data)
                    Me.Record_Load()
                    Return True
                Else
                    _Eof = True
                    Me._MsgError = "No hay datos"
                    Me._Cols.Initialize()
                    Return False
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Qy.MSG_Error, "ListKey")
                Me._MsgError = Qy.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "ListKey")
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Param is not read; the filter is the three keys in _Cols. Unlike ListKey, this returns True
    ''' for an empty result and signals emptiness only through _Eof. It blanks _Cols afterwards, so
    ''' the keys must be set again before the next call.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim qy As New TQuery(_Transaccion.Conexion)

            qy.Selected(New TField("A", "Emp_Id"))
            qy.Selected(New TField("A", "Articulo_Id"))
            qy.Selected(New TField("A", "Temporada_Id"))
            qy.Selected(New TField("A", "Articulo_Fec_Actualizacion"))

            qy.From(New TFrom("Articulo_x_Temporada", "A", True))

            qy.Where(New TField("A", "Emp_Id"), , New TValue(_Cols.Emp_Id))
            qy.Where(New TField("A", "Articulo_Id"), , New TValue(_Cols.Articulo_Id))
            qy.Where(New TField("A", "Temporada_Id"), , New TValue(_Cols.Temporada_Id))

            If qy.Open Then
                _Eof = qy.RowCount <= 0
                Me.Clear()
                _Data.Tables.Add(qy.Data)
                Me._MsgError = ""
                Me._Cols.Initialize()
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, qy.MSG_Error, "List")
                Me._MsgError = qy.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "List")
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds one TRegArticuloXTemporada per row, using the same filter as List and leaving Param
    ''' unused. An empty result gives an empty list. A failed query or row conversion gives Nothing
    ''' with the text in _MsgError, and unlike the other methods nothing is passed to Save_Msg.
    ''' </summary>
    Function Lista(ByVal Param As ParamFilter) As List(Of TRegArticuloXTemporada)
        Try

            Dim Qy As New TQuery(Me._Transaccion.Conexion)

            Dim Articulo As New List(Of TRegArticuloXTemporada)


            Qy.Selected(New TField("A", "Emp_Id"))
            Qy.Selected(New TField("A", "Articulo_Id"))
            Qy.Selected(New TField("A", "Temporada_Id"))
            Qy.Selected(New TField("A", "Articulo_Fec_Actualizacion"))

            Qy.From(New TFrom("Articulo_x_Temporada", "A", True))

            Qy.Where(New TField("A", "Emp_Id"), , New TValue(_Cols.Emp_Id))
            Qy.Where(New TField("A", "Articulo_Id"), , New TValue(_Cols.Articulo_Id))
            Qy.Where(New TField("A", "Temporada_Id"), , New TValue(_Cols.Temporada_Id))

            If Qy.Open() Then

                Articulo = (From A In Qy.Data.Rows
                            Select New TRegArticuloXTemporada() With
                                                {
                                                .Articulo_Id = A("Articulo_Id"),
                                                .Emp_Id = A("Emp_Id"),
                                                .Temporada_Id = A("Temporada_Id"),
                                                .Fec_Actualizacion = A("Articulo_Fec_Actualizacion")
                                                }
                                 ).ToList

            Else
                Throw New Exception(Qy.MSG_Error)
            End If

            Return Articulo

        Catch ex As Exception

            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Expects table 0 of _Data to hold at least one row, which ListKey checks before calling. Only
    ''' row 0 is copied into _Cols.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        Me._Cols.Initialize()
        With Me._Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Articulo_Id = .Item("Articulo_Id")
            _Cols.Temporada_Id = .Item("Temporada_Id")
            _Cols.Fec_Actualizacion = .Item("Articulo_Fec_Actualizacion")
        End With
    End Sub

    ''' <summary>
    ''' Returns 1 regardless of stored rows; this table's keys come from _Cols.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function

    ''' <summary>
    ''' Returns True only when the season's dates were read and the filtered query finds no other
    ''' season linked to the article. Any failure, an overlap included, is logged here and returns
    ''' False instead of propagating.
    ''' </summary>
    Private Function ValidaTraslapeArticuloXTemporada() As Boolean
        Try
            Dim Tmp As New TTemporada(Me._Transaccion.Conexion)

            Tmp.Col.Emp_Id = _Cols.Emp_Id
            Tmp.Col.Temporada_Id = _Cols.Temporada_Id

            ' Without the season's own start and end there is nothing to compare, so a failed key
            ' lookup makes the check fail instead of pass.
            If Tmp.ListKey = True Then


                Dim Filtro As New TQuery(Me._Transaccion.Conexion)
                With Filtro
                    .Selected(New TField("T", "Temporada_Id", "Id"))
                    .Selected(New TField("T", "Temporada_Descripcion", "Descripcion"))

                    .From(New TFrom("Temporada", "T", True))
                    .From(New TFrom("Articulo_x_Temporada", "AxT", True))

                    ' These two conditions join Temporada to Articulo_x_Temporada by company and
                    ' season. The next three keep only this article's links in this company to
                    ' seasons other than the one being saved.
                    .Where(New TField("T", "Emp_Id"), , New TField("AxT", "Emp_Id"))
                    .Where(New TField("T", "Temporada_Id"), , New TField("AxT", "Temporada_Id"))

                    .Where(New TField("AxT", "Emp_Id"), , New TValue(_Cols.Emp_Id))
                    .Where(New TField("AxT", "Articulo_Id"), , New TValue(_Cols.Articulo_Id))
                    .Where(New TField("AxT", "Temporada_Id"), OperadoresFiltros.Diferente, New TValue(_Cols.Temporada_Id))

                    ' There are four WhereOR groups, each pairing a >= and a <= comparison. The
                    ' first two test the candidate's start, then its end, against an existing
                    ' season's start and end. The last two test the existing season's start, then
                    ' its end, against the candidate's start and end. The third argument is True
                    ' only for this first group. With a candidate of 1–10 March and an existing
                    ' season of 5–20 March, the third group compares 5 >= 1 and 5 <= 10, and both
                    ' hold.
                    .WhereOR(New TWhere(New TValue(Tmp.Col.Inicia), OperadoresFiltros.MayorOIgual, New TField("T", "Temporada_Inicia")), _
                    New TWhere(New TValue(Tmp.Col.Inicia), OperadoresFiltros.MenorOIgual, New TField("T", "Temporada_Finaliza")), True)

                    .WhereOR(New TWhere(New TValue(Tmp.Col.Finaliza), OperadoresFiltros.MayorOIgual, New TField("T", "Temporada_Inicia")), _
                    New TWhere(New TValue(Tmp.Col.Finaliza), OperadoresFiltros.MenorOIgual, New TField("T", "Temporada_Finaliza")), False)

                    .WhereOR(New TWhere(New TField("T", "Temporada_Inicia"), OperadoresFiltros.MayorOIgual, New TValue(Tmp.Col.Inicia)), _
                    New TWhere(New TField("T", "Temporada_Inicia"), OperadoresFiltros.MenorOIgual, New TValue(Tmp.Col.Finaliza)), False)

                    .WhereOR(New TWhere(New TField("T", "Temporada_Finaliza"), OperadoresFiltros.MayorOIgual, New TValue(Tmp.Col.Inicia)), _
                    New TWhere(New TField("T", "Temporada_Finaliza"), OperadoresFiltros.MenorOIgual, New TValue(Tmp.Col.Finaliza)), False)


                    ' The ordering does not affect the outcome, since only RowCount is examined.
                    .OrdenBy("T", "Temporada_Descripcion", TipoOrden.Ascendente)

                End With

                If Filtro.Open Then
                    ' Zero rows is the only passing outcome; any returned row is a conflicting
                    ' season, and the save is refused.
                    If Filtro.RowCount() = 0 Then
                        Return True
                    Else
                        Throw New Exception("Se ha detectado traslape entre las temporadas que desea asociar al artículo. Por favor verifique e intente de nuevo.")
                    End If
                Else
                    Throw New Exception("La validación de traspale no pudo ser realizada correctamente.")
                End If
            Else
                Throw New Exception("La validación de traspale no pudo ser realizada correctamente.")
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "ValidaTraslapeArticuloXTemporada")
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

End Class
