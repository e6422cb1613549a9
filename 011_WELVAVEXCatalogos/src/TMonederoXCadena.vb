' Reads and writes rows of the Monedero_Plan_x_Cadena table, each tying a Monedero_Id to a
' Cadena_Id, Cliente_Id and Usuario_Id, by building TInsert, TUpdate, TDelete and TQuery commands
' on the inherited transaction connection. The single _Cols record is shared by every operation:
' callers fill its fields, then call a command or lookup. Single-row lookups copy the first result
' row back into _Cols through Record_Load, while List keeps the whole result in _Data and resets
' _Cols. The data methods catch exceptions, log them with Save_Msg, keep the text in _MsgError and
' report failure through the return value.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES

Public Class TMonederoXCadena
    Inherits TManagerTable
    ''' <summary>
    ''' Current record, used both as the input for commands and filters and as the output of the
    ''' single-row lookups; the Col setter swaps in a whole new instance.
    ''' </summary>
    Private _Cols As New TRegMonederoPlanXCadena()

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)

    End Sub

    Public Property Col() As TRegMonederoPlanXCadena
        Get
            Return _Cols
        End Get
        Set(ByVal Value As TRegMonederoPlanXCadena)
            _Cols = Value
        End Set
    End Property

    ''' <summary>
    ''' Writes the four link columns but not the key; the key is read back afterwards so _Cols.Id
    ''' matches the new row.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim Cmd As New TInsert(_Transaccion.Conexion)
            Cmd.Table = "Monedero_Plan_x_Cadena"
            Cmd.Into("Monedero_Id", New TValue(_Cols.Monedero_Id))
            Cmd.Into("Cadena_Id", New TValue(_Cols.Cadena_Id))
            Cmd.Into("Cliente_Id", New TValue(_Cols.Cliente_Id))
            Cmd.Into("Usuario_Id", New TValue(_Cols.Usuario_Id))
            ' The timestamp always comes from the local clock at call time, never from _Cols.
            Cmd.Into("Fec_Actualizacion", New TValue(Now))

            If Cmd.Execute Then
                Dim qry As New TQuery(_Transaccion.Conexion)

                ' @@IDENTITY returns the last identity issued on this connection; that value
                ' becomes _Cols.Id.
                qry.Selected(New TField("@@IDENTITY"))
                ' If this read fails, Insert still returns True and _Cols.Id keeps whatever value
                ' it held before.
                If qry.Open Then
                    _Cols.Id = qry.Data.Rows(0)(0)
                End If

                Return True
            Else
                Save_Msg(Me, Cmd.MSG_Error, "Insert")
                _MsgError = Cmd.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Overwrites all four link columns and the timestamp of the row whose key equals _Cols.Id, so
    ''' every field of _Cols must be filled, not only the changed ones.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim Cmd As New TUpdate(_Transaccion.Conexion)
            Cmd.Table = "Monedero_Plan_x_Cadena"
            Cmd.SetValue("Monedero_Id", New TValue(_Cols.Monedero_Id))
            Cmd.SetValue("Cadena_Id", New TValue(_Cols.Cadena_Id))
            Cmd.SetValue("Cliente_Id", New TValue(_Cols.Cliente_Id))
            Cmd.SetValue("Usuario_Id", New TValue(_Cols.Usuario_Id))
            Cmd.SetValue("Fec_Actualizacion", New TValue(Now))

            Cmd.Where(New TField("Monedero_Plan_x_Cadena_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))
            If Cmd.Execute Then
                Return True
            Else
                Save_Msg(Me, Cmd.MSG_Error, "Modify")
                _MsgError = Cmd.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Only _Cols.Id is used to pick the row; the other fields of _Cols are ignored.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim Cmd As New TDelete(_Transaccion.Conexion)
            Cmd.Table = "Monedero_Plan_x_Cadena"

            Cmd.Where(New TField("Monedero_Plan_x_Cadena_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))
            If Cmd.Execute Then
                Return True
            Else
                Save_Msg(Me, Cmd.MSG_Error, "Remove")
                _MsgError = Cmd.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Looks up one row by _Cols.Id and loads it into _Cols; on a miss _Cols is reset, so the Id
    ''' that was searched is lost and _Eof is True.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim qry As New TQuery(_Transaccion.Conexion)

            qry.Selected(New TField("A", "Monedero_Plan_x_Cadena_Id"))
            qry.Selected(New TField("A", "Monedero_Id"))
            qry.Selected(New TField("A", "Cadena_Id"))
            qry.Selected(New TField("A", "Cliente_Id"))
            qry.Selected(New TField("A", "Usuario_Id"))

            qry.From(New TFrom("Monedero_Plan_x_Cadena", "A", True))

            qry.Where(New TField("Monedero_Plan_x_Cadena_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))

            If qry.Open Then
                If qry.RowCount > 0 Then
                    _Eof = False
                    Me.Clear()
                    Me._Data.Tables.Add(qry.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    ' A missing row sets _MsgError without calling Save_Msg, so "not found" is
                    ' told apart from a query error only by this message.
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, qry.MSG_Error, "ListKey")
                _MsgError = qry.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Filters on _Cols.Monedero_Id; the Param argument is not read. Returns True even when no rows
    ''' match, so callers check _Eof to see if anything came back.
    ''' </summary>
    Public Overloads Overrides Function List(Param As ParamFilter) As Boolean
        Try
            Dim qry As New TQuery(_Transaccion.Conexion)

            ' The key is aliased to "Id" here, while Record_Load reads
            ' "Monedero_Plan_x_Cadena_Id", so Record_Load is not applied to this result.
            qry.Selected(New TField("A", "Monedero_Plan_x_Cadena_Id", "Id"))
            qry.Selected(New TField("A", "Monedero_Id", "Monedero_Id"))
            qry.Selected(New TField("A", "Cadena_Id", "Cadena_Id"))
            qry.Selected(New TField("A", "Usuario_Id", "Usuario_Id"))
            qry.Selected(New TField("A", "Cliente_Id", "Cliente_Id"))

            qry.From(New TFrom("Monedero_Plan_x_Cadena", "A", True))
            qry.Where(New TField("Monedero_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Monedero_Id))

            qry.OrdenBy(New TField("A", "Monedero_Plan_x_Cadena_Id"), TipoOrden.Ascendente)

            If qry.Open Then
                _Eof = qry.RowCount <= 0
                Me.Clear()
                Me._Data.Tables.Add(qry.Data)
                _MsgError = ""
                ' Resetting _Cols clears the Monedero_Id filter, so it must be set again before
                ' the next List call.
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, qry.MSG_Error, "List")
                _MsgError = qry.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Unlike List, this filters on Param.Id and returns fresh records, leaving _Cols and _Data
    ''' untouched. An empty list means no matches, while Nothing means the query or the mapping
    ''' failed.
    ''' </summary>
    Public Overloads Function Lista(Param As ParamFilter) As List(Of TRegMonederoPlanXCadena)
        Try
            Dim qry As New TQuery(_Transaccion.Conexion)
            Dim Datos As New List(Of TRegMonederoPlanXCadena)

            qry.Selected(New TField("A", "Monedero_Plan_x_Cadena_Id", "Id"))
            qry.Selected(New TField("A", "Monedero_Id", "Monedero_Id"))
            qry.Selected(New TField("A", "Cadena_Id", "Cadena_Id"))
            qry.Selected(New TField("A", "Usuario_Id", "Usuario_Id"))
            qry.Selected(New TField("A", "Cliente_Id", "Cliente_Id"))

            qry.From(New TFrom("Monedero_Plan_x_Cadena", "A", True))
            qry.Where(New TField("Monedero_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))

            qry.OrdenBy(New TField("A", "Monedero_Plan_x_Cadena_Id"), TipoOrden.Ascendente)

            If qry.Open Then
                ' Each row is read by its column alias, so these names must stay in step with the
                ' Selected aliases above.
                Datos = (From DataRows In qry.Data.Rows.Cast(Of Object) _
                         Select New TRegMonederoPlanXCadena With {.Id = DataRows("Id"),
                                                                 .Monedero_Id = DataRows("Monedero_Id"),
                                                                 .Cadena_Id = DataRows("Cadena_Id"),
                                                                 .Usuario_Id = DataRows("Usuario_Id"),
                                                                 .Cliente_Id = DataRows("Cliente_Id")}).ToList
            Else
                ' Throwing sends an open failure through the same catch, so it is logged once and
                ' the caller gets Nothing.
                Throw New Exception(qry.MSG_Error)
            End If
            Return Datos
        Catch exc As Exception
            Save_Msg(Me, exc.Message, exc.Source)
            _MsgError = exc.Message
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Checks for a row matching the Cadena_Id, Cliente_Id and Monedero_Id in _Cols without loading
    ''' anything. False is returned both when nothing matches and when the query fails; only the
    ''' latter sets _MsgError.
    ''' </summary>
    Public Function ExisteCadenaAsociada() As Boolean
        Try
            Dim qry As New TQuery(_Transaccion.Conexion)

            qry.Selected(New TField("A", "Monedero_Plan_x_Cadena_Id"))

            qry.From(New TFrom("Monedero_Plan_x_Cadena", "A", True))

            qry.Where(New TField("Cadena_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cadena_Id))
            qry.Where(New TField("Cliente_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cliente_Id))
            qry.Where(New TField("Monedero_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Monedero_Id))

            If qry.Open Then
                If qry.RowCount > 0 Then
                    Return True
                Else
                    Return False
                End If
            Else
                Save_Msg(Me, qry.MSG_Error, "ExisteCadenaAsociada")
                _MsgError = qry.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Matches on Monedero_Id and Cadena_Id only; Cliente_Id in _Cols is not used as a filter. With
    ''' several matches Record_Load takes the first row, and since there is no ordering, which row
    ''' that is depends on the database.
    ''' </summary>
    Public Function ListKey_Cliente() As Boolean
        Try
            Dim qry As New TQuery(_Transaccion.Conexion)

            qry.Selected(New TField("A", "Monedero_Plan_x_Cadena_Id"))
            qry.Selected(New TField("A", "Monedero_Id"))
            qry.Selected(New TField("A", "Cadena_Id"))
            qry.Selected(New TField("A", "Cliente_Id"))
            qry.Selected(New TField("A", "Usuario_Id"))

            qry.From(New TFrom("Monedero_Plan_x_Cadena", "A", True))

            qry.Where(New TField("Monedero_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Monedero_Id))
            qry.Where(New TField("Cadena_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cadena_Id))

            If qry.Open Then
                If qry.RowCount > 0 Then
                    _Eof = False
                    Me.Clear()
                    Me._Data.Tables.Add(qry.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                ' Raised so the failure is logged under "ListKey_Cliente" in the catch below.
                Throw New Exception(qry.MSG_Error)
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "ListKey_Cliente")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Keys are not computed here; Insert reads them from the database identity after the row is
    ''' written.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 0
    End Function

#Region " Cargar Datos al Objeto"

    ''' <summary>
    ''' Precondition: _Data.Tables(0) holds at least one row with the unaliased column names, which
    ''' the callers ensure by checking RowCount &gt; 0 first.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        Dim RowD As DataRow
        _Cols.Initialize()

        RowD = _Data.Tables(0).Rows(0)

        _Cols.Id = RowD("Monedero_Plan_x_Cadena_Id")
        _Cols.Monedero_Id = RowD("Monedero_Id")
        _Cols.Cadena_Id = RowD("Cadena_Id")
        _Cols.Cliente_Id = RowD("Cliente_Id")
        ' Usuario_Id may be NULL in the table and is stored as 0 then; the other columns are
        ' copied without a null check.
        _Cols.Usuario_Id = IIf(Not IsDBNull(RowD("Usuario_Id")), RowD("Usuario_Id"), 0)

        RowD = Nothing
    End Sub

#End Region

End Class
