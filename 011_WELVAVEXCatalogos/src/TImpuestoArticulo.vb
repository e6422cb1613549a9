' Manages the Impuesto_Articulo table, which links a tax to an article within a company, keyed by
' Emp_Id, Articulo_Id and Impuesto_Id. Most methods take that key from the shared _Cols record,
' and ListKey refills _Cols through Record_Load, so callers set the key fields before a call and
' must expect _Cols to change afterwards. Insert asks ValidaTipoImpuesto before adding a link, and
' Remove calls ListKey first to learn the row's Consecutivo for the deletion log.
' SalvarImpuestoXArticulo and EliminarImpuestoXArticulo carry an insert or removal from one
' article to its Codigo_Hijo article and, when the article heads a variable set, to the set's
' other members.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos

Public Class TImpuestoArticulo
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' Holds the key and amount for every read and write. Record_Load and List reinitialize it, and
    ''' the propagation methods overwrite Emp_Id and Articulo_Id as they move from article to
    ''' article.
    ''' </summary>
    Private _Cols As New TRegImpuestoArticulo
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Exposes the same instance as _Cols, so a caller's edits through Col are what the next
    ''' Insert, Modify or Remove uses; setting it replaces the whole record.
    ''' </summary>
    Public Property Col As TRegImpuestoArticulo
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegImpuestoArticulo)
            _Cols = value
        End Set
    End Property


    ''' <summary>
    ''' Adds the link only when ValidaTipoImpuesto finds no existing tax on the article with the
    ''' same sale flag or the same purchase flag. A refusal returns False without logging. A failed
    ''' check or execute is thrown so that the catch logs it under "Insert".
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            If Not ValidaTipoImpuesto() Then
                Dim Ins As New TInsert(_Transaccion.Conexion)
                With Ins
                    .Table = "Impuesto_Articulo"

                    .Into("Emp_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
                    .Into("Articulo_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Articulo_Id))
                    .Into("Impuesto_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Impuesto_Id))
                    .Into("Impuesto_Monto", New WELVAVEX.AccesoDatos.TValue(_Cols.Monto))
                    .Into("Impuesto_Fec_Actualizacion", New WELVAVEX.AccesoDatos.TValue(Now))

                    If .Execute() Then
                        Return True
                    End If
                    Throw New Exception(.MSG_Error)
                End With
            Else
                ' The message is kept in _MsgError so SalvarImpuestoXArticulo can throw it when a
                ' set member refuses the link.
                _MsgError = "Este artículo ya tiene relacionado un impuesto para compra o venta."
                Return False
            End If

        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Updates only Impuesto_Monto and the timestamp on the row matching all three key columns. The
    ''' key columns themselves cannot change here. An Execute failure is logged under "Modify",
    ''' while an exception is logged under its ex.Source.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            With New TUpdate(_Transaccion.Conexion)
                .Table = "Impuesto_Articulo"
                .SetValue("Impuesto_Monto", New WELVAVEX.AccesoDatos.TValue(_Cols.Monto))
                .SetValue("Impuesto_Fec_Actualizacion", New WELVAVEX.AccesoDatos.TValue(Now))
                .Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
                .Where(New WELVAVEX.AccesoDatos.TField("Articulo_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Articulo_Id))
                .Where(New WELVAVEX.AccesoDatos.TField("Impuesto_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Impuesto_Id))
                If .Execute Then
                    Return True
                End If
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "Modify")
                _MsgError = .MSG_Error
                Return False
            End With
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Remove() As Boolean
        Try
            ' Fills _Cols from the stored row so Consecutivo is known for the deletion log. If no
            ' row matches, it returns False and Remove carries on anyway: the delete finds nothing
            ' to remove, no log row is written, and Remove can still return True.
            ListKey()
            With New TDelete(_Transaccion.Conexion)
                .Table = "Impuesto_Articulo"
                .Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
                .Where(New WELVAVEX.AccesoDatos.TField("Articulo_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Articulo_Id))
                .Where(New WELVAVEX.AccesoDatos.TField("Impuesto_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Impuesto_Id))

                If .Execute Then
                    ' A deletion log row is written only when the delete actually removed
                    ' something, so deleting a missing link leaves no trace.
                    If .RowAfected > 0 Then
                        With New TBitTablaBorrar(_Transaccion.Conexion)
                            .Col.Tabla_Nombre = "Impuesto_Articulo"
                            .Col.Consecutivo = _Cols.Consecutivo
                            ' A failure to write the log row is thrown so that Remove returns
                            ' False even though the delete itself succeeded.
                            If Not .Insert() Then
                                Throw New Exception(.MSG_Error)
                            End If
                        End With
                    End If
                    Return True
                End If

                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, .MSG_Error)
                _MsgError = .MSG_Error
                Return False
            End With
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the single link matching the full key. On success _Eof is False and _Cols is rebuilt
    ''' from the row; with no match _Eof is True and the result is False without logging; only a
    ''' failed Open is logged.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            With New TQuery(_Transaccion.Conexion)
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Consecutivo"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Articulo_Id"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Impuesto_Id"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Impuesto_Monto"))
                .From(New TFrom("Impuesto_Articulo", "A", True))
                .Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
                .Where(New WELVAVEX.AccesoDatos.TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Articulo_Id))
                .Where(New WELVAVEX.AccesoDatos.TField("A", "Impuesto_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Impuesto_Id))
                If .Open Then
                    If .RowCount > 0 Then
                        _Eof = False
                        ' Clear comes before the add so the result becomes _Data.Tables(0), the
                        ' table Record_Load reads.
                        Clear()
                        _Data.Tables.Add(.Data)
                        Record_Load()
                        Return True
                    Else
                        _Eof = True
                        _MsgError = "No hay datos"
                        Return False
                    End If
                End If
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "ListKey")
                _MsgError = .MSG_Error
                Return False
            End With
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Joins each link with its Impuesto row to return tax Id and name for the keyed link. Unlike
    ''' ListKey, an empty result still returns True with _Eof set, and _Cols is reinitialized
    ''' afterwards, so its key values are gone once this returns.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            With New TQuery(_Transaccion.Conexion)
                .Selected(New WELVAVEX.AccesoDatos.TField("B", "Impuesto_Id"))
                .Selected(New WELVAVEX.AccesoDatos.TField("B", "Impuesto_Nombre"))

                .From(New TFrom("Impuesto_Articulo", "A", True))
                .From(New TFrom("Impuesto", "B", True))

                .Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("B", "Emp_Id"))
                .Where(New WELVAVEX.AccesoDatos.TField("A", "Impuesto_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("B", "Impuesto_Id"))

                .Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
                .Where(New WELVAVEX.AccesoDatos.TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Articulo_Id))
                .Where(New WELVAVEX.AccesoDatos.TField("A", "Impuesto_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Impuesto_Id))
                If .Open Then
                    _Eof = (.RowCount <= 0)
                    Clear()
                    _Data.Tables.Add(.Data)
                    _MsgError = ""
                    _Cols.Initialize()
                    Return True
                End If
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "List")
                _MsgError = .MSG_Error
                Return False
            End With
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the same joined query as List but returns typed records instead of filling _Data. The
    ''' outcomes are an empty list when no rows match, Nothing when Open fails (without setting
    ''' _MsgError), and Nothing with the error logged on an exception.
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegImpuestoArticulo)
        Try
            Dim Q As New TQuery(_Transaccion.Conexion)
            Dim L As New List(Of TRegImpuestoArticulo)
            With Q
                .Selected(New WELVAVEX.AccesoDatos.TField("B", "Impuesto_Id"))
                .Selected(New WELVAVEX.AccesoDatos.TField("B", "Impuesto_Nombre"))

                .From(New TFrom("Impuesto_Articulo", "A", True))
                .From(New TFrom("Impuesto", "B", True))

                .Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("B", "Emp_Id"))
                .Where(New WELVAVEX.AccesoDatos.TField("A", "Impuesto_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("B", "Impuesto_Id"))

                .Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
                .Where(New WELVAVEX.AccesoDatos.TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Articulo_Id))
                .Where(New WELVAVEX.AccesoDatos.TField("A", "Impuesto_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Impuesto_Id))
                If .Open Then
                    If .RowCount > 0 Then
                        ' Each row becomes a record carrying only Impuesto_Id and Impuesto_Nombre;
                        ' every other field keeps its default.
                        L = (From A In .Data.Rows
                             Select New TRegImpuestoArticulo With {.Impuesto_Id = A("Impuesto_Id"), _
                                                                   .Impuesto_Nombre = A("Impuesto_Nombre") _
                                                                  }).ToList
                    End If

                Else
                    L = Nothing
                End If
                Return L
            End With
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Links the tax in _Cols to the article, then to its child article and to the rest of its
    ''' variable set. The article must load first, or its error is returned. The first Insert's
    ''' refusal or failure returns False right away. Later failures either return False or are
    ''' thrown and logged without setting _MsgError. On exit, _Cols.Articulo_Id holds the last
    ''' article processed, not the one the caller set.
    ''' </summary>
    Public Function SalvarImpuestoXArticulo() As Boolean
        Try
            Dim Art As New TArticulo(_Transaccion.Conexion)
            Art.Col.Emp_Id = _Cols.Emp_Id
            Art.Col.Articulo_Id = _Cols.Articulo_Id

            If Art.ListKey Then
                If Me.Insert Then
                    ' A blank Codigo_Hijo means the article has no child, so this step is skipped.
                    If Trim(Art.Col.Codigo_Hijo) <> "" Then
                        With Me
                            ._Cols.Articulo_Id = Art.Col.Codigo_Hijo
                            ' ListKey is used here as an existence check: the child gets the link
                            ' only if it lacks this exact key. When the child already has it,
                            ' ListKey reloads _Cols from that row, so the child's stored Monto is
                            ' what the set members below receive.
                            If Not .ListKey Then
                                If Not Me.Insert Then
                                    Return False
                                End If
                            End If
                        End With
                    End If
                    ' Propagation to the set runs only from the set's head, the article whose own
                    ' Id equals its Variable_Conjunto. Editing any other member affects just that
                    ' member and its child.
                    If Art.Col.Variable And Art.Col.Articulo_Id = Art.Col.Variable_Conjunto Then
                        Dim Q As New TQuery(_Transaccion.Conexion)
                        With Q
                            .Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"))
                            .Selected(New WELVAVEX.AccesoDatos.TField("A", "Articulo_Id"))
                            .From(New TFrom("Articulo", "A", True))
                            .Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Art.Col.Emp_Id))
                            ' The head is excluded by Diferente because it was already handled
                            ' above, so only the set's other members are selected.
                            .Where(New WELVAVEX.AccesoDatos.TField("A", "Articulo_Id"), OperadoresFiltros.Diferente, New WELVAVEX.AccesoDatos.TValue(Art.Col.Articulo_Id))
                            .Where(New WELVAVEX.AccesoDatos.TField("A", "Articulo_Variable_Conjunto"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Art.Col.Variable_Conjunto))
                            If .Open Then
                                If .RowCount > 0 Then
                                    For Each R As DataRow In .Data.Rows
                                        _Cols.Emp_Id = R.Item("Emp_Id")
                                        _Cols.Articulo_Id = R.Item("Articulo_Id")
                                        ' A refusal from ValidaTipoImpuesto or a failed insert on
                                        ' any member stops the loop. Members already linked keep
                                        ' their links, and the method returns False after logging
                                        ' the message.
                                        If Not Me.Insert Then
                                            Throw New Exception(Me._MsgError)
                                        End If
                                    Next R
                                End If
                            Else
                                Throw New Exception(.MSG_Error)
                            End If
                        End With
                    End If
                Else
                    Return False
                End If
                Return True
            Else
                _MsgError = Art.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Mirrors SalvarImpuestoXArticulo for removal: it removes the link from the article, then from
    ''' its child, then from the other members of the set when the article is the set's head. Remove
    ''' returns True even when a link is absent, so missing links along the way do not stop the
    ''' chain.
    ''' </summary>
    Public Function EliminarImpuestoXArticulo() As Boolean
        Try

            Dim Art As New TArticulo(_Transaccion.Conexion)
            Art.Col.Emp_Id = _Cols.Emp_Id
            Art.Col.Articulo_Id = _Cols.Articulo_Id

            If Art.ListKey Then
                If Me.Remove Then
                    If Trim(Art.Col.Codigo_Hijo) <> "" Then
                        With Me
                            ._Cols.Articulo_Id = Art.Col.Codigo_Hijo
                            ' No ListKey check is needed before this call, since Remove looks the
                            ' row up itself and tolerates its absence.
                            If Not .Remove Then
                                Return False
                            End If
                        End With
                    End If
                    ' The same head-of-set test as in SalvarImpuestoXArticulo, so removal spreads
                    ' across a set only when it starts from the head.
                    If Art.Col.Variable And Art.Col.Articulo_Id = Art.Col.Variable_Conjunto Then
                        Dim Q As New TQuery(_Transaccion.Conexion)
                        With Q
                            .Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"))
                            .Selected(New WELVAVEX.AccesoDatos.TField("A", "Articulo_Id"))
                            .From(New TFrom("Articulo", "A", True))
                            .Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Art.Col.Emp_Id))
                            .Where(New WELVAVEX.AccesoDatos.TField("A", "Articulo_Id"), OperadoresFiltros.Diferente, New WELVAVEX.AccesoDatos.TValue(Art.Col.Articulo_Id))
                            .Where(New WELVAVEX.AccesoDatos.TField("A", "Articulo_Variable_Conjunto"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Art.Col.Variable_Conjunto))
                            If .Open Then
                                If .RowCount > 0 Then
                                    For Each R As DataRow In .Data.Rows
                                        _Cols.Emp_Id = R.Item("Emp_Id")
                                        _Cols.Articulo_Id = R.Item("Articulo_Id")
                                        If Not Me.Remove Then
                                            Throw New Exception(Me._MsgError)
                                        End If
                                    Next R
                                End If
                            Else
                                Throw New Exception(.MSG_Error)
                            End If
                        End With
                    End If
                Else
                    Return False
                End If
                Return True
            Else
                _MsgError = Art.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Reads the first row of _Data.Tables(0), so it depends on ListKey having just cleared _Data
    ''' and added a non-empty result. The earlier Initialize keeps fields not read here from holding
    ''' earlier values.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Consecutivo = .Item("Consecutivo")
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Articulo_Id = .Item("Articulo_Id")
            _Cols.Impuesto_Id = .Item("Impuesto_Id")
            ' A NULL amount becomes 0. For example, a row stored with Impuesto_Monto NULL loads as
            ' Monto = 0, and a later Modify writes that 0 back.
            _Cols.Monto = IIf(Not IsDBNull(.Item("Impuesto_Monto")), .Item("Impuesto_Monto"), 0)
        End With

    End Sub

    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function

    ''' <summary>
    ''' Returns True when the article already has a linked tax whose sale flag equals the new tax's
    ''' sale flag, or whose purchase flag equals its purchase flag. Insert treats True as a
    ''' conflict. Any query failure is thrown to Insert's handler rather than being reported as no
    ''' conflict.
    ''' </summary>
    Private Function ValidaTipoImpuesto() As Boolean
        Try
            Dim U As New TUnion(_Transaccion.Conexion)
            Dim Q1 As New TQuery(_Transaccion.Conexion)
            Dim Q2 As New TQuery(_Transaccion.Conexion)
            Dim Q3 As New TQuery(_Transaccion.Conexion)

            ' Both flags start False, so a tax Id with no Impuesto row is checked as though it
            ' applied to neither sales nor purchases.
            Dim ImVenta As Boolean = False
            Dim ImCompra As Boolean = False

            With Q3
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Impuesto_Aplica_Venta"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Impuesto_Aplica_Compra"))

                .From(New WELVAVEX.AccesoDatos.TFrom("Impuesto", "A", True))

                .Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
                .Where(New WELVAVEX.AccesoDatos.TField("A", "Impuesto_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Impuesto_Id))

                If .Open Then
                    If .RowCount > 0 Then
                        ' The flags are read from the first row only; the filter on Emp_Id and
                        ' Impuesto_Id selects a single tax.
                        ImVenta = .Data.Rows(0).Item("Impuesto_Aplica_Venta")
                        ImCompra = .Data.Rows(0).Item("Impuesto_Aplica_Compra")
                    End If
                Else
                    ' A failed flag lookup is thrown, so Insert does not add the link unchecked
                    ' and reports this error.
                    Throw New Exception(.MSG_Error)
                End If
            End With

            With Q1
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Impuesto_Id"))

                .From(New WELVAVEX.AccesoDatos.TFrom("Impuesto_Articulo", "A", True))
                .From(New WELVAVEX.AccesoDatos.TFrom("Impuesto", "B", True))

                .Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
                .Where(New WELVAVEX.AccesoDatos.TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Articulo_Id))

                .Where(New WELVAVEX.AccesoDatos.TField("B", "Emp_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"))
                .Where(New WELVAVEX.AccesoDatos.TField("B", "Impuesto_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("A", "Impuesto_Id"))

                ' Q1 finds taxes already on the article whose sale flag matches the new tax's.
                ' Relinking the same tax always matches itself here, so a duplicate link is
                ' refused before it reaches the insert.
                .Where(New WELVAVEX.AccesoDatos.TField("B", "Impuesto_Aplica_Venta"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(ImVenta))
            End With
            With Q2
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Impuesto_Id"))

                .From(New WELVAVEX.AccesoDatos.TFrom("Impuesto_Articulo", "A", True))
                .From(New WELVAVEX.AccesoDatos.TFrom("Impuesto", "B", True))

                .Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
                .Where(New WELVAVEX.AccesoDatos.TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Articulo_Id))

                .Where(New WELVAVEX.AccesoDatos.TField("B", "Emp_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"))
                .Where(New WELVAVEX.AccesoDatos.TField("B", "Impuesto_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("A", "Impuesto_Id"))

                ' Q2 does the same for the purchase flag. Because the match is on equality, a
                ' False flag also matches. For example, a new tax with sale True and purchase
                ' False conflicts with an existing tax that has sale False and purchase False,
                ' through Q2.
                .Where(New WELVAVEX.AccesoDatos.TField("B", "Impuesto_Aplica_Compra"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(ImCompra))

            End With
            ' The two queries are combined with a union, so a single row from either side is
            ' enough to report a conflict.
            U.AddSql(Q1)
            U.AddSql(Q2)
            If U.Open Then
                If U.RowCount > 0 Then
                    Return True
                Else
                    Return False
                End If
            Else
                Throw New Exception(U.MSG_Error)
            End If

        Catch ex As Exception
            ' Throw with no argument rethrows the original exception, so Insert's catch logs the
            ' real message under "Insert".
            Throw
        End Try
    End Function


End Class
