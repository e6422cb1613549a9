' Maintains rows of Monedero_Tarjetas_Activas, each a described range with Desde and Hasta bounds,
' keyed by company and identifier, through the inherited table-manager pattern. Col holds the
' working record: callers fill it before Insert, Modify, Remove or ListKey, and ListKey refills it
' from the database through Record_Load. Insert and Modify first run CumpleIntervalo against the
' other ranges of the same company and write nothing when it returns False. Every operation
' reports failure by returning False with the text in _MsgError, and most failures are also logged
' through Save_Msg.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Public Class TMonederoTarjetaActiva
    Inherits WELVAVEX.AccesoTablas.TManagerTable
    ''' <summary>
    ''' Working record shared by every operation; created empty in the constructor and replaced
    ''' wholesale by the Col setter.
    ''' </summary>
    Private _Cols As TRegMonederoTarjetaActiva
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.new(pConexion)
        _Cols = New TRegMonederoTarjetaActiva
    End Sub
    Public Property Col() As TRegMonederoTarjetaActiva
        Get
            Return _Cols
        End Get
        Set(ByVal Value As TRegMonederoTarjetaActiva)
            _Cols = Value
        End Set
    End Property

    ''' <summary>
    ''' Adds a row under _Cols.Emp_id with a freshly computed identifier; that identifier is never
    ''' written back to _Cols, so Col.MonederoAct_id does not reflect the inserted row afterwards.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            ' A False here also covers a failed check query, which is still reported with the
            ' overlap message below.
            If CumpleIntervalo() Then
                Dim x As New TInsert(_Transaccion.Conexion)

                x.Table = "Monedero_Tarjetas_Activas"
                x.Into("Emp_id", New TValue(_Cols.Emp_id))
                ' The identifier comes from a separate MAX query run at this point on the same
                ' connection, before the new row exists.
                x.Into("MonederoAct_id", New TValue(GetNext_Identity))
                x.Into("MonederoAct_Desc", New TValue(_Cols.Desc))
                x.Into("MonederoAct_Ingreso", New TValue(_Cols.Ingreso))
                x.Into("MonederoAct_Desde", New TValue(_Cols.Desde))
                x.Into("MonederoAct_Hasta", New TValue(_Cols.Hasta))
                ' The update timestamp is taken from the local clock, not from _Cols.
                x.Into("MonederoAct_Fec_Actualizacion", New TValue(Now))

                If x.Execute Then
                    Return True
                Else
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, x.MSG_Error, "Insert")
                    Me._MsgError = x.MSG_Error
                    Return False
                End If
            Else
                Me._MsgError = "Ya existen tarjetas activas en este rango"
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Rewrites the description, Ingreso and bounds of the row matched by both key fields; Emp_id
    ''' and MonederoAct_id themselves are never changed.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            ' The check runs before the update is built, so a rejected range leaves the stored row
            ' unchanged.
            If CumpleIntervalo() Then
                Dim x As New TUpdate(_Transaccion.Conexion)
                x.Table = "Monedero_Tarjetas_Activas"
                x.SetValue("MonederoAct_Desc", New TValue(_Cols.Desc))
                x.SetValue("MonederoAct_Ingreso", New TValue(_Cols.Ingreso))
                x.SetValue("MonederoAct_Desde", New TValue(_Cols.Desde))
                x.SetValue("MonederoAct_Hasta", New TValue(_Cols.Hasta))
                x.SetValue("MonederoAct_Fec_Actualizacion", New TValue(Now))
                x.Where(New TField("Emp_id"), , New TValue(_Cols.Emp_id))
                x.Where(New TField("MonederoAct_id"), , New TValue(_Cols.MonederoAct_id))
                If x.Execute Then
                    Return True
                Else
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, x.MSG_Error, "Modify")
                    Me._MsgError = x.MSG_Error
                    Return False
                End If
            Else
                Me._MsgError = "Ya existen tarjetas activas en este rango"
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes by the full key without any interval check; the fields of _Cols are left as they
    ''' were.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim x As New TDelete(_Transaccion.Conexion)
            x.Table = "Monedero_Tarjetas_Activas"
            x.Where(New TField("Emp_id"), , New TValue(_Cols.Emp_id))
            x.Where(New TField("MonederoAct_id"), , New TValue(_Cols.MonederoAct_id))
            If x.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, x.MSG_Error, "Remove")
                Me._MsgError = x.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the row matching both key fields and copies it into _Cols via Record_Load; when
    ''' nothing matches it returns False with "No hay datos" and an initialized _Cols.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim x As New TQuery(_Transaccion.Conexion)
            x.Selected(New TField("A", "Emp_id"))
            x.Selected(New TField("A", "MonederoAct_id"))
            x.Selected(New TField("A", "MonederoAct_Desc"))
            x.Selected(New TField("A", "MonederoAct_Ingreso"))
            x.Selected(New TField("A", "MonederoAct_Desde"))
            x.Selected(New TField("A", "MonederoAct_Hasta"))
            x.From(New TFrom("Monedero_Tarjetas_Activas", "A", True))
            x.Where(New TField("A", "Emp_id"), , New TValue(_Cols.Emp_id))
            x.Where(New TField("A", "MonederoAct_id"), , New TValue(_Cols.MonederoAct_id))

            If x.Open Then
                If x.RowCount > 0 Then
                    _Eof = False
                    ' Clear must run before the table is added, because Record_Load reads table
                    ' index 0 of _Data.
                    Me.Clear()
                    _Data.Tables.Add(x.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, x.MSG_Error, "ListKey")
                _MsgError = x.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Unlike ListKey, returns True even when no rows match, so callers must check Eof. Columns are
    ''' aliased as Id, Nombre, Desde and Hasta, so this result cannot be read by Record_Load, which
    ''' expects the raw column names.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim x As New TQuery(_Transaccion.Conexion)
            x.Selected(New TField("A", "MonederoAct_id", "Id"))
            x.Selected(New TField("A", "MonederoAct_Desc", "Nombre"))
            x.Selected(New TField("A", "MonederoAct_Desde", "Desde"))
            x.Selected(New TField("A", "MonederoAct_Hasta", "Hasta"))

            x.From(New TFrom("Monedero_Tarjetas_Activas", "A", True))
            x.Where(New TField("A", "Emp_id"), , New TValue(Param.Empresa))
            ' TipoFiltro Codigo filters by identifier, Nombre by a description containing Nombre; any other
            ' value lists every range of the company.
            If Param.TipoFiltro = TParam.Codigo Then

                x.Where(New TField("A", "MonederoAct_id"), , New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.Nombre Then
                x.Where(New TField("A", "MonederoAct_Desc"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))

            End If
            If x.Open Then
                _Eof = IIf(x.RowCount > 0, False, True)
                Me.Clear()
                _Data.Tables.Add(x.Data)
                _MsgError = ""
                ' _Cols is reset rather than loaded, so after List the working record is empty.
                _Cols.Initialize()
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, x.MSG_Error, "List")
                _MsgError = x.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Copies the first row of the first table into _Cols, replacing null description, Ingreso and
    ''' bound columns with an empty string; the key columns are assigned without a null check.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_id = .Item("Emp_id")
            _Cols.MonederoAct_id = .Item("MonederoAct_id")
            _Cols.Desc = IIf(Not IsDBNull(.Item("MonederoAct_Desc")), .Item("MonederoAct_Desc"), "")
            _Cols.Ingreso = IIf(Not IsDBNull(.Item("MonederoAct_Ingreso")), .Item("MonederoAct_Ingreso"), "")
            _Cols.Desde = IIf(Not IsDBNull(.Item("MonederoAct_Desde")), .Item("MonederoAct_Desde"), "")
            _Cols.Hasta = IIf(Not IsDBNull(.Item("MonederoAct_Hasta")), .Item("MonederoAct_Hasta"), "")
        End With
    End Sub

    ''' <summary>
    ''' Identifiers are numbered per company as MAX(MonederoAct_Id) + 1, e.g. a maximum of 7 gives
    ''' 8. No rows (MAX is null) gives 1; a failed query throws.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim x As New TQuery(_Transaccion.Conexion)
        x.Selected(New TMax(New TField("A", "MonederoAct_Id"), "Maximo"))
        x.From(New TFrom("Monedero_Tarjetas_Activas", "A", True))
        x.Where(New TField("A", "Emp_id"), , New TValue(_Cols.Emp_id))
        If x.Open Then
            If IsDBNull(x.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return x.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            ' The exception propagates; Insert catches it and returns False with the query's
            ' message in _MsgError.
            Throw New Exception(x.MSG_Error)
        End If
    End Function
    ''' <summary>
    ''' Returns True only when the query built below returns zero rows for the record's company,
    ''' excluding the record's own identifier. Each WhereOR pairs two comparisons of one new bound,
    ''' _Cols.Desde in the first and _Cols.Hasta in the second, against a stored range's Desde and
    ''' Hasta.
    ''' </summary>
    Private Function CumpleIntervalo() As Boolean
        Try
            Dim x As New TQuery(_Transaccion.Conexion)
            With x
                .Selected(New TField("A", "MonederoAct_Id"))
                .From(New TFrom("Monedero_Tarjetas_Activas", "A", True))
                .Where(New TField("A", "Emp_Id"), , New TValue(Me._Cols.Emp_id))
                ' Excluding the current identifier lets Modify pass against the row's own previous
                ' bounds; on Insert it excludes whatever identifier _Cols holds at that moment.
                .Where(New TField("A", "MonederoAct_Id"), OperadoresFiltros.Diferente, New TValue(Me._Cols.MonederoAct_id))
                .WhereOR(New TWhere(New TValue(Me._Cols.Desde), OperadoresFiltros.MayorOIgual, New TField("A", "MonederoAct_Desde"), Nothing), New TWhere(New TValue(Me._Cols.Desde), OperadoresFiltros.MenorOIgual, New TField("A", "MonederoAct_Hasta"), Nothing), True)
                .WhereOR(New TWhere(New TValue(Me._Cols.Hasta), OperadoresFiltros.MayorOIgual, New TField("A", "MonederoAct_Desde"), Nothing), New TWhere(New TValue(Me._Cols.Hasta), OperadoresFiltros.MenorOIgual, New TField("A", "MonederoAct_Hasta"), Nothing), False)
                If .Open Then
                    ' Any positive row count counts as a conflicting range and rejects the write.
                    Return IIf(x.RowCount = 0, True, False)
                Else
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, x.MSG_Error, "CumpleIntervalo")
                    ' No _MsgError is set here; Insert and Modify then fill it with the overlap
                    ' text, so a failed query looks like an overlap to the caller.
                    Return False
                End If
            End With
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Return False
        End Try
    End Function
End Class
