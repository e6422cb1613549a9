' Loads, lists, creates, updates and deletes customer rows of the Cliente table for one company
' (Emp_Id). Each statement is built with the TQuery, TInsert, TUpdate, TDelete and TStoreProcedure
' helpers over the connection of the inherited transaction. The single-record readers (ListKey,
' ListKey_Identificacion, ListKeyMayoreo, ListFrecuenteKey) put their result into the inherited
' _Data set and then call Record_Load. Record_Load copies the first row into the shared _Cols
' record and runs extra card and wallet lookups. Insert, Modify, Remove, ModifyCedula,
' ExisteCodigoInterfaz and ClienteXIdentificacion take their keys and values from _Cols, so
' callers fill or load Col before calling them. The list methods either leave a grid table in
' _Data with Col reset, or return a List of TRegCliente built from the rows.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.BITACORASQL
Imports Welvavex.Parametros
Imports WELVAVEX.MENSAJES


''' <summary>
''' Customer table manager: one instance carries one current customer in Col plus the last query
''' result in the inherited _Data, and the public methods report most failures through their Boolean
''' or list result together with _MsgError rather than by raising.
''' </summary>
Public Class TCliente
    Inherits TManagerTable
    ''' <summary>
    ''' The current customer record. Record_Load fills it from the first row of _Data, most grid
    ''' methods reset it with Initialize, and Insert, Modify, Remove and the keyed lookups read
    ''' Emp_Id, Cliente_Id, Cadena_Id and the other values from it.
    ''' </summary>
    Private _Cols As New TRegCliente
    ''' <summary>
    ''' Audit log used only by Remove, which adds the text of the executed DELETE to it and then
    ''' saves it.
    ''' </summary>
    Private _Bitacora As New TBitacoraSQL

#Region " Propiedades "

    ''' <summary>
    ''' Exposes the current record; assigning a new TRegCliente replaces the object every method
    ''' reads and writes, so a caller holding the previous reference no longer sees later loads.
    ''' </summary>
    Public Property Col() As TRegCliente
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegCliente)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Counter key passed to TCadena.Contador_Cadena_Sig when Insert draws the next customer number
    ''' from the chain counter.
    ''' </summary>
    Public Const ClienteLlave As String = "CLIENTE"
    ''' <summary>
    ''' Counter key passed to the accounts-receivable counter when Insert runs with basic FAS
    ''' maintenance and no financial interface.
    ''' </summary>
    Public Const ClienteLlaveCXC As String = "CXC_Clientes"

#End Region

#Region " Construccion / Destruccion "
    ''' <summary>
    ''' Hands the generic connection to TManagerTable; the queries in this class then run on
    ''' _Transaccion.Conexion.
    ''' </summary>
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)

    End Sub
#End Region

#Region " Metodos Generador "

    ''' <summary>
    ''' Inserts the customer held in _Cols as a new row. The id is not taken from the caller: Insert
    ''' draws a counter value, adds Cadena_Id * 10000000 and writes the result back into
    ''' _Cols.Cliente_Id, so after the call Col holds the generated key. Returns False with
    ''' _MsgError set when the counter or the INSERT fails; every exception is caught here.
    ''' </summary>
    Public Overrides Function Insert() As Boolean

        Try

            ' General parameters are reloaded on each insert, so a change to
            ' Mantenimientos_Basicos_FAS or Interfaz_Financiera applies to the next customer
            ' without recreating this object.
            Dim _ParamGeneral As New TParametrosGeneral(_Transaccion.Conexion)
            _ParamGeneral.Load()

            Dim _SQL As New TInsert(_Transaccion.Conexion)
            _SQL.Table = "Cliente"

            ' Emp_Id goes in first; Cliente_Id is only added once the counter below has produced
            ' it.
            _SQL.Into("Emp_Id", New TValue(_Cols.Emp_Id))

            ' The counter source depends on the parameters. With basic FAS maintenance and no
            ' financial interface the number comes from the accounts-receivable module. With basic
            ' FAS maintenance and SyspacBusiness or QuickBooksOnline, or without basic FAS
            ' maintenance, it comes from TCadena. With basic FAS maintenance and any other
            ' interface value no branch runs, and Cliente_Id keeps what Col already held.
            If _ParamGeneral.Param.Mantenimientos_Basicos_FAS Then
                Select Case _ParamGeneral.Param.Interfaz_Financiera
                    Case TTipoInterfaz.Ninguna
                        ' The accounts-receivable counter runs on its own TTransaction named after
                        ' GalvoVel.CuentasXCobrar, which is given both to TCXCCliente and to
                        ' Contador_Cadena_Sig.
                        Dim _TranCXC As New WELVAVEX.AccesoDatos.TTransaction(WELVAVEX.AccesoDatos.GalvoVel.CuentasXCobrar.ToString)
                        Dim _CXCCliente As New WELVAVEX.CuentasXCobrar.TCXCCliente(_Transaccion.Conexion, _TranCXC)
                        ' This counter is keyed by chain and ClienteLlaveCXC only; Emp_Id is not
                        ' passed on this path, while the TCadena calls also pass Emp_Id.
                        _Cols.Cliente_Id = _CXCCliente.Contador_Cadena_Sig(_Cols.Cadena_Id, ClienteLlaveCXC, _TranCXC)
                    Case TTipoInterfaz.SyspacBusiness, TTipoInterfaz.QuickBooksOnline
                        Dim _cadena As New TCadena(_Transaccion.Conexion)
                        _Cols.Cliente_Id = _cadena.Contador_Cadena_Sig(_Cols.Emp_Id, _Cols.Cadena_Id, ClienteLlave)
                End Select


            Else
                Dim _cadena As New TCadena(_Transaccion.Conexion)
                _Cols.Cliente_Id = _cadena.Contador_Cadena_Sig(_Cols.Emp_Id, _Cols.Cadena_Id, ClienteLlave)
            End If
            ' The counter is turned into a chain-scoped id: chain 3 with counter 45 gives 3 *
            ' 10000000 + 45 = 30000045, so ids of different chains in one company stay apart while
            ' the counter is below 10000000. A counter of zero or less raises, and the outer Catch
            ' turns that into False with this message.
            If _Cols.Cliente_Id > 0 Then
                _Cols.Cliente_Id += _Cols.Cadena_Id * 10000000
            Else
                Throw New Exception("Problemas al obtener el consecutivo del cliente")
            End If

            _SQL.Into("Cliente_Id", New TValue(_Cols.Cliente_Id))
            _SQL.Into("Tipo_Id", New TValue(_Cols.Tipo_Id))
            _SQL.Into("Cliente_Nombre", New TValue(_Cols.Nombre))
            _SQL.Into("Cliente_Nombre_Comercial", New TValue(_Cols.Nombre_Comercial))

            _SQL.Into("Cliente_Cedula", New TValue(_Cols.Cedula))
            _SQL.Into("Cliente_Identificacion", New TValue(_Cols.Cliente_Identificacion))

            _SQL.Into("Cliente_Apdo", New TValue(_Cols.Apdo))
            _SQL.Into("Cliente_Direccion", New TValue(_Cols.Direccion))
            _SQL.Into("Cliente_Email", New TValue(_Cols.Email))
            _SQL.Into("Cliente_Celular", New TValue(_Cols.Celular))
            _SQL.Into("Cliente_Fax", New TValue(_Cols.Fax))
            _SQL.Into("Cliente_Telefono", New TValue(_Cols.Telefono))

            _SQL.Into("Cliente_Custom1", New TValue(_Cols.Custom1))
            _SQL.Into("Cliente_Custom2", New TValue(_Cols.Custom2))
            _SQL.Into("Cliente_Custom3", New TValue(_Cols.Custom3))
            _SQL.Into("Cliente_Custom4", New TValue(_Cols.Custom4))
            _SQL.Into("Cliente_Custom5", New TValue(_Cols.Custom5))

            _SQL.Into("Cliente_Solo_Efectivo", New TValue(_Cols.Solo_Efectivo))
            _SQL.Into("Cliente_Plazo", New TValue(_Cols.Plazo))
            _SQL.Into("Cliente_Aplica_Dia_Primero", New TValue(_Cols.Aplica_Dia_Primero))
            _SQL.Into("Cliente_Inicio_Dia_Primero", New TValue(_Cols.Inicio_Dia_Primero))

            _SQL.Into("Cliente_Credito_Limite", New TValue(_Cols.Credito_Limite))
            ' The balance is written only at creation; Modify rewrites the limit but never
            ' Cliente_Credito_Saldo.
            _SQL.Into("Cliente_Credito_Saldo", New TValue(_Cols.Credito_Saldo))
            _SQL.Into("Cliente_Descuento", New TValue(_Cols.Descuento))
            _SQL.Into("Cliente_Precio", New TValue(_Cols.Precio))

            _SQL.Into("Cliente_Punto_Gl_Canjeado", New TValue(_Cols.Punto_Gl_Canjeado))
            _SQL.Into("Cliente_Punto_Gl_Ganado", New TValue(_Cols.Punto_Gl_Ganado))
            _SQL.Into("Cliente_Punto_Lc_Canjeado", New TValue(_Cols.Punto_Lc_Canjeado))
            _SQL.Into("Cliente_Punto_Lc_Ganado", New TValue(_Cols.Punto_Lc_Ganado))

            ' A new customer is never stored as the default customer; only Modify writes
            ' Cliente_Default, from EsDefault.
            _SQL.Into("Cliente_Default", New TValue(False))

            _SQL.Into("Cliente_Vendedor_Default", New TValue(_Cols.Vendedor_Default))
            _SQL.Into("Cliente_Cobrador_Default", New TValue(_Cols.Cobrador_Default))
            ' The update stamp is the local clock of this process, not the database server's time.
            _SQL.Into("Cliente_Fec_Actualizacion", New TValue(Now))

            _SQL.Into("Cliente_Mayoreo", New TValue(_Cols.Mayoreo))
            _SQL.Into("Cliente_Contacto", New TValue(_Cols.Contacto))
            _SQL.Into("Cliente_Socio", New TValue(_Cols.Socio))
            _SQL.Into("Cliente_Utilidad", New TValue(_Cols.Utilidad))
            _SQL.Into("Cliente_GLN", New TValue(_Cols.GLN))
            _SQL.Into("Cadena_Id", New TValue(_Cols.Cadena_Id))

            ' ********************** Agregando Nuevos Campos FAS *******************
            _SQL.Into("Cliente_FAS", New TValue(False))
            ' Cliente_FAS is written as False just above, so a new row is never a FAS (credit)
            ' customer; no method in this class sets it, and Remove refuses rows where it is True.
            _SQL.Into("Cliente_CoPago", New TValue(_Cols.CoPago))
            _SQL.Into("Cliente_TieneAfiliado", New TValue(_Cols.TieneAfiliado))
            _SQL.Into("Cliente_TieneArticuloRelacionado", New TValue(_Cols.TieneArticuloRelacionado))
            _SQL.Into("Cliente_Recibe_Correos", New TValue(_Cols.PermiteRecibirCorreos))
            ' Codigo_Interfaz is inserted as given, including "0"; Modify, by contrast, skips the
            ' column when it is "0".
            _SQL.Into("Codigo_Interfaz", New TValue(_Cols.Codigo_Interfaz))

            _SQL.Into("Cliente_DUI", New TValue(_Cols.Cliente_DUI))
            _SQL.Into("Cliente_Giro", New TValue(_Cols.Cliente_Giro))
            _SQL.Into("Cliente_Registro", New TValue(_Cols.Cliente_Registro))
            _SQL.Into("Cliente_Retencion_Aplica", New TValue(_Cols.Cliente_Retencion_Aplica))
            _SQL.Into("Cliente_Retencion_Monto", New TValue(_Cols.Cliente_Retencion_Monto))
            _SQL.Into("Cliente_Retencion_Porcentaje", New TValue(_Cols.Cliente_Retencion_Porcentaje))
            _SQL.Into("Cliente_Descuento_Tarjeta", New TValue(_Cols.Cliente_Descuento_Tarjeta))
            _SQL.Into("Cliente_Percepcion_Aplica", New TValue(_Cols.Cliente_Percepcion_Aplica))
            _SQL.Into("Cliente_Percepcion_Monto", New TValue(_Cols.Cliente_Percepcion_Monto))
            _SQL.Into("Cliente_Percepcion_Porcentaje", New TValue(_Cols.Cliente_Percepcion_Porcentaje))
            _SQL.Into("Cliente_Acepta_Desc_Factura_Contado", New TValue(_Cols.Desc_FactContado))
            _SQL.Into("Cliente_Acepta_Desc_Factura_Credito", New TValue(_Cols.Desc_FactCredito))
            _SQL.Into("Cliente_Plazo_Validez_Cotizacion", New TValue(_Cols.PlazoValidezCotizacion))

            _SQL.Into("Nivel1_id", New TValue(_Cols.Nivel1_Id))
            _SQL.Into("Nivel2_id", New TValue(_Cols.Nivel2_Id))
            ' If reading Cliente_Dato_Tributario_Vacio or wrapping it raises, the column is
            ' written as 0 instead, so that one value cannot abort the whole insert.
            Try
                _SQL.Into("Cliente_Dato_Tributario_Vacio", New TValue(_Cols.Cliente_Dato_Tributario_Vacio))
            Catch ex As Exception
                _SQL.Into("Cliente_Dato_Tributario_Vacio", New TValue(0))
            End Try

            ' *** Fin de los nuevos campos agregados a la tabla por FAS ***
            If _SQL.Execute Then
                Return True
            Else
                ' Execute reports failure through its return value and MSG_Error; the message is
                ' logged with Save_Msg under "Insert" and copied to _MsgError for the caller.
                Save_Msg(Me, _SQL.MSG_Error, "Insert")
                _MsgError = _SQL.MSG_Error
                Return False
            End If

        Catch ex As Exception
            ' Exceptions from the parameter load, the counters or the statement end here; unlike
            ' an Execute failure they go only to _MsgError and are not passed to Save_Msg.
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Updates the stored row matching _Cols.Emp_Id and _Cols.Cliente_Id with the values in _Cols.
    ''' The key columns, Cliente_Credito_Saldo and Cliente_FAS are not in the SET list, so the
    ''' balance and the FAS flag never change here. Cliente_Activo and Cliente_Default, which Insert
    ''' does not take from Col, are written.
    ''' </summary>
    Public Overrides Function Modify() As Boolean

        Try
            Dim _SQL As New TUpdate(_Transaccion.Conexion)
            _SQL.Table = "Cliente"

            _SQL.SetValue("Tipo_Id", New TValue(_Cols.Tipo_Id))
            _SQL.SetValue("Cliente_Nombre", New TValue(_Cols.Nombre))
            _SQL.SetValue("Cliente_Nombre_Comercial", New TValue(_Cols.Nombre_Comercial))

            _SQL.SetValue("Cliente_Cedula", New TValue(_Cols.Cedula))
            _SQL.SetValue("Cliente_Identificacion", New TValue(_Cols.Cliente_Identificacion))
            _SQL.SetValue("Cliente_Apdo", New TValue(_Cols.Apdo))
            _SQL.SetValue("Cliente_Direccion", New TValue(_Cols.Direccion))
            _SQL.SetValue("Cliente_Email", New TValue(_Cols.Email))
            _SQL.SetValue("Cliente_Celular", New TValue(_Cols.Celular))
            _SQL.SetValue("Cliente_Fax", New TValue(_Cols.Fax))
            _SQL.SetValue("Cliente_Telefono", New TValue(_Cols.Telefono))
            _SQL.SetValue("Cliente_Custom1", New TValue(_Cols.Custom1))
            _SQL.SetValue("Cliente_Custom2", New TValue(_Cols.Custom2))
            _SQL.SetValue("Cliente_Custom3", New TValue(_Cols.Custom3))
            _SQL.SetValue("Cliente_Custom4", New TValue(_Cols.Custom4))
            _SQL.SetValue("Cliente_Custom5", New TValue(_Cols.Custom5))
            _SQL.SetValue("Cliente_Solo_Efectivo", New TValue(_Cols.Solo_Efectivo))
            _SQL.SetValue("Cliente_Plazo", New TValue(_Cols.Plazo))
            _SQL.SetValue("Cliente_Aplica_Dia_Primero", New TValue(_Cols.Aplica_Dia_Primero))
            _SQL.SetValue("Cliente_Inicio_Dia_Primero", New TValue(_Cols.Inicio_Dia_Primero))
            _SQL.SetValue("Cliente_Descuento", New TValue(_Cols.Descuento))
            _SQL.SetValue("Cliente_Precio", New TValue(_Cols.Precio))

            _SQL.SetValue("Cliente_Punto_Gl_Canjeado", New TValue(_Cols.Punto_Gl_Canjeado))
            _SQL.SetValue("Cliente_Punto_Gl_Ganado", New TValue(_Cols.Punto_Gl_Ganado))
            _SQL.SetValue("Cliente_Punto_Lc_Canjeado", New TValue(_Cols.Punto_Lc_Canjeado))
            _SQL.SetValue("Cliente_Punto_Lc_Ganado", New TValue(_Cols.Punto_Lc_Ganado))

            ' Cliente_Default comes from EsDefault here, whereas Insert always writes False.
            _SQL.SetValue("Cliente_Default", New TValue(_Cols.EsDefault))
            _SQL.SetValue("Cliente_Vendedor_Default", New TValue(_Cols.Vendedor_Default))
            _SQL.SetValue("Cliente_Cobrador_Default", New TValue(_Cols.Cobrador_Default))
            _SQL.SetValue("Cliente_Fec_Actualizacion", New TValue(Now))

            _SQL.SetValue("Cliente_Credito_Limite", New TValue(_Cols.Credito_Limite))

            _SQL.SetValue("Cliente_Mayoreo", New TValue(_Cols.Mayoreo))
            _SQL.SetValue("Cliente_Contacto", New TValue(_Cols.Contacto))
            _SQL.SetValue("Cliente_Socio", New TValue(_Cols.Socio))
            _SQL.SetValue("Cliente_Utilidad", New TValue(_Cols.Utilidad))
            _SQL.SetValue("Cliente_GLN", New TValue(_Cols.GLN))
            ' Cadena_Id can be changed, and moving a customer to another chain keeps its
            ' Cliente_Id, whose leading digits were derived from the chain it had at insert.
            _SQL.SetValue("Cadena_Id", New TValue(_Cols.Cadena_Id))

            _SQL.SetValue("Cliente_CoPago", New TValue(_Cols.CoPago))
            _SQL.SetValue("Cliente_TieneAfiliado", New TValue(_Cols.TieneAfiliado))
            _SQL.SetValue("Cliente_TieneArticuloRelacionado", New TValue(_Cols.TieneArticuloRelacionado))
            _SQL.SetValue("Cliente_Recibe_Correos", New TValue(_Cols.PermiteRecibirCorreos))

            _SQL.SetValue("Cliente_DUI", New TValue(_Cols.Cliente_DUI))
            _SQL.SetValue("Cliente_Giro", New TValue(_Cols.Cliente_Giro))
            _SQL.SetValue("Cliente_Registro", New TValue(_Cols.Cliente_Registro))
            _SQL.SetValue("Cliente_Retencion_Aplica", New TValue(_Cols.Cliente_Retencion_Aplica))
            _SQL.SetValue("Cliente_Retencion_Monto", New TValue(_Cols.Cliente_Retencion_Monto))
            _SQL.SetValue("Cliente_Retencion_Porcentaje", New TValue(_Cols.Cliente_Retencion_Porcentaje))
            _SQL.SetValue("Cliente_Descuento_Tarjeta", New TValue(_Cols.Cliente_Descuento_Tarjeta))
            _SQL.SetValue("Cliente_Percepcion_Aplica", New TValue(_Cols.Cliente_Percepcion_Aplica))
            _SQL.SetValue("Cliente_Percepcion_Monto", New TValue(_Cols.Cliente_Percepcion_Monto))
            _SQL.SetValue("Cliente_Percepcion_Porcentaje", New TValue(_Cols.Cliente_Percepcion_Porcentaje))
            ' Cliente_Activo is written only by Modify; Insert leaves it out of the column list.
            _SQL.SetValue("Cliente_Activo", New TValue(_Cols.Activo))
            _SQL.SetValue("Cliente_Acepta_Desc_Factura_Contado", New TValue(_Cols.Desc_FactContado))
            _SQL.SetValue("Cliente_Acepta_Desc_Factura_Credito", New TValue(_Cols.Desc_FactCredito))
            _SQL.SetValue("Cliente_Plazo_Validez_Cotizacion", New TValue(_Cols.PlazoValidezCotizacion))

            _SQL.SetValue("Nivel1_id", New TValue(_Cols.Nivel1_Id))
            _SQL.SetValue("Nivel2_id", New TValue(_Cols.Nivel2_Id))
            _SQL.SetValue("Cliente_Dato_Tributario_Vacio", New TValue(_Cols.Cliente_Dato_Tributario_Vacio))


            ' A Codigo_Interfaz of "0" leaves the stored code untouched; any other value
            ' overwrites it.
            If Not _Cols.Codigo_Interfaz = "0" Then
                _SQL.SetValue("Codigo_Interfaz", New TValue(_Cols.Codigo_Interfaz))
            End If
            ' The row is matched on company and customer id together, the same pair ListKey uses.
            _SQL.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _SQL.Where(New TField("Cliente_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cliente_Id))
            If _SQL.Execute Then
                Return True
            Else
                Save_Msg(Me, _SQL.MSG_Error, "Modify")
                _MsgError = _SQL.MSG_Error
                Return False
            End If

        Catch ex As Exception
            ' Here the exception's Source, not the method name, is passed to Save_Msg as the
            ' location.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Deletes the customer keyed by _Cols.Emp_Id and _Cols.Cliente_Id and records the DELETE text
    ''' in the audit log. ListKey runs first so that ClienteFAS reflects the stored row rather than
    ''' whatever the caller left in Col. A FAS (credit) customer raises "El cliente es de crédito."
    ''' and nothing is deleted.
    ''' </summary>
    Public Overrides Function Remove() As Boolean

        Try
            ' ListKey overwrites _Cols with the stored row, and its chain filter applies when
            ' Col's Cadena_Id is above zero, so that chain must match the stored one for the
            ' lookup to find the customer.
            ListKey()
            If _Cols.ClienteFAS Then
                Throw New Exception("El cliente es de crédito.")
            End If
            ' Concepto takes the runtime type name, so a derived class logs under its own name.
            _Bitacora.Concepto = Me.GetType.Name
            Dim _SQL As New TDelete(_Transaccion.Conexion)
            _SQL.Table = "Cliente"
            _SQL.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _SQL.Where(New TField("Cliente_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cliente_Id))

            If _SQL.Execute Then
                ' The log entry is added only after the DELETE succeeds and carries the generated
                ' statement text from _SQL.SQL.
                _Bitacora.Add("Cliente", _SQL.SQL, _Cols.Emp_Id)
                Try
                    ' The log save runs in its own begin and commit on the shared transaction. If
                    ' saving fails it is rolled back and the message kept in _MsgError, but the
                    ' DELETE has already executed, so the method still returns True.
                    _Transaccion.BeginTransaction()
                    If _Bitacora.Guardar = False Then
                        Throw (New System.Exception(_Bitacora.MSG_Error))
                    End If
                    _Transaccion.Commit()
                Catch ex As Exception
                    _Transaccion.RollBack()
                    Save_Msg(Me, ex.Message, "Remove")
                    _MsgError = ex.Message
                End Try
                Return True

            Else
                Save_Msg(Me, _SQL.MSG_Error, "Remove")
                _MsgError = _SQL.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Loads one customer by _Cols.Emp_Id and _Cols.Cliente_Id, narrowed by Cadena_Id when that is
    ''' above zero, into _Data and then into _Cols through Record_Load. When nothing matches it
    ''' returns False with "No hay datos", _Eof True and Col reset. A query failure is raised and
    ''' caught, so it is logged under "ListKey".
    ''' </summary>
    Public Overrides Function ListKey() As Boolean

        Try
            Dim _SQL As New TQuery(_Transaccion.Conexion)
            ' Record_Load reads every column by name, so each one it uses must be selected here;
            ' dropping one makes Record_Load throw and the Catch returns False. The same list
            ' appears in ListKey_Identificacion, ListKeyMayoreo and ListFrecuenteKey and must be
            ' kept in step with them.
            _SQL.Selected(New TField("A", "Emp_Id"))
            _SQL.Selected(New TField("A", "Cliente_Id"))
            _SQL.Selected(New TField("A", "Tipo_Id"))
            _SQL.Selected(New TField("A", "Cliente_Nombre"))
            _SQL.Selected(New TField("A", "Cliente_Nombre_Comercial"))
            _SQL.Selected(New TField("A", "Cliente_Cedula"))
            _SQL.Selected(New TField("A", "Cliente_Identificacion"))
            _SQL.Selected(New TField("A", "Cliente_Apdo"))
            _SQL.Selected(New TField("A", "Cliente_Direccion"))
            _SQL.Selected(New TField("A", "Cliente_Email"))
            _SQL.Selected(New TField("A", "Cliente_Celular"))
            _SQL.Selected(New TField("A", "Cliente_Fax"))
            _SQL.Selected(New TField("A", "Cliente_Telefono"))
            _SQL.Selected(New TField("A", "Cliente_Custom1"))
            _SQL.Selected(New TField("A", "Cliente_Custom2"))
            _SQL.Selected(New TField("A", "Cliente_Custom3"))
            _SQL.Selected(New TField("A", "Cliente_Custom4"))
            _SQL.Selected(New TField("A", "Cliente_Custom5"))
            _SQL.Selected(New TField("A", "Cliente_Solo_Efectivo"))
            _SQL.Selected(New TField("A", "Cliente_Plazo"))
            _SQL.Selected(New TField("A", "Cliente_Aplica_Dia_Primero"))
            _SQL.Selected(New TField("A", "Cliente_Inicio_Dia_Primero"))
            _SQL.Selected(New TField("A", "Cliente_Credito_Limite"))
            _SQL.Selected(New TField("A", "Cliente_Credito_Saldo"))
            _SQL.Selected(New TField("A", "Cliente_Descuento"))
            _SQL.Selected(New TField("A", "Cliente_Precio"))
            _SQL.Selected(New TField("A", "Cliente_Punto_Gl_Canjeado"))
            _SQL.Selected(New TField("A", "Cliente_Punto_Gl_Ganado"))
            _SQL.Selected(New TField("A", "Cliente_Punto_Lc_Canjeado"))
            _SQL.Selected(New TField("A", "Cliente_Punto_Lc_Ganado"))
            _SQL.Selected(New TField("A", "Cliente_Default"))
            _SQL.Selected(New TField("A", "Cliente_Vendedor_Default"))
            _SQL.Selected(New TField("A", "Cliente_Cobrador_Default"))
            _SQL.Selected(New TField("A", "Cliente_Saldo_Prefactura"))
            _SQL.Selected(New TField("A", "Cliente_Mayoreo"))
            _SQL.Selected(New TField("A", "Cliente_Contacto"))
            _SQL.Selected(New TField("A", "Cliente_Socio"))
            _SQL.Selected(New TField("A", "Cliente_Utilidad"))
            _SQL.Selected(New TField("A", "Cliente_GLN"))
            _SQL.Selected(New TField("A", "Cadena_Id"))
            _SQL.Selected(New TField("A", "Cliente_Factura_Vencida"))
            _SQL.Selected(New TField("A", "MonederoTarj_Id"))

            '*** Columnas agregadas **
            _SQL.Selected(New TField("A", "Cliente_CoPago"))
            _SQL.Selected(New TField("A", "Cliente_TieneArticuloRelacionado"))
            _SQL.Selected(New TField("A", "Cliente_TieneAfiliado"))
            _SQL.Selected(New TField("A", "Cliente_FAS"))
            _SQL.Selected(New TField("A", "Cliente_Recibe_Correos"))
            _SQL.Selected(New TField("A", "Codigo_Interfaz"))
            _SQL.Selected(New TField("A", "Cliente_Activo"))

            '*** Fin de las columnas agregadas **
            ' *** Datos identificacion tributaria ***
            _SQL.Selected(New TField("A", "Cliente_DUI"))
            _SQL.Selected(New TField("A", "Cliente_Giro"))
            _SQL.Selected(New TField("A", "Cliente_Registro"))
            _SQL.Selected(New TField("A", "Cliente_Retencion_Aplica"))
            _SQL.Selected(New TField("A", "Cliente_Retencion_Monto"))
            _SQL.Selected(New TField("A", "Cliente_Retencion_Porcentaje"))
            _SQL.Selected(New TField("A", "Cliente_Descuento_Tarjeta"))
            _SQL.Selected(New TField("A", "Cliente_Percepcion_Aplica"))
            _SQL.Selected(New TField("A", "Cliente_Percepcion_Monto"))
            _SQL.Selected(New TField("A", "Cliente_Percepcion_Porcentaje"))
            _SQL.Selected(New TField("A", "Cliente_Desc_Financiero"))
            _SQL.Selected(New TField("A", "Cliente_Acepta_Desc_Factura_Contado"))
            _SQL.Selected(New TField("A", "Cliente_Acepta_Desc_Factura_Credito"))
            _SQL.Selected(New TField("A", "Cliente_Plazo_Validez_Cotizacion"))
            ' *** Fin identificacion tributaria ***

            ' *** Nivel1_Id ***
            _SQL.Selected(New TField("A", "Nivel1_id"))
            _SQL.Selected(New TField("A", "Nivel2_id"))
            _SQL.Selected(New TField("A", "Cliente_Dato_Tributario_Vacio"))
            ' *** Fin Nivel1_Id ***

            _SQL.From(New TFrom("Cliente", "A", True))

            _SQL.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _SQL.Where(New TField("Cliente_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cliente_Id))

            ' A Cadena_Id of zero or less adds no chain filter, so the lookup then matches the id
            ' in any chain of the company.
            If _Cols.Cadena_Id > 0 Then _SQL.Where(New TField("Cadena_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cadena_Id))

            If _SQL.Open() Then
                If _SQL.RowCount > 0 Then
                    _Eof = False

                    ' Clear runs before the Add because Record_Load reads row 0 of Tables(0), so
                    ' the new result has to be that first table.
                    Clear()
                    _Data.Tables.Add(_SQL.Data)

                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    ' Col is reset so no values from an earlier customer survive a failed lookup;
                    ' callers that relied on Col's keys must set them again.
                    _Cols.Initialize()
                    Return False
                End If
            Else
                ' Raising here sends the query failure through the Catch, which logs it under this
                ' method's name.
                Throw New Exception(_SQL.MSG_Error)
            End If


        Catch ex As Exception
            Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Same full load as ListKey, but keyed by company and Cliente_Cedula instead of the id, with
    ''' the same optional chain filter. When several customers share the cedula, Record_Load copies
    ''' only the first returned row into Col; the others stay in _Data.Tables(0).
    ''' </summary>
    Public Function ListKey_Identificacion() As Boolean

        Try
            Dim _SQL As New TQuery(_Transaccion.Conexion)
            _SQL.Selected(New TField("A", "Emp_Id"))
            _SQL.Selected(New TField("A", "Cliente_Id"))
            _SQL.Selected(New TField("A", "Tipo_Id"))
            _SQL.Selected(New TField("A", "Cliente_Nombre"))
            _SQL.Selected(New TField("A", "Cliente_Nombre_Comercial"))
            _SQL.Selected(New TField("A", "Cliente_Cedula"))
            _SQL.Selected(New TField("A", "Cliente_Identificacion"))
            _SQL.Selected(New TField("A", "Cliente_Apdo"))
            _SQL.Selected(New TField("A", "Cliente_Direccion"))
            _SQL.Selected(New TField("A", "Cliente_Email"))
            _SQL.Selected(New TField("A", "Cliente_Celular"))
            _SQL.Selected(New TField("A", "Cliente_Fax"))
            _SQL.Selected(New TField("A", "Cliente_Telefono"))
            _SQL.Selected(New TField("A", "Cliente_Custom1"))
            _SQL.Selected(New TField("A", "Cliente_Custom2"))
            _SQL.Selected(New TField("A", "Cliente_Custom3"))
            _SQL.Selected(New TField("A", "Cliente_Custom4"))
            _SQL.Selected(New TField("A", "Cliente_Custom5"))
            _SQL.Selected(New TField("A", "Cliente_Solo_Efectivo"))
            _SQL.Selected(New TField("A", "Cliente_Plazo"))
            _SQL.Selected(New TField("A", "Cliente_Aplica_Dia_Primero"))
            _SQL.Selected(New TField("A", "Cliente_Inicio_Dia_Primero"))
            _SQL.Selected(New TField("A", "Cliente_Credito_Limite"))
            _SQL.Selected(New TField("A", "Cliente_Credito_Saldo"))
            _SQL.Selected(New TField("A", "Cliente_Descuento"))
            _SQL.Selected(New TField("A", "Cliente_Precio"))
            _SQL.Selected(New TField("A", "Cliente_Punto_Gl_Canjeado"))
            _SQL.Selected(New TField("A", "Cliente_Punto_Gl_Ganado"))
            _SQL.Selected(New TField("A", "Cliente_Punto_Lc_Canjeado"))
            _SQL.Selected(New TField("A", "Cliente_Punto_Lc_Ganado"))
            _SQL.Selected(New TField("A", "Cliente_Default"))
            _SQL.Selected(New TField("A", "Cliente_Vendedor_Default"))
            _SQL.Selected(New TField("A", "Cliente_Cobrador_Default"))
            _SQL.Selected(New TField("A", "Cliente_Saldo_Prefactura"))
            _SQL.Selected(New TField("A", "Cliente_Mayoreo"))
            _SQL.Selected(New TField("A", "Cliente_Contacto"))
            _SQL.Selected(New TField("A", "Cliente_Socio"))
            _SQL.Selected(New TField("A", "Cliente_Utilidad"))
            _SQL.Selected(New TField("A", "Cliente_GLN"))
            _SQL.Selected(New TField("A", "Cadena_Id"))
            _SQL.Selected(New TField("A", "Cliente_Factura_Vencida"))
            _SQL.Selected(New TField("A", "MonederoTarj_Id"))

            '*** Columnas agregadas **
            _SQL.Selected(New TField("A", "Cliente_CoPago"))
            _SQL.Selected(New TField("A", "Cliente_TieneArticuloRelacionado"))
            _SQL.Selected(New TField("A", "Cliente_TieneAfiliado"))
            _SQL.Selected(New TField("A", "Cliente_FAS"))
            _SQL.Selected(New TField("A", "Cliente_Recibe_Correos"))
            _SQL.Selected(New TField("A", "Codigo_Interfaz"))
            _SQL.Selected(New TField("A", "Cliente_Activo"))

            '*** Fin de las columnas agregadas **
            ' *** Datos identificacion tributaria ***
            _SQL.Selected(New TField("A", "Cliente_DUI"))
            _SQL.Selected(New TField("A", "Cliente_Giro"))
            _SQL.Selected(New TField("A", "Cliente_Registro"))
            _SQL.Selected(New TField("A", "Cliente_Retencion_Aplica"))
            _SQL.Selected(New TField("A", "Cliente_Retencion_Monto"))
            _SQL.Selected(New TField("A", "Cliente_Retencion_Porcentaje"))
            _SQL.Selected(New TField("A", "Cliente_Descuento_Tarjeta"))
            _SQL.Selected(New TField("A", "Cliente_Percepcion_Aplica"))
            _SQL.Selected(New TField("A", "Cliente_Percepcion_Monto"))
            _SQL.Selected(New TField("A", "Cliente_Percepcion_Porcentaje"))
            _SQL.Selected(New TField("A", "Cliente_Desc_Financiero"))
            _SQL.Selected(New TField("A", "Cliente_Acepta_Desc_Factura_Contado"))
            _SQL.Selected(New TField("A", "Cliente_Acepta_Desc_Factura_Credito"))
            _SQL.Selected(New TField("A", "Cliente_Plazo_Validez_Cotizacion"))
            ' *** Fin identificacion tributaria ***

            ' *** Nivel1_Id ***
            _SQL.Selected(New TField("A", "Nivel1_id"))
            _SQL.Selected(New TField("A", "Nivel2_id"))
            _SQL.Selected(New TField("A", "Cliente_Dato_Tributario_Vacio"))
            ' *** Fin Nivel1_Id ***


            _SQL.From(New TFrom("Cliente", "A", True))

            _SQL.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _SQL.Where(New TField("Cliente_Cedula"), OperadoresFiltros.Igual, New TValue(_Cols.Cedula))

            If _Cols.Cadena_Id > 0 Then _SQL.Where(New TField("Cadena_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cadena_Id))

            If _SQL.Open() Then
                If _SQL.RowCount > 0 Then
                    _Eof = False

                    Clear()
                    _Data.Tables.Add(_SQL.Data)

                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Throw New Exception(_SQL.MSG_Error)
            End If


        Catch ex As Exception
            Save_Msg(Me, ex.Message, "ListKey_Identificacion")
            _MsgError = ex.Message
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Loads one customer by the company, chain and id given in Param rather than from Col, with
    ''' optional wholesale and active filters. Unlike ListKey, the chain condition is applied even
    ''' when Param.Cadena is zero. After a successful load, a customer with a non-blank cedula that
    ''' is not a FAS customer gets the name and address in Col replaced from its tax identification
    ''' record.
    ''' </summary>
    Public Function ListKeyMayoreo(ByVal Param As ParamFilter) As Boolean

        Try
            Dim _SQL As New TQuery(_Transaccion.Conexion)
            _SQL.Selected(New TField("A", "Emp_Id"))
            _SQL.Selected(New TField("A", "Cliente_Id"))
            _SQL.Selected(New TField("A", "Tipo_Id"))
            _SQL.Selected(New TField("A", "Cliente_Nombre"))
            _SQL.Selected(New TField("A", "Cliente_Nombre_Comercial"))
            _SQL.Selected(New TField("A", "Cliente_Cedula"))
            _SQL.Selected(New TField("A", "Cliente_Identificacion"))
            _SQL.Selected(New TField("A", "Cliente_Apdo"))
            _SQL.Selected(New TField("A", "Cliente_Direccion"))
            _SQL.Selected(New TField("A", "Cliente_Email"))
            _SQL.Selected(New TField("A", "Cliente_Celular"))
            _SQL.Selected(New TField("A", "Cliente_Fax"))
            _SQL.Selected(New TField("A", "Cliente_Telefono"))
            _SQL.Selected(New TField("A", "Cliente_Custom1"))
            _SQL.Selected(New TField("A", "Cliente_Custom2"))
            _SQL.Selected(New TField("A", "Cliente_Custom3"))
            _SQL.Selected(New TField("A", "Cliente_Custom4"))
            _SQL.Selected(New TField("A", "Cliente_Custom5"))
            _SQL.Selected(New TField("A", "Cliente_Solo_Efectivo"))
            _SQL.Selected(New TField("A", "Cliente_Plazo"))
            _SQL.Selected(New TField("A", "Cliente_Aplica_Dia_Primero"))
            _SQL.Selected(New TField("A", "Cliente_Inicio_Dia_Primero"))
            _SQL.Selected(New TField("A", "Cliente_Credito_Limite"))
            _SQL.Selected(New TField("A", "Cliente_Credito_Saldo"))
            _SQL.Selected(New TField("A", "Cliente_Descuento"))
            _SQL.Selected(New TField("A", "Cliente_Precio"))
            _SQL.Selected(New TField("A", "Cliente_Punto_Gl_Canjeado"))
            _SQL.Selected(New TField("A", "Cliente_Punto_Gl_Ganado"))
            _SQL.Selected(New TField("A", "Cliente_Punto_Lc_Canjeado"))
            _SQL.Selected(New TField("A", "Cliente_Punto_Lc_Ganado"))
            _SQL.Selected(New TField("A", "Cliente_Default"))
            _SQL.Selected(New TField("A", "Cliente_Vendedor_Default"))
            _SQL.Selected(New TField("A", "Cliente_Cobrador_Default"))
            _SQL.Selected(New TField("A", "Cliente_Saldo_Prefactura"))
            _SQL.Selected(New TField("A", "Cliente_Mayoreo"))
            _SQL.Selected(New TField("A", "Cliente_Contacto"))
            _SQL.Selected(New TField("A", "Cliente_Socio"))
            _SQL.Selected(New TField("A", "Cliente_Utilidad"))
            _SQL.Selected(New TField("A", "Cliente_GLN"))
            _SQL.Selected(New TField("A", "Cadena_Id"))
            _SQL.Selected(New TField("A", "Cliente_Factura_Vencida"))
            _SQL.Selected(New TField("A", "MonederoTarj_Id"))

            '*** Columnas agregadas **
            _SQL.Selected(New TField("A", "Cliente_CoPago"))
            _SQL.Selected(New TField("A", "Cliente_TieneArticuloRelacionado"))
            _SQL.Selected(New TField("A", "Cliente_TieneAfiliado"))
            _SQL.Selected(New TField("A", "Cliente_FAS"))
            _SQL.Selected(New TField("A", "Cliente_Recibe_Correos"))
            _SQL.Selected(New TField("A", "Codigo_Interfaz"))
            _SQL.Selected(New TField("A", "Cliente_Activo"))

            '*** Fin de las columnas agregadas **
            ' *** Datos identificacion tributaria ***
            _SQL.Selected(New TField("A", "Cliente_DUI"))
            _SQL.Selected(New TField("A", "Cliente_Giro"))
            _SQL.Selected(New TField("A", "Cliente_Registro"))
            _SQL.Selected(New TField("A", "Cliente_Retencion_Aplica"))
            _SQL.Selected(New TField("A", "Cliente_Retencion_Monto"))
            _SQL.Selected(New TField("A", "Cliente_Retencion_Porcentaje"))
            _SQL.Selected(New TField("A", "Cliente_Descuento_Tarjeta"))
            _SQL.Selected(New TField("A", "Cliente_Percepcion_Aplica"))
            _SQL.Selected(New TField("A", "Cliente_Percepcion_Monto"))
            _SQL.Selected(New TField("A", "Cliente_Percepcion_Porcentaje"))
            _SQL.Selected(New TField("A", "Cliente_Desc_Financiero"))
            _SQL.Selected(New TField("A", "Cliente_Acepta_Desc_Factura_Contado"))
            _SQL.Selected(New TField("A", "Cliente_Acepta_Desc_Factura_Credito"))
            _SQL.Selected(New TField("A", "Cliente_Plazo_Validez_Cotizacion"))
            ' *** Fin identificacion tributaria ***

            ' *** Nivel1_Id ***
            _SQL.Selected(New TField("A", "Nivel1_id"))
            _SQL.Selected(New TField("A", "Nivel2_id"))
            _SQL.Selected(New TField("A", "Cliente_Dato_Tributario_Vacio"))
            ' *** Fin Nivel1_Id ***


            _SQL.From(New TFrom("Cliente", "A", True))

            _SQL.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            _SQL.Where(New TField("Cadena_Id"), OperadoresFiltros.Igual, New TValue(Param.Cadena))
            _SQL.Where(New TField("Cliente_Id"), OperadoresFiltros.Igual, New TValue(Param.Cliente))
            ' Verificar_Mayoreo adds an equality on Cliente_Mayoreo, so the load ends in "No hay
            ' datos" when the customer's wholesale flag differs from Param.Cliente_Mayoreo.
            If Param.Verificar_Mayoreo Then
                _SQL.Where(New TField("Cliente_Mayoreo"), OperadoresFiltros.Igual, New TValue(Param.Cliente_Mayoreo))
            End If
            ' The active filter is added only when TipoFiltro is Cliente_Activo; this method
            ' ignores every other TipoFiltro value.
            If Param.TipoFiltro = TParam.Cliente_Activo Then
                _SQL.Where(New TField("A", "Cliente_Activo"), OperadoresFiltros.Igual, New TValue(Param.Activo))
            End If


            If _SQL.Open() Then
                If _SQL.RowCount > 0 Then
                    _Eof = False

                    Clear()
                    _Data.Tables.Add(_SQL.Data)

                    Record_Load()
                    ' VB's And is not short-circuit, so both sides are always evaluated; Cedula is
                    ' never Nothing here because Record_Load maps a NULL cedula to an empty
                    ' string, which keeps Trim from failing.
                    If _Cols.Cedula.Trim <> String.Empty And _Cols.ClienteFAS = False Then
                        ' The overwrite changes Col in memory only; the Cliente row keeps its
                        ' stored name and address unless the caller later calls Modify.
                        If Sobreescribir_DatosIdent() = False Then
                            Throw New Exception(_MsgError)
                        End If
                    End If
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                ' A query failure is logged under the label "ListKey" and returned as False
                ' without raising.
                Save_Msg(Me, _SQL.MSG_Error, "ListKey")
                _MsgError = _SQL.MSG_Error
                Return False
            End If


        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Fills _Data with a grid of the customers of Param.Empresa, left-joined to Cadena and
    ''' Tipo_Cliente so customers without a chain or type row still appear. The chain name falls
    ''' back to "Sin Definir", Contado shows "SI" or "NO" from Cliente_Solo_Efectivo, and rows are
    ''' sorted by name. Returns True even for an empty result, with _Eof telling whether any row
    ''' came back, and resets Col.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean

        Try

            ' The join conditions compare B's columns with A's columns, not with values, so they
            ' act as the ON clause pairing each customer with its own chain.
            Dim _Join As New TJoin(TTipoJoin.Left, "Cadena", "B", True)
            _Join.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            _Join.Where(New TField("B", "Cadena_Id"), OperadoresFiltros.Igual, New TField("A", "Cadena_Id"))

            Dim _Join_TCli As New TJoin(TTipoJoin.Left, "Tipo_Cliente", "C", True)
            _Join_TCli.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            _Join_TCli.Where(New TField("C", "Tipo_Id"), OperadoresFiltros.Igual, New TField("A", "Tipo_Id"))

            ' The CASE defaults to "NO" and yields "SI" only when Cliente_Solo_Efectivo equals
            ' True, so a NULL flag also shows "NO".
            Dim _Case As New TCase(New TField("A", "Cliente_Solo_Efectivo"), New TValue("NO"), "Contado")
            _Case.AddWhen(New TValue(True), New TValue("SI"))

            Dim _SQL As New TQuery(_Transaccion.Conexion)
            _SQL.Selected(New TField("A", "Cliente_Id", "Id"))
            _SQL.Selected(New TField("A", "Cliente_Nombre", "Nombre"))
            _SQL.Selected(New TField("A", "Cliente_Telefono", "Teléfono"))
            _SQL.Selected(New TField("A", "Cliente_Identificacion", "Identificación"))
            _SQL.Selected(New TField("A", "Cliente_Contacto", "Contacto"))
            _SQL.Selected(New TField("A", "Cliente_Cedula", "NIT"))
            _SQL.Selected(New TIsNull(New TField("B", "Cadena_Nombre"), New TValue("Sin Definir"), "Cadena"))
            _SQL.Selected(_Case)
            _SQL.Selected(New TField("A", "Tipo_Id", "Tipo"))
            ' Solicita_Permiso_Facturar comes from the joined type, so it is NULL for a customer
            ' whose Tipo_Id has no Tipo_Cliente row.
            _SQL.Selected(New TField("C", "Tipo_Solicita_Permiso_Facturar", "Solicita_Permiso_Facturar"))

            _SQL.From(New TFrom("Cliente", "A", True))
            _SQL.From(_Join)
            _SQL.From(_Join_TCli)

            _SQL.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            ' Apart from the wholesale check below, only the Id, Nombre and
            ' Cliente_Nombre_Activo_Cadenas filter types narrow the result; any other TipoFiltro
            ' lists every customer of the company.
            If Param.TipoFiltro = TParam.Id Then
                _SQL.Where(New TField("A", "Cliente_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.Nombre Then
                _SQL.Where(New TField("A", "Cliente_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.Cliente_Nombre_Activo_Cadenas Then
                _SQL.Where(New TField("A", "Cadena_Id"), OperadoresFiltros.Igual, New TValue(Param.Cadena))
                ' The search text is matched against one concatenated expression of id, name,
                ' cedula and registro, so a fragment found in any of those parts selects the
                ' customer; this mode also fixes the chain to Param.Cadena and the active flag to
                ' Param.Activo.
                _SQL.Where(New TField("LTRIM ( RTRIM ( A.Cliente_Id )) + A.Cliente_Nombre + Cliente_Cedula + A.Cliente_Registro "), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
                _SQL.Where(New TField("A", "Cliente_Activo"), OperadoresFiltros.Igual, New TValue(Param.Activo))
            End If
            If Param.Verificar_Mayoreo Then
                _SQL.Where(New TField("A", "Cliente_Mayoreo"), OperadoresFiltros.Igual, New TValue(Param.Cliente_Mayoreo))
            End If

            _SQL.OrdenBy(New TField("A", "Cliente_Nombre"), TipoOrden.Ascendente)

            If _SQL.Open() Then
                ' _Eof is True when no row came back, but the method still returns True; callers
                ' check _Eof to tell an empty result from a failure.
                _Eof = (_SQL.RowCount <= 0)
                Clear()
                _Data.Tables.Add(_SQL.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, _SQL.MSG_Error, "List")
                _MsgError = _SQL.MSG_Error
                Return False
            End If


        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns the matching customers as TRegCliente objects instead of leaving them in _Data. A
    ''' failed query gives an empty list and an exception gives Nothing, so callers must handle
    ''' both. Param.Cadena narrows by chain only when it is not zero.
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegCliente)

        Try
            Dim _Lista As New List(Of TRegCliente)

            ' Only Cadena is joined here; the type columns that List adds from Tipo_Cliente are
            ' not part of this result.
            Dim _Join As New TJoin(TTipoJoin.Left, "Cadena", "B", True)
            _Join.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            _Join.Where(New TField("B", "Cadena_Id"), OperadoresFiltros.Igual, New TField("A", "Cadena_Id"))


            Dim _Case As New TCase(New TField("A", "Cliente_Solo_Efectivo"), New TValue("NO"), "Contado")
            _Case.AddWhen(New TValue(True), New TValue("SI"))

            Dim _SQL As New TQuery(_Transaccion.Conexion)
            _SQL.Selected(New TField("A", "Cliente_Id", "Id"))
            _SQL.Selected(New TField("A", "Cadena_Id", "Cadena_Id"))
            _SQL.Selected(New TField("A", "Cliente_Nombre", "Nombre"))
            _SQL.Selected(New TField("A", "Cliente_Telefono", "Teléfono"))
            _SQL.Selected(New TField("A", "Cliente_Cedula", "Cedula"))
            _SQL.Selected(New TField("A", "Cliente_Identificacion", "Identificación"))
            _SQL.Selected(New TField("A", "Cliente_Contacto", "Contacto"))
            _SQL.Selected(New TField("A", "Cliente_Activo", "Activo"))
            _SQL.Selected(New TIsNull(New TField("B", "Cadena_Nombre"), New TValue("Sin Definir"), "Cadena"))
            _SQL.Selected(_Case)
            _SQL.Selected(New TField("A", "Cliente_FAS"))

            _SQL.From(New TFrom("Cliente", "A", True))
            _SQL.From(_Join)

            _SQL.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

            If Not IsNothing(Param.Cadena) Then
                If Param.Cadena <> 0 Then _SQL.Where(New TField("A", "Cadena_Id"), OperadoresFiltros.Igual, New TValue(Param.Cadena))
            End If

            If Param.TipoFiltro = TParam.Id Then
                _SQL.Where(New TField("A", "Cliente_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.Nombre Then
                _SQL.Where(New TField("A", "Cliente_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.Cliente_Nombre_Activo_Cadenas Then
                ' In this mode the search covers id and name only, and Param.Cadenas, when given,
                ' is matched against Tipo_Id rather than against the chain.
                _SQL.Where(New TField("convert(varchar,A.Cliente_Id) + A.Cliente_Nombre "), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
                _SQL.Where(New TField("A", "Cliente_Activo"), OperadoresFiltros.Igual, New TValue(Param.Activo))
                If Not String.IsNullOrEmpty(Param.Cadenas) Then
                    _SQL.Where(New TField("A", "Tipo_Id"), OperadoresFiltros.Parecido, New TConjunto(Param.Cadenas))
                End If
            ElseIf Param.TipoFiltro = TParam.Cliente_Tipo Then
                ' Both type modes match Param.TipoClientes against Tipo_Id and require
                ' Cliente_Activo to equal Param.Activo; the second one also narrows by name when
                ' Param.Nombre is not empty.
                _SQL.Where(New TField("A", "Tipo_Id"), OperadoresFiltros.Parecido, New TConjunto(Param.TipoClientes))
                _SQL.Where(New TField("A", "Cliente_Activo"), OperadoresFiltros.Igual, New TValue(Param.Activo))
            ElseIf Param.TipoFiltro = TParam.Cliente_Tipo_Activo_Nombre Then
                _SQL.Where(New TField("A", "Tipo_Id"), OperadoresFiltros.Parecido, New TConjunto(Param.TipoClientes))
                _SQL.Where(New TField("A", "Cliente_Activo"), OperadoresFiltros.Igual, New TValue(Param.Activo))
                If Not String.IsNullOrEmpty(Param.Nombre) Then
                    _SQL.Where(New TField("A", "Cliente_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
                End If
            End If

            If Param.Verificar_Mayoreo Then
                _SQL.Where(New TField("A", "Cliente_Mayoreo"), OperadoresFiltros.Igual, New TValue(Param.Cliente_Mayoreo))
            End If

            _SQL.OrdenBy(New TField("A", "Cliente_Nombre"), TipoOrden.Ascendente)

            If _SQL.Open() Then

                ' The projection reads the aliases set in the select list, including the accented
                ' "Teléfono" and "Identificación"; renaming an alias above without changing it
                ' here raises while building the list, which the Catch turns into Nothing.
                ' Cadena_Id is selected but not copied into the records.
                Dim C = From A In _SQL.Data.Rows
                        Select New TRegCliente() With {.Cliente_Id = A("Id"),
                                                       .Nombre = A("Nombre"),
                                                       .Telefono = A("Teléfono"),
                                                       .Cedula = A("Cedula"),
                                                       .Activo = A("Activo"),
                                                       .Cliente_Identificacion = A("Identificación"),
                                                       .Contacto = A("Contacto"),
                                                       .Cadena_Nombre = A("Cadena"),
                                                       .Cadena_Contado = A("Contado"),
                                                       .ClienteFAS = A("Cliente_FAS")
                                                       }

                _Lista = C.ToList

                Return _Lista
            Else
                Save_Msg(Me, _SQL.MSG_Error, "Lista")
                _MsgError = _SQL.MSG_Error
                Return _Lista
            End If


        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Fills _Data with one customer's contact, credit and price columns plus its type name, for
    ''' the given company and id. The type is joined through WHERE conditions, not a left join, so a
    ''' customer whose Tipo_Id has no Tipo_Cliente row returns no rows; the method still returns
    ''' True with _Eof set.
    ''' </summary>
    Public Function Consulta(ByVal _EmpId As Integer, ByVal _ClienteId As Integer) As Boolean

        Try

            Dim _SQL As New TQuery(_Transaccion.Conexion)
            _SQL.Selected(New TField("A", "Cliente_Id", "Cliente_Id"))
            _SQL.Selected(New TField("A", "Cliente_Cedula", "Cliente_Cedula"))
            _SQL.Selected(New TField("A", "Cliente_Nombre", "Cliente_Nombre"))
            _SQL.Selected(New TField("A", "Cliente_Telefono", "Cliente_Telefono"))
            _SQL.Selected(New TField("A", "Cliente_Identificacion", "Cliente_Identificacion"))
            _SQL.Selected(New TField("A", "Cliente_Apdo", "Cliente_Apdo"))
            _SQL.Selected(New TField("A", "Cliente_Contacto", "Cliente_Contacto"))
            _SQL.Selected(New TField("A", "Cliente_Email", "Cliente_Email"))
            _SQL.Selected(New TField("A", "Cliente_Direccion", "Cliente_Direccion"))
            _SQL.Selected(New TField("A", "Cliente_Celular", "Cliente_Celular"))
            _SQL.Selected(New TField("A", "Cliente_Fax", "Cliente_Fax"))
            _SQL.Selected(New TField("A", "Cliente_Credito_Limite", "Cliente_Credito_Limite"))
            _SQL.Selected(New TField("A", "Cliente_Credito_Saldo", "Cliente_Credito_Saldo"))
            _SQL.Selected(New TField("A", "Cliente_Precio", "Cliente_Precio"))
            _SQL.Selected(New TField("A", "Cliente_Descuento", "Cliente_Descuento"))
            _SQL.Selected(New TField("B", "Tipo_Nombre", "Tipo_Nombre"))

            _SQL.From(New TFrom("Cliente", "A", True))
            _SQL.From(New TFrom("Tipo_Cliente", "B", True))

            ' These two conditions pair each customer with its type row; the two below select the
            ' customer.
            _SQL.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            _SQL.Where(New TField("A", "Tipo_Id"), OperadoresFiltros.Igual, New TField("B", "Tipo_Id"))

            _SQL.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_EmpId))
            _SQL.Where(New TField("A", "Cliente_Id"), OperadoresFiltros.Igual, New TValue(_ClienteId))

            If _SQL.Open() Then
                _Eof = (_SQL.RowCount <= 0)
                Clear()
                _Data.Tables.Add(_SQL.Data)
                _MsgError = ""
                ' Col is reset, so this query does not leave a current customer behind; its data
                ' is only in _Data.
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, _SQL.MSG_Error, "Consulta")
                _MsgError = _SQL.MSG_Error
                Return False
            End If


        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Lightweight grid of id, name, phone and identification from Cliente alone, with no chain or
    ''' type join. Only the Id and Nombre filter types narrow it, no wholesale check is applied, and
    ''' rows are sorted by name.
    ''' </summary>
    Public Function Lista_Sin_Cadena(ByVal Param As ParamFilter) As Boolean

        Try

            Dim _SQL As New TQuery(_Transaccion.Conexion)
            _SQL.Selected(New TField("A", "Cliente_Id", "Id"))
            _SQL.Selected(New TField("A", "Cliente_Nombre", "Nombre"))
            _SQL.Selected(New TField("A", "Cliente_Telefono", "Teléfono"))
            _SQL.Selected(New TField("A", "Cliente_Identificacion", "Identificación"))

            _SQL.From(New TFrom("Cliente", "A", True))

            _SQL.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            If Param.TipoFiltro = TParam.Id Then
                _SQL.Where(New TField("A", "Cliente_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.Nombre Then
                _SQL.Where(New TField("A", "Cliente_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If

            _SQL.OrdenBy(New TField("A", "Cliente_Nombre"), TipoOrden.Ascendente)

            If _SQL.Open() Then
                _Eof = (_SQL.RowCount <= 0)
                Clear()
                _Data.Tables.Add(_SQL.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, _SQL.MSG_Error, "Lista_Sin_Cadena")
                _MsgError = _SQL.MSG_Error
                Return False
            End If


        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Like Lista, but it returns a list in every case: an empty one when nothing matches, when the
    ''' query fails or when an exception occurs, never Nothing. A failure shows only through
    ''' _MsgError.
    ''' </summary>
    Public Function ListaPorFiltro(ByVal Param As ParamFilter) As List(Of TRegCliente)
        Dim _Listado As New List(Of TRegCliente)

        Try

            Dim _Join As New TJoin(TTipoJoin.Left, "Cadena", "B", True)
            _Join.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            _Join.Where(New TField("B", "Cadena_Id"), OperadoresFiltros.Igual, New TField("A", "Cadena_Id"))

            Dim _Case As New TCase(New TField("A", "Cliente_Solo_Efectivo"), New TValue("NO"), "Contado")
            _Case.AddWhen(New TValue(True), New TValue("SI"))

            Dim _SQL As New TQuery(_Transaccion.Conexion)
            _SQL.Selected(New TField("A", "Cliente_Id", "Id"))
            _SQL.Selected(New TField("A", "Cliente_Nombre", "Nombre"))
            _SQL.Selected(New TField("A", "Cliente_Telefono", "Telefono"))
            _SQL.Selected(New TField("A", "Cliente_Identificacion", "Identificacion"))
            _SQL.Selected(New TField("A", "Cliente_Contacto", "Contacto"))
            _SQL.Selected(New TField("A", "Cliente_Cedula", "Cedula"))
            _SQL.Selected(New TIsNull(New TField("B", "Cadena_Nombre"), New TValue("Sin Definir"), "Cadena"))
            _SQL.Selected(_Case)


            _SQL.From(New TFrom("Cliente", "A", True))
            _SQL.From(_Join)

            _SQL.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            If Param.TipoFiltro = TParam.Id Then
                _SQL.Where(New TField("A", "Cliente_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.Nombre Then
                _SQL.Where(New TField("A", "Cliente_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.Cliente_Nombre_Activo_Cadenas Then
                _SQL.Where(New TField("A", "Cadena_Id"), OperadoresFiltros.Igual, New TValue(Param.Cadena))
                ' Here the concatenated search covers id, name and cedula, and the chain condition
                ' uses Param.Cadena even when it is zero.
                _SQL.Where(New TField("convert(varchar,A.Cliente_Id) + A.Cliente_Nombre + Cliente_Cedula "), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
                _SQL.Where(New TField("A", "Cliente_Activo"), OperadoresFiltros.Igual, New TValue(Param.Activo))
            End If

            If Param.Verificar_Mayoreo Then
                _SQL.Where(New TField("A", "Cliente_Mayoreo"), OperadoresFiltros.Igual, New TValue(Param.Cliente_Mayoreo))
            End If

            _SQL.OrdenBy(New TField("A", "Cliente_Nombre"), TipoOrden.Ascendente)

            If _SQL.Open() Then
                _MsgError = ""
                If _SQL.Data.Rows.Count > 0 Then

                    ' The aliases read here are unaccented ("Telefono", "Identificacion") and must
                    ' match the select list of this method, which differs from Lista's.
                    Dim _Listad = From A In _SQL.Data.Rows
                                  Select New TRegCliente() With {
                                      .Cliente_Id = A("Id"),
                                      .Nombre = A("Nombre"),
                                      .Telefono = A("Telefono"),
                                      .Cedula = A("Cedula"),
                                      .Cliente_Identificacion = A("Identificacion"),
                                      .Contacto = A("Contacto"),
                                      .Cadena_Nombre = A("Cadena"),
                                      .Cadena_Contado = A("Contado")}

                    _Listado = _Listad.ToList

                Else
                    _Listado = New List(Of TRegCliente)
                End If
            Else
                Save_Msg(Me, _SQL.MSG_Error, "ListaPorFiltro")
                _MsgError = _SQL.MSG_Error
            End If


        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Listado = New List(Of TRegCliente)
        End Try

        Return _Listado

    End Function

    ''' <summary>
    ''' Runs the Clientes_Envio_Email stored procedure and adds its result table to _Data.
    ''' Parameters are positional, so their order here must match the procedure's declaration; the
    ''' five text filters are passed as TConjuntoString sets and the rest as plain values.
    ''' </summary>
    Public Function ConsultaEnvioCorreos(ByVal pEmp_Id As Integer, ByVal pEstado_Civil As String, ByVal pSexo As String, ByVal pTipoCliente As String, ByVal pProfesion As String,
                                         ByVal pMes As String, ByVal pFiltroMonto As Boolean, ByVal pFechaDesde As Date, ByVal pFechaHasta As Date, ByVal pMontoDesde As Double, ByVal pMontoHasta As Double, ByVal pRecibeCorreos As Boolean) As Boolean

        Try

            Dim _SQL As New TStoreProcedure(_Transaccion.Conexion)
            _SQL.SpName = "Clientes_Envio_Email"
            _SQL.ResultData = True

            _SQL.Param(New TValue(pEmp_Id))
            _SQL.Param(New TConjuntoString(pEstado_Civil))
            _SQL.Param(New TConjuntoString(pSexo))
            _SQL.Param(New TConjuntoString(pTipoCliente))
            _SQL.Param(New TConjuntoString(pProfesion))
            _SQL.Param(New TConjuntoString(pMes))

            _SQL.Param(New TValue(pFiltroMonto))
            _SQL.Param(New TValue(pFechaDesde))
            _SQL.Param(New TValue(pFechaHasta))
            _SQL.Param(New TValue(pMontoDesde))
            _SQL.Param(New TValue(pMontoHasta))

            _SQL.Param(New TValue(pRecibeCorreos))


            If _SQL.Execute Then
                ' _Data is not cleared first, so the result is appended after any table already
                ' there; a caller reading Tables(0) may get an earlier result instead.
                _Data.Tables.Add(_SQL.Data)
                Return True
            Else
                Save_Msg(Me, _SQL.MSG_Error, "ConsultaEnvioCorreos")
                _MsgError = _SQL.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try


    End Function

    ''' <summary>
    ''' ListKey followed, when asked, by loading the articles the customer can redeem with points
    ''' into Col.Detalle. Returns False only when ListKey does; the article load does not change the
    ''' result.
    ''' </summary>
    Public Function ListCliente(ByVal pCargar_Art_Puntos As Boolean) As Boolean
        If Not ListKey() Then Return False
        If pCargar_Art_Puntos Then Cargar_Art_Puntos()
        Return True
    End Function

    ''' <summary>
    ''' Same full load as ListKey, but keyed by company, Cadena_Id and Cliente_Identificacion, with
    ''' the chain condition applied even when Cadena_Id is zero; it optionally loads the redeemable
    ''' articles afterwards.
    ''' </summary>
    Public Function ListFrecuenteKey(ByVal pCargar_Art_Puntos As Boolean) As Boolean
        Try

            Dim _SQL As New TQuery(_Transaccion.Conexion)
            _SQL.Selected(New TField("A", "Emp_Id"))
            _SQL.Selected(New TField("A", "Cliente_Id"))
            _SQL.Selected(New TField("A", "Tipo_Id"))
            _SQL.Selected(New TField("A", "Cliente_Nombre"))
            _SQL.Selected(New TField("A", "Cliente_Nombre_Comercial"))
            _SQL.Selected(New TField("A", "Cliente_Cedula"))
            _SQL.Selected(New TField("A", "Cliente_Identificacion"))
            _SQL.Selected(New TField("A", "Cliente_Apdo"))
            _SQL.Selected(New TField("A", "Cliente_Direccion"))
            _SQL.Selected(New TField("A", "Cliente_Email"))
            _SQL.Selected(New TField("A", "Cliente_Celular"))
            _SQL.Selected(New TField("A", "Cliente_Fax"))
            _SQL.Selected(New TField("A", "Cliente_Telefono"))
            _SQL.Selected(New TField("A", "Cliente_Custom1"))
            _SQL.Selected(New TField("A", "Cliente_Custom2"))
            _SQL.Selected(New TField("A", "Cliente_Custom3"))
            _SQL.Selected(New TField("A", "Cliente_Custom4"))
            _SQL.Selected(New TField("A", "Cliente_Custom5"))
            _SQL.Selected(New TField("A", "Cliente_Solo_Efectivo"))
            _SQL.Selected(New TField("A", "Cliente_Plazo"))
            _SQL.Selected(New TField("A", "Cliente_Aplica_Dia_Primero"))
            _SQL.Selected(New TField("A", "Cliente_Inicio_Dia_Primero"))
            _SQL.Selected(New TField("A", "Cliente_Credito_Limite"))
            _SQL.Selected(New TField("A", "Cliente_Credito_Saldo"))
            _SQL.Selected(New TField("A", "Cliente_Descuento"))
            _SQL.Selected(New TField("A", "Cliente_Precio"))
            _SQL.Selected(New TField("A", "Cliente_Punto_Gl_Canjeado"))
            _SQL.Selected(New TField("A", "Cliente_Punto_Gl_Ganado"))
            _SQL.Selected(New TField("A", "Cliente_Punto_Lc_Canjeado"))
            _SQL.Selected(New TField("A", "Cliente_Punto_Lc_Ganado"))
            _SQL.Selected(New TField("A", "Cliente_Default"))
            _SQL.Selected(New TField("A", "Cliente_Vendedor_Default"))
            _SQL.Selected(New TField("A", "Cliente_Cobrador_Default"))
            _SQL.Selected(New TField("A", "Cliente_Saldo_Prefactura"))
            _SQL.Selected(New TField("A", "Cliente_Mayoreo"))
            _SQL.Selected(New TField("A", "Cliente_Contacto"))
            _SQL.Selected(New TField("A", "Cliente_Socio"))
            _SQL.Selected(New TField("A", "Cliente_Utilidad"))
            _SQL.Selected(New TField("A", "Cliente_GLN"))
            _SQL.Selected(New TField("A", "Cadena_Id"))
            _SQL.Selected(New TField("A", "Cliente_Factura_Vencida"))
            _SQL.Selected(New TField("A", "MonederoTarj_Id"))

            '*** Columnas agregadas **
            _SQL.Selected(New TField("A", "Cliente_CoPago"))
            _SQL.Selected(New TField("A", "Cliente_TieneArticuloRelacionado"))
            _SQL.Selected(New TField("A", "Cliente_TieneAfiliado"))
            _SQL.Selected(New TField("A", "Cliente_FAS"))
            _SQL.Selected(New TField("A", "Cliente_Recibe_Correos"))
            _SQL.Selected(New TField("A", "Codigo_Interfaz"))
            _SQL.Selected(New TField("A", "Cliente_Activo"))

            '*** Fin de las columnas agregadas **
            ' *** Datos identificacion tributaria ***
            _SQL.Selected(New TField("A", "Cliente_DUI"))
            _SQL.Selected(New TField("A", "Cliente_Giro"))
            _SQL.Selected(New TField("A", "Cliente_Registro"))
            _SQL.Selected(New TField("A", "Cliente_Retencion_Aplica"))
            _SQL.Selected(New TField("A", "Cliente_Retencion_Monto"))
            _SQL.Selected(New TField("A", "Cliente_Retencion_Porcentaje"))
            _SQL.Selected(New TField("A", "Cliente_Descuento_Tarjeta"))
            _SQL.Selected(New TField("A", "Cliente_Percepcion_Aplica"))
            _SQL.Selected(New TField("A", "Cliente_Percepcion_Monto"))
            _SQL.Selected(New TField("A", "Cliente_Percepcion_Porcentaje"))
            _SQL.Selected(New TField("A", "Cliente_Desc_Financiero"))
            _SQL.Selected(New TField("A", "Cliente_Acepta_Desc_Factura_Contado"))
            _SQL.Selected(New TField("A", "Cliente_Acepta_Desc_Factura_Credito"))
            _SQL.Selected(New TField("A", "Cliente_Plazo_Validez_Cotizacion"))
            ' *** Fin identificacion tributaria ***

            ' *** Nivel1_Id ***
            _SQL.Selected(New TField("A", "Nivel1_id"))
            _SQL.Selected(New TField("A", "Nivel2_id"))
            _SQL.Selected(New TField("A", "Cliente_Dato_Tributario_Vacio"))
            ' *** Fin Nivel1_Id ***

            _SQL.From(New TFrom("Cliente", "A", True))

            _SQL.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _SQL.Where(New TField("Cadena_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cadena_Id))
            ' When more than one customer in the chain has this identification, only the first
            ' returned row reaches Col.
            _SQL.Where(New TField("Cliente_Identificacion"), OperadoresFiltros.Igual, New TValue(_Cols.Cliente_Identificacion))

            If _SQL.Open() Then
                If _SQL.RowCount > 0 Then
                    _Eof = False

                    Clear()
                    _Data.Tables.Add(_SQL.Data)

                    Record_Load()
                    ' Articles are loaded only after Record_Load, because Determinar_Articulos
                    ' receives the freshly filled Col.
                    If pCargar_Art_Puntos Then Cargar_Art_Puntos()

                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, _SQL.MSG_Error, "ListFrecuenteKey")
                _MsgError = _SQL.MSG_Error
                Return False
            End If


        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Lists the frequent-customer programs (CF_Id as Id, CF_Nombre as Nombre) of Param.Empresa
    ''' from cliente_frecuente into _Data, sorted by name. No customer filter is applied, so every
    ''' program of the company is returned; Col is reset.
    ''' </summary>
    Public Function ObtenerProgramasCFActivos(ByVal Param As ParamFilter) As Boolean
        Try
            Dim _SQL As New TQuery(_Transaccion.Conexion)
            _SQL.Selected(New TField("A", "CF_Id", "Id"))
            _SQL.Selected(New TField("A", "CF_Nombre", "Nombre"))

            _SQL.From(New TFrom("cliente_frecuente", "A", True))
            _SQL.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            _SQL.OrdenBy(New TField("A", "CF_Nombre"), TipoOrden.Ascendente)

            If _SQL.Open() Then
                _Eof = (_SQL.RowCount <= 0)
                Clear()
                _Data.Tables.Add(_SQL.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, _SQL.MSG_Error, "ObtenerProgramasCFActivos")
                _MsgError = _SQL.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' pDt holds the client's programs, one row each with EmpId and CFId. Each program is saved
    ''' the way TClienteFrecuente.SalvarClientesCFActivos saves its plan, one row at a time.
    ''' </summary>
    Public Function SalvarProgramaCFActivos(ByVal pDt As System.Data.DataTable) As Boolean
        Try
            ' Clone copies the schema only, giving an empty buffer with the same columns as pDt.
            Dim Programa As System.Data.DataTable = pDt.Clone()
            For Each Fila As System.Data.DataRow In pDt.Rows
                ' The buffer is emptied before each import, so each SalvarClientesCFActivos call
                ' sees exactly one row.
                Programa.Rows.Clear()
                Programa.ImportRow(Fila)
                Dim CF As New TClienteFrecuente(_Transaccion.Conexion)
                ' Saving stops at the first failure; programs saved earlier in the loop are not
                ' undone here.
                If Not CF.SalvarClientesCFActivos(Programa) Then
                    _MsgError = CF.MSG_Error
                    Return False
                End If
            Next
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the id and name of customers of Param.Empresa with Cliente_Id above zero, filtered
    ''' by Tipo_Id. An empty list means no match; Nothing means the query failed or raised, with the
    ''' message in _MsgError.
    ''' </summary>
    Public Function Clientes_X_Tipo(ByVal Param As ParamFilter) As List(Of TRegCliente)
        Dim _Lista As New List(Of TRegCliente)
        _MsgError = ""
        Try
            Dim _SQL As New TQuery(_Transaccion.Conexion)
            _SQL.Selected(New TField("A", "Cliente_Id", "Id"))
            _SQL.Selected(New TField("A", "Cliente_Nombre", "Nombre"))
            _SQL.From(New TFrom("Cliente", "A", True))

            _SQL.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            _SQL.Where(New TField("A", "Cliente_Id"), OperadoresFiltros.Mayor, New TValue(0))
            ' A non-empty Filtro is matched against Tipo_Id with Parecido as a set; otherwise
            ' Tipo_Id is compared with Mayor against the Filtro value.
            If Param.Filtro <> String.Empty Then
                _SQL.Where(New TField("A", "Tipo_Id"), OperadoresFiltros.Parecido, New TConjunto(Param.Filtro))
            Else
                _SQL.Where(New TField("A", "Tipo_Id"), OperadoresFiltros.Mayor, New TValue(Param.Filtro))
            End If

            If _SQL.Open() Then
                If Not IsNothing(_SQL.Data) Then
                    If _SQL.Data.Rows.Count > 0 Then
                        Dim C = From A In _SQL.Data.Rows
                                Select New TRegCliente() With {
                                    .Cliente_Id = A("Id"),
                                    .Nombre = A("Nombre")}
                        _Lista = C.ToList
                    End If
                End If
            Else
                Throw New Exception(_SQL.MSG_Error)
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
        Return _Lista
    End Function

    ''' <summary>
    ''' Writes only Cliente_Cedula for the customer keyed by _Cols.Emp_Id and _Cols.Cliente_Id;
    ''' every other column, including the update stamp, keeps its stored value.
    ''' </summary>
    Public Function ModifyCedula() As Boolean

        Try
            Dim _SQL As New TUpdate(_Transaccion.Conexion)
            _SQL.Table = "Cliente"
            _SQL.SetValue("Cliente_Cedula", New TValue(_Cols.Cedula))

            _SQL.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _SQL.Where(New TField("Cliente_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cliente_Id))
            If _SQL.Execute Then
                Return True
            Else
                Save_Msg(Me, _SQL.MSG_Error, "ModifyCedula")
                _MsgError = _SQL.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Returns True when another customer of the same company already holds _Cols.Codigo_Interfaz;
    ''' the current Cliente_Id is excluded, so a customer being edited does not clash with itself. A
    ''' query failure also returns False, so False alone does not prove the code is free; _MsgError
    ''' tells the cases apart.
    ''' </summary>
    Public Function ExisteCodigoInterfaz() As Boolean
        Try
            Dim _SQL As New TQuery(_Transaccion.Conexion)
            _SQL.Selected(New TField("A", "Cliente_Id"))
            _SQL.From(New TFrom("Cliente", "A", True))
            _SQL.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _SQL.Where(New TField("Codigo_Interfaz"), OperadoresFiltros.Igual, New TValue(_Cols.Codigo_Interfaz))
            _SQL.Where(New TField("Cliente_Id"), OperadoresFiltros.Diferente, New TField(CStr(_Cols.Cliente_Id)))
            If _SQL.Open() Then
                Return _SQL.RowCount > 0
            Else
                Save_Msg(Me, _SQL.MSG_Error, "ExisteCodigoInterfaz")
                _MsgError = _SQL.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fills _Data with the other customers of the company that share _Cols.Cliente_Identificacion,
    ''' excluding _Cols.Cliente_Id; _Eof True means the identification is not used elsewhere. Col is
    ''' reset afterwards, so its keys and values must be set again before a following Insert or
    ''' Modify.
    ''' </summary>
    Public Function ClienteXIdentificacion() As Boolean

        Try

            Dim _SQL As New TQuery(_Transaccion.Conexion)
            _SQL.Selected(New TField("A", "Cliente_Id"))
            _SQL.Selected(New TField("A", "Cliente_Nombre"))
            _SQL.Selected(New TField("A", "Cliente_Cedula"))

            _SQL.From(New TFrom("Cliente", "A", True))

            _SQL.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _SQL.Where(New TField("A", "Cliente_Id"), OperadoresFiltros.Diferente, New TValue(_Cols.Cliente_Id))
            _SQL.Where(New TField("A", "Cliente_Identificacion"), OperadoresFiltros.Igual, New TValue(_Cols.Cliente_Identificacion))

            If _SQL.Open() Then
                _Eof = (_SQL.RowCount <= 0)
                Clear()
                _Data.Tables.Add(_SQL.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, _SQL.MSG_Error, "ObtenerProgramasCFActivos")
                _MsgError = _SQL.MSG_Error
                Return False
            End If


        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function


#End Region


#Region " Metodos Privados "

    ''' <summary>
    ''' Asks TClienteFrecuenteCanje which articles Col can redeem and stores its Data in
    ''' Col.Detalle; when Determinar_Articulos returns False, Detalle keeps its previous value.
    ''' There is no Try here, so an exception reaches the caller.
    ''' </summary>
    Private Sub Cargar_Art_Puntos()
        Dim _Clientes As New TClienteFrecuenteCanje(_Transaccion.Conexion)

        If _Clientes.Determinar_Articulos(_Cols) Then
            _Cols.Detalle = _Clientes.Data
        End If

    End Sub

    ''' <summary>
    ''' Reports whether the card in pMonederoTarj_Id is active in Monedero_Tarjetas. An empty card
    ''' id, a missing row, a failed query and an exception all give False, so False does not
    ''' distinguish an inactive card from a failed lookup.
    ''' </summary>
    Private Function Determina_Estado_Tarjeta(ByVal pEmp_Id As Integer, ByVal pMonederoTarj_Id As String) As Boolean

        Dim _Result As Boolean = False

        Try
            If pMonederoTarj_Id <> "" Then
                Dim _Sql_Str As New TQuery(_Transaccion.Conexion)
                _Sql_Str.Selected(New TField("A", "MonederoTarj_Activa"))

                _Sql_Str.From(New TFrom("Monedero_Tarjetas", "A", True))

                _Sql_Str.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
                _Sql_Str.Where(New TField("A", "MonederoTarj_Id"), OperadoresFiltros.Igual, New TValue(pMonederoTarj_Id))

                If _Sql_Str.Open Then
                    If _Sql_Str.RowCount > 0 Then _Result = CBool(_Sql_Str.Data.Rows(0)("MonederoTarj_Activa"))
                Else
                    Save_Msg(Me, _Sql_Str.MSG_Error, "Determina_Estado_Tarjeta")
                End If
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Return _Result
        End Try

        Return _Result

    End Function

    ''' <summary>
    ''' Reads Monedero_Activacion_Site from Monedero_Plan for the given plan; a plan id of zero or
    ''' less skips the query and gives False, as do a missing row and any failure.
    ''' </summary>
    Private Function Determina_Activacion_Site(ByVal pEmp_Id As Integer, ByVal pMonedero_Id As Integer) As Boolean

        Dim _Result As Boolean = False

        Try
            If pMonedero_Id > 0 Then
                Dim _Sql_Str As New TQuery(_Transaccion.Conexion)
                _Sql_Str.Selected(New TField("A", "Monedero_Activacion_Site"))

                _Sql_Str.From(New TFrom("Monedero_Plan", "A", True))

                _Sql_Str.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
                _Sql_Str.Where(New TField("A", "Monedero_Id"), OperadoresFiltros.Igual, New TValue(pMonedero_Id))

                If _Sql_Str.Open Then
                    If _Sql_Str.RowCount > 0 Then _Result = CBool(_Sql_Str.Data.Rows(0)("Monedero_Activacion_Site"))
                Else
                    Save_Msg(Me, _Sql_Str.MSG_Error, "Determinar_Activacion_Site")
                End If
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Return _Result
        End Try

        Return _Result

    End Function

    ''' <summary>
    ''' Returns the Monedero_Id linked to the card, or 0 when the card id is empty, not found or the
    ''' lookup fails; Record_Load passes this result to Determina_Activacion_Site, where 0 skips the
    ''' query.
    ''' </summary>
    Private Function Determina_Monedero(ByVal pEmp_Id As Integer, ByVal pMonederoTarj_Id As String) As Integer

        Dim _Result As Integer = 0

        Try
            If pMonederoTarj_Id <> "" Then
                Dim _Sql_Str As New TQuery(_Transaccion.Conexion)
                _Sql_Str.Selected(New TField("A", "Monedero_Id"))

                _Sql_Str.From(New TFrom("Monedero_Tarjetas", "A", True))

                _Sql_Str.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
                _Sql_Str.Where(New TField("A", "MonederoTarj_Id"), OperadoresFiltros.Igual, New TValue(pMonederoTarj_Id))

                If _Sql_Str.Open Then
                    If _Sql_Str.RowCount > 0 Then _Result = CInt(_Sql_Str.Data.Rows(0)("Monedero_Id"))
                Else
                    Save_Msg(Me, _Sql_Str.MSG_Error, "Determinar_Monedero")
                End If
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Return _Result
        End Try

        Return _Result

    End Function

    ''' <summary>
    ''' Copies the first row of _Data.Tables(0) into _Cols, with Initialize first so that fields not
    ''' set here start from their defaults. Text columns and some flags fall back to a default when
    ''' NULL. Columns read with CInt, CBool, CDbl or CStr must hold a value: a NULL makes the
    ''' conversion throw, and the calling lookup returns False through its Catch. Up to three extra
    ''' queries run for the card and wallet fields.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        ' *** Identificacion

        '*** Carga los campos del enumerador con los de la fila actual **
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = CInt(.Item("Emp_Id"))
            _Cols.Cliente_Id = CInt(.Item("Cliente_Id"))
            _Cols.Tipo_Id = CInt(.Item("Tipo_Id"))
            ' IIf evaluates both branches before choosing, which does no harm here because reading
            ' .Item on a NULL column returns DBNull rather than raising.
            _Cols.Nombre = IIf(Not IsDBNull(.Item("Cliente_Nombre")), .Item("Cliente_Nombre"), "")
            _Cols.Nombre_Comercial = IIf(Not IsDBNull(.Item("Cliente_Nombre_Comercial")), .Item("Cliente_Nombre_Comercial"), "")
            _Cols.Cedula = IIf(Not IsDBNull(.Item("Cliente_Cedula")), .Item("Cliente_Cedula"), "")
            _Cols.Cliente_Identificacion = IIf(Not IsDBNull(.Item("Cliente_Identificacion")), .Item("Cliente_Identificacion"), "")
            _Cols.Apdo = IIf(Not IsDBNull(.Item("Cliente_Apdo")), .Item("Cliente_Apdo"), "")
            _Cols.Direccion = IIf(Not IsDBNull(.Item("Cliente_Direccion")), .Item("Cliente_Direccion"), "")
            _Cols.Email = IIf(Not IsDBNull(.Item("Cliente_Email")), .Item("Cliente_Email"), "")
            _Cols.Celular = IIf(Not IsDBNull(.Item("Cliente_Celular")), .Item("Cliente_Celular"), "")
            _Cols.Fax = IIf(Not IsDBNull(.Item("Cliente_Fax")), .Item("Cliente_Fax"), "")
            _Cols.Telefono = IIf(Not IsDBNull(.Item("Cliente_Telefono")), .Item("Cliente_Telefono"), "")
            _Cols.Custom1 = IIf(Not IsDBNull(.Item("Cliente_Custom1")), .Item("Cliente_Custom1"), "")
            _Cols.Custom2 = IIf(Not IsDBNull(.Item("Cliente_Custom2")), .Item("Cliente_Custom2"), "")
            _Cols.Custom3 = IIf(Not IsDBNull(.Item("Cliente_Custom3")), .Item("Cliente_Custom3"), "")
            _Cols.Custom4 = IIf(Not IsDBNull(.Item("Cliente_Custom4")), .Item("Cliente_Custom4"), "")
            _Cols.Custom5 = IIf(Not IsDBNull(.Item("Cliente_Custom5")), .Item("Cliente_Custom5"), "")

            _Cols.Solo_Efectivo = IIf(Not IsDBNull(.Item("Cliente_Solo_Efectivo")), .Item("Cliente_Solo_Efectivo"), False)
            _Cols.Plazo = IIf(Not IsDBNull(.Item("Cliente_Plazo")), .Item("Cliente_Plazo"), 0)
            _Cols.Aplica_Dia_Primero = IIf(Not IsDBNull(.Item("Cliente_Aplica_Dia_Primero")), .Item("Cliente_Aplica_Dia_Primero"), False)
            ' A NULL start day falls back to 1, not 0.
            _Cols.Inicio_Dia_Primero = IIf(Not IsDBNull(.Item("Cliente_Inicio_Dia_Primero")), .Item("Cliente_Inicio_Dia_Primero"), 1)

            ' *** Credito
            _Cols.Credito_Limite = IIf(Not IsDBNull(.Item("Cliente_Credito_Limite")), .Item("Cliente_Credito_Limite"), "")
            _Cols.Credito_Saldo = IIf(Not IsDBNull(.Item("Cliente_Credito_Saldo")), .Item("Cliente_Credito_Saldo"), "")
            _Cols.Descuento = IIf(Not IsDBNull(.Item("Cliente_Descuento")), .Item("Cliente_Descuento"), "")
            _Cols.Precio = IIf(Not IsDBNull(.Item("Cliente_Precio")), .Item("Cliente_Precio"), "")

            ' *** Puntos
            _Cols.Punto_Gl_Canjeado = IIf(Not IsDBNull(.Item("Cliente_Punto_Gl_Canjeado")), .Item("Cliente_Punto_Gl_Canjeado"), "")
            _Cols.Punto_Gl_Ganado = IIf(Not IsDBNull(.Item("Cliente_Punto_Gl_Ganado")), .Item("Cliente_Punto_Gl_Ganado"), "")
            _Cols.Punto_Lc_Canjeado = IIf(Not IsDBNull(.Item("Cliente_Punto_Lc_Canjeado")), .Item("Cliente_Punto_Lc_Canjeado"), "")
            _Cols.Punto_Lc_Ganado = IIf(Not IsDBNull(.Item("Cliente_Punto_Lc_Ganado")), .Item("Cliente_Punto_Lc_Ganado"), "")

            ' *** Otros
            _Cols.EsDefault = IIf(Not IsDBNull(.Item("Cliente_Default")), .Item("Cliente_Default"), "")
            _Cols.Vendedor_Default = IIf(Not IsDBNull(.Item("Cliente_Default")), .Item("Cliente_Vendedor_Default"), 0)
            _Cols.Cobrador_Default = IIf(Not IsDBNull(.Item("Cliente_Default")), .Item("Cliente_Cobrador_Default"), 0)
            _Cols.Saldo_Prefactura = IIf(Not IsDBNull(.Item("Cliente_Saldo_Prefactura")), .Item("Cliente_Saldo_Prefactura"), 0)

            ' *** Sumario
            _Cols.Mayoreo = IIf(Not IsDBNull(.Item("Cliente_Mayoreo")), .Item("Cliente_Mayoreo"), False)
            _Cols.Contacto = IIf(Not IsDBNull(.Item("Cliente_Contacto")), .Item("Cliente_Contacto"), "")
            _Cols.Socio = IIf(Not IsDBNull(.Item("Cliente_Socio")), .Item("Cliente_Socio"), False)
            _Cols.Utilidad = IIf(Not IsDBNull(.Item("Cliente_Utilidad")), .Item("Cliente_Utilidad"), 0)
            _Cols.GLN = IIf(Not IsDBNull(.Item("Cliente_GLN")), .Item("Cliente_GLN"), "")

            ' Cadena_Id and Cliente_Factura_Vencida are converted directly, so the row must carry
            ' values for them.
            _Cols.Cadena_Id = CInt(.Item("Cadena_Id"))
            _Cols.Factura_Vencida = CBool(.Item("Cliente_Factura_Vencida"))

            ' Determinar el estado actual de la tarjeta del cliente
            _Cols.MonederoTarj_Id = CStr(.Item("MonederoTarj_Id"))
            ' These lookups depend on each other in order: Determina_Monedero finds the card's
            ' wallet plan, and that id is the input of Determina_Activacion_Site; an empty card id
            ' makes all three return False or 0 without querying.
            _Cols.MonederoTarj_Activa = Determina_Estado_Tarjeta(_Cols.Emp_Id, _Cols.MonederoTarj_Id)
            _Cols.MonederoTarj_Monedero_Id = Determina_Monedero(_Cols.Emp_Id, _Cols.MonederoTarj_Id)
            ' Determinar la activación del SITE
            _Cols.Monedero_Activacion_Site = Determina_Activacion_Site(_Cols.Emp_Id, _Cols.MonederoTarj_Monedero_Id)

            ' Columnas nuevas
            _Cols.CoPago = CDbl(.Item("Cliente_Copago"))
            ' From here on the columns are converted directly with no NULL fallback, and every
            ' keyed lookup's select list must include them.
            _Cols.TieneAfiliado = CBool(.Item("Cliente_TieneAfiliado"))
            _Cols.TieneArticuloRelacionado = CBool(.Item("Cliente_TieneArticuloRelacionado"))
            _Cols.ClienteFAS = CBool(.Item("Cliente_FAS"))
            _Cols.PermiteRecibirCorreos = CBool(.Item("Cliente_Recibe_Correos"))
            _Cols.Codigo_Interfaz = CStr(.Item("Codigo_Interfaz"))
            _Cols.Activo = CBool(.Item("Cliente_Activo"))
            '*** Cargar Datos de la Identificación del cliente ***
            _Cols.Cliente_DUI = CStr(.Item("Cliente_DUI"))
            _Cols.Cliente_Giro = CStr(.Item("Cliente_Giro"))
            _Cols.Cliente_Registro = CStr(.Item("Cliente_Registro"))
            _Cols.Cliente_Retencion_Aplica = CBool(.Item("Cliente_Retencion_Aplica"))
            _Cols.Cliente_Retencion_Monto = CDbl(.Item("Cliente_Retencion_Monto"))
            _Cols.Cliente_Retencion_Porcentaje = CDbl(.Item("Cliente_Retencion_Porcentaje"))
            _Cols.Cliente_Descuento_Tarjeta = CDbl(.Item("Cliente_Descuento_Tarjeta"))
            _Cols.Cliente_Percepcion_Aplica = CBool(.Item("Cliente_Percepcion_Aplica"))
            _Cols.Cliente_Percepcion_Monto = CDbl(.Item("Cliente_Percepcion_Monto"))
            _Cols.Cliente_Percepcion_Porcentaje = CDbl(.Item("Cliente_Percepcion_Porcentaje"))
            _Cols.Desc_Financiero = CDbl(.Item("Cliente_Desc_Financiero"))
            _Cols.Desc_FactContado = CBool(.Item("Cliente_Acepta_Desc_Factura_Contado"))
            _Cols.Desc_FactCredito = CBool(.Item("Cliente_Acepta_Desc_Factura_Credito"))
            _Cols.PlazoValidezCotizacion = CInt(.Item("Cliente_Plazo_Validez_Cotizacion"))
            _Cols.Cliente_Dato_Tributario_Vacio = CBool(.Item("Cliente_Dato_Tributario_Vacio"))

            ' *** Nivel1_Id ***
            Try
                ' The two levels are read inside their own Try, so a NULL or unconvertible value
                ' leaves them at their Initialize defaults; if only Nivel2 fails, Nivel1 keeps the
                ' value just read, and the load still succeeds.
                _Cols.Nivel1_Id = CInt(.Item("Nivel1_id"))
                _Cols.Nivel2_Id = CInt(.Item("Nivel2_id"))
            Catch ex As Exception

            End Try
            ' *** Fin agregando nivel1_Id ***

        End With

    End Sub

    ''' <summary>
    ''' Next id is the company's highest Cliente_Id plus one; a highest of 30000045 gives 30000046.
    ''' It returns 1 when the company has no clients; a failed query raises. Insert here draws ids from
    ''' the chain counter instead.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long

        Dim _SQL As New TQuery(_Transaccion.Conexion)
        _SQL.Selected(New TMax(New TField("A", "Cliente_id"), "Maximo"))
        _SQL.From(New TFrom("Cliente", "A", True))
        _SQL.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))

        If _SQL.Open Then
            ' MAX over a company with no rows returns one row holding NULL, which is why the
            ' DBNull check, not a row count, detects the empty case.
            If IsDBNull(_SQL.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return _SQL.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            ' Unlike the public methods, a query failure here leaves as an exception to the
            ' caller.
            Throw New Exception(_SQL.MSG_Error)
        End If

    End Function

    ''' <summary>
    ''' Looks up the tax identification record whose Identificacion_Id equals Col.Cedula and copies
    ''' its name and address into Col when they are non-empty; empty values keep Col's own. A
    ''' missing record leaves Col unchanged and still returns True; only an exception returns False
    ''' with its message.
    ''' </summary>
    Private Function Sobreescribir_DatosIdent() As Boolean
        Try

            Dim _Identificacion As New TFE_Identificacion_Tributaria(_Transaccion.Conexion)
            _Identificacion.Col.Identificacion_Id = _Cols.Cedula
            If _Identificacion.ListKey = True Then
                If _Identificacion.Col.Nombre <> String.Empty Then
                    _Cols.Nombre = _Identificacion.Col.Nombre
                End If
                If _Identificacion.Col.Direccion <> String.Empty Then
                    _Cols.Direccion = _Identificacion.Col.Direccion
                End If
            End If
            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fills _Data with id, name, address and cash-only flag of the customers in the chain of
    ''' branch pSuc_Id, found by pairing Cliente with Sucursal on company and chain. A numeric
    ''' pValor matches either the id or the name, any other text only the name; rows are sorted by
    ''' name and Col is reset.
    ''' </summary>
    Public Function Lista_x_Id_Nombre(ByVal pValor As String, ByVal pSuc_Id As Integer) As Boolean

        Try

            Dim _SQL As New TQuery(_Transaccion.Conexion)
            _SQL.Selected(New TField("A", "Cliente_Id", "Id"))
            _SQL.Selected(New TField("A", "Cliente_Nombre", "Nombre"))
            _SQL.Selected(New TField("A", "Cliente_Direccion", "Direccion"))
            _SQL.Selected(New TField("A", "Cliente_Solo_Efectivo", "Contado"))

            _SQL.From(New TFrom("Cliente", "A", True))
            _SQL.From(New TFrom("Sucursal", "S", True))

            _SQL.Where(New TField("A", "Cadena_Id"), OperadoresFiltros.Igual, New TField("S", "Cadena_Id"))
            _SQL.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
            ' The first two conditions pair each customer with branches of its own company and
            ' chain; with pSuc_Id fixed, only the customers of that branch's chain remain.
            _SQL.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _SQL.Where(New TField("S", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
            ' IsNumeric accepts text such as "12" or "1.5", and such values are then also tried
            ' against the id column.
            If IsNumeric(pValor) Then
                _SQL.WhereOR(New TField("A", "Cliente_Id"), OperadoresFiltros.Parecido, New TConjunto(pValor))
                _SQL.WhereOR(New TField("A", "Cliente_Nombre"), OperadoresFiltros.Parecido, New TConjunto(pValor))
            Else
                _SQL.Where(New TField("A", "Cliente_Nombre"), OperadoresFiltros.Parecido, New TConjunto(pValor))
            End If


            _SQL.OrdenBy("A", "Cliente_Nombre", TipoOrden.Ascendente)

            If _SQL.Open() Then
                _Eof = (_SQL.RowCount <= 0)
                Clear()
                _Data.Tables.Add(_SQL.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, _SQL.MSG_Error, "Lista_Cliente_Agente_Web")
                _MsgError = _SQL.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try


    End Function

#End Region


End Class
