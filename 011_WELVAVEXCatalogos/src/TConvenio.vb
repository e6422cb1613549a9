' Maps rows of the Convenio table, scoped by company (Emp_Id), to a TRegConvenio record and back,
' building each statement with the TInsert, TUpdate, TDelete and TQuery builders on the connection
' that the base TManagerTable keeps in _Transaccion. The Col record is the shared state: Insert,
' Modify and Remove read from it, ListKey fills it through Record_Load, and List resets it after
' loading a result table into _Data. Lista runs the same kind of filtered search as List but
' returns typed records instead of a table. Each operation catches its own errors, passes them to
' Save_Msg, keeps the text in _MsgError and reports failure by returning False or Nothing rather
' than throwing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

''' <summary>
''' Relies on the base class for _Transaccion, the _Data table collection, _Eof and _MsgError, which
''' every method below reads or sets.
''' </summary>
Public Class TConvenio
    Inherits TManagerTable
    ''' <summary>
    ''' Created up front so Col is usable before any load; ListKey, List and Record_Load reset or
    ''' refill this same instance.
    ''' </summary>
    Private _Cols As New TRegConvenio


    ''' <summary>
    ''' The connection goes to the base class, and every command here later reaches it through
    ''' _Transaccion.Conexion.
    ''' </summary>
    Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    ''' <summary>
    ''' Setting Col swaps in the caller's record object, so later Insert or Modify calls read that
    ''' instance directly.
    ''' </summary>
    Public Property Col() As TRegConvenio
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegConvenio)
            _Cols = value
        End Set
    End Property
    ''' <summary>
    ''' Writes every Col field as a new row, then reads the generated key back into Col.Id so the
    ''' caller can use the new row straight away, for example with ListKey.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Dim _Insert As TInsert
        Dim _query As TQuery
        Try
            _Insert = New TInsert(Me._Transaccion.Conexion)

            _Insert.Table = "Convenio"
            ' Emp_Id and Usuario_Id are written only here; Modify does not touch them, so a row's
            ' company and user stay as inserted.
            _Insert.Into("Emp_Id", New TValue(Me._Cols.Emp_Id))
            _Insert.Into("Convenio_Nombre", New TValue(Me._Cols.Nombre))
            _Insert.Into("Convenio_Activo", New TValue(Me._Cols.Activo))
            _Insert.Into("Usuario_Id", New TValue(Me._Cols.Usuario_Id))
            _Insert.Into("GrupoObs_Id", New TValue(Me._Cols.GrupoObs_Id))
            _Insert.Into("Convenio_Porc_Copago", New TValue(Me._Cols.Porcentaje_Copago))
            _Insert.Into("Convenio_Imprime_Ticket", New TValue(Me._Cols.ImprimeTicket))
            _Insert.Into("Convenio_Solicita_Copago_PV", New TValue(Me._Cols.SolicitaCopagoPV))
            _Insert.Into("Convenio_Fecha_Inicia", New TValue(Me._Cols.Fecha_Inicia))
            _Insert.Into("Convenio_Fecha_Finaliza", New TValue(Me._Cols.Fecha_Finaliza))
            _Insert.Into("Convenio_Solicita_Cuotas", New TValue(Me._Cols.SolicitaCuotas))
            _Insert.Into("Convenio_Monto_Minimo", New TValue(Me._Cols.MontoMinimo))
            _Insert.Into("Convenio_Cantidad_Maxima_Cuotas", New TValue(Me._Cols.CantidadMaximaCuotas))
            _Insert.Into("Convenio_Valida_Maximo_Afiliado", New TValue(Me._Cols.ValidaMaximoAfiliado))
            _Insert.Into("Convenio_Digita_Afiliado", New TValue(Me._Cols.SolicitaAfiliado))
            _Insert.Into("Convenio_Requiere_Articulo", New TValue(Me._Cols.RequiereArticulo))
            _Insert.Into("Convenio_Permite_Exceder_Monto_Mensual", New TValue(Me._Cols.PermiteExcederMontoMaximo))

            ' The update stamp comes from Now() on the machine running this code, not from the
            ' database clock; Modify stamps the same column the same way.
            _Insert.Into("Convenio_Fec_Actualizacion", New TValue(Now()))
            _Insert.Into("Convenio_Copago_Desc_Financiero", New TValue(Me._Cols.Copago_Desc_Financiero))
            _Insert.Into("Convenio_Acumula_Monedero", New TValue(Me._Cols.Acumula_Monedero))
            _Insert.Into("Convenio_Formula_Copago", New TValue(Me._Cols.Formula_Copago))

            ' @@IDENTITY is read on the same connection right after the insert, so it returns the
            ' key that this insert generated.
            If _Insert.Execute() Then
                _query = New TQuery(Me._Transaccion.Conexion)
                _query.Selected(New TField("@@IDENTITY"))
                ' If the key query fails, Col.Id keeps its old value but True is still returned,
                ' because the row itself was stored.
                If _query.Open() Then
                    Me._Cols.Id = _query.Data.Rows(0).Item(0)
                End If
                Return True
            Else
                ' The builder's error text is both logged and kept in _MsgError, so the caller can
                ' show why the insert failed.
                Save_Msg(Me, _Insert.MSG_Error, "Insert")
                Me._MsgError = _Insert.MSG_Error
                Return False
            End If
        Catch ex As Exception
            ' Exceptions are logged with their source and turned into a False result, so callers
            ' only need to check the return value.
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Rewrites the editable columns of the row whose Convenio_Id equals Col.Id; Emp_Id and
    ''' Usuario_Id are not in the SET list, so they keep the values written by Insert.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Dim _Update As TUpdate
        Try
            _Update = New TUpdate(Me._Transaccion.Conexion)
            _Update.Table = "Convenio"
            _Update.SetValue("Convenio_Nombre", New TValue(Me._Cols.Nombre))
            _Update.SetValue("Convenio_Activo", New TValue(Me._Cols.Activo))
            _Update.SetValue("GrupoObs_Id", New TValue(Me._Cols.GrupoObs_Id))
            _Update.SetValue("Convenio_Porc_Copago", New TValue(Me._Cols.Porcentaje_Copago))
            _Update.SetValue("Convenio_Imprime_Ticket", New TValue(Me._Cols.ImprimeTicket))
            _Update.SetValue("Convenio_Solicita_Copago_PV", New TValue(Me._Cols.SolicitaCopagoPV))
            _Update.SetValue("Convenio_Fecha_Inicia", New TValue(Me._Cols.Fecha_Inicia))
            _Update.SetValue("Convenio_Fecha_Finaliza", New TValue(Me._Cols.Fecha_Finaliza))
            _Update.SetValue("Convenio_Solicita_Cuotas", New TValue(Me._Cols.SolicitaCuotas))
            _Update.SetValue("Convenio_Monto_Minimo", New TValue(Me._Cols.MontoMinimo))
            _Update.SetValue("Convenio_Cantidad_Maxima_Cuotas", New TValue(Me._Cols.CantidadMaximaCuotas))
            _Update.SetValue("Convenio_Valida_Maximo_Afiliado", New TValue(Me._Cols.ValidaMaximoAfiliado))
            _Update.SetValue("Convenio_Digita_Afiliado", New TValue(Me._Cols.SolicitaAfiliado))
            _Update.SetValue("Convenio_Permite_Exceder_Monto_Mensual", New TValue(Me._Cols.PermiteExcederMontoMaximo))
            _Update.SetValue("Convenio_Requiere_Articulo", New TValue(Me._Cols.RequiereArticulo))
            _Update.SetValue("Convenio_Fec_Actualizacion", New TValue(Now()))
            _Update.SetValue("Convenio_Copago_Desc_Financiero", New TValue(Me._Cols.Copago_Desc_Financiero))
            _Update.SetValue("Convenio_Acumula_Monedero", New TValue(Me._Cols.Acumula_Monedero))
            _Update.SetValue("Convenio_Formula_Copago", New TValue(Me._Cols.Formula_Copago))

            ' The row is matched on Convenio_Id alone, so Col.Id must hold the key loaded by
            ' ListKey or set by Insert before calling this.
            _Update.Where(New TField("Convenio_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Id))
            'Ejecutamos la transaccion
            If _Update.Execute Then
                Return True
            Else
                Save_Msg(Me, _Update.MSG_Error, "Modify")
                Me._MsgError = _Update.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes the row only when both the company and the agreement key in Col match, so an Id
    ''' belonging to another company matches no row.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Dim _Delete As TDelete
        Try
            _Delete = New TDelete(Me._Transaccion.Conexion)
            _Delete.Table = "Convenio"
            _Delete.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
            _Delete.Where(New TField("Convenio_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Id))
            'Ejecutamos la transaccion
            If _Delete.Execute Then
                Return True
            Else
                Save_Msg(Me, _Delete.MSG_Error, "Remove")
                Me._MsgError = _Delete.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Loads one agreement, matched by Col.Id and Col.Emp_Id, into _Data and then into Col,
    ''' selecting the raw column names that Record_Load expects.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Dim _Query As TQuery
        Try
            _Query = New TQuery(Me._Transaccion.Conexion)
            _Query.Selected(New TField("A", "Convenio_Id"))
            _Query.Selected(New TField("A", "Emp_Id"))
            _Query.Selected(New TField("A", "Convenio_Nombre"))
            _Query.Selected(New TField("A", "Convenio_Activo"))
            _Query.Selected(New TField("A", "Usuario_Id"))
            _Query.Selected(New TField("A", "GrupoObs_Id"))
            _Query.Selected(New TField("A", "Convenio_Porc_Copago"))
            _Query.Selected(New TField("A", "Convenio_Imprime_Ticket"))
            _Query.Selected(New TField("A", "Convenio_Solicita_Copago_PV"))
            _Query.Selected(New TField("A", "Convenio_Fecha_Inicia"))
            _Query.Selected(New TField("A", "Convenio_Fecha_Finaliza"))
            _Query.Selected(New TField("A", "Convenio_Solicita_Cuotas"))
            _Query.Selected(New TField("A", "Convenio_Monto_Minimo"))
            _Query.Selected(New TField("A", "Convenio_Cantidad_Maxima_Cuotas"))
            _Query.Selected(New TField("A", "Convenio_Valida_Maximo_Afiliado"))
            _Query.Selected(New TField("A", "Convenio_Digita_Afiliado"))
            _Query.Selected(New TField("A", "Convenio_Permite_Exceder_Monto_Mensual"))
            _Query.Selected(New TField("A", "Convenio_Requiere_Articulo"))
            _Query.Selected(New TField("A", "Convenio_Copago_Desc_Financiero"))
            _Query.Selected(New TField("A", "Convenio_Acumula_Monedero"))
            _Query.Selected(New TField("A", "Convenio_Formula_Copago"))

            _Query.From(New TFrom("Convenio", "A", True))
            ' Both Col.Id and Col.Emp_Id must be set before the call, because the row is found by
            ' both together.
            _Query.Where(New TField("Convenio_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Id))
            _Query.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))

            ' A query that runs but finds no row is reported apart from a query error: _Eof
            ' becomes True, the message is set and Col is reset.
            If _Query.Open Then
                If _Query.RowCount() > 0 Then
                    Me._Eof = False
                    ' Record_Load reads Tables(0).Rows(0), so the new query table has to be the
                    ' first table in _Data when Record_Load runs.
                    Me.Clear()
                    Me._Data.Tables.Add(_Query.Data)
                    Me.Record_Load()
                    Return True
                Else
                    Me._Eof = True
                    Me._MsgError = "No hay datos"
                    Me._Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, _Query.MSG_Error, "ListKey")
                Me._MsgError = _Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Fills _Data with every agreement of Param.Empresa, optionally narrowed by name or by Id,
    ''' ordered by name, for list-style display.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Dim _Query As TQuery
        Try
            _Query = New TQuery(Me._Transaccion.Conexion)
            ' The aliases (Id, PorcentaCoPago, Imprime_Ticket and so on) become the column names
            ' that callers of _Data see; Lista reads rows by these same names, so an alias changed
            ' in one query must change in both.
            _Query.Selected(New TField("A", "Convenio_Id", "Id"))
            _Query.Selected(New TField("A", "Convenio_Nombre", "Convenio_Nombre"))
            _Query.Selected(New TField("A", "Convenio_Activo", "Convenio_Activo"))
            _Query.Selected(New TField("A", "Usuario_Id", "Usuario_Id"))
            _Query.Selected(New TField("A", "GrupoObs_Id", "GrupoObs_Id"))
            _Query.Selected(New TField("A", "Convenio_Porc_Copago", "PorcentaCoPago"))
            _Query.Selected(New TField("A", "Convenio_Imprime_Ticket", "Imprime_Ticket"))
            _Query.Selected(New TField("A", "Convenio_Solicita_Copago_PV", "Solicita_Copago_PV"))
            _Query.Selected(New TField("A", "Convenio_Fecha_Inicia", "Fecha_Inicia"))
            _Query.Selected(New TField("A", "Convenio_Fecha_Finaliza", "Fecha_Finaliza"))
            _Query.Selected(New TField("A", "Convenio_Solicita_Cuotas", "Solicita_Cuotas"))
            _Query.Selected(New TField("A", "Convenio_Monto_Minimo", "Monto_Minimo"))
            _Query.Selected(New TField("A", "Convenio_Cantidad_Maxima_Cuotas", "Cantidad_Maxima_Cuotas"))
            _Query.Selected(New TField("A", "Convenio_Valida_Maximo_Afiliado", "Valida_Maximo_Afiliado"))
            _Query.Selected(New TField("A", "Convenio_Digita_Afiliado", "Convenio_Digita_Afiliado"))
            _Query.Selected(New TField("A", "Convenio_Permite_Exceder_Monto_Mensual"))
            _Query.Selected(New TField("A", "Convenio_Requiere_Articulo"))
            _Query.Selected(New TField("A", "Convenio_Copago_Desc_Financiero"))
            _Query.From(New TFrom("Convenio", "A", True))
            ' The company filter always applies; the TipoFiltro branches below only add conditions
            ' on top of it.
            _Query.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

            ' Any other TipoFiltro value adds nothing, so the list holds all agreements of the
            ' company.
            If Param.TipoFiltro = TParam.Filter_Nombre Then
                _Query.Where(New TField("A", "Convenio_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.Filter_Id Then
                _Query.Where(New TField("A", "Convenio_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            End If

            _Query.OrdenBy(New TField("A", "Convenio_Nombre"), TipoOrden.Ascendente)
            If _Query.Open Then
                ' An empty result is still a success here: _Eof turns True and the method returns
                ' True with an empty table, unlike ListKey.
                Me._Eof = _Query.RowCount <= 0
                Me.Clear()
                Me._Data.Tables.Add(_Query.Data)
                Me._MsgError = ""
                ' Col is reset because the result table is not a single loaded record; a following
                ' ListKey is needed before editing.
                Me._Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, _Query.MSG_Error, "List")
                Me._MsgError = _Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns the matching agreements as TRegConvenio objects, an empty list when nothing matches,
    ''' or Nothing when the query or mapping fails, so callers must tell Nothing apart from an empty
    ''' list.
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegConvenio)
        Dim _Query As TQuery
        Dim _Lista As List(Of TRegConvenio)
        Try
            _Query = New TQuery(Me._Transaccion.Conexion)

            _Lista = New List(Of TRegConvenio)
            _Query.Selected(New TField("A", "Convenio_Id", "Id"))
            _Query.Selected(New TField("A", "Convenio_Nombre", "Convenio_Nombre"))
            _Query.Selected(New TField("A", "Convenio_Activo", "Convenio_Activo"))
            _Query.Selected(New TField("A", "Usuario_Id", "Usuario_Id"))
            _Query.Selected(New TField("A", "GrupoObs_Id", "GrupoObs_Id"))
            _Query.Selected(New TField("A", "Convenio_Porc_Copago", "PorcentaCoPago"))
            _Query.Selected(New TField("A", "Convenio_Imprime_Ticket", "Imprime_Ticket"))
            _Query.Selected(New TField("A", "Convenio_Solicita_Copago_PV", "Solicita_Copago_PV"))
            _Query.Selected(New TField("A", "Convenio_Fecha_Inicia", "Fecha_Inicia"))
            _Query.Selected(New TField("A", "Convenio_Fecha_Finaliza", "Fecha_Finaliza"))
            _Query.Selected(New TField("A", "Convenio_Solicita_Cuotas", "Solicita_Cuotas"))
            _Query.Selected(New TField("A", "Convenio_Monto_Minimo", "Monto_Minimo"))
            _Query.Selected(New TField("A", "Convenio_Cantidad_Maxima_Cuotas", "Cantidad_Maxima_Cuotas"))
            _Query.Selected(New TField("A", "Convenio_Valida_Maximo_Afiliado", "Valida_Maximo_Afiliado"))
            _Query.Selected(New TField("A", "Convenio_Digita_Afiliado", "Convenio_Digita_Afiliado"))
            _Query.Selected(New TField("A", "Convenio_Permite_Exceder_Monto_Mensual"))
            _Query.Selected(New TField("A", "Convenio_Requiere_Articulo"))


            _Query.From(New TFrom("Convenio", "A", True))
            _Query.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

            If Param.TipoFiltro = TParam.Filter_Nombre Then
                _Query.Where(New TField("A", "Convenio_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.Filter_Id Then
                _Query.Where(New TField("A", "Convenio_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.Filter_ConvenioPorNombre Then

                ' The search text is compared against the Id as text joined to the name, so one
                ' input can match either; for example Id 12 named Base is tested as 12Base, which
                ' a search for 12 or for Base can both match.
                _Query.Where(New TField("convert(varchar,A.Convenio_Id) + A.Convenio_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
                ' This branch, like Rep_Convenio, also keeps only agreements that are active and
                ' whose date range includes the present moment.
                _Query.Where(New TField("A", "Convenio_Activo"), OperadoresFiltros.Igual, New TValue(True))
                _Query.Where(New TField("A", "Convenio_Fecha_Inicia"), OperadoresFiltros.MenorOIgual, New TField("", "getdate()"))
                ' Adding 1 to a SQL Server datetime adds one day, so an agreement ending on day D
                ' at midnight still passes at any time during day D and drops out from midnight of
                ' the following day.
                _Query.Where(New TField("A", "Convenio_Fecha_Finaliza+1"), OperadoresFiltros.Mayor, New TField("", "getdate()"))

            ElseIf Param.TipoFiltro = TParam.Rep_Convenio Then
                ' Same active and date-window conditions as the branch above, without any text
                ' filter.
                _Query.Where(New TField("A", "Convenio_Activo"), OperadoresFiltros.Igual, New TValue(True))
                _Query.Where(New TField("A", "Convenio_Fecha_Inicia"), OperadoresFiltros.MenorOIgual, New TField("", "getdate()"))
                _Query.Where(New TField("A", "Convenio_Fecha_Finaliza+1"), OperadoresFiltros.Mayor, New TField("", "getdate()"))
            End If

            _Query.OrdenBy(New TField("A", "Convenio_Nombre"), TipoOrden.Ascendente)
            If _Query.Open Then

                ' Rows come through as Object, so A("Id") resolves at run time to the DataRow item
                ' of that column; each name used must match an alias in the SELECT list above.
                _Lista = (From A As Object In _Query.Data.Rows
                        Select New TRegConvenio With {
                            .Id = A("Id"),
                            .Nombre = A("Convenio_Nombre"),
                            .Activo = A("Convenio_Activo"),
                            .Usuario_Id = A("Usuario_Id"),
                            .GrupoObs_Id = A("GrupoObs_Id"),
                            .Porcentaje_Copago = A("PorcentaCoPago"),
                            .ImprimeTicket = A("Imprime_Ticket"),
                            .SolicitaCopagoPV = A("Solicita_Copago_PV"),
                            .Fecha_Inicia = A("Fecha_Inicia"),
                            .Fecha_Finaliza = A("Fecha_Finaliza"),
                            .SolicitaCuotas = A("Solicita_Cuotas"),
                            .MontoMinimo = A("Monto_Minimo"),
                            .CantidadMaximaCuotas = A("Cantidad_Maxima_Cuotas"),
                            .ValidaMaximoAfiliado = A("Valida_Maximo_Afiliado"),
                            .SolicitaAfiliado = A("Convenio_Digita_Afiliado"),
                            .PermiteExcederMontoMaximo = A("Convenio_Permite_Exceder_Monto_Mensual"),
                            .RequiereArticulo = A("Convenio_Requiere_Articulo")
                            }).ToList()
            Else
                ' Throwing sends a query failure into the same catch as mapping errors, so both
                ' are logged once and yield Nothing.
                Throw New Exception(_Query.MSG_Error)
            End If

            Return _Lista

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns 0; Insert takes the new key from the database identity it reads back, not from this
    ''' method.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 0
    End Function
    ''' <summary>
    ''' Copies the first row of _Data.Tables(0) into Col, replacing NULL columns with defaults so
    ''' Col never holds DBNull in the guarded fields.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        Dim _Rows As DataRow
        ' Initialize runs first so no field keeps a value from a previously loaded agreement.
        Me._Cols.Initialize()
        _Rows = Me._Data.Tables(0).Rows(0)
        Me._Cols.Id = _Rows("Convenio_Id")
        Me._Cols.Emp_Id = _Rows("Emp_Id")
        ' IIf evaluates both branches before choosing, which is harmless here because each branch
        ' only reads a column or a constant.
        Me._Cols.Nombre = IIf(Not IsDBNull(_Rows("Convenio_Nombre")), _Rows("Convenio_Nombre"), "")
        Me._Cols.Activo = IIf(Not IsDBNull(_Rows("Convenio_Activo")), _Rows("Convenio_Activo"), False)
        Me._Cols.Usuario_Id = IIf(Not IsDBNull(_Rows("Usuario_Id")), _Rows("Usuario_Id"), 0)
        ' GrupoObs_Id, Convenio_Porc_Copago and Convenio_Cantidad_Maxima_Cuotas, like the keys,
        ' are copied without a DBNull check, unlike the other columns.
        Me._Cols.GrupoObs_Id = _Rows("GrupoObs_Id")
        Me._Cols.Porcentaje_Copago = _Rows("Convenio_Porc_Copago")
        Me._Cols.ImprimeTicket = IIf(Not IsDBNull(_Rows("Convenio_Imprime_Ticket")), _Rows("Convenio_Imprime_Ticket"), False)
        Me._Cols.SolicitaCopagoPV = IIf(Not IsDBNull(_Rows("Convenio_Solicita_Copago_PV")), _Rows("Convenio_Solicita_Copago_PV"), False)
        Me._Cols.SolicitaAfiliado = IIf(Not IsDBNull(_Rows("Convenio_Digita_Afiliado")), _Rows("Convenio_Digita_Afiliado"), False)
        ' NULL dates become 1900/01/01, so code reading Col sees that date, not an empty value,
        ' when the column is NULL.
        Me._Cols.Fecha_Inicia = IIf(Not IsDBNull(_Rows("Convenio_Fecha_Inicia")), _Rows("Convenio_Fecha_Inicia"), CDate("1900/01/01"))
        Me._Cols.Fecha_Finaliza = IIf(Not IsDBNull(_Rows("Convenio_Fecha_Finaliza")), _Rows("Convenio_Fecha_Finaliza"), CDate("1900/01/01"))
        Me._Cols.SolicitaCuotas = IIf(Not IsDBNull(_Rows("Convenio_Solicita_Cuotas")), _Rows("Convenio_Solicita_Cuotas"), False)
        Me._Cols.MontoMinimo = IIf(Not IsDBNull(_Rows("Convenio_Monto_Minimo")), _Rows("Convenio_Monto_Minimo"), False)
        Me._Cols.CantidadMaximaCuotas = _Rows("Convenio_Cantidad_Maxima_Cuotas")
        Me._Cols.ValidaMaximoAfiliado = IIf(Not IsDBNull(_Rows("Convenio_Valida_Maximo_Afiliado")), _Rows("Convenio_Valida_Maximo_Afiliado"), False)
        Me._Cols.RequiereArticulo = IIf(Not IsDBNull(_Rows("Convenio_Requiere_Articulo")), _Rows("Convenio_Requiere_Articulo"), False)
        Me._Cols.PermiteExcederMontoMaximo = IIf(Not IsDBNull(_Rows("Convenio_Permite_Exceder_Monto_Mensual")), _Rows("Convenio_Permite_Exceder_Monto_Mensual"), False)
        Me._Cols.Copago_Desc_Financiero = IIf(Not IsDBNull(_Rows("Convenio_Copago_Desc_Financiero")), _Rows("Convenio_Copago_Desc_Financiero"), False)
        Me._Cols.Acumula_Monedero = IIf(Not IsDBNull(_Rows("Convenio_Acumula_Monedero")), _Rows("Convenio_Acumula_Monedero"), False)
        ' A NULL formula reads as 1, while NULL flags above read as False and a NULL user as 0.
        Me._Cols.Formula_Copago = IIf(Not IsDBNull(_Rows("Convenio_Formula_Copago")), _Rows("Convenio_Formula_Copago"), 1)
        ' Drops the local reference to the row; Col keeps copies of the values taken from it.
        _Rows = Nothing
    End Sub

End Class
