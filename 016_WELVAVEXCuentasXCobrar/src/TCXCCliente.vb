' Keeps accounts-receivable client rows in the cxc_Clientes table in step with a client record of
' another model, and reads client data from either cxc_Clientes or the Cliente table into one
' common shape. Insert and Modify copy fields from Col_ClienteCOM into cxc_Clientes through the
' connection of the transaction given to the constructor. Insert first takes a per-company number
' from the cxc_Contadores counter, and advances that counter only after the row is written. The
' List and ListKey families query through the inherited _Transaccion and put results in the
' inherited _Data; the ListKey variants then fill Col through Record_Load. Each method returns a
' Boolean and leaves the reason for a False in _MsgError.
Imports WELVAVEX.ACCESODATOS
Imports WELVAVEX.AccesoTablas
Public Class TCXCCliente
    Inherits TManagerTable

    ''' <summary>
    ''' Destination of Record_Load and the source of the lookup keys for the ListKey methods. Insert
    ''' also writes the generated client number into it.
    ''' </summary>
    Private _Cols As New TRegCxCCliente
    ''' <summary>
    ''' Source of every client value that Insert and Modify write. The caller fills it before
    ''' calling either method.
    ''' </summary>
    Private _Cols_ClienteCOM As New TRegCliente
    
    ''' <summary>
    ''' Key of this class's row in cxc_Contadores. The counter is stored per company under this
    ''' name.
    ''' </summary>
    Private Const NombreCliente As String = "CxC_Clientes"

    ''' <summary>
    ''' Transaction whose connection Insert, Modify and the counter helpers use. Only the
    ''' two-argument constructor assigns it.
    ''' </summary>
    Private _Transaccion_FAS As TTransaction

    ''' <summary>
    ''' Leaves _Transaccion_FAS as Nothing. Insert and Modify then fail inside their Try blocks and
    ''' return False, so use this constructor only for the read methods.
    ''' </summary>
    Public Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)

    End Sub
    ''' <summary>
    ''' Use this constructor when Insert or Modify will be called. The FAS transaction supplies the
    ''' connection for the writes and for the counter reads and updates.
    ''' </summary>
    Public Sub New(pConexion As Acceso_Generico, pTransaccion_FAS As TTransaction)
        MyBase.New(pConexion)
        _Transaccion_FAS = pTransaccion_FAS
    End Sub

    ''' <summary>
    ''' Set Numero and Empresa (ListKey, ListKey_SAP) or Id and Empresa (ListKey_ClientexID) here
    ''' before calling a lookup. After a successful lookup, read the loaded client here.
    ''' </summary>
    Public Property Col() As TRegCxCCliente
        Get
            Return _Cols
        End Get
        Set(ByVal Value As TRegCxCCliente)
            _Cols = Value
        End Set
    End Property

    ''' <summary>
    ''' Client record that Insert and Modify map column by column into cxc_Clientes.
    ''' </summary>
    Public Property Col_ClienteCOM() As WELVAVEX.AccesoTablas.TRegCliente
        Get
            Return _Cols_ClienteCOM
        End Get
        Set(ByVal Value As WELVAVEX.AccesoTablas.TRegCliente)
            _Cols_ClienteCOM = Value
        End Set
    End Property

    Public Overrides Function Remove() As Boolean

    End Function

    ''' <summary>
    ''' Numbers and inserts a new cxc_Clientes row for the company in Cadena_Id. If no number can be
    ''' obtained, execution leaves the If without a Return, so the function yields Boolean's default
    ''' False, and _MsgError holds the counter error.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim pId As Integer = 0

            If Obtener_Siguiente_Id(_Cols_ClienteCOM.Cadena_Id, pId) Then
                ' The client number is the company id followed by the counter padded to seven
                ' digits. With Cadena_Id 3 and counter 42 the result is "30000042". The same text
                ' is stored in Numero below.
                _Cols.NUmero = _Cols_ClienteCOM.Cadena_Id.ToString & Format(pId, "0000000")

                Dim pSql As New TInsert(_Transaccion_FAS.Conexion)

                pSql.Table = "cxc_Clientes"

                pSql.Into("Empresa", New WELVAVEX.AccesoDatos.TValue(_Cols_ClienteCOM.Cadena_Id))
                pSql.Into("Numero", New WELVAVEX.AccesoDatos.TValue(_Cols.Numero))
                pSql.Into("Nombre", New WELVAVEX.AccesoDatos.TValue(_Cols_ClienteCOM.Nombre))
                pSql.Into("Cedula", New WELVAVEX.AccesoDatos.TValue(_Cols_ClienteCOM.Cedula))
                ' Several columns are not taken from the client record. Juridico False, Nacional
                ' True, Zona and Categoria 1, Dia_Tramite and Dia_Cobro "1", zeroed interest and
                ' balance fields, and Moneda 1 are fixed defaults. Pais, DirEstado and Ciudad are
                ' empty strings.
                pSql.Into("Fecha_Ingreso", New WELVAVEX.AccesoDatos.TValue(Now))

                pSql.Into("Contacto", New WELVAVEX.AccesoDatos.TValue(_Cols_ClienteCOM.Contacto))
                pSql.Into("Juridico", New WELVAVEX.AccesoDatos.TValue(False))
                pSql.Into("Nacional", New WELVAVEX.AccesoDatos.TValue(True))

                pSql.Into("Telefono1", New WELVAVEX.AccesoDatos.TValue(_Cols_ClienteCOM.Telefono))
                pSql.Into("Fax", New WELVAVEX.AccesoDatos.TValue(_Cols_ClienteCOM.Fax))
                pSql.Into("Direccion", New WELVAVEX.AccesoDatos.TValue(_Cols_ClienteCOM.Direccion))
                pSql.Into("Pais", New WELVAVEX.AccesoDatos.TValue(""))

                pSql.Into("DirEstado", New WELVAVEX.AccesoDatos.TValue(""))
                pSql.Into("Ciudad", New WELVAVEX.AccesoDatos.TValue(""))
                pSql.Into("Apartado", New WELVAVEX.AccesoDatos.TValue(_Cols_ClienteCOM.Apdo))

                pSql.Into("Zona", New WELVAVEX.AccesoDatos.TValue(1))
                pSql.Into("Categoria", New WELVAVEX.AccesoDatos.TValue(1))
                pSql.Into("Vendedor", New WELVAVEX.AccesoDatos.TValue(_Cols_ClienteCOM.Vendedor_Default))

                pSql.Into("Cobrador", New WELVAVEX.AccesoDatos.TValue(_Cols_ClienteCOM.Cobrador_Default))
                pSql.Into("SoloEfectivo", New WELVAVEX.AccesoDatos.TValue(_Cols_ClienteCOM.Solo_Efectivo))
                pSql.Into("Dia_Tramite", New WELVAVEX.AccesoDatos.TValue("1"))

                pSql.Into("Dia_Cobro", New WELVAVEX.AccesoDatos.TValue("1"))
                pSql.Into("TipoPlazo", New WELVAVEX.AccesoDatos.TValue(1))
                pSql.Into("Plazo", New WELVAVEX.AccesoDatos.TValue(_Cols_ClienteCOM.Plazo))

                pSql.Into("Interes_Mora", New WELVAVEX.AccesoDatos.TValue(0.0))
                pSql.Into("Dias_Gracia", New WELVAVEX.AccesoDatos.TValue(0))
                pSql.Into("Limite_Credito", New WELVAVEX.AccesoDatos.TValue(_Cols_ClienteCOM.Credito_Limite))

                pSql.Into("Saldo_Acreedor", New WELVAVEX.AccesoDatos.TValue(0))
                pSql.Into("Porc_capital", New WELVAVEX.AccesoDatos.TValue(0))
                pSql.Into("Porc_Dsc", New WELVAVEX.AccesoDatos.TValue(0))

                pSql.Into("Cadena", New WELVAVEX.AccesoDatos.TValue(0))
                pSql.Into("Tipo_Precio", New WELVAVEX.AccesoDatos.TValue(_Cols_ClienteCOM.Precio))
                pSql.Into("Descuento_Ventas", New WELVAVEX.AccesoDatos.TValue(_Cols_ClienteCOM.Descuento))

                pSql.Into("Exento", New WELVAVEX.AccesoDatos.TValue(0))
                pSql.Into("Moneda", New WELVAVEX.AccesoDatos.TValue(1))

                pSql.Into("TelCelular", New WELVAVEX.AccesoDatos.TValue(_Cols_ClienteCOM.Celular))
                pSql.Into("Email", New WELVAVEX.AccesoDatos.TValue(_Cols_ClienteCOM.Email))
                ' Telefono feeds three columns (Telefono1, TelResidencia, Telefono), and Nombre
                ' also fills Nombre_Corto. Modify uses the same mapping.
                pSql.Into("TelResidencia", New WELVAVEX.AccesoDatos.TValue(_Cols_ClienteCOM.Telefono))
                pSql.Into("AplicaDiaPrimero", New WELVAVEX.AccesoDatos.TValue(_Cols_ClienteCOM.Aplica_Dia_Primero))
                pSql.Into("Telefono", New WELVAVEX.AccesoDatos.TValue(_Cols_ClienteCOM.Telefono))
                pSql.Into("Nombre_Corto", New WELVAVEX.AccesoDatos.TValue(_Cols_ClienteCOM.Nombre))
                pSql.Into("Tipo_Cliente", New WELVAVEX.AccesoDatos.TValue(_Cols_ClienteCOM.Tipo_Id))
                pSql.Into("InicioDiaPrimero", New WELVAVEX.AccesoDatos.TValue(_Cols_ClienteCOM.Inicio_Dia_Primero))
                pSql.Into("Vencidas", New WELVAVEX.AccesoDatos.TValue(False))
                pSql.Into("Fecha_Actualizacion", New WELVAVEX.AccesoDatos.TValue(Now))
                ' The counter moves forward only after the row is written, so a failed insert
                ' leaves the same number for the next attempt. The stored value becomes pId + 1,
                ' the next number to hand out.
                If pSql.Execute Then
                    Actualizar_Siguiente_Id(_Cols_ClienteCOM.Cadena_Id, pId)
                    Return True
                Else
                    _MsgError = pSql.MSG_Error
                    Return False
                End If
            End If
        Catch ex As Exception
            ' Any exception, including a Nothing _Transaccion_FAS or _Cols_ClienteCOM, ends here
            ' with the message kept and False returned.
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rewrites every non-key column that Insert sets, from Col_ClienteCOM, on the row matched by
    ''' number and company. Execute's result is returned as-is, so this code does not check how many
    ''' rows matched.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim pSql As New TUpdate(_Transaccion_FAS.Conexion)
            pSql.Table = "cxc_Clientes"

            pSql.SetValue("Nombre", New WELVAVEX.AccesoDatos.TValue(_Cols_ClienteCOM.Nombre))
            pSql.SetValue("Cedula", New WELVAVEX.AccesoDatos.TValue(_Cols_ClienteCOM.Cedula))
            ' Fecha_Ingreso and Fecha_Actualizacion both receive the current time on every Modify.
            pSql.SetValue("Fecha_Ingreso", New WELVAVEX.AccesoDatos.TValue(Now))

            pSql.SetValue("Contacto", New WELVAVEX.AccesoDatos.TValue(_Cols_ClienteCOM.Contacto))
            pSql.SetValue("Juridico", New WELVAVEX.AccesoDatos.TValue(False))

            pSql.SetValue("Nacional", New WELVAVEX.AccesoDatos.TValue(True))

            pSql.SetValue("Telefono1", New WELVAVEX.AccesoDatos.TValue(_Cols_ClienteCOM.Telefono))
            pSql.SetValue("Fax", New WELVAVEX.AccesoDatos.TValue(_Cols_ClienteCOM.Fax))
            pSql.SetValue("Direccion", New WELVAVEX.AccesoDatos.TValue(_Cols_ClienteCOM.Direccion))
            pSql.SetValue("Pais", New WELVAVEX.AccesoDatos.TValue(""))

            pSql.SetValue("DirEstado", New WELVAVEX.AccesoDatos.TValue(""))
            pSql.SetValue("Ciudad", New WELVAVEX.AccesoDatos.TValue(""))
            pSql.SetValue("Apartado", New WELVAVEX.AccesoDatos.TValue(_Cols_ClienteCOM.Apdo))

            pSql.SetValue("Zona", New WELVAVEX.AccesoDatos.TValue(1))
            pSql.SetValue("Categoria", New WELVAVEX.AccesoDatos.TValue(1))
            pSql.SetValue("Vendedor", New WELVAVEX.AccesoDatos.TValue(_Cols_ClienteCOM.Vendedor_Default))

            pSql.SetValue("Cobrador", New WELVAVEX.AccesoDatos.TValue(_Cols_ClienteCOM.Cobrador_Default))
            pSql.SetValue("SoloEfectivo", New WELVAVEX.AccesoDatos.TValue(_Cols_ClienteCOM.Solo_Efectivo))
            pSql.SetValue("Dia_Tramite", New WELVAVEX.AccesoDatos.TValue("1"))

            pSql.SetValue("Dia_Cobro", New WELVAVEX.AccesoDatos.TValue("1"))
            pSql.SetValue("TipoPlazo", New WELVAVEX.AccesoDatos.TValue(1))
            pSql.SetValue("Plazo", New WELVAVEX.AccesoDatos.TValue(_Cols_ClienteCOM.Plazo))

            pSql.SetValue("Interes_Mora", New WELVAVEX.AccesoDatos.TValue(0.0))
            pSql.SetValue("Dias_Gracia", New WELVAVEX.AccesoDatos.TValue(0))
            pSql.SetValue("Limite_Credito", New WELVAVEX.AccesoDatos.TValue(_Cols_ClienteCOM.Credito_Limite))

            pSql.SetValue("Saldo_Acreedor", New WELVAVEX.AccesoDatos.TValue(0))
            pSql.SetValue("Porc_capital", New WELVAVEX.AccesoDatos.TValue(0))
            pSql.SetValue("Porc_Dsc", New WELVAVEX.AccesoDatos.TValue(0))

            pSql.SetValue("Cadena", New WELVAVEX.AccesoDatos.TValue(0))
            pSql.SetValue("Tipo_Precio", New WELVAVEX.AccesoDatos.TValue(_Cols_ClienteCOM.Precio))
            pSql.SetValue("Descuento_Ventas", New WELVAVEX.AccesoDatos.TValue(_Cols_ClienteCOM.Descuento))

            pSql.SetValue("Exento", New WELVAVEX.AccesoDatos.TValue(0))
            pSql.SetValue("Moneda", New WELVAVEX.AccesoDatos.TValue(1))

            pSql.SetValue("TelCelular", New WELVAVEX.AccesoDatos.TValue(_Cols_ClienteCOM.Celular))
            pSql.SetValue("Email", New WELVAVEX.AccesoDatos.TValue(_Cols_ClienteCOM.Email))
            pSql.SetValue("TelResidencia", New WELVAVEX.AccesoDatos.TValue(_Cols_ClienteCOM.Telefono))
            pSql.SetValue("AplicaDiaPrimero", New WELVAVEX.AccesoDatos.TValue(_Cols_ClienteCOM.Aplica_Dia_Primero))
            pSql.SetValue("Telefono", New WELVAVEX.AccesoDatos.TValue(_Cols_ClienteCOM.Telefono))
            pSql.SetValue("Nombre_Corto", New WELVAVEX.AccesoDatos.TValue(_Cols_ClienteCOM.Nombre))
            pSql.SetValue("Tipo_Cliente", New WELVAVEX.AccesoDatos.TValue(_Cols_ClienteCOM.Tipo_Id))
            pSql.SetValue("InicioDiaPrimero", New WELVAVEX.AccesoDatos.TValue(_Cols_ClienteCOM.Inicio_Dia_Primero))
            pSql.SetValue("Vencidas", New WELVAVEX.AccesoDatos.TValue(False))
            pSql.SetValue("Fecha_Actualizacion", New WELVAVEX.AccesoDatos.TValue(Now))

            ' The row is found by Numero equal to the client record's Cliente_Id, not by
            ' _Cols.NUmero, together with Empresa equal to Cadena_Id.
            pSql.Where(New TField("Numero"), OperadoresFiltros.Igual, New TValue(_Cols_ClienteCOM.Cliente_Id))
            pSql.Where(New TField("Empresa"), OperadoresFiltros.Igual, New TValue(_Cols_ClienteCOM.Cadena_Id))
            If pSql.Execute Then
                Return True
            Else
                _MsgError = pSql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fills _Data with Empresa, Numero (as Id) and Nombre for one company's clients in
    ''' cxc_Clientes. It does not load a single record: _Cols is reset, and _Eof marks an empty
    ''' result.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim pSql As New TQuery(_Transaccion.Conexion)
            pSql.Selected(New TField("A", "Empresa"))
            pSql.Selected(New TField("A", "Numero", "Id"))
            pSql.Selected(New TField("A", "Nombre"))


            pSql.From(New TFrom("cxc_Clientes", "A", True))

            pSql.Where(New TField("A", "Empresa"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

            If Param.TipoFiltro = TParam.Nombre Then
                ' When filtering by name, the Parecido comparison runs on the concatenation of
                ' Nombre and Numero. A search text can therefore match either the name or the
                ' client number.
                pSql.Where(New TField("A", "Nombre + A.Numero"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If

            ' On a successful open, Clear runs before the new table is added, so _Data.Tables(0)
            ' is always this result. An empty result still returns True, with _Eof set.
            If pSql.Open Then
                _Eof = pSql.RowCount <= 0
                Clear()
                _Data.Tables.Add(pSql.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                _MsgError = pSql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same listing as List, read from the Cliente table instead of cxc_Clientes. Its columns are
    ''' aliased to Empresa, Id and Nombre so callers can read both results the same way.
    ''' </summary>
    Public Function List_SAP(ByVal Param As ParamFilter) As Boolean
        Try
            Dim pSql As New TQuery(_Transaccion.Conexion)
            ' Cadena_id maps to Empresa and Codigo_Interfaz maps to Id, which lines these columns
            ' up with the cxc_Clientes listing.
            pSql.Selected(New TField("A", "Cadena_id", "Empresa"))
            pSql.Selected(New TField("A", "Codigo_Interfaz", "Id"))
            pSql.Selected(New TField("A", "Cliente_Nombre", "Nombre"))


            pSql.From(New TFrom("Cliente", "A", True))

            pSql.Where(New TField("A", "Cadena_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

            If Param.TipoFiltro = TParam.Nombre Then
                ' Same name-or-code match as in List, built from Cliente_Nombre and
                ' Codigo_Interfaz.
                pSql.Where(New TField("A", "Cliente_Nombre + A.Codigo_Interfaz"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If

            If pSql.Open Then
                _Eof = pSql.RowCount <= 0
                Clear()
                _Data.Tables.Add(pSql.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                _MsgError = pSql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Loads one cxc_Clientes row, keyed by _Cols.NUmero and _Cols.Empresa, into _Data and then
    ''' into _Cols. It returns False both when no row matches and when the query fails. _Eof and
    ''' _MsgError tell those two cases apart.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim pSql As New TQuery(_Transaccion.Conexion)
            pSql.Selected(New TField("A", "ID"))
            pSql.Selected(New TField("A", "Empresa"))
            pSql.Selected(New TField("A", "Numero"))
            pSql.Selected(New TField("A", "Nombre"))

            pSql.Selected(New TField("A", "Cedula"))
            pSql.Selected(New TField("A", "Telefono1"))
            pSql.Selected(New TField("A", "Fax"))

            pSql.Selected(New TField("A", "Cobrador"))
            pSql.Selected(New TField("A", "Plazo"))
            pSql.Selected(New TField("A", "Limite_Credito"))

            pSql.Selected(New TField("A", "Saldo_Acreedor"))
            pSql.Selected(New TField("A", "Porc_Dsc"))
            pSql.Selected(New TField("A", "Dias_ProntoPago"))

            pSql.Selected(New TField("A", "Cuenta_Mora"))
            pSql.Selected(New TField("A", "Moneda"))

            pSql.From(New TFrom("cxc_Clientes", "A", True))

            ' The keys come from _Cols, so the caller must set them through Col before this call.
            pSql.Where(New TField("A", "Numero"), OperadoresFiltros.Igual, New TValue(_Cols.NUmero))
            pSql.Where(New TField("A", "Empresa"), OperadoresFiltros.Igual, New TValue(_Cols.Empresa))

            If pSql.Open Then
                ' Record_Load reads row 0, so it is called only after RowCount confirms a row
                ' exists. A miss resets _Cols so stale client data is not left behind.
                If pSql.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(pSql.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                ' Query failures are also sent to Save_Msg here, which the List methods do not do.
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, pSql.MSG_Error)
                _MsgError = pSql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Cliente-table counterpart of ListKey. Every column is aliased to the name Record_Load
    ''' expects, so the same loader fills _Cols from either source.
    ''' </summary>
    Public Function ListKey_SAP() As Boolean
        Try
            Dim pSql As New TQuery(_Transaccion.Conexion)
            pSql.Selected(New TField("A", "Cliente_id", "ID"))
            pSql.Selected(New TField("A", "Cadena_id", "Empresa"))
            pSql.Selected(New TField("A", "Codigo_Interfaz", "Numero"))
            pSql.Selected(New TField("A", "Cliente_Nombre", "Nombre"))

            pSql.Selected(New TField("A", "Cliente_Cedula", "Cedula"))
            pSql.Selected(New TField("A", "Cliente_Telefono", "Telefono1"))
            pSql.Selected(New TField("A", "Cliente_Fax", "Fax"))

            pSql.Selected(New TField("A", "Cliente_Cobrador_Default", "Cobrador"))
            pSql.Selected(New TField("A", "Cliente_Plazo", "Plazo"))
            pSql.Selected(New TField("A", "Cliente_Credito_Limite", "Limite_Credito"))

            pSql.Selected(New TField("A", "Cliente_Credito_Saldo", "Saldo_Acreedor"))
            ' Cliente has no columns for these fields here, so they come back as constants: 0 for
            ' Porc_Dsc and Dias_ProntoPago, and -1 for Cuenta_Mora.
            pSql.Selected(New TValue(0, "Porc_Dsc"))
            pSql.Selected(New TValue(0, "Dias_ProntoPago"))

            pSql.Selected(New TValue(-1, "Cuenta_Mora"))
            pSql.Selected(New TField("B", "Moneda_id", "Moneda"))

            pSql.From(New TFrom("Cliente", "A", True))
            ' Moneda is listed as a second source and joined through the Emp_id condition below.
            ' Its alias B supplies the currency column.
            pSql.From(New TFrom("Moneda", "B", True))

            pSql.Where(New TField("A", "Codigo_Interfaz"), OperadoresFiltros.Igual, New TValue(_Cols.NUmero))
            pSql.Where(New TField("A", "Cadena_id"), OperadoresFiltros.Igual, New TValue(_Cols.Empresa))


            pSql.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("B", "Emp_id"))

            ' Only the Moneda row flagged as local currency is kept. If several such rows share an
            ' Emp_id, several rows come back, and Record_Load uses the first.
            pSql.Where(New TField("B", "Moneda_Local"), OperadoresFiltros.Igual, New TValue(1))

            If pSql.Open Then
                If pSql.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(pSql.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, pSql.MSG_Error)
                _MsgError = pSql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Asks the CXC_SigContador_LDCOM stored procedure for a counter value for a company and key,
    ''' using the transaction passed in rather than the field. It returns -1 on any failure, so
    ''' callers must treat -1 as an error.
    ''' </summary>
    Public Function Contador_Cadena_Sig(pCadena_Id As Integer, pLlave As String, pTransaccionFAS As TTransaction) As Integer
        Try
            Dim pExiste As Boolean = False

            Dim pSql As New TStoreProcedure(pTransaccionFAS.Conexion)

            pSql.ResultData = True
            pSql.SpName = "CXC_SigContador_LDCOM"

            pSql.Param(New TValue(pCadena_Id), TTipoParamSP.Input)
            pSql.Param(New TValue(pLlave), TTipoParamSP.Input)

            If (pSql.Execute()) Then
                ' The result is read from the Valor column of the first returned row. If the
                ' procedure returns no rows, this line throws and the method returns -1.
                Return pSql.Data.Rows(0)("Valor")
            Else
                ' A failed execution is turned into an exception so that it shares the Catch path:
                ' log, keep the message, return -1.
                Throw New Exception(pSql.MSG_Error)
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Works like ListKey, but matches on the row's ID column instead of Numero, using _Cols.Id and
    ''' _Cols.Empresa. Its Save_Msg calls pass the method name as the source.
    ''' </summary>
    Public Function ListKey_ClientexID() As Boolean
        Try
            Dim pSql As New TQuery(_Transaccion.Conexion)
            pSql.Selected(New TField("A", "ID"))
            pSql.Selected(New TField("A", "Empresa"))
            pSql.Selected(New TField("A", "Numero"))
            pSql.Selected(New TField("A", "Nombre"))

            pSql.Selected(New TField("A", "Cedula"))
            pSql.Selected(New TField("A", "Telefono1"))
            pSql.Selected(New TField("A", "Fax"))

            pSql.Selected(New TField("A", "Cobrador"))
            pSql.Selected(New TField("A", "Plazo"))
            pSql.Selected(New TField("A", "Limite_Credito"))

            pSql.Selected(New TField("A", "Saldo_Acreedor"))
            pSql.Selected(New TField("A", "Porc_Dsc"))
            pSql.Selected(New TField("A", "Dias_ProntoPago"))

            pSql.Selected(New TField("A", "Cuenta_Mora"))
            pSql.Selected(New TField("A", "Moneda"))

            pSql.From(New TFrom("cxc_Clientes", "A", True))

            pSql.Where(New TField("A", "ID"), OperadoresFiltros.Igual, New TValue(_Cols.Id))
            pSql.Where(New TField("A", "Empresa"), OperadoresFiltros.Igual, New TValue(_Cols.Empresa))

            If pSql.Open Then
                If pSql.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(pSql.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, pSql.MSG_Error, "ListKey_ClientexID")
                _MsgError = pSql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "ListKey_ClientexID")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fills _Cols from the first row of _Data.Tables(0). The callers have just cleared _Data,
    ''' added a result with at least one row, and selected every column name read here. A query
    ''' feeding this method must return all fifteen names, either directly or as aliases.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        ' Resetting first keeps any _Cols property not assigned below at its initial value, not at
        ' a value from an earlier client.
        _Cols.Initialize()

        Dim pRow As DataRow
        pRow = _Data.Tables(0).Rows(0)

        _Cols.Id = pRow("ID")
        _Cols.Empresa = pRow("Empresa")
        _Cols.NUmero = pRow("Numero")
        _Cols.Nombre = pRow("Nombre")

        _Cols.Cedula = pRow("Cedula")
        _Cols.Telefono1 = pRow("Telefono1")
        _Cols.Fax = pRow("Fax")

        _Cols.Cobrador = pRow("Cobrador")
        _Cols.Plazo = pRow("Plazo")
        _Cols.Limite_CrEdito = pRow("Limite_Credito")

        _Cols.Saldo_Acreedor = pRow("Saldo_Acreedor")
        _Cols.Porc_Dsc = pRow("Porc_Dsc")
        _Cols.Dias_Pronto_Pago = pRow("Dias_ProntoPago")

        _Cols.Cuenta_Mora = pRow("Cuenta_Mora")
        _Cols.Moneda = pRow("Moneda")

        pRow = Nothing
    End Sub

    ''' <summary>
    ''' Returns the constant 1. New client numbers come from the cxc_Contadores counter in Insert,
    ''' not from this method.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function

#Region "Consecutivo de Requisiciones"
    ''' <summary>
    ''' Reads the next client number for a company from cxc_Contadores into pId. If the company has
    ''' no counter row yet, it creates one with value 1 and reads again. The first client of a new
    ''' company therefore gets 1.
    ''' </summary>
    Private Function Obtener_Siguiente_Id(ByVal pCadena_Id As Integer, ByRef pId As Integer) As Boolean
        Try
            Dim pSql As New TQuery(_Transaccion_FAS.Conexion)
            pSql.Selected(New TField("Value"))
            pSql.From(New TFrom("cxc_Contadores", True))
            pSql.Where(New TField("Empresa"), OperadoresFiltros.Igual, New TValue(pCadena_Id))
            pSql.Where(New TField("Nombre"), OperadoresFiltros.Igual, New TValue(NombreCliente))
            If pSql.Open Then
                If pSql.RowCount > 0 Then
                    ' The stored Value is the number to use now. Insert uses it unchanged, then
                    ' stores Value + 1.
                    pId = pSql.Data.Rows(0)("Value")
                    Return True
                Else
                    If Insertar_Contador(pCadena_Id, NombreCliente) Then
                        ' The recursive call runs after the insert succeeds, so it finds the new
                        ' row and returns through the RowCount > 0 branch.
                        Return Obtener_Siguiente_Id(pCadena_Id, pId)
                    Else
                        Return False
                    End If
                End If
            Else
                _MsgError = pSql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Creates a company's counter row under the given key, starting at Value 1, and stamps the
    ''' current time. Obtener_Siguiente_Id passes NombreCliente as the key, which is the same key
    ''' Actualizar_Siguiente_Id later updates.
    ''' </summary>
    Private Function Insertar_Contador(ByVal pCadena_Id As Integer, ByVal pLlave As String) As Boolean
        Try
            Dim pSql As New TInsert(_Transaccion_FAS.Conexion)
            pSql.Table = "cxc_Contadores "
            pSql.Into("Empresa", New TValue(pCadena_Id))
            pSql.Into("Nombre", New TValue(pLlave))
            pSql.Into("Value", New TValue(1))
            pSql.Into("Fecha_Actualizacion", New TValue(Now))

            If pSql.Execute Then
                Return True
            Else
                _MsgError = pSql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Stores pValorActual + 1 as the company's counter, under the NombreCliente key. The new value
    ''' comes from the number read earlier, not from an increment inside the database.
    ''' </summary>
    Private Function Actualizar_Siguiente_Id(ByVal pCadena_Id As Integer, ByVal pValorActual As Integer) As Boolean
        Try
            Dim pSql As New TUpdate(_Transaccion_FAS.Conexion)
            pSql.Table = "cxc_Contadores"
            ' For example, after client 42 is inserted, the stored counter becomes 43, and the
            ' next Insert for the same company reads 43.
            pSql.SetValue("Value", New TValue(pValorActual + 1))
            pSql.Where(New TField("Empresa"), OperadoresFiltros.Igual, New TValue(pCadena_Id))
            pSql.Where(New TField("Nombre"), OperadoresFiltros.Igual, New TValue(NombreCliente))
            If pSql.Execute Then
                Return True
            Else
                _MsgError = pSql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
#End Region

End Class
