' Creates, calculates, applies, deletes and lists purchase suggestion headers stored in
' Sugerido_Encabezado. Work is delegated to stored procedures and query objects that run on the
' base manager's _Transaccion connection. Every operation returns a Boolean and leaves its
' explanation in _MsgError; after a successful Insert, _MsgError instead carries the new id. Key
' values come from the record exposed by Col, and procedure arguments are read from the filter
' fields only after ObtenerParametros has run. Calcular, Aplicar, AplicarConNegociacion and Remove
' call EstaAplicado first and refuse to act on a suggestion that is already applied.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES


Partial Public Class TSugerido
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' Current header record. Insert, the procedure calls and Remove take keys and user values from
    ''' it. ListKey fills it through Record_Load, and List, or a ListKey that finds nothing, resets
    ''' it with Initialize.
    ''' </summary>
    Private _Cols As TRegSugeridoEncabezado
    ''' <summary>
    ''' Generation filters passed to Com_Sugerido_Generar. The list fields _SucList, _CasaList and
    ''' _ProvList are sent as TConjuntoString sets and the scalars as TValue. The initializers give
    ''' the values that are sent if nothing changes them before the call.
    ''' </summary>
    Private _Emp_Id As Integer = 0
    Private _CC_Id As Integer = 0
    Private _SucList As String = ""
    Private _ArtRotacion As String = ""
    Private _ArtCat As Integer = 0
    Private _CasaList As String = ""
    Private _ArtSubCat As Integer = 0
    Private _TipoProv As Integer = 0
    Private _Cedi_Id As Integer = 0
    ''' <summary>
    ''' Aplicar sends this receiving CEDI instead of _Cedi_Id whenever _TipoProv is not 1.
    ''' </summary>
    Private _Cedi_Id_Recibe As Integer = 0
    Private _ProvList As String = ""
    Private _CompraConsignacion As Boolean = False
    Private _RedondeoDUM14 As Boolean = False

    Private _SucursalActual As String
    Private _ProveedorActual As String
    Private _DocumentoActual As Integer

    Private _SucDireccion As String
    Private _SucTelefono As String
    Private _SucEmail As String
    Private _ProvEmail As String
    Private _EmpresaNombre As String
    Private _CBTotal As Double
    Private _DescTotal As Double
    Private _PPTotal As Double
    Private _CNTotal As Double
    Private _DtDetalle As DataTable
    Private _TituloHtml As String
    Private _Promedio_Venta As Integer
    Private _Tipo As Integer

    Private _Aduana As String
    Private _Incoterm As String
    Private _Pais As String
    Private _Moneda As String
    Private _Transporte As String


    Private _SugeridoId As Integer
    Private _CCId As Integer

    ''' <summary>
    ''' The base constructor receives the connection that _Transaccion uses here. The header record
    ''' is created at once, so Col is not Nothing right after construction.
    ''' </summary>
    Public Sub New(pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
        _Cols = New TRegSugeridoEncabezado
    End Sub

    ''' <summary>
    ''' Callers set Emp_ID, Sugerido_ID, Usuario_Crea and similar values through Col before they
    ''' call any operation that reads keys.
    ''' </summary>
    Public Property Col As TRegSugeridoEncabezado
        Get
            Return _Cols
        End Get
        Set(value As TRegSugeridoEncabezado)
            _Cols = value
        End Set
    End Property


    ''' <summary>
    ''' Runs the generation procedure and then finds the id it produced. Parameters are added
    ''' without names, so their order is the contract with Com_Sugerido_Generar; inserting or moving
    ''' one shifts every later argument.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim prm As WELVAVEX.AccesoDatos.TStoreProcedure
            ' Runs before any filter field is read into the parameter list.
            ObtenerParametros()

            prm = New WELVAVEX.AccesoDatos.TStoreProcedure(_Transaccion.Conexion)
            prm.SpName = "Com_Sugerido_Generar"
            prm.Param(New WELVAVEX.AccesoDatos.TValue(_Emp_Id))
            prm.Param(New WELVAVEX.AccesoDatos.TValue(_CC_Id))
            prm.Param(New WELVAVEX.AccesoDatos.TConjuntoString(_SucList))
            prm.Param(New WELVAVEX.AccesoDatos.TValue(_ArtRotacion))
            prm.Param(New WELVAVEX.AccesoDatos.TValue(_ArtCat))
            prm.Param(New WELVAVEX.AccesoDatos.TValue(_ArtSubCat))
            prm.Param(New WELVAVEX.AccesoDatos.TConjuntoString(_CasaList))
            prm.Param(New WELVAVEX.AccesoDatos.TValue(_TipoProv))
            prm.Param(New WELVAVEX.AccesoDatos.TValue(_Cedi_Id))
            prm.Param(New WELVAVEX.AccesoDatos.TConjuntoString(_ProvList))
            prm.Param(New WELVAVEX.AccesoDatos.TValue(_CompraConsignacion))
            prm.Param(New WELVAVEX.AccesoDatos.TValue(_RedondeoDUM14))
            prm.Param(New WELVAVEX.AccesoDatos.TValue(_Cols.Parametros))
            prm.Param(New WELVAVEX.AccesoDatos.TValue(_Cols.Usuario_Crea))
            prm.Param(New WELVAVEX.AccesoDatos.TValue(_Cols.Incluye_Pedidos_Esp))
            prm.Param(New WELVAVEX.AccesoDatos.TValue(_Promedio_Venta))
            prm.Param(New WELVAVEX.AccesoDatos.TValue(_Tipo))
            prm.Param(New WELVAVEX.AccesoDatos.TValue(_Cols.Incluye_Demandas))
            prm.Param(New WELVAVEX.AccesoDatos.TValue(_Cols.Bonificacion_Cubre_Cantidad_Sugerida))
            prm.Param(New WELVAVEX.AccesoDatos.TValue(_Cedi_Id_Recibe))

            ' On procedure failure, the procedure's message is returned and no lookup is
            ' attempted.
            If Not prm.Execute Then
                _MsgError = prm.MSG_Error
                Return False
            End If
            ' The procedure's result is not read here. The id is taken as MAX(Sugerido_Id) over
            ' headers with the same company, purchasing centre and creating user, all taken from
            ' _Cols. For example, if that user already had headers 40 and 41 and generation added
            ' 42, the query returns 42.
            Dim qry As WELVAVEX.AccesoDatos.TQuery = New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)

            qry.Selected(New WELVAVEX.AccesoDatos.TMax(New WELVAVEX.AccesoDatos.TField("A", "Sugerido_Id"), "Id"))
            qry.From(New WELVAVEX.AccesoDatos.TFrom("Sugerido_Encabezado", "A", True))

            qry.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_ID))
            qry.Where(New WELVAVEX.AccesoDatos.TField("A", "Centro_Compras"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Centro_Compras))
            qry.Where(New WELVAVEX.AccesoDatos.TField("A", "Sugerido_Usuario_Crea"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Usuario_Crea))

            If qry.Open Then
                ' With no matching rows, MAX still returns one row whose value is NULL. The
                ' IsDBNull test is therefore what detects an empty match, not RowCount alone.
                If qry.RowCount > 0 AndAlso Not IsDBNull(qry.Data.Rows(0).Item("Id")) Then
                    ' Success is reported through the message field: an id of 42 yields "ID:42",
                    ' which the caller has to strip of its prefix to get the number.
                    _MsgError = "ID:" & qry.Data.Rows(0).Item("Id")
                    Return True
                Else
                    ' The procedure ran but no header matched the filter. The message tells the
                    ' caller, which receives MSG_Error and reads an empty one as success.
                    _MsgError = "No se generó el sugerido"
                    Return False
                End If
            Else
                _MsgError = qry.MSG_Error
                Return False
            End If

        Catch ex As Exception
            ' Any exception is logged through Save_Msg and turned into a False result carrying the
            ' exception text.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs Com_Sugerido_Calcular for the suggestion keyed by Col.Emp_ID and Col.Sugerido_ID. The
    ''' user passed is Usuario_Aplica, not Usuario_Crea. No transaction is opened, so the
    ''' procedure's work is not grouped with anything else from this class.
    ''' </summary>
    Public Function Calcular() As Boolean
        Try

            ' Guard shared with Aplicar, AplicarConNegociacion and Remove. It returns before any
            ' procedure runs, with a message asking the user to reload the suggestion.
            If EstaAplicado() Then
                _MsgError = "El sugerido ya fue aplicado, favor volver a cargarlo"
                Return False
            End If


            Dim sp As WELVAVEX.AccesoDatos.TStoreProcedure
            ObtenerParametros()
            sp = New WELVAVEX.AccesoDatos.TStoreProcedure(_Transaccion.Conexion)
            sp.SpName = "Com_Sugerido_Calcular"
            sp.Param(New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_ID))
            sp.Param(New WELVAVEX.AccesoDatos.TValue(_Cols.Sugerido_ID))
            sp.Param(New WELVAVEX.AccesoDatos.TValue(_TipoProv))
            sp.Param(New WELVAVEX.AccesoDatos.TValue(_Cedi_Id))
            sp.Param(New WELVAVEX.AccesoDatos.TConjuntoString(_ProvList))
            sp.Param(New WELVAVEX.AccesoDatos.TValue(_Cols.Usuario_Aplica))

            If Not sp.Execute Then
                _MsgError = sp.MSG_Error
                Return False
            End If
            Return True

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Applies the suggestion, passing the customs, transport and incoterm ids and the delivery
    ''' date supplied by the caller. The creating user goes in the slot where Calcular sends
    ''' Usuario_Aplica.
    ''' </summary>
    Public Function Aplicar(pAduana_Id As Integer, pTrasporte_Id As Integer, pIncoterm_Id As Integer, pFecha_Entrega As Date) As Boolean
        Try

            If EstaAplicado() Then
                _MsgError = "El sugerido ya fue aplicado, favor volver a cargarlo"
                Return False
            End If

            Dim sp As WELVAVEX.AccesoDatos.TStoreProcedure
            ObtenerParametros()
            sp = New WELVAVEX.AccesoDatos.TStoreProcedure(_Transaccion.Conexion)
            sp.SpName = "Com_Sugerido_Aplicar"
            sp.Param(New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_ID))
            sp.Param(New WELVAVEX.AccesoDatos.TValue(_Cols.Sugerido_ID))
            sp.Param(New WELVAVEX.AccesoDatos.TValue(_TipoProv))
            ' Chooses the CEDI argument. With _TipoProv = 1 and _Cedi_Id = 5, the value 5 is sent.
            ' With _TipoProv = 2 and _Cedi_Id_Recibe = 9, the value 9 is sent whatever _Cedi_Id
            ' holds.
            If _TipoProv = 1 Then
                sp.Param(New WELVAVEX.AccesoDatos.TValue(_Cedi_Id))
            Else
                sp.Param(New WELVAVEX.AccesoDatos.TValue(_Cedi_Id_Recibe))
            End If
            sp.Param(New WELVAVEX.AccesoDatos.TValue(_Cols.Usuario_Crea))
            sp.Param(New WELVAVEX.AccesoDatos.TValue(pAduana_Id))
            sp.Param(New WELVAVEX.AccesoDatos.TValue(pTrasporte_Id))
            sp.Param(New WELVAVEX.AccesoDatos.TValue(pIncoterm_Id))
            sp.Param(New WELVAVEX.AccesoDatos.TValue(pFecha_Entrega))
            ' The final argument is always the literal 0 from this method.
            sp.Param(New WELVAVEX.AccesoDatos.TValue(0))

            If Not sp.Execute Then
                _MsgError = sp.MSG_Error
                Return False
            End If
            Return True
        Catch ex As Exception
            ' Logs with the fixed source "Aplicar" rather than ex.Source, unlike the other methods
            ' here.
            Save_Msg(Me, ex.Message, "Aplicar")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Stores the supplier negotiations and applies the suggestion as one unit: either every
    ''' negotiation insert and the apply procedure commit together, or everything is rolled back.
    ''' The EstaAplicado refusal comes before BeginTransaction, so that early return needs no
    ''' rollback.
    ''' </summary>
    Public Function AplicarConNegociacion(pNegociaciones As List(Of TRegSugeridoNegociacionProveedor)) As Boolean
        Dim sp As WELVAVEX.AccesoDatos.TStoreProcedure
        Dim Negociacion As TSugeridoNegociacionProveedor

        Try
            If EstaAplicado() Then
                _MsgError = "El sugerido ya fue aplicado, favor volver a cargarlo"
                Return False
            End If
            _Transaccion.BeginTransaction()


            ' Built on the same connection that holds the open transaction, so its inserts are
            ' undone by the rollbacks below.
            Negociacion = New TSugeridoNegociacionProveedor(_Transaccion.Conexion)

            ' The single Negociacion instance is reused and its Col is replaced on each pass. Every
            ' negotiation is inserted inside the open transaction before the apply procedure runs.
            ' An empty list inserts nothing and still applies.
            For Each neg As TRegSugeridoNegociacionProveedor In pNegociaciones
                Negociacion.Col = neg
                If Not Negociacion.Insert() Then
                    _MsgError = Negociacion.MSG_Error
                    _Transaccion.RollBack()
                    Return False
                End If
            Next
            ' Unlike Aplicar, this procedure receives only the company, the suggestion id and the
            ' creating user.
            sp = New WELVAVEX.AccesoDatos.TStoreProcedure(_Transaccion.Conexion)
            sp.SpName = "Com_Sugerido_Aplicar_Negociacion"
            sp.Param(New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_ID))
            sp.Param(New WELVAVEX.AccesoDatos.TValue(_Cols.Sugerido_ID))
            sp.Param(New WELVAVEX.AccesoDatos.TValue(_Cols.Usuario_Crea))

            If Not sp.Execute Then
                _MsgError = sp.MSG_Error
                _Transaccion.RollBack()
                Return False
            End If
            ' Commit is reached only after every negotiation insert and the procedure have
            ' succeeded.
            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            ' An exception from an insert, the procedure or the commit rolls back everything in
            ' the transaction before it is logged.
            _Transaccion.RollBack()
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean

        Return False
    End Function

    ''' <summary>
    ''' Deletes the suggestion and its dependent rows inside one transaction. Detail rows go first
    ''' through TSugeridoDetalle.Remove, then Sugerido_Costo, Sugerido_Pedido_Especial,
    ''' Sugerido_Demanda and Sugerido_Descuento, and the header last. Every step filters on the same
    ''' Emp_ID and Sugerido_ID taken from _Cols.
    ''' </summary>
    Public Overrides Function Remove() As Boolean


        Try

            If EstaAplicado() Then
                _MsgError = "El sugerido ya fue aplicado, favor volver a cargarlo"
                Return False
            End If

            ' The transaction is opened only after the applied check, so a refused delete leaves
            ' nothing to roll back.
            _Transaccion.BeginTransaction()
            Dim TDSTD As TSugeridoDetalle
            Dim del As WELVAVEX.AccesoDatos.TDelete

            ' The detail remover shares the transaction's connection and receives the same two
            ' keys as the table deletes.
            TDSTD = New TSugeridoDetalle(_Transaccion.Conexion)
            del = New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)


            TDSTD.Col.Emp_ID = _Cols.Emp_ID
            TDSTD.Col.Sugerido_ID = _Cols.Sugerido_ID

            If Not TDSTD.Remove Then
                ' Each failed step is rethrown as an exception carrying its message. This sends
                ' every failure to the single catch, which rolls back all deletes already done.
                Throw New Exception(TDSTD.MSG_Error)
            End If

            ' The same TDelete object is reused for each table, with Clear called before its table
            ' name and filters are set.
            del.Clear()

            del.Table = "Sugerido_Costo"
            del.Where(New WELVAVEX.AccesoDatos.TField("Emp_ID"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_ID))
            del.Where(New WELVAVEX.AccesoDatos.TField("Sugerido_ID"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Sugerido_ID))
            If Not del.Execute Then
                Throw New Exception(del.MSG_Error)
            End If

            del.Clear()
            del.Table = "Sugerido_Pedido_Especial"
            del.Where(New WELVAVEX.AccesoDatos.TField("Emp_ID"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_ID))
            del.Where(New WELVAVEX.AccesoDatos.TField("Sugerido_ID"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Sugerido_ID))
            If Not del.Execute Then
                Throw New Exception(del.MSG_Error)
            End If

            del.Clear()
            del.Table = "Sugerido_Demanda"
            del.Where(New WELVAVEX.AccesoDatos.TField("Emp_ID"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_ID))
            del.Where(New WELVAVEX.AccesoDatos.TField("Sugerido_ID"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Sugerido_ID))
            If Not del.Execute Then
                Throw New Exception(del.MSG_Error)
            End If

            del.Clear()
            del.Table = "Sugerido_Descuento"
            del.Where(New WELVAVEX.AccesoDatos.TField("Emp_ID"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_ID))
            del.Where(New WELVAVEX.AccesoDatos.TField("Sugerido_ID"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Sugerido_ID))
            If Not del.Execute Then
                Throw New Exception(del.MSG_Error)
            End If

            del.Clear()
            del.Table = "Sugerido_Encabezado"
            del.Where(New WELVAVEX.AccesoDatos.TField("Emp_ID"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_ID))
            del.Where(New WELVAVEX.AccesoDatos.TField("Sugerido_ID"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Sugerido_ID))
            If Not del.Execute Then
                Throw New Exception(del.MSG_Error)
            End If

            _Transaccion.Commit()

            Return True
        Catch ex As Exception
            ' The error is logged and stored before RollBack runs.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Loads one header by company and suggestion id. A missing row counts as failure: _Eof becomes
    ''' True, _MsgError is "No hay datos" and Col is reset. A query error returns False and leaves
    ''' _Eof and Col as they were.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Dim qry As WELVAVEX.AccesoDatos.TQuery
        Try
            qry = New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)

            qry.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_ID"))
            qry.Selected(New WELVAVEX.AccesoDatos.TField("A", "Sugerido_ID"))
            qry.Selected(New WELVAVEX.AccesoDatos.TField("A", "Sugerido_Tipo"))
            qry.Selected(New WELVAVEX.AccesoDatos.TField("A", "Centro_Compras"))
            qry.Selected(New WELVAVEX.AccesoDatos.TField("A", "Sugerido_Consignacion"))
            qry.Selected(New WELVAVEX.AccesoDatos.TField("A", "Sugerido_Redondeo_Dum14"))
            qry.Selected(New WELVAVEX.AccesoDatos.TField("A", "Sugerido_Total"))
            qry.Selected(New WELVAVEX.AccesoDatos.TField("A", "Sugerido_Lineas"))
            qry.Selected(New WELVAVEX.AccesoDatos.TField("A", "Sugerido_Estado"))
            qry.Selected(New WELVAVEX.AccesoDatos.TField("A", "Sugerido_Parametros"))
            qry.Selected(New WELVAVEX.AccesoDatos.TField("A", "Sugerido_Usuario_Crea"))
            qry.Selected(New WELVAVEX.AccesoDatos.TField("A", "Sugerido_Fecha_Crea"))
            qry.Selected(New WELVAVEX.AccesoDatos.TField("A", "Sugerido_Fecha_Aplica"))
            qry.Selected(New WELVAVEX.AccesoDatos.TField("A", "Sugerido_Usuario_Aplica"))
            qry.Selected(New WELVAVEX.AccesoDatos.TField("A", "Sugerido_Fecha_Anula"))
            qry.Selected(New WELVAVEX.AccesoDatos.TField("A", "Sugerido_Usuario_Anula"))
            qry.Selected(New WELVAVEX.AccesoDatos.TField("A", "Sugerido_Recibe_CEDI"))
            qry.Selected(New WELVAVEX.AccesoDatos.TField("A", "Sugerido_Tipo_PVD"))
            qry.Selected(New WELVAVEX.AccesoDatos.TField("A", "Sugerido_Incluye_Demanda"))
            qry.From(New WELVAVEX.AccesoDatos.TFrom("sugerido_encabezado", "A", True))
            qry.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_ID"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_ID))
            qry.Where(New WELVAVEX.AccesoDatos.TField("A", "Sugerido_ID"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Sugerido_ID))


            If qry.Open Then
                If qry.RowCount > 0 Then
                    _Eof = False
                    ' Clear runs before the new table is added to _Data, and Record_Load runs only
                    ' after the table is in place.
                    Clear()
                    _Data.Tables.Add(qry.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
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
    ''' Fills _Data with headers for a browse list. Unlike ListKey, an empty result still returns
    ''' True, with _Eof set True, and Col is always reset so no header stays current.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean
        Dim qry As WELVAVEX.AccesoDatos.TQuery
        Try
            ' Maps state codes to labels in a column named Estado. CA, AP, AN and EN get their own
            ' labels, and the TCase is built with "GENERADO" as its remaining value.
            Dim c1 As TCase = New TCase(New TField("A", "Sugerido_Estado"), New TValue("GENERADO"), "Estado")
            c1.AddWhen(New TValue("CA"), New TValue("CALCULADO"))
            c1.AddWhen(New TValue("AP"), New TValue("APLICADO"))
            c1.AddWhen(New TValue("AN"), New TValue("ANULADO"))
            c1.AddWhen(New TValue("EN"), New TValue("ENVIADO"))

            qry = New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            qry.Selected(New WELVAVEX.AccesoDatos.TField("A", "Sugerido_ID", "Sugerido"))
            qry.Selected(New WELVAVEX.AccesoDatos.TDateTOString(New WELVAVEX.AccesoDatos.TField("A", "Sugerido_Fecha_Crea"), WELVAVEX.AccesoDatos.FormatoFechas.ddMMYYYY, "Fecha"))
            qry.Selected(c1)

            qry.From(New WELVAVEX.AccesoDatos.TFrom("Sugerido_Encabezado", "A", True))
            qry.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_ID"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TValue(Param.Empresa))
            qry.Where(New WELVAVEX.AccesoDatos.TField("A", "Centro_Compras"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TValue(Param.CentroCompra))
            ' Both date bounds are inclusive, so headers created exactly on FechaDesde or
            ' FechaHasta are listed.
            qry.Where(New WELVAVEX.AccesoDatos.TField("A", "Sugerido_Fecha_Crea"), WELVAVEX.AccesoDatos.OperadoresFiltros.MayorOIgual, New WELVAVEX.AccesoDatos.TValue(Param.FechaDesde))
            qry.Where(New WELVAVEX.AccesoDatos.TField("A", "Sugerido_Fecha_Crea"), WELVAVEX.AccesoDatos.OperadoresFiltros.MenorOIgual, New WELVAVEX.AccesoDatos.TValue(Param.FechaHasta))
            ' "TO" turns off the state filter. For example, Estado "AP" adds an equality filter on
            ' Sugerido_Estado, while "TO" lists every state.
            If Param.Estado <> "TO" Then
                qry.Where(New WELVAVEX.AccesoDatos.TField("A", "Sugerido_Estado"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TValue(Param.Estado))
            End If

            If qry.Open Then
                _Eof = qry.RowCount <= 0
                Clear()
                _Data.Tables.Add(qry.Data)
                ' The message is cleared on success, so an empty message after List means the
                ' query ran, even with zero rows.
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                _MsgError = qry.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

End Class
