' Reads and writes rows of the Distrito table, keyed by province, canton and district, by building
' commands with TInsert, TUpdate, TDelete and TQuery over one shared connection. The Col record
' carries the key and description into each write; ListKey refills it from the matching row, while
' List stores a filtered table in Data and resets Col. The data methods catch their own failures,
' store the message for MSG_Error, and return False or Nothing instead of throwing. Option Strict
' Off lets DataRow values convert implicitly into record fields and into arithmetic.
Option Strict Off
Option Explicit On
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Public Class TDistrito_FE
    ''' <summary>
    ''' Current record: its three key parts drive the write and lookup filters, and Initialize or
    ''' Record_Load overwrite it.
    ''' </summary>
    Private _Cols As TRegDistrito
    ''' <summary>
    ''' ListKey and List clear this before adding their result, so Tables(0) is always the latest
    ''' query, which Record_Load depends on.
    ''' </summary>
    Protected _Data As New DataSet
    Protected _Conexion As Acceso_Generico
    ''' <summary>
    ''' Only the constructor and a successful List reset this to empty, so after any other
    ''' successful call it can still hold an earlier message.
    ''' </summary>
    Protected _MsgError As String

    Public Sub New(ByVal pConexion As Acceso_Generico)
        _Conexion = pConexion
        _Cols = New TRegDistrito
        _MsgError = ""
    End Sub


    Property Data() As DataSet
        Get
            Data = _Data
        End Get
        Set(ByVal value As DataSet)
            _Data = value
        End Set
    End Property

    ReadOnly Property MSG_Error() As String
        Get
            MSG_Error = _MsgError
        End Get
    End Property

    Property Col() As TRegDistrito
        Get
            Col = _Cols
        End Get
        Set(ByVal value As TRegDistrito)
            _Cols = value
        End Set
    End Property


    ''' <summary>
    ''' Refuses duplicates first: if the three-part key already exists, the thrown exception is
    ''' caught below and the method returns False with that text in MSG_Error.
    ''' </summary>
    Public Function Insert() As Boolean
        Try
            Dim sqlcmd As New TInsert(_Conexion)
            sqlcmd.Table = "Distrito"
            With sqlcmd

                ' ExisteId rethrows its own query errors, so they also end in the Catch below
                ' rather than escaping.
                If ExisteId() Then
                    Throw New Exception("El identificador del distrito ya existe.")
                End If

                .Into("IdProvincia", New TValue(_Cols.IdProvincia))
                .Into("IdCanton", New TValue(_Cols.IdCanton))
                .Into("IdDistrito", New TValue(_Cols.IdDistrito))
                .Into("Descripcion", New TValue(_Cols.Descripcion))
                ' The timestamp is passed as a TField expression, not a TValue, so GETDATE() runs
                ' in the statement instead of being sent as a value.
                .Into("Fec_Actualizacion", New TField("GETDATE()"))

                If .Execute Then
                    Return True
                Else
                    ' A failed Execute is logged under the name "Insert", while the Catch logs
                    ' under the exception's Source.
                    Save_Msg(Me, sqlcmd.MSG_Error, "Insert")
                    _MsgError = sqlcmd.MSG_Error
                    Return False
                End If

            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Only Descripcion and the timestamp change; the three key columns serve solely as the filter.
    ''' A failed Execute becomes an exception so logging follows a single path.
    ''' </summary>
    Public Function Modify() As Boolean
        Try
            Dim sqlcmd As New TUpdate(_Conexion)
            sqlcmd.Table = "Distrito"
            With sqlcmd
                .SetValue("Descripcion", New TValue(_Cols.Descripcion))
                .SetValue("Fec_Actualizacion", New TField("GETDATE()"))

                .Where(New TField("IdProvincia"), OperadoresFiltros.igual, New TValue(_Cols.IdProvincia))
                .Where(New TField("IdCanton"), OperadoresFiltros.igual, New TValue(_Cols.IdCanton))
                .Where(New TField("IdDistrito"), OperadoresFiltros.igual, New TValue(_Cols.IdDistrito))

                If .Execute Then
                    Return True
                Else
                    Throw New Exception(sqlcmd.MSG_Error)
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes by the full composite key and reports failure the same way Modify does.
    ''' </summary>
    Public Function Remove() As Boolean
        Try
            Dim sqlcmd As New TDelete(_Conexion)
            sqlcmd.Table = "Distrito"
            With sqlcmd
                .Where(New TField("IdProvincia"), OperadoresFiltros.igual, New TValue(_Cols.IdProvincia))
                .Where(New TField("IdCanton"), OperadoresFiltros.igual, New TValue(_Cols.IdCanton))
                .Where(New TField("IdDistrito"), OperadoresFiltros.igual, New TValue(_Cols.IdDistrito))

                If .Execute Then
                    Return True
                Else
                    Throw New Exception(sqlcmd.MSG_Error)
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Looks up one district by the full key. With a hit, Record_Load copies it into Col. With no
    ''' rows, it sets "No hay datos", clears Col and returns False without calling Save_Msg and
    ''' leaves Data unchanged.
    ''' </summary>
    Public Function ListKey() As Boolean
        Try
            Dim oSql As New TQuery(_Conexion)
            oSql.Selected(New TField("A", "IdDistrito", "IdDistrito"))
            oSql.Selected(New TField("A", "Descripcion", "Descripcion"))
            oSql.From(New TFrom("Distrito", "A", True))
            oSql.Where(New TField("IdProvincia"), OperadoresFiltros.igual, New TValue(_Cols.IdProvincia))
            oSql.Where(New TField("IdCanton"), OperadoresFiltros.igual, New TValue(_Cols.IdCanton))
            oSql.Where(New TField("IdDistrito"), OperadoresFiltros.igual, New TValue(_Cols.IdDistrito))

            If oSql.Open = True Then
                If oSql.RowCount > 0 Then
                    ' Old tables are cleared so Record_Load reads this result at Tables(0).
                    _Data.Tables.Clear()
                    _Data.Tables.Add(oSql.Data)
                    Record_Load()
                    Return True
                Else
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, oSql.MSG_Error, "ListKey")
                _MsgError = oSql.MSG_Error
                Return False
            End If
        Catch e As System.Exception
            Save_Msg(Me, e.Message, e.Source)
            _MsgError = e.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Fills Data with districts of one canton, exposing IdDistrito under the alias Id. Col is
    ''' reset because the table may hold many rows.
    ''' </summary>
    Public Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim oSql As New TQuery(_Conexion)
            oSql.Selected(New TField("A", "IdDistrito", "Id"))
            oSql.Selected(New TField("A", "Descripcion", "Descripcion"))
            oSql.From(New TFrom("Distrito", "A", True))

            oSql.Where(New TField("IdProvincia"), OperadoresFiltros.igual, New TValue(Param.IdProvincia))
            oSql.Where(New TField("IdCanton"), OperadoresFiltros.igual, New TValue(Param.IdCanton))

            ' Any other TipoFiltro adds no extra condition, so every district of the canton is
            ' returned.
            If Param.TipoFiltro = TParam.Nombre Then
                oSql.Where(New TField("A", "Descripcion"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.Codigo Then
                oSql.Where(New TField("A", "IdDistrito"), OperadoresFiltros.igual, New TValue(Param.IdDistrito))
            End If

            ' Orders by the column as stored, whereas Lista orders by its smallint conversion, so
            ' the two can differ if the identifiers are held as text.
            oSql.OrdenBy(New TField("A", "IdDistrito"))

            If oSql.Open = True Then
                _Data.Tables.Clear()
                _Data.Tables.Add(oSql.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, oSql.MSG_Error, "List")
                _MsgError = oSql.MSG_Error
                Return False
            End If
        Catch e As System.Exception
            Save_Msg(Me, e.Message, e.Source)
            _MsgError = e.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same filters as List, but the values come from Param.Id, Nivel1 and Nivel2. Returns an empty
    ''' list when nothing matches and Nothing on failure, so callers must check for Nothing.
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegDistrito)
        Try
            Dim oSql As New TQuery(_Conexion)
            oSql.Selected(New TField("A", "IdProvincia"))
            oSql.Selected(New TField("A", "IdCanton"))
            oSql.Selected(New TField("A", "IdDistrito", "Id"))
            oSql.Selected(New TField("A", "Descripcion", "Descripcion"))

            If Param.TipoFiltro = TParam.Nombre Then
                oSql.Where(New TField("A", "Descripcion"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.Codigo Then
                oSql.Where(New TField("A", "IdDistrito"), OperadoresFiltros.igual, New TValue(Param.Id))
            End If

            oSql.Where(New TField("A", "IdProvincia"), OperadoresFiltros.igual, New TValue(Param.Nivel1))
            oSql.Where(New TField("A", "IdCanton"), OperadoresFiltros.igual, New TValue(Param.Nivel2))

            oSql.From(New TFrom("Distrito", "A", True))
            ' Numeric ordering puts "2" before "10", which a text comparison would reverse.
            oSql.OrdenBy(New TField("convert(smallint, IdDistrito)"))

            If oSql.Open = True Then
                ' Each row becomes a TRegDistrito, reading the aliased "Id" column; the implicit
                ' conversions rely on Option Strict Off.
                Dim resultado = (From A In oSql.Data.Rows Select New TRegDistrito With {
                             .IdDistrito = A("Id"), .Descripcion = A("Descripcion"), .IdProvincia = A("IdProvincia"), .IdCanton = A("IdCanton")}).ToList

                Return resultado
            Else
                Throw New Exception(oSql.MSG_Error)
            End If

        Catch e As System.Exception
            Save_Msg(Me, e.Message, e.Source)
            _MsgError = e.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The query in ListKey selects only IdDistrito and Descripcion, so the province and canton are
    ''' saved before Initialize and restored afterward. Only the first row is read.
    ''' </summary>
    Protected Sub Record_Load()
        Dim lIdProvincia = _Cols.IdProvincia
        Dim lIdCanton = _Cols.IdCanton
        _Cols.Initialize()
        _Cols.IdProvincia = lIdProvincia
        _Cols.IdCanton = lIdCanton
        With _Data.Tables(0).Rows(0)
            _Cols.IdDistrito = .Item("IdDistrito")
            _Cols.Descripcion = .Item("Descripcion")
        End With
    End Sub

    ''' <summary>
    ''' Returns the highest numeric district within Col's province and canton plus one. For example,
    ''' existing 1, 2 and 7 give 8; no rows make MAX return NULL, which gives 1; a failed query also
    ''' gives 1.
    ''' </summary>
    Protected Function GetNext_Identity() As Long
        Dim RsCount As New TQuery(_Conexion)
        RsCount.Selected(New TMax(New TField("CONVERT(SMALLINT, A.IdDistrito)"), "Maximo"))

        RsCount.Where(New TField("A", "IdProvincia"), OperadoresFiltros.igual, New TValue(_Cols.IdProvincia))
        RsCount.Where(New TField("A", "IdCanton"), OperadoresFiltros.igual, New TValue(_Cols.IdCanton))

        RsCount.From(New TFrom("Distrito", "A", True))

        If RsCount.Open = True Then
            If IsDBNull(RsCount.Data.Rows(0).Item("Maximo")) Then
                GetNext_Identity = 1
            Else
                GetNext_Identity = RsCount.Data.Rows(0).Item("Maximo") + 1
            End If

        Else
            GetNext_Identity = 1
        End If
    End Function

    ''' <summary>
    ''' True when a row with the same three key parts exists. On a query failure it stores the
    ''' message and rethrows to the caller.
    ''' </summary>
    Private Function ExisteId() As Boolean
        Try

            Dim oSql As New TQuery(_Conexion)
            oSql.Selected(New TField("A", "IdDistrito", "Id"))
            oSql.Where(New TField("A", "IdDistrito"), OperadoresFiltros.igual, New TValue(_Cols.IdDistrito))
            oSql.Where(New TField("A", "IdProvincia"), OperadoresFiltros.igual, New TValue(_Cols.IdProvincia))
            oSql.Where(New TField("A", "IdCanton"), OperadoresFiltros.igual, New TValue(_Cols.IdCanton))
            oSql.From(New TFrom("Distrito", "A", True))

            If oSql.Open = True Then
                Return oSql.RowCount > 0
            Else
                Throw New Exception(oSql.MSG_Error)
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            ' A bare Throw keeps the original exception so Insert's Catch logs its Source.
            Throw
        End Try
    End Function

End Class
