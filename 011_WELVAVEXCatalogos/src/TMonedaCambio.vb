' Reads and writes per-company exchange-rate rows of the Moneda_Cambio table and converts amounts
' between currencies. The record in _Cols does two jobs: it is the filter for key lookups and
' writes, and it is the target that Record_Load fills from the first row of the table placed in
' the inherited _Data. Each query method replaces the contents of _Data. For a conversion, each
' currency's rate is resolved as the latest row dated on or before a given date, with the local
' currency counting as 1. The company parameters are then loaded into _ParamEmpresa, and Cambio
' does the arithmetic, because it needs those parameters to know the local currency. Failures are
' logged with Save_Msg and reported through _MsgError together with False, Nothing or -1.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES.Metodos
Imports Welvavex.Parametros
Imports WELVAVEX.BITACORASQL

Public Class TMonedaCambio
    Inherits TManagerTable

    ''' <summary>
    ''' Current record: it supplies Emp_Id, Id (stored in the Consecutivo column), Moneda_Id and
    ''' Fecha_Id to queries and writes, and it receives the values that Record_Load copies in.
    ''' </summary>
    Dim _Cols As New TRegMonedaCambio
    ''' <summary>
    ''' Company parameters, filled by Aplica_Cambio and the public Devuelve_Diferencial. Cambio
    ''' reads Moneda_Local from here, so this stays Nothing until one of those has loaded it, and it
    ''' keeps the last loaded company if a later Load fails.
    ''' </summary>
    Dim _ParamEmpresa As TRegParamEmpresa
    ''' <summary>
    ''' Audit log writer, used only by Remove.
    ''' </summary>
    Dim _Bitacora As New TBitacoraSQL

    Public Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    ''' <summary>
    ''' Replacing the record here changes the keys that every later Insert, Modify, Remove and key
    ''' lookup uses.
    ''' </summary>
    Public Property Col() As TRegMonedaCambio
        Get
            Return (_Cols)
        End Get
        Set(ByVal value As TRegMonedaCambio)
            _Cols = value
        End Set
    End Property
     ''' <summary>
     ''' Behaves as an upsert on company and Consecutivo: a lookup for an existing row decides
     ''' between a new insert and Modify. The insert does not write Consecutivo itself, and the
     ''' refresh timestamp comes from the local clock via Now.
     ''' </summary>
     Public Overrides Function Insert() As Boolean
        Try
            Dim _Sql_ As New TQuery(_Transaccion.Conexion)

            _Sql_.Selected(New TField("c", "FECHA_ID"))
            _Sql_.From(New TFrom("Moneda_Cambio", "c", True))
            _Sql_.Where(New TField("C", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Sql_.Where(New TField("C", "Consecutivo"), OperadoresFiltros.Igual, New TValue(_Cols.Id))

            If _Sql_.Open Then
                ' No row has this key, so a full new row is written with currency, date, amount
                ' and timestamp.
                If _Sql_.Data.Rows.Count = 0 Then
                    Dim ins As New TInsert(_Transaccion.Conexion)
                    ins.Table = "Moneda_Cambio"
                    ins.Into("Emp_Id", New TValue(_Cols.Emp_Id))
                    ins.Into("Moneda_Id", New TValue(_Cols.Moneda_Id))
                    ins.Into("Fecha_Id", New TValue(_Cols.Fecha_Id))
                    ins.Into("Cambio_Monto", New TValue(_Cols.Monto))
                    ins.Into("Cambio_Fec_Actualizacion", New TValue(Now))

                    If ins.Execute Then
                        Return True
                    Else
                        Save_Msg(Me, ins.MSG_Error, "Insert")
                        _MsgError = ins.MSG_Error
                        Return False
                    End If
                Else
                    ' An existing row goes to Modify, which changes only the amount and timestamp,
                    ' so a different Moneda_Id or Fecha_Id in _Cols is not written here.
                    Return Me.Modify
                End If
            Else
                Save_Msg(Me, _Sql_.MSG_Error, "Insert")
                _MsgError = _Sql_.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
	 ''' <summary>
	 ''' Updates the amount and refresh time of the row matching Emp_Id and Consecutivo; the
	 ''' currency and date columns are left as stored.
	 ''' </summary>
	 Public Overrides Function Modify() As Boolean
        Try
            Dim _Upd_ As New TUpdate(_Transaccion.Conexion)
            _Upd_.Table = "moneda_cambio"
            _Upd_.SetValue("Cambio_Monto", New TValue(_Cols.Monto))
            _Upd_.SetValue("Cambio_Fec_Actualizacion", New TValue(Now))
            _Upd_.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Upd_.Where(New TField("Consecutivo"), OperadoresFiltros.Igual, New TValue(_Cols.Id))
            If _Upd_.Execute Then
                Return True
            Else
                Save_Msg(Me, _Upd_.MSG_Error, "Modify")
                _MsgError = _Upd_.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes the row by company and Consecutivo, then records the executed DELETE text in the
    ''' audit log under this class's name as concept.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            '----------------------------------------------------------
            _Bitacora.Concepto = Me.GetType.Name
            '----------------------------------------------------------

            Dim _Del_ As New TDelete(_Transaccion.Conexion)
            _Del_.Table = "Moneda_Cambio"

            _Del_.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Del_.Where(New TField("Consecutivo"), OperadoresFiltros.Igual, New TValue(_Cols.Id))

            If _Del_.Execute Then

                '----------------------------------------------------------
                '   GUARDA BITACORA
                '----------------------------------------------------------
                _Bitacora.Add("Moneda_Cambio", _Del_.SQL, _Cols.Emp_Id, 0, 0, 0, "")
                ' The row is already deleted at this point, and the audit entry is saved in its
                ' own transaction. A failure while saving it is logged and its transaction rolled
                ' back, and Remove still returns True.
                Try
                    _Transaccion.BeginTransaction()
                    If Not _Bitacora.Guardar Then
                        Throw New Exception(_Bitacora.MSG_Error)
                    End If
                    _Transaccion.Commit()
                    '----------------------------------------------------------
                Catch ex As Exception
                    _Transaccion.RollBack()
                    Save_Msg(Me, ex.Message, "Remove")
                    _MsgError = ex.Message
                End Try

                Return True
            Else
                Save_Msg(Me, _Del_.MSG_Error, "Remove")
                _MsgError = _Del_.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    
    ''' <summary>
    ''' Loads the row for the company and Consecutivo in _Cols into _Cols. When rows come back,
    ''' _Data is cleared and replaced by the result, and Record_Load copies its first row. When none
    ''' come back, _Eof is set, _Cols is reset and False is returned, so _Cols does not hold the
    ''' requested row then.
    ''' </summary>
    Public Function ListConsecutivo() As Boolean
        Try
            Dim _Cons_ As New TQuery(_Transaccion.Conexion)

            _Cons_.Selected(New TField("A", "Consecutivo"))
            _Cons_.Selected(New TField("A", "Emp_Id"))
            _Cons_.Selected(New TField("A", "Moneda_Id"))
            _Cons_.Selected(New TField("A", "Fecha_Id"))
            _Cons_.Selected(New TField("A", "Cambio_Monto"))

            _Cons_.From(New TFrom("Moneda_Cambio", "A", True))

            _Cons_.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Cons_.Where(New TField("Consecutivo"), OperadoresFiltros.Igual, New TValue(_Cols.Id))
            _Cons_.OrdenBy("A", "Fecha_Id", TipoOrden.Descendente)

            If _Cons_.Open Then
                If _Cons_.RowCount > 0 Then
                    _Eof = False
                    Me.Clear()
                    _Data.Tables.Add(_Cons_.Data)
                    Me.Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, _Cons_.MSG_Error, "ListKey")
                _MsgError = _Cons_.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Finds the rate in effect on _Cols.Fecha_Id for the company and currency in _Cols: rows dated
    ''' on or before it, newest first, with the first row loaded into _Cols. Example: with rates
    ''' dated the 1st and the 10th and a Fecha_Id of the 5th, the row of the 1st is loaded; a
    ''' Fecha_Id before the earliest rate finds nothing and resets _Cols.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim _Cons_ As New TQuery(_Transaccion.Conexion)

            _Cons_.Selected(New TField("A", "Consecutivo"))
            _Cons_.Selected(New TField("A", "Emp_Id"))
            _Cons_.Selected(New TField("A", "Moneda_Id"))
            _Cons_.Selected(New TField("A", "Fecha_Id"))
            _Cons_.Selected(New TField("A", "Cambio_Monto"))

            _Cons_.From(New TFrom("Moneda_Cambio", "A", True))

            _Cons_.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Cons_.Where(New TField("Moneda_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Moneda_Id))
            ' Both sides are formatted as YYYYMMdd strings, so the comparison is by calendar day
            ' only and a time part in either date does not exclude a row dated the same day.
            _Cons_.Where(New TDateTOString(New TField("Fecha_Id"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TDateTOString(New TValue(_Cols.Fecha_Id), FormatoFechas.YYYYMMdd))
            _Cons_.OrdenBy("A", "Fecha_Id", TipoOrden.Descendente)
            If _Cons_.Open Then
                If _Cons_.RowCount > 0 Then
                    _Eof = False
                    Me.Clear()
                    _Data.Tables.Add(_Cons_.Data)
                    Me.Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, _Cons_.MSG_Error, "ListKey")
                _MsgError = _Cons_.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
      
    ''' <summary>
    ''' Puts the company's rates for one currency dated on or after FechaDesde into _Data, as a
    ''' table with columns Id, Fecha (YYYYMMdd text) and Cambio. It returns True even when nothing
    ''' matches, and _Eof tells whether rows came back. No order is set, so row order is left to the
    ''' database.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try
            Dim _Cons_ As New TQuery(_Transaccion.Conexion)
            '------------------------------------------------
            _Cons_.Selected(New TField("A", "Consecutivo", "Id"))
            _Cons_.Selected(New TDateTOString(New TField("A", "Fecha_Id"), FormatoFechas.YYYYMMdd, "Fecha"))
            _Cons_.Selected(New TField("A", "Cambio_Monto", "Cambio"))
            '------------------------------------------------
            _Cons_.From(New TFrom("Moneda_Cambio", "A", True))
            '------------------------------------------------
            _Cons_.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            _Cons_.Where(New TField("Moneda_Id"), OperadoresFiltros.Igual, New TValue(Param.Moneda))
            _Cons_.Where(New TField("Fecha_Id"), OperadoresFiltros.MayorOIgual, New TValue(Param.FechaDesde))

            If _Cons_.Open Then
                _Eof = _Cons_.RowCount <= 0
                Me.Clear()
                _Data.Tables.Add(_Cons_.Data)         '--- Add new table
                _MsgError = ""
                ' _Cols is reset instead of loaded because the result uses aliased column names,
                ' which Record_Load does not read.
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, _Cons_.MSG_Error, "List")
                _MsgError = _Cons_.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
  
    ''' <summary>
    ''' Uses the same filter as List, but returns the rows as TRegMonedaCambio objects instead of
    ''' storing them in _Data; Fecha_Id gets the date's string form and Monto the rate. An empty
    ''' result gives an empty list, and a failed query gives Nothing.
    ''' </summary>
    Public Function Lista(Param As ParamFilter) As List(Of TRegMonedaCambio)
        Try
            Dim _Cons_ As New TQuery(_Transaccion.Conexion)
            Dim _Lista = New List(Of TRegMonedaCambio)
            '------------------------------------------------
            _Cons_.Selected(New TField("A", "Consecutivo", "Id"))
            _Cons_.Selected(New TField("A", "Fecha_Id", "Fecha"))
            _Cons_.Selected(New TField("A", "Cambio_Monto", "Cambio"))
            '------------------------------------------------
            _Cons_.From(New TFrom("Moneda_Cambio", "A", True))
            '------------------------------------------------
            _Cons_.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            _Cons_.Where(New TField("Moneda_Id"), OperadoresFiltros.Igual, New TValue(Param.Moneda))
            _Cons_.Where(New TField("Fecha_Id"), OperadoresFiltros.MayorOIgual, New TValue(Param.FechaDesde))
            If _Cons_.Open Then
                ' Each row is indexed by the aliases chosen above, so renaming a Selected alias
                ' requires changing the matching key here.
                _Lista = DirectCast(_Cons_.Data.Rows, IEnumerable).Cast(Of Object).Select(Function(A) New TRegMonedaCambio With {.Id = A("Id"), .Fecha_Id = A("Fecha").ToString, .Monto = A("Cambio")}).ToList()
            Else
                Throw New Exception(_Cons_.MSG_Error)
            End If
            Return _Lista
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Lista = Nothing
        End Try
    End Function
    
    ''' <summary>
    ''' Lists each active, non-local currency of a company, other than id 0, with its most recent
    ''' rate. The two From sources are tied together by the Where conditions on company and
    ''' currency. A currency with no rate row is therefore left out, and one with several rows on
    ''' its latest date appears once per such row.
    ''' </summary>
    Public Function List_NoLocal(pEmp_id As Integer) As List(Of TRegMoneda)
        Try
            Dim _Cons As New TQuery(_Transaccion.Conexion)
            Dim Lista = New List(Of TRegMoneda)
            '------------------------------------------
            _Cons.Selected(New TField("M", "Moneda_Id", "Id"))
            _Cons.Selected(New TField("M", "Moneda_Nombre", "Nombre"))
            _Cons.Selected(New TField("M", "Moneda_Simbolo", "Simbolo"))

            _Cons.Selected(New TField("C", "Cambio_Monto", "Cambio"))
            '------------------------------------------
            _Cons.From(New TFrom("Moneda", "M", True))
            _Cons.From(New TFrom("Moneda_Cambio", "C", True))
            '-----------------------------------------
            _Cons.Where(New TField("M", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
            _Cons.Where(New TField("M", "Moneda_id"), OperadoresFiltros.Diferente, New TValue(0))
            _Cons.Where(New TField("M", "Moneda_Local"), OperadoresFiltros.Igual, New TValue(False))

            _Cons.Where(New TField("C", "emp_id"), OperadoresFiltros.Igual, New TField("M", "Emp_Id"))
            _Cons.Where(New TField("C", "Moneda_id"), OperadoresFiltros.Igual, New TField("M", "Moneda_id"))
            ' The correlated subquery picks the latest Fecha_Id for the same company and currency
            ' as the outer Moneda row.
            _Cons.Where(New TField("Fecha_Id"), OperadoresFiltros.En, New TConjunto("(  SELECT Max(A.Fecha_Id) FROM Moneda_Cambio A WHERE A.Emp_ID =  M.Emp_id  AND A.Moneda_ID = M.Moneda_id  )"))
            _Cons.Where(New TField("M", "Moneda_Activa"), OperadoresFiltros.Igual, New TValue(True))
            '------------------------------------------
            _Cons.OrdenBy(New TField("M", "Moneda_Nombre"), TipoOrden.Ascendente)

            If _Cons.Open Then
                Lista = DirectCast(_Cons.Data.Rows, IEnumerable).Cast(Of Object).Select(Function(A) New TRegMoneda With {.Moneda_Id = A("Id"), .Nombre = A("Nombre"), .Simbolo = A("Simbolo"), .Moneda_Cambio = A("Cambio")}).ToList()
            Else
                Throw New Exception(_Cons.MSG_Error)
            End If
            Return Lista

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Converts pMonto using rates supplied by the caller, each read by Cambio as local units per
    ''' one unit of its currency. Company parameters are loaded first because Cambio needs the local
    ''' currency; if Load fails, the previously loaded parameters are used.
    ''' </summary>
    Public Function Aplica_Cambio(pEmp_Id As Integer, pOrigen As Integer, pDestino As Integer, pCambioOrigen As Double, pCambioDestino As Double, pMonto As Double) As Double
        Dim _Param_ As New TParametrosEmpresa(_Transaccion.Conexion)
        If _Param_.Load(pEmp_Id) Then
            _ParamEmpresa = _Param_.Param
        End If
        Return Cambio(pOrigen, pDestino, pCambioOrigen, pCambioDestino, pMonto)
    End Function
    ''' <summary>
    ''' Looks up the rate of each currency in effect on pFecha, then converts. A negative rate is
    ''' the -1 failure mark from Devuelve_Diferencial, whose message is already in _MsgError. That
    ''' failure is rethrown so this overload also returns -1.
    ''' </summary>
    Public Function Aplica_Cambio(pEmp_Id As Integer, pOrigen As Integer, pDestino As Integer, pFecha As Date, pMonto As Double) As Double
        Try
            Dim _CambioOrigen, _CambioDestino As Double
            '----------------------------------------------------------------------
            _CambioOrigen = 0
            _CambioDestino = 0

            _CambioOrigen = Devuelve_Diferencial(pEmp_Id, pFecha, pOrigen)
            _CambioDestino = Devuelve_Diferencial(pEmp_Id, pFecha, pDestino)
            If _CambioOrigen < 0 Or _CambioDestino < 0 Then
                Throw New Exception(_MsgError)
            End If

            ' Passes the resolved rates to the other overload, which reloads the company
            ' parameters already loaded during the rate lookup.
            Return Aplica_Cambio(pEmp_Id, pOrigen, pDestino, _CambioOrigen, _CambioDestino, pMonto)
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return -1
        End Try
    End Function
	''' <summary>
	''' Returns the rate of pMoneda in effect on pFecha for the company. The local currency gets 1;
	''' any other currency gets the Cambio of the newest row dated on or before pFecha, which is
	''' also stored in _Cols.Monto. Any failure returns -1.
	''' </summary>
	Public Function Devuelve_Diferencial(pEmp_Id As Integer, pFecha As Date, pMoneda As Integer) As Double
        Try
            Dim _cambio As Double = 1

            Dim _Param_ As New TParametrosEmpresa(_Transaccion.Conexion)
            If _Param_.Load(pEmp_Id) Then
                _ParamEmpresa = _Param_.Param
            End If
            '------------------------------------------------------------------------------------
            If _ParamEmpresa.Moneda_Local <> pMoneda Then
                ' The argument order (Integer, Integer, Date) selects the private Boolean
                ' overload. That call replaces _Data with the matching rates, newest first, and
                ' resets _Cols.
                If Not Devuelve_Diferencial(pEmp_Id, pMoneda, pFecha) Then
                    Throw New Exception(_MsgError)
                End If
                ' If no rate is dated on or before pFecha the table is empty, Rows(0) raises, and
                ' the catch turns that into -1. Example: rates of 18.5 on the 1st and 19.0 on the
                ' 10th give 18.5 for the 5th.
                _cambio = _Data.Tables(0).Rows(0).Item("Cambio")
                _Cols.Monto = _cambio
            End If
            Return _cambio
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Returns the currency named in _Cols (company and Moneda_Id) with its latest rate, through an
    ''' explicit inner join to Moneda_Cambio. An inactive currency, or one with no rate rows, gives
    ''' an empty list; a query failure gives Nothing.
    ''' </summary>
    Public Function List_Moneda() As List(Of TRegMoneda)
        Dim _Lis_ As List(Of TRegMoneda)
        _Lis_ = Nothing
        Try

            Dim _Join As New TJoin(TTipoJoin.Inner, "Moneda_Cambio", "MC", True)
            With _Join
                .Where(New TField("M", "Emp_Id"), OperadoresFiltros.Igual, New TField("MC", "Emp_Id"))
                .Where(New TField("M", "Moneda_Id"), OperadoresFiltros.Igual, New TField("MC", "Moneda_Id"))
            End With
            '----------------------------------------
            Dim _Cons_ = New TQuery(_Transaccion.Conexion)
            With _Cons_
                .Selected(New TField("M", "Moneda_Id", "Id"))
                .Selected(New TField("M", "Moneda_Nombre", "Nombre"))
                .Selected(New TField("M", "Moneda_Simbolo", "Simbolo"))
                .Selected(New TField("MC", "Cambio_Monto", "Cambio"))

                .From(New TFrom("Moneda", "M", True))
                .From(_Join)

                .Where(New TField("M", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("M", "Moneda_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Moneda_Id))
                .Where(New TField("M", "Moneda_Activa"), OperadoresFiltros.Igual, New TValue(True))
                ' Inside the subquery the alias MC names the subquery's own table, so the
                ' correlation is against the outer M row only.
                .Where(New TField("MC", "Fecha_Id"), OperadoresFiltros.En, New TConjunto("(Select Max(MC.Fecha_Id) From dbo.Moneda_Cambio MC Where MC.Emp_Id = M.Emp_Id And MC.Moneda_Id = M.Moneda_Id)"))
                If .Open Then
                    _Lis_ = DirectCast(.Data.Rows, IEnumerable).Cast(Of Object).Select(Function(A) New TRegMoneda With {.Moneda_Id = A("Id"), .Nombre = A("Nombre"), .Simbolo = A("Simbolo"), .Moneda_Cambio = A("Cambio")}).ToList()
                Else
                    Throw New Exception(_Cons_.MSG_Error)
                End If
            End With
            '---------------------------------------
            Return (_Lis_)
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return (Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Copies the first row of the first table in _Data into _Cols. It needs columns named
    ''' Consecutivo, Emp_Id, Moneda_Id, Fecha_Id and Cambio_Monto, which only ListConsecutivo and
    ''' ListKey select under those names, and both call it only after RowCount is above zero.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        '-------------------------------------------
        _Cols.Initialize()

        With _Data.Tables(0).Rows(0)
            _Cols.Id = .Item("Consecutivo")
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Moneda_Id = .Item("Moneda_Id")
            _Cols.Fecha_Id = .Item("Fecha_Id")
            ' A NULL amount loads as 0.
            _Cols.Monto = IIf(Not IsDBNull(.Item("Cambio_Monto")), .Item("Cambio_Monto"), 0)
        End With
        '------------------------------------------
    End Sub
    ''' <summary>
    ''' Returns the constant 1 whatever the table holds.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        '---------------------------------------------------------------
        Return 1
        '---------------------------------------------------------------
    End Function

    ''' <summary>
    ''' Fills _Data with every rate for the company and currency dated on or before pFecha, newest
    ''' first, so row 0 is the rate in effect. An empty result still returns True with _Eof set, so
    ''' the caller has to cope with an empty table.
    ''' </summary>
    Private Function Devuelve_Diferencial(pEmp_Id As Integer, pMoneda_Id As Integer, pFecha As Date) As Boolean
        Try
            Dim _Cons_ As New TQuery(_Transaccion.Conexion)
            _Cons_.Selected(New TField("A", "Cambio_Monto", "Cambio"))
            _Cons_.From(New TFrom("Moneda_Cambio", "A", True))

            _Cons_.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            _Cons_.Where(New TField("Moneda_Id"), OperadoresFiltros.Igual, New TValue(pMoneda_Id))
            ' Unlike ListKey, this compares the raw Fecha_Id with pFecha, so any time part of
            ' pFecha takes part in the comparison.
            _Cons_.Where(New TField("Fecha_Id"), OperadoresFiltros.MenorOIgual, New TValue(pFecha))

            _Cons_.OrdenBy("A", "Fecha_Id", TipoOrden.Descendente)

            If _Cons_.Open Then
                _Eof = _Cons_.RowCount <= 0
                Me.Clear()
                _Data.Tables.Add(_Cons_.Data)         '--- Add new table
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, _Cons_.MSG_Error, "Devuelve_Diferencial")
                _MsgError = _Cons_.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Converts through the local currency: multiplying by the origin rate reaches local, and
    ''' dividing by the destination rate leaves it. A non-positive amount yields 0, and -1 marks an
    ''' exception.
    ''' </summary>
    Private Function Cambio(pOrigen As Integer, pDestino As Integer, pCambioOrigen As Double, pCambioDestino As Double, pMonto As Double) As Double
        Try
            Dim _MontoCambio As Double = 0

            If pMonto > 0 Then
                ' From here on _ParamEmpresa.Moneda_Local is read, so it must already be loaded;
                ' if it is Nothing, the exception path returns -1.
                If pOrigen <> pDestino Then
                    '----------------------------------------        A  LOCAL
                    If pDestino = _ParamEmpresa.Moneda_Local Then

                        ' Foreign to local: 100 units at an origin rate of 20 give 2000.
                        _MontoCambio = pMonto * pCambioOrigen

                        '----------------------------------------    DE LOCAL
                    Else
                        ' When neither side is local, the else branch converts in two recursive
                        ' steps: first to local with the origin rate, then from local with the
                        ' destination rate. For example, 100 at 20 and then at 25 gives 80. Each
                        ' step has local on one side, so the recursion stops after one level.
                        If pOrigen = _ParamEmpresa.Moneda_Local Then
                            ' Local to foreign: 2000 at a destination rate of 25 give 80. A zero
                            ' or negative rate yields 0 instead of a division.
                            If pCambioDestino > 0 Then
                                _MontoCambio = pMonto / pCambioDestino
                            Else
                                _MontoCambio = 0
                            End If
                            '----------------------------------------    A FOREGIN
                        Else
                            '----------------------------------------    1. PASA A LOCAL
                            _MontoCambio = Cambio(pOrigen, _ParamEmpresa.Moneda_Local, pCambioOrigen, pCambioDestino, pMonto)
                            '----------------------------------------    2. DE LOCAL A FOREIGN
                            _MontoCambio = Cambio(_ParamEmpresa.Moneda_Local, pDestino, pCambioOrigen, pCambioDestino, _MontoCambio)

                            '----------------------------------------
                        End If
                        '----------------------------------------
                    End If
                    '----------------------------------------
                End If
            End If
            Return _MontoCambio
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return -1
        End Try
    End Function

End Class
