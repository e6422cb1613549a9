' Keeps rows of the Receptor table in step with one TRegReceptor record, building every statement
' with the TQuery, TInsert, TUpdate and TDelete builders on the first connection. Col is the
' shared working record. Callers fill it before Insert, Modify, Update, Remove or a key lookup,
' and the lookups copy the row they find back into it through Record_Load. Lookup results are
' appended to Data as new tables rather than replacing it, so Data grows with each successful
' ListKey, ListKey_Con_Formato or List call. Most methods report failure by returning False or
' Nothing, with the text in MSG_Error and a Save_Msg log entry. Exists, ListKey_Con_Formato_Existe
' and GetNext_Identity throw instead.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Public Class TReceptor_FE
    ''' <summary>
    ''' The single working record: every write reads its values from it, every key lookup reads its
    ''' key from it, and successful key lookups overwrite it.
    ''' </summary>
    Private _Cols As TRegReceptor

    ''' <summary>
    ''' Gains one table per successful lookup; nothing in this class removes tables from it.
    ''' </summary>
    Protected _Data As DataSet
    Protected _Conexion As Acceso_Generico
    ''' <summary>
    ''' Last error text. Only the constructor and a successful List reset it, so after a success in
    ''' another method it can still hold an earlier error.
    ''' </summary>
    Protected _MsgError As String
    Protected _Emp_id As Integer
    Protected _Suc_id As Integer
    Protected _Caja_id As Integer
    Protected _Bodega_id As Integer
    Private _TransaccionLDCOM As TTransaction
    Private _NumFactura As Long = 0

    ''' <summary>
    ''' pConexion serves every query and statement in this class; pConexionLDCOM is only wrapped in
    ''' a TTransaction here.
    ''' </summary>
    Public Sub New(ByVal pConexion As Acceso_Generico, pConexionLDCOM As Acceso_Generico)
        _Data = New DataSet
        _Conexion = pConexion
        _TransaccionLDCOM = New TTransaction(pConexionLDCOM)
        _Cols = New TRegReceptor
        _MsgError = ""

    End Sub

    ''' <summary>
    ''' Record_Load reads the last table of this DataSet, so replacing it changes what ListKey loads into
    ''' Col.
    ''' </summary>
    Public Property Data() As DataSet
        Get
            Return _Data
        End Get
        Set(ByVal _Dat As DataSet)
            _Data = _Dat
        End Set
    End Property

    Public ReadOnly Property MSG_Error() As String
        Get
            Return _MsgError
        End Get
    End Property

    Public Property Col() As TRegReceptor
        Get
            Return _Cols
        End Get
        Set(ByVal _Dat As TRegReceptor)
            _Cols = _Dat
        End Set
    End Property

    ''' <summary>
    ''' Inserts Col as a new row with a computed Id. That Id is written into Col.Id before the
    ''' insert runs, so Col.Id holds it even when the insert then fails. If GetNext_Identity throws,
    ''' the Catch below logs the error and returns False.
    ''' </summary>
    Public Function Insert() As Boolean
        Try
            Dim _Insert As New TInsert(_Conexion)

            _Cols.Id = GetNext_Identity()

            ' Every column, including both formatted-identification ones, is taken from Col, so
            ' fields the caller left unset go in with whatever values TRegReceptor holds for them.
            _Insert.Table = "Receptor"
            _Insert.Into("Id", New TValue(_Cols.Id))
            _Insert.Into("Nombre", New TValue(_Cols.Nombre))
            _Insert.Into("TipoIdentificacion", New TValue(_Cols.TipoIdentificacion))
            _Insert.Into("NumIdentificacion", New TValue(_Cols.NumIdentificacion))
            _Insert.Into("NumIdentificacion_Con_Formato", New TValue(_Cols.NumIdentificacion_Con_Formato))
            _Insert.Into("NumIdentificacionExtranjero", New TValue(_Cols.NumIdentificacionExtranjero))
            _Insert.Into("NombreComercial", New TValue(_Cols.NombreComercial))
            _Insert.Into("IdProvincia", New TValue(_Cols.IdProvincia))
            _Insert.Into("IdCanton", New TValue(_Cols.IdCanton))
            _Insert.Into("IdDistrito", New TValue(_Cols.IdDistrito))
            _Insert.Into("IdBarrio", New TValue(_Cols.IdBarrio))
            _Insert.Into("OtrasSenas", New TValue(_Cols.OtrasSenas))
            _Insert.Into("CodigoPaisTel", New TValue(_Cols.CodigoPaisTel))
            _Insert.Into("NumeroTel", New TValue(_Cols.NumeroTel))
            _Insert.Into("CodigoPaisFax", New TValue(_Cols.CodigoPaisFax))
            _Insert.Into("NumeroFax", New TValue(_Cols.NumeroFax))
            _Insert.Into("CorreoElectronico", New TValue(_Cols.CorreoElectronico))
            _Insert.Into("Identificacion_Formato", New TValue(_Cols.Identificacion_Formato))

            ' A False from Execute is logged and its message copied to MSG_Error, the same way as
            ' an exception caught below.
            If _Insert.Execute Then
                Return True
            Else
                Save_Msg(Me, _Insert.MSG_Error, "Insert")
                _MsgError = _Insert.MSG_Error
                Return False
            End If
        Catch Ex As Exception
            Save_Msg(Me, Ex.Message, "Insert")
            _MsgError = Ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rewrites every row whose NumIdentificacion equals Col.NumIdentificacion, so it needs no Id.
    ''' Unlike Update, it leaves both formatted-identification columns as stored, but it does write
    ''' the IdProvincia, IdCanton, IdDistrito, IdBarrio, OtrasSenas and fax columns.
    ''' </summary>
    Public Function Modify() As Boolean
        Try
            Dim _Update As New TUpdate(_Conexion)

            _Update.Table = "Receptor"

            _Update.SetValue("Nombre", New TValue(_Cols.Nombre))
            _Update.SetValue("TipoIdentificacion", New TValue(_Cols.TipoIdentificacion))
            ' Because this is the same value the Where clause matches on, the matched rows keep
            ' their NumIdentificacion.
            _Update.SetValue("NumIdentificacion", New TValue(_Cols.NumIdentificacion))
            _Update.SetValue("NumIdentificacionExtranjero", New TValue(_Cols.NumIdentificacionExtranjero))
            _Update.SetValue("NombreComercial", New TValue(_Cols.NombreComercial))
            _Update.SetValue("IdProvincia", New TValue(_Cols.IdProvincia))
            _Update.SetValue("IdCanton", New TValue(_Cols.IdCanton))
            _Update.SetValue("IdDistrito", New TValue(_Cols.IdDistrito))
            _Update.SetValue("IdBarrio", New TValue(_Cols.IdBarrio))
            _Update.SetValue("OtrasSenas", New TValue(_Cols.OtrasSenas))
            _Update.SetValue("CodigoPaisTel", New TValue(_Cols.CodigoPaisTel))
            _Update.SetValue("NumeroTel", New TValue(_Cols.NumeroTel))
            _Update.SetValue("CodigoPaisFax", New TValue(_Cols.CodigoPaisFax))
            _Update.SetValue("NumeroFax", New TValue(_Cols.NumeroFax))
            _Update.SetValue("CorreoElectronico", New TValue(_Cols.CorreoElectronico))

            ' GETDATE() is wrapped in TField, like the column names, rather than in TValue, so it
            ' goes into the statement as SQL text and the database server supplies the time.
            _Update.SetValue("Fec_Actualizacion", New TField("GETDATE()"))

            _Update.Where(New TField("NumIdentificacion"), OperadoresFiltros.Igual, New TValue(_Cols.NumIdentificacion))

            If _Update.Execute Then
                Return True
            Else
                Save_Msg(Me, _Update.MSG_Error, "Modify")
                _MsgError = _Update.MSG_Error
                Return False
            End If
        Catch Ex As Exception
            Save_Msg(Me, Ex.Message, "Modify")
            _MsgError = Ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Keys on Col.Id, so Col.Id must already point at the row, as it does after ListKey,
    ''' ListKey_Con_Formato or a True ListKey_Con_Formato_Existe. It writes the
    ''' formatted-identification columns but leaves IdProvincia, IdCanton, IdDistrito, IdBarrio,
    ''' OtrasSenas and the fax columns untouched.
    ''' </summary>
    Public Function Update() As Boolean
        Try
            Dim _Update As New TUpdate(_Conexion)
            With _Update
                .Table = "Receptor"

                .SetValue("Nombre", New TValue(_Cols.Nombre))
                .SetValue("TipoIdentificacion", New TValue(_Cols.TipoIdentificacion))
                .SetValue("NumIdentificacion", New TValue(_Cols.NumIdentificacion))
                .SetValue("NumIdentificacion_Con_Formato", New TValue(_Cols.NumIdentificacion_Con_Formato))
                .SetValue("NumIdentificacionExtranjero", New TValue(_Cols.NumIdentificacionExtranjero))
                .SetValue("NombreComercial", New TValue(_Cols.NombreComercial))
                .SetValue("NumeroTel", New TValue(_Cols.NumeroTel))
                .SetValue("CorreoElectronico", New TValue(_Cols.CorreoElectronico))
                .SetValue("Identificacion_Formato", New TValue(_Cols.Identificacion_Formato))
                .SetValue("Fec_Actualizacion", New TField("GETDATE()"))

                ' Id is not among the SET columns, so this update never changes the key of the row
                ' it matches.
                .Where(New TField("Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))

            End With
            If _Update.Execute Then
                Return True
            Else
                ' Turning a failed Execute into an exception sends it through the single Catch,
                ' which logs it, fills MSG_Error and returns False.
                Throw New Exception(_Update.MSG_Error)
            End If
        Catch Ex As Exception
            Save_Msg(Me, Ex.Message, "Update")
            _MsgError = Ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the row keyed by Col.Id. Col itself is not changed, so afterwards it still describes
    ''' the deleted row.
    ''' </summary>
    Public Function Remove() As Boolean
        Try
            Dim _Delete As New TDelete(_Conexion)

            _Delete.Table = "Receptor"
            _Delete.Where(New TField("Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))

            If _Delete.Execute Then
                Return True
            Else
                Save_Msg(Me, _Delete.MSG_Error, "Remove")
                _MsgError = _Delete.MSG_Error
                Return False
            End If
        Catch Ex As Exception
            Save_Msg(Me, Ex.Message, "Remove")
            _MsgError = Ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the receptor whose Id equals Col.Id into Col and
    ''' appends the result table to Data.
    ''' </summary>
    Public Function ListKey() As Boolean
        Try
            Dim _Select As New TQuery(_Conexion)

            _Select.Selected(New TField("A", "Id"))
            _Select.Selected(New TField("A", "Nombre"))
            _Select.Selected(New TField("A", "TipoIdentificacion"))
            _Select.Selected(New TField("A", "NumIdentificacion"))
            _Select.Selected(New TField("A", "NumIdentificacionExtranjero"))
            _Select.Selected(New TField("A", "NombreComercial"))
            _Select.Selected(New TField("A", "IdProvincia"))
            _Select.Selected(New TField("A", "IdCanton"))
            _Select.Selected(New TField("A", "IdDistrito"))
            _Select.Selected(New TField("A", "IdBarrio"))
            _Select.Selected(New TField("A", "OtrasSenas"))
            _Select.Selected(New TField("A", "CodigoPaisTel"))
            _Select.Selected(New TField("A", "NumeroTel"))
            _Select.Selected(New TField("A", "CodigoPaisFax"))
            _Select.Selected(New TField("A", "NumeroFax"))
            _Select.Selected(New TField("A", "CorreoElectronico"))
            _Select.Selected(New TField("A", "Identificacion_Formato"))
            _Select.Selected(New TField("A", "NumIdentificacion_Con_Formato"))

            _Select.From(New TFrom("Receptor", "A", True))

            _Select.Where(New TField("A", "Id"), OperadoresFiltros.Igual,
                          New TValue(_Cols.Id))
            ' A query that runs but finds no row is not logged with Save_Msg. It is reported only
            ' through MSG_Error, and Col is reset with Initialize.
            If _Select.Open Then
                If _Select.RowCount > 0 Then
                    ' The result table is appended after any table already in Data, and
                    ' Record_Load reads only the last one.
                    _Data.Tables.Add(_Select.Data)
                    Record_Load()
                    Return True
                Else
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, _Select.MSG_Error, "ListKey")
                _MsgError = _Select.MSG_Error
                Return False
            End If
        Catch Ex As Exception
            Save_Msg(Me, Ex.Message, "ListKey")
            _MsgError = Ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same columns and flow as ListKey, but matched on NumIdentificacion_Con_Formato. If several
    ''' rows match, Record_Load takes only the first one returned, because the query sets no
    ''' ordering.
    ''' </summary>
    Public Function ListKey_Con_Formato() As Boolean
        Try
            Dim _Select As New TQuery(_Conexion)

            _Select.Selected(New TField("A", "Id"))
            _Select.Selected(New TField("A", "Nombre"))
            _Select.Selected(New TField("A", "TipoIdentificacion"))
            _Select.Selected(New TField("A", "NumIdentificacion"))
            _Select.Selected(New TField("A", "NumIdentificacionExtranjero"))
            _Select.Selected(New TField("A", "NombreComercial"))
            _Select.Selected(New TField("A", "IdProvincia"))
            _Select.Selected(New TField("A", "IdCanton"))
            _Select.Selected(New TField("A", "IdDistrito"))
            _Select.Selected(New TField("A", "IdBarrio"))
            _Select.Selected(New TField("A", "OtrasSenas"))
            _Select.Selected(New TField("A", "CodigoPaisTel"))
            _Select.Selected(New TField("A", "NumeroTel"))
            _Select.Selected(New TField("A", "CodigoPaisFax"))
            _Select.Selected(New TField("A", "NumeroFax"))
            _Select.Selected(New TField("A", "CorreoElectronico"))
            _Select.Selected(New TField("A", "Identificacion_Formato"))
            _Select.Selected(New TField("A", "NumIdentificacion_Con_Formato"))

            _Select.From(New TFrom("Receptor", "A", True))

            _Select.Where(New TField("A", "NumIdentificacion_Con_Formato"), OperadoresFiltros.Igual,
                          New TValue(_Cols.NumIdentificacion_Con_Formato))
            If _Select.Open Then
                If _Select.RowCount > 0 Then
                    _Data.Tables.Add(_Select.Data)
                    Record_Load()
                    Return True
                Else
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, _Select.MSG_Error, "ListKey")
                _MsgError = _Select.MSG_Error
                Return False
            End If
        Catch Ex As Exception
            Save_Msg(Me, Ex.Message, "ListKey")
            _MsgError = Ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True only if the query succeeds and at least one row has Col.NumIdentificacion. A
    ''' query failure or exception is thrown, so False means the receptor is absent.
    ''' </summary>
    Public Function Exists() As Boolean
        ' Only RowCount is used. The selected columns are discarded, and neither Data nor Col is
        ' changed.
        Try
            Dim _Select As New TQuery(_Conexion)

            _Select.Selected(New TField("A", "Id"))
            _Select.Selected(New TField("A", "Nombre"))
            _Select.Selected(New TField("A", "TipoIdentificacion"))
            _Select.Selected(New TField("A", "NumIdentificacion"))
            _Select.Selected(New TField("A", "NumIdentificacionExtranjero"))
            _Select.Selected(New TField("A", "NombreComercial"))
            _Select.Selected(New TField("A", "IdProvincia"))
            _Select.Selected(New TField("A", "IdCanton"))
            _Select.Selected(New TField("A", "IdDistrito"))
            _Select.Selected(New TField("A", "IdBarrio"))
            _Select.Selected(New TField("A", "OtrasSenas"))
            _Select.Selected(New TField("A", "CodigoPaisTel"))
            _Select.Selected(New TField("A", "NumeroTel"))
            _Select.Selected(New TField("A", "CodigoPaisFax"))
            _Select.Selected(New TField("A", "NumeroFax"))
            _Select.Selected(New TField("A", "CorreoElectronico"))

            _Select.From(New TFrom("Receptor", "A", True))

            _Select.Where(New TField("A", "NumIdentificacion"), OperadoresFiltros.Igual,
                          New TValue(_Cols.NumIdentificacion))
            If _Select.Open Then
                If _Select.RowCount > 0 Then
                    Return True
                Else
                    Return False
                End If
            Else
                Throw New Exception(_Select.MSG_Error)
            End If
        Catch Ex As Exception
            ' Rethrows unchanged, without Save_Msg or MSG_Error, so the caller has to handle and
            ' record the failure.
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Appends the Id-matched result table to Data even when it has no rows, then resets Col and
    ''' clears MSG_Error. Any found row is therefore reachable only through Data, never through Col.
    ''' </summary>
    Public Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim _Select As New TQuery(_Conexion)

            _Select.Selected(New TField("A", "Id"))
            _Select.Selected(New TField("A", "Nombre"))
            _Select.Selected(New TField("A", "TipoIdentificacion"))
            _Select.Selected(New TField("A", "NumIdentificacion"))
            _Select.Selected(New TField("A", "NumIdentificacionExtranjero"))
            _Select.Selected(New TField("A", "NombreComercial"))
            _Select.Selected(New TField("A", "IdProvincia"))
            _Select.Selected(New TField("A", "IdCanton"))
            _Select.Selected(New TField("A", "IdDistrito"))
            _Select.Selected(New TField("A", "IdBarrio"))
            _Select.Selected(New TField("A", "OtrasSenas"))
            _Select.Selected(New TField("A", "CodigoPaisTel"))
            _Select.Selected(New TField("A", "NumeroTel"))
            _Select.Selected(New TField("A", "CodigoPaisFax"))
            _Select.Selected(New TField("A", "NumeroFax"))
            _Select.Selected(New TField("A", "CorreoElectronico"))

            _Select.From(New TFrom("Receptor", "A", True))
            _Select.Where(New TField("A", "Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))
            If _Select.Open Then
                _Data.Tables.Add(_Select.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, _Select.MSG_Error, "List")
                _MsgError = _Select.MSG_Error
                Return False
            End If
        Catch Ex As Exception
            Save_Msg(Me, Ex.Message, "List")
            _MsgError = Ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds a separate list of records and leaves Col and Data alone. Only TipoFiltro =
    ''' TParam.Nombre adds a condition; any other TipoFiltro returns every receptor, ordered by Id
    ''' ascending.
    ''' </summary>
    Public Function Lista(pParam As ParamFilter) As List(Of TRegReceptor)
        Try
            Dim _Select As New TQuery(_Conexion)
            _Select.Selected(New TField("A", "Id"))
            _Select.Selected(New TField("A", "Nombre"))
            _Select.Selected(New TField("A", "TipoIdentificacion"))
            _Select.Selected(New TField("A", "NumIdentificacion"))
            _Select.Selected(New TField("A", "NumIdentificacionExtranjero"))
            _Select.Selected(New TField("A", "NombreComercial"))
            _Select.Selected(New TField("A", "IdProvincia"))
            _Select.Selected(New TField("A", "IdCanton"))
            _Select.Selected(New TField("A", "IdDistrito"))
            _Select.Selected(New TField("A", "IdBarrio"))
            _Select.Selected(New TField("A", "OtrasSenas"))
            _Select.Selected(New TField("A", "CodigoPaisTel"))
            _Select.Selected(New TField("A", "NumeroTel"))
            _Select.Selected(New TField("A", "CodigoPaisFax"))
            _Select.Selected(New TField("A", "NumeroFax"))
            _Select.Selected(New TField("A", "CorreoElectronico"))

            _Select.From(New TFrom("Receptor", "A", True))

            If pParam.TipoFiltro = TParam.Nombre Then
                ' The Nombre condition uses OperadoresFiltros.Parecido with the value wrapped in
                ' TConjunto, not the TValue used for the equality filters elsewhere.
                _Select.Where(New TField("A", "Nombre"), OperadoresFiltros.Parecido, New TConjunto(pParam.Nombre))
            End If

            _Select.OrdenBy(New TField("A", "Id"), TipoOrden.Ascendente)

            If _Select.Open Then
                ' Row values are assigned straight to the record properties. The
                ' formatted-identification fields, which this query does not select, keep the
                ' defaults of a new TRegReceptor. A query with no rows gives an empty list, while
                ' a failure gives Nothing.
                Dim _Lista As List(Of WELVAVEX.AccesoTablas.TRegReceptor) =
                        (From A In _Select.Data.Rows
                         Select New TRegReceptor() With {.Id = A("Id"),
                                                                 .Nombre = A("Nombre"),
                                                                 .TipoIdentificacion = A("TipoIdentificacion"),
                                                                 .NumIdentificacion = A("NumIdentificacion"),
                                                                 .NumIdentificacionExtranjero =
                                                                     A("NumIdentificacionExtranjero"),
                                                                 .NombreComercial = A("NombreComercial"),
                                                                 .IdProvincia = A("IdProvincia"),
                                                                 .IdCanton = A("IdCanton"),
                                                                 .IdDistrito = A("IdDistrito"),
                                                                 .IdBarrio = A("IdBarrio"),
                                                                 .OtrasSenas = A("OtrasSenas"),
                                                                 .CodigoPaisTel = A("CodigoPaisTel"),
                                                                 .NumeroTel = A("NumeroTel"),
                                                                 .CodigoPaisFax = A("CodigoPaisFax"),
                                                                 .NumeroFax = A("NumeroFax"),
                                                                 .CorreoElectronico = A("CorreoElectronico")}).ToList

                Return _Lista
            Else
                ' Thrown so that the Catch below logs it, fills MSG_Error and returns Nothing.
                Throw New Exception(_Select.MSG_Error)
            End If
        Catch Ex As Exception
            Save_Msg(Me, Ex.Message, "Lista")
            _MsgError = Ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Always reads the first row of the last table in Data, which is the one ListKey or
    ''' ListKey_Con_Formato has just appended. The table must
    ''' also include both formatted-identification columns, which only those two queries select.
    ''' </summary>
    Protected Sub Record_Load()
        ' Col is reset first and then filled field by field from the row. An empty table would
        ' fail at Rows(0); ListKey and ListKey_Con_Formato avoid that by checking RowCount before
        ' calling here.
        _Cols.Initialize()
        With _Data.Tables(_Data.Tables.Count - 1).Rows(0)
            _Cols.Id = .Item("Id")
            _Cols.Nombre = .Item("Nombre")
            _Cols.TipoIdentificacion = .Item("TipoIdentificacion")
            _Cols.NumIdentificacion = .Item("NumIdentificacion")
            _Cols.NumIdentificacionExtranjero = .Item("NumIdentificacionExtranjero")
            _Cols.NombreComercial = .Item("NombreComercial")
            _Cols.IdProvincia = .Item("IdProvincia")
            _Cols.IdCanton = .Item("IdCanton")
            _Cols.IdDistrito = .Item("IdDistrito")
            _Cols.IdBarrio = .Item("IdBarrio")
            _Cols.OtrasSenas = .Item("OtrasSenas")
            _Cols.CodigoPaisTel = .Item("CodigoPaisTel")
            _Cols.NumeroTel = .Item("NumeroTel")
            _Cols.CodigoPaisFax = .Item("CodigoPaisFax")
            _Cols.NumeroFax = .Item("NumeroFax")
            _Cols.CorreoElectronico = .Item("CorreoElectronico")
            _Cols.NumIdentificacion_Con_Formato = .Item("NumIdentificacion_Con_Formato")
            _Cols.Identificacion_Formato = .Item("Identificacion_Formato")
        End With
    End Sub

    ''' <summary>
    ''' Returns MAX(ID) + 1 over the whole table. For example, a highest Id of 41 gives 42. An empty
    ''' table yields a DBNull maximum and gives 1; a failed query throws with its error. Nothing is
    ''' reserved, so the number is only claimed when the insert that uses it succeeds.
    ''' </summary>
    Protected Function GetNext_Identity() As Long
        Dim _Q_Identity As New TQuery(_Conexion)

        ' MAX with no grouping returns exactly one row, even on an empty table, so Rows(0) below
        ' exists whenever Open succeeds.
        _Q_Identity.Selected(New TMax(New TField("A", "ID"), "Maximo"))

        _Q_Identity.From(New TFrom("Receptor", "A", True))

        If _Q_Identity.Open Then
            If IsDBNull(_Q_Identity.Data.Rows(0)("Maximo")) Then
                Return 1
            Else
                ' The cell is an Object, so the +1 is late-bound and the result is converted to
                ' Long when it is returned.
                Return _Q_Identity.Data.Rows(0)("Maximo") + 1
            End If
        Else
            ' Not caught here; when called from Insert, Insert's Catch turns this into a logged
            ' False result.
            Throw New Exception(_Q_Identity.MSG_Error)
        End If
    End Function

    ''' <summary>
    ''' Tells whether a receptor with Col.NumIdentificacion_Con_Formato is already stored. When it
    ''' is, Col.Id takes that row's Id and the rest of Col stays as the caller set it, so Update
    ''' then rewrites that row with the caller's data. A failed query is logged and thrown, so
    ''' False means the receptor is absent.
    ''' </summary>
    Public Function ListKey_Con_Formato_Existe() As Boolean
        Try
            Dim _Select As New TQuery(_Conexion)
            ' Selects only Id, which is the single value this check copies into Col; the caller's
            ' other Col fields are kept.
            _Select.Selected(New TField("A", "Id"))
            _Select.From(New TFrom("Receptor", "A", True))
            _Select.Where(New TField("A", "NumIdentificacion_Con_Formato"), OperadoresFiltros.Igual,
                          New TValue(_Cols.NumIdentificacion_Con_Formato))
            If _Select.Open Then
                If _Select.RowCount > 0 Then
                    _Cols.Id = CLng(_Select.Data.Rows(0).Item("Id"))
                    Return True
                End If
                ' On a miss Col is left exactly as the caller set it, whereas ListKey_Con_Formato
                ' resets it on a miss.
                Return False
            Else
                Throw New Exception(_Select.MSG_Error)
            End If
        Catch Ex As Exception
            Save_Msg(Me, Ex.Message, "ListKey_Con_Formato_Existe")
            _MsgError = Ex.Message
            Throw
        End Try
    End Function

End Class
