' Maps rows of the Aseguradora_Poliza table to and from one TRegAseguradoraPoliza record held in
' _Cols, building insert, update, delete and select statements with the query-builder types on the
' inherited transaction's connection. Callers fill Col before calling Insert, Modify, Remove,
' ListKey, ListKey_Numero or Existe_Numero, which all take their key and values from that record.
' ListKey and ListKey_Numero put their result table into the inherited _Data set and copy its
' first row back into _Cols through Record_Load. List keeps a whole result set in _Data and resets
' _Cols, while Lista returns new records and leaves _Data alone. Failures go to Save_Msg and
' _MsgError; the Boolean methods then return False and Lista returns Nothing, so exceptions are
' not passed on to callers.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Public Class TAseguradoraPoliza
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' The one current record shared by every method: Insert writes the new Id back into it, the
    ''' single-row loads overwrite it, and List and a not-found lookup reset it with Initialize.
    ''' </summary>
    Private _Cols As WELVAVEX.AccesoTablas.TRegAseguradoraPoliza = New WELVAVEX.AccesoTablas.TRegAseguradoraPoliza()

    Public Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Returns the same instance the methods use, so edits a caller makes to its fields are seen by
    ''' the next Insert, Modify or lookup; assigning a new record replaces what all later calls
    ''' read.
    ''' </summary>
    Public Property Col() As WELVAVEX.AccesoTablas.TRegAseguradoraPoliza
        Get
            Return _Cols
        End Get
        Set(ByVal value As WELVAVEX.AccesoTablas.TRegAseguradoraPoliza)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Adds one row built from _Cols; the key column is not supplied because the database generates
    ''' it, and Vigente is not stored because ListKey computes it when reading.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Dim _Insert As TInsert
        Dim _Query As TQuery

        Try

            _Insert = New TInsert(_Transaccion.Conexion)
            _Insert.Table = "Aseguradora_Poliza"

            _Insert.Into("Aseguradora_Id", New TValue(_Cols.Aseguradora_Id))
            _Insert.Into("Poliza_Nombre", New TValue(_Cols.Nombre))
            _Insert.Into("Poliza_Activa", New TValue(_Cols.Estado))
            _Insert.Into("Usuario_Id", New TValue(_Cols.Usuario_Id))
            _Insert.Into("Poliza_Fecha_Inicia", New TValue(_Cols.Fecha_Inicia))
            _Insert.Into("Poliza_Fecha_Finaliza", New TValue(_Cols.Fecha_Finaliza))
            _Insert.Into("Poliza_Monto_Minimo", New TValue(_Cols.Monto_Minimo))
            _Insert.Into("Poliza_Monto_Maximo", New TValue(_Cols.Monto_Maximo))
            _Insert.Into("Poliza_Numero", New TValue(_Cols.Numero))
            _Insert.Into("Poliza_Porc_Copago", New TValue(_Cols.Porcentaje_Copago))
            _Insert.Into("Poliza_Solicita_Copago_PV", New TValue(_Cols.Solicita_Copago))
            _Insert.Into("Poliza_Digita_Afiliado", New TValue(_Cols.Digita_Afiliado))
            ' The update timestamp comes from this machine's clock at call time, not from _Cols,
            ' so any value the caller set is ignored.
            _Insert.Into("Poliza_Fec_Actualizacion", New TValue(Now))
            _Insert.Into("Poliza_Tipo_Copago", New TValue(_Cols.TipoCopago))

            If _Insert.Execute() Then
                _Query = New TQuery(_Transaccion.Conexion)
                ' @@IDENTITY returns the last identity generated on this connection's session by
                ' the insert above. If this query fails to open, _Cols.Id
                ' keeps its previous value and Insert still returns True.
                _Query.Selected(New TField("@@IDENTITY"))
                If _Query.Open Then
                    _Cols.Id = _Query.Data.Rows(0)(0)
                End If
                Return True
            Else
                ' On a failed execute the builder's error text is logged with the method name as
                ' its source and kept in _MsgError for the caller to read.
                Save_Msg(Me, _Insert.MSG_Error, "Insert")
                _MsgError = _Insert.MSG_Error
                Return False
            End If

        Catch ex As Exception

            ' Exceptions are logged with ex.Source as the source instead of the method name used
            ' in the failure branch above.
            Save_Msg(Me, ex.Message, ex.Source)

            _MsgError = ex.Message
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Rewrites the editable columns of the row whose key is _Cols.Id. Usuario_Id is not in the SET
    ''' list, so the user stored at insert is kept, and the update timestamp is again taken from
    ''' Now.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Dim _Update As TUpdate

        Try

            _Update = New TUpdate(_Transaccion.Conexion)
            _Update.Table = "Aseguradora_Poliza"

            _Update.SetValue("Aseguradora_Id", New TValue(_Cols.Aseguradora_Id))
            _Update.SetValue("Poliza_Nombre", New TValue(_Cols.Nombre))
            _Update.SetValue("Poliza_Activa", New TValue(_Cols.Estado))
            _Update.SetValue("Poliza_Numero", New TValue(_Cols.Numero))
            _Update.SetValue("Poliza_Porc_Copago", New TValue(_Cols.Porcentaje_Copago))
            _Update.SetValue("Poliza_Solicita_Copago_PV", New TValue(_Cols.Solicita_Copago))
            _Update.SetValue("Poliza_Fecha_Inicia", New TValue(_Cols.Fecha_Inicia))
            _Update.SetValue("Poliza_Fecha_Finaliza", New TValue(_Cols.Fecha_Finaliza))
            _Update.SetValue("Poliza_Monto_Minimo", New TValue(_Cols.Monto_Minimo))
            _Update.SetValue("Poliza_Monto_Maximo", New TValue(_Cols.Monto_Maximo))
            _Update.SetValue("Poliza_Digita_Afiliado", New TValue(_Cols.Digita_Afiliado))
            _Update.SetValue("Poliza_Fec_Actualizacion", New TValue(Now))
            _Update.SetValue("Poliza_Tipo_Copago", New TValue(_Cols.TipoCopago))

            ' The filter uses only the generated key, so _Cols.Id must hold the value set by
            ' Insert or Record_Load for the intended row to change.
            _Update.Where(New TField("Aseguradora_Poliza_Id"), OperadoresFiltros.Igual,
                          New TValue(_Cols.Id))

            If _Update.Execute() Then
                Return True
            Else
                Save_Msg(Me, _Update.MSG_Error, "Modify")
                _MsgError = _Update.MSG_Error
                Return False
            End If

        Catch ex As Exception

            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Deletes only when both the insurer id and the row key match, so a record whose
    ''' Aseguradora_Id was edited in _Cols after loading will not match its stored row.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Dim _Delete As TDelete

        Try

            _Delete = New TDelete(_Transaccion.Conexion)
            _Delete.Table = "Aseguradora_Poliza"

            _Delete.Where(New TField("Aseguradora_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Aseguradora_Id))
            _Delete.Where(New TField("Aseguradora_Poliza_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))

            If _Delete.Execute Then
                Return True
            Else
                Save_Msg(Me, _Delete.MSG_Error, "Remove")
                _MsgError = _Delete.MSG_Error
                Return False
            End If

        Catch ex As Exception

            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Loads one policy by _Cols.Id into _Data and _Cols. It returns True only when a row was
    ''' found, and both "not found" and an error return False.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Dim _Query As TQuery

        Try

            _Query = New TQuery(_Transaccion.Conexion)

            _Query.Selected(New TField("A", "Aseguradora_Id"))
            _Query.Selected(New TField("A", "Aseguradora_Poliza_Id"))
            _Query.Selected(New TField("A", "Poliza_Nombre"))
            _Query.Selected(New TField("A", "Poliza_Activa"))
            _Query.Selected(New TField("A", "Poliza_Numero"))
            _Query.Selected(New TField("A", "Poliza_Porc_Copago"))
            _Query.Selected(New TField("A", "Poliza_Solicita_Copago_PV"))
            _Query.Selected(New TField("A", "Usuario_Id"))
            _Query.Selected(New TField("A", "Poliza_Fecha_Inicia"))
            _Query.Selected(New TField("A", "Poliza_Fecha_Finaliza"))
            _Query.Selected(New TField("A", "Poliza_Monto_Minimo"))
            _Query.Selected(New TField("A", "Poliza_Monto_Maximo"))
            _Query.Selected(New TField("A", "Poliza_Digita_Afiliado"))
            ' Computed column with an empty alias: 1 when the server's current time lies between
            ' the start date and the end date plus one day. For example, an end date stored at
            ' midnight of day D keeps the policy current until midnight of day D+1. Record_Load
            ' copies this value into Vigente.
            _Query.Selected(New TField("", "case when getdate() between Poliza_Fecha_Inicia and Poliza_Fecha_Finaliza + 1 then 1 else 0 end", "Poliza_Vigencia"))
            _Query.Selected(New TField("A", "Poliza_Tipo_Copago"))

            _Query.From(New TFrom("Aseguradora_Poliza", "A", True))

            _Query.Where(New TField("Aseguradora_Poliza_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))

            If _Query.Open() Then

                ' Record_Load reads _Data.Tables(0), so Clear and the Add of this query's table
                ' must come before it.
                If _Query.RowCount > 0 Then

                    _Eof = False
                    Call Clear()

                    _Data.Tables.Add(_Query.Data)

                    Call Record_Load()

                    Return True

                Else

                    ' Nothing found: _Eof is set and _Cols is reset, so fields from an earlier
                    ' lookup do not stay behind. Callers tell this apart from a query error by
                    ' _Eof or by the "No hay datos" message.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()

                    Return False

                End If

            Else
                Save_Msg(Me, _Query.MSG_Error, "ListKey")
                _MsgError = _Query.MSG_Error
                Return False

            End If

        Catch ex As Exception

            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Fills _Data with many policies for display. Here TParam.Id filters on Aseguradora_Id, so it
    ''' lists every policy of one insurer, and that same column is returned under the name "Id". Any
    ''' other filter type adds no condition and returns the whole table.
    ''' </summary>
    Public Overrides Function List(Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Dim _Query As TQuery

        Try

            _Query = New TQuery(_Transaccion.Conexion)

            _Query.Selected(New TField("A", "Aseguradora_Id", "Id"))
            _Query.Selected(New TField("A", "Poliza_Nombre", "Poliza_Nombre"))
            _Query.Selected(New TField("A", "Poliza_Activa", "Poliza_Activa"))
            _Query.Selected(New TField("A", "Usuario_Id", "Usuario_Id"))
            _Query.Selected(New TField("A", "Poliza_Fecha_Inicia", "Poliza_Fecha_Inicia"))
            _Query.Selected(New TField("A", "Poliza_Fecha_Finaliza", "Poliza_Fecha_Finaliza"))
            _Query.Selected(New TField("A", "Poliza_Monto_Minimo", "Poliza_Monto_Minimo"))
            _Query.Selected(New TField("A", "Poliza_Monto_Maximo", "Poliza_Monto_Maximo"))
            _Query.Selected(New TField("A", "Poliza_Numero"))
            _Query.Selected(New TField("A", "Poliza_Porc_Copago"))
            _Query.Selected(New TField("A", "Poliza_Solicita_Copago_PV"))
            _Query.Selected(New TField("A", "Poliza_Digita_Afiliado"))
            _Query.Selected(New TField("A", "Poliza_Tipo_Copago"))

            _Query.From(New TFrom("Aseguradora_Poliza", "A", True))

            If Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Nombre Then
                _Query.Where(New TField("A", "Poliza_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Id Then
                _Query.Where(New TField("A", "Aseguradora_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            End If

            _Query.OrdenBy(New TField("A", "Poliza_Nombre"), TipoOrden.Ascendente)

            If _Query.Open() Then

                ' An empty result still returns True; only _Eof shows that there are no rows.
                _Eof = _Query.RowCount <= 0

                Call Clear()
                _Data.Tables.Add(_Query.Data)

                _MsgError = ""

                ' _Cols is reset instead of loaded because this result lacks Aseguradora_Poliza_Id
                ' and Poliza_Vigencia, which Record_Load reads.
                _Cols.Initialize()

                Return True

            Else
                Save_Msg(Me, _Query.MSG_Error, "List")
                _MsgError = _Query.MSG_Error
                Return False

            End If

        Catch ex As Exception

            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Builds a list of records instead of filling _Data. Unlike List, TParam.Id here matches the
    ''' policy key, and "Id" is the policy key. An empty result gives an empty list, and any failure
    ''' gives Nothing, so callers must test for Nothing.
    ''' </summary>
    Public Function Lista(Param As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegAseguradoraPoliza)
        Dim _Query As TQuery
        Dim Result As List(Of TRegAseguradoraPoliza) = New List(Of WELVAVEX.AccesoTablas.TRegAseguradoraPoliza)

        Try
            _Query = New TQuery(_Transaccion.Conexion)

            _Query.Selected(New TField("A", "Aseguradora_Poliza_Id", "Id"))
            _Query.Selected(New TField("A", "Aseguradora_Id", "Aseguradora_Id"))
            _Query.Selected(New TField("A", "Poliza_Nombre", "Poliza_Nombre"))
            _Query.Selected(New TField("A", "Poliza_Activa", "Poliza_Activa"))
            _Query.Selected(New TField("A", "Usuario_Id", "Usuario_Id"))
            _Query.Selected(New TField("A", "Poliza_Fecha_Inicia", "Poliza_Fecha_Inicia"))
            _Query.Selected(New TField("A", "Poliza_Fecha_Finaliza", "Poliza_Fecha_Finaliza"))
            _Query.Selected(New TField("A", "Poliza_Monto_Minimo", "Poliza_Monto_Minimo"))
            _Query.Selected(New TField("A", "Poliza_Monto_Maximo", "Poliza_Monto_Maximo"))
            _Query.Selected(New TField("A", "Poliza_Numero", "Poliza_Numero"))
            _Query.Selected(New TField("A", "Poliza_Porc_Copago", "Poliza_Porc_Copago"))
            _Query.Selected(New TField("A", "Poliza_Solicita_Copago_PV", "Poliza_Solicita_Copago_PV"))
            _Query.Selected(New TField("A", "Poliza_Digita_Afiliado", "Digita_Afiliado"))
            _Query.Selected(New TField("A", "Poliza_Tipo_Copago"))

            _Query.From(New TFrom("Aseguradora_Poliza", "A", True))

            If Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Nombre Then
                _Query.Where(New TField("A", "Poliza_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Id Then
                _Query.Where(New TField("A", "Aseguradora_Poliza_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Filtro25 Then
                ' Filtro25 searches within one insurer, whose id comes from Param.Consecutivo. It
                ' matches Param.Nombre against the policy name joined to its number and keeps only
                ' active policies.
                _Query.Where(New TField("A", "Aseguradora_Id"), OperadoresFiltros.Igual, New TValue(Param.Consecutivo))
                _Query.Where(New TField("A.Poliza_Nombre + Poliza_Numero"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
                _Query.Where(New TField("A", "Poliza_Activa"), OperadoresFiltros.Igual, New TValue(True))

            End If

            _Query.OrdenBy(New TField("A", "Poliza_Nombre"), TipoOrden.Ascendente)

            If _Query.Open() Then
                ' Each column is read by its alias, so an alias change above must be matched here,
                ' for example Poliza_Digita_Afiliado is read as "Digita_Afiliado". Values are
                ' assigned without the DBNull handling Record_Load uses, and Vigente is not set
                ' here.
                Result = (From A In _Query.Data.Rows
                         Select New WELVAVEX.AccesoTablas.TRegAseguradoraPoliza With
                    {.Id = A("Id"),
                     .Aseguradora_Id = A("Aseguradora_Id"),
                     .Nombre = A("Poliza_Nombre"),
                     .Estado = A("Poliza_Activa"),
                     .Usuario_Id = A("Usuario_Id"),
                     .Fecha_Inicia = A("Poliza_Fecha_Inicia"),
                     .Fecha_Finaliza = A("Poliza_Fecha_Finaliza"),
                     .Monto_Minimo = A("Poliza_Monto_Minimo"),
                     .Monto_Maximo = A("Poliza_Monto_Maximo"),
                     .Numero = A("Poliza_Numero"),
                     .Porcentaje_Copago = A("Poliza_Porc_Copago"),
                     .Solicita_Copago = A("Poliza_Solicita_Copago_PV"),
                     .Digita_Afiliado = A("Digita_Afiliado"),
                     .TipoCopago = A("Poliza_Tipo_Copago")}).ToList()
            Else

                ' Throwing sends the query error into the Catch below, which logs it and makes the
                ' result Nothing.
                Throw New Exception(_Query.MSG_Error)
            End If

        Catch ex As Exception

            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Result = Nothing
        End Try

        Return Result

    End Function

    ''' <summary>
    ''' Same columns and loading as ListKey, but it finds the policy by insurer id and policy number
    ''' from _Cols. If several rows match, Record_Load takes only the first.
    ''' </summary>
    Public Function ListKey_Numero() As Boolean
        Dim _Query As TQuery

        Try

            _Query = New TQuery(_Transaccion.Conexion)

            _Query.Selected(New TField("A", "Aseguradora_Id"))
            _Query.Selected(New TField("A", "Aseguradora_Poliza_Id"))
            _Query.Selected(New TField("A", "Poliza_Nombre"))
            _Query.Selected(New TField("A", "Poliza_Activa"))
            _Query.Selected(New TField("A", "Poliza_Numero"))
            _Query.Selected(New TField("A", "Poliza_Porc_Copago"))
            _Query.Selected(New TField("A", "Poliza_Solicita_Copago_PV"))
            _Query.Selected(New TField("A", "Usuario_Id"))
            _Query.Selected(New TField("A", "Poliza_Fecha_Inicia"))
            _Query.Selected(New TField("A", "Poliza_Fecha_Finaliza"))
            _Query.Selected(New TField("A", "Poliza_Monto_Minimo"))
            _Query.Selected(New TField("A", "Poliza_Monto_Maximo"))
            _Query.Selected(New TField("A", "Poliza_Digita_Afiliado"))
            _Query.Selected(New TField("", "case when getdate() between Poliza_Fecha_Inicia and Poliza_Fecha_Finaliza + 1 then 1 else 0 end", "Poliza_Vigencia"))
            _Query.Selected(New TField("A", "Poliza_Tipo_Copago"))

            _Query.From(New TFrom("Aseguradora_Poliza", "A", True))

            _Query.Where(New TField("Aseguradora_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Aseguradora_Id))
            _Query.Where(New TField("Poliza_Numero"), OperadoresFiltros.Igual, New TValue(_Cols.Numero))

            If _Query.Open() Then

                If _Query.RowCount > 0 Then

                    _Eof = False
                    Call Clear()

                    _Data.Tables.Add(_Query.Data)

                    Call Record_Load()

                    Return True

                Else

                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()

                    Return False

                End If

            Else
                ' A failed open is turned into an exception so that one Catch logs it under this
                ' method's name.
                Throw New Exception(_Query.MSG_Error)
            End If

        Catch ex As Exception

            Save_Msg(Me, ex.Message, "ListKey_Numero")
            _MsgError = ex.Message
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Reports whether any policy of _Cols.Aseguradora_Id already uses _Cols.Numero. The current
    ''' row is not excluded, so a record loaded from the database finds itself. A query failure also
    ''' returns False, and only a non-empty _MsgError tells it apart from "not present".
    ''' </summary>
    Public Function Existe_Numero() As Boolean
        Dim _Query As TQuery

        Try

            _Query = New TQuery(_Transaccion.Conexion)

            _Query.Selected(New TField("A", "Aseguradora_Poliza_Id"))

            _Query.From(New TFrom("Aseguradora_Poliza", "A", True))

            _Query.Where(New TField("Aseguradora_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Aseguradora_Id))
            _Query.Where(New TField("Poliza_Numero"), OperadoresFiltros.Igual, New TValue(_Cols.Numero))

            If _Query.Open() Then
                _MsgError = ""
                Return _Query.RowCount > 0
            Else
                Throw New Exception(_Query.MSG_Error)
            End If

        Catch ex As Exception

            Save_Msg(Me, ex.Message, "Existe_Numero")
            _MsgError = ex.Message
            Return False

        End Try
    End Function

    Protected Overrides Function GetNext_Identity() As Long
        Exit Function
    End Function

    ''' <summary>
    ''' Copies row 0 of _Data.Tables(0) into _Cols. The row must contain every column read here,
    ''' including the computed Poliza_Vigencia, and only ListKey and ListKey_Numero select all of
    ''' them.
    ''' </summary>
    Protected Overrides Sub Record_Load()

        Dim _Row As DataRow

        Call _Cols.Initialize()

        _Row = _Data.Tables(0).Rows(0)

        _Cols.Id = _Row("Aseguradora_Poliza_Id")
        _Cols.Aseguradora_Id = _Row("Aseguradora_Id")
        ' Null text columns become "", null flags become False and null amounts become 0. IIf
        ' evaluates both branches, which is harmless here because reading a DBNull cell does not
        ' throw.
        _Cols.Nombre = IIf(Not IsDBNull(_Row("Poliza_Nombre")), _Row("Poliza_Nombre"), "")
        _Cols.Numero = IIf(Not IsDBNull(_Row("Poliza_Numero")), _Row("Poliza_Numero"), "")
        _Cols.Estado = IIf(Not IsDBNull(_Row("Poliza_Activa")), _Row("Poliza_Activa"), False)
        _Cols.Solicita_Copago = IIf(Not IsDBNull(_Row("Poliza_Solicita_Copago_PV")), _Row("Poliza_Solicita_Copago_PV"), False)
        _Cols.Usuario_Id = IIf(Not IsDBNull(_Row("Usuario_Id")), _Row("Usuario_Id"), "")
        _Cols.Fecha_Inicia = IIf(Not IsDBNull(_Row("Poliza_Fecha_Inicia")), _Row("Poliza_Fecha_Inicia"), "")
        _Cols.Fecha_Finaliza = IIf(Not IsDBNull(_Row("Poliza_Fecha_Finaliza")), _Row("Poliza_Fecha_Finaliza"), "")
        _Cols.Monto_Minimo = IIf(Not IsDBNull(_Row("Poliza_Monto_Minimo")), _Row("Poliza_Monto_Minimo"), 0)
        _Cols.Monto_Maximo = IIf(Not IsDBNull(_Row("Poliza_Monto_Maximo")), _Row("Poliza_Monto_Maximo"), 0)
        _Cols.Porcentaje_Copago = IIf(Not IsDBNull(_Row("Poliza_Porc_Copago")), _Row("Poliza_Porc_Copago"), 0)
        _Cols.Digita_Afiliado = IIf(Not IsDBNull(_Row("Poliza_Digita_Afiliado")), _Row("Poliza_Digita_Afiliado"), 0)
        ' These two columns, like both ids above, are copied without a DBNull check, so they are
        ' expected to always hold a value.
        _Cols.Vigente = _Row("Poliza_Vigencia")
        _Cols.TipoCopago = _Row("Poliza_Tipo_Copago")


        _Row = Nothing

    End Sub

End Class
