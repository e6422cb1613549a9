' Records and reads cash withdrawals from a register closing (Caja_Cierre_Retiro) together with
' their currency, card, cheque and denomination lines, working on the key and amounts held in
' _Cols. Insert runs inside one transaction. It skips a withdrawal already stored identically,
' charges diversified withdrawals against a monthly expense budget, writes the header and each
' detail table, posts the totals to the closing through TOperacionCaja, and on a closing clears
' the pending automatic card rows. ListKey reads the header into _Cols through Record_Load and
' then runs the detail loaders, which each add a named table to _Data before copies are handed to
' _Cols. The origin module given to the constructor decides how the Retiro_id is picked, and
' failures reach callers as a False result with _MsgError set.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas


Public Class TRetiroCaja
    Inherits TManagerTable

#Region "Varibles Locales"
    ''' <summary>
    ''' Origin module codes, compared only in Insertar_Encabezado. The billing origin (2) keeps the
    ''' caller's Retiro_id, inventory (3) draws one from the range starting at 100, and the FactCedi
    ''' origin (4) takes the closing's highest id plus one.
    ''' </summary>
    Private Const cModulo_Facturacion As Integer = 2
    Private Const cModulo_Inventario As Integer = 3
    Private Const cModulo_FactCedi As Integer = 4

    ''' <summary>
    ''' _Cols is both the input for Insert and the output of ListKey. The list methods call
    ''' Initialize on it after loading, so their results are read from _Data rather than from _Cols.
    ''' </summary>
    Private _Cols As New TRegCajaRetiro
    ''' <summary>
    ''' Set once by the constructor; any value other than 3 or 4 leaves the Retiro_id chosen by the
    ''' caller untouched.
    ''' </summary>
    Private _Modulo_Origen As Integer = cModulo_Facturacion
#End Region

    ''' <summary>
    ''' The origin defaults to billing, so callers that pass only a connection get caller-assigned
    ''' withdrawal ids.
    ''' </summary>
    Sub New(ByVal pConexion As Acceso_Generico, Optional ByVal pModulo_Origen As Integer = cModulo_Facturacion)
        MyBase.New(pConexion)
        _Modulo_Origen = pModulo_Origen
    End Sub

#Region "Propiedades"
    ''' <summary>
    ''' The setter replaces the whole record object, including the Detalle and Denominaciones
    ''' DataSets that the insert methods read.
    ''' </summary>
    Public Property Col() As TRegCajaRetiro
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegCajaRetiro)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Loads the card lines of the one withdrawal whose five-part key is in _Cols into _Data, in
    ''' place of what _Data held before.
    ''' </summary>
    Public Function obtenerPagoXTarjeta() As Boolean

        Try
            Dim R_Query As New TQuery(_Transaccion.Conexion)

            R_Query.Selected(New TField("A", "Emp_id"))
            R_Query.Selected(New TField("A", "Suc_id"))
            R_Query.Selected(New TField("A", "Caja_id"))
            R_Query.Selected(New TField("A", "Cierre_id"))
            R_Query.Selected(New TField("A", "Retiro_id"))
            R_Query.Selected(New TField("A", "Tarjeta_id"))
            R_Query.Selected(New TField("A", "Tarjeta_Monto"))
            R_Query.From(New TFrom("Caja_Cierre_Retiro_Tarjetas", "A", True))
            R_Query.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            R_Query.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            R_Query.Where(New TField("A", "Caja_id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_id))
            R_Query.Where(New TField("A", "Cierre_id"), OperadoresFiltros.Igual, New TValue(_Cols.Cierre_id))
            R_Query.Where(New TField("A", "Retiro_id"), OperadoresFiltros.Igual, New TValue(_Cols.Retiro_id))

            ' Success returns True even when no row matched; only _Eof tells an empty result
            ' apart.
            If R_Query.Open Then
                _Eof = (R_Query.RowCount <= 0)
                Clear()
                _Data.Tables.Add(R_Query.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                ' The query's own error text is logged under this method's name and also left in
                ' _MsgError for the caller.
                MENSAJES.Metodos.Save_Msg(Me, R_Query.MSG_Error, "obtenerPagoXTarjeta")
                _MsgError = R_Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "obtenerPagoXTarjeta")
            _MsgError = ex.Message
            Return False
        End Try


    End Function
#End Region

#Region "Inserts"
    ''' <summary>
    ''' Each step after BeginTransaction reports failure by returning False with _MsgError set. Each
    ''' failure is turned into an exception here, so a single Catch rolls back everything written so
    ''' far. The header must be written before the details, because Insertar_Encabezado may assign
    ''' the Retiro_id that the details, Aplicar_Retiro_caja and the denominations all copy.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            ' A stored withdrawal equal to this one on every header column counts as success and
            ' nothing is written, so resending the same withdrawal does not duplicate it. The
            ' check runs before the transaction starts, and any error inside it reads as "not
            ' found", so the insert then goes ahead.
            If Retiro_Sincronizado() Then
                Return True
            End If

            _Transaccion.BeginTransaction()

            ' Retiro_Tipo "D" (after trimming and upper-casing, so " d" also counts) is stored
            ' with state DE. It must first pass the monthly budget check, which also adds its
            ' amount to the month's accumulated total inside this transaction. Every other type is
            ' stored with state AP. A Nothing Retiro_Tipo throws here and is rolled back like any
            ' other failure.
            If _Cols.Retiro_Tipo.Trim.ToUpper = "D" Then
                _Cols.Retiro_Estado = "DE"
                If Not Validar_Retiro_Diversificado() Then
                    Throw New System.Exception(_MsgError)
                End If
            Else
                _Cols.Retiro_Estado = "AP"
            End If

            If Not Insertar_Encabezado() Then
                Throw New System.Exception(_MsgError)
            End If

            If Not Insertar_Detalle_Monedas() Then
                Throw New System.Exception(_MsgError)
            End If

            If Not Insertar_Detalle_Cheques() Then
                Throw New System.Exception(_MsgError)
            End If

            If Not Insertar_Detalle_Tarjetas() Then
                Throw New System.Exception(_MsgError)
            End If

            ' Runs after all detail rows are written and before the denominations. A failure here
            ' still rolls back the header, the details and any budget update already made.
            If Not Aplicar_Retiro_caja() Then
                Throw New System.Exception(_MsgError)
            End If

            ' Denominations are optional: a Nothing Denominaciones DataSet, or rows whose total is
            ' not positive, insert nothing and still succeed.
            If Not Insertar_Denominaciones() Then
                Throw New System.Exception(_MsgError)
            End If

            ' Only a closing withdrawal deletes that closing's pending automatic card rows
            ' (Retiro_id 0), and it does so in the same transaction as the withdrawal.
            If _Cols.EsCierre Then
                If Not Inicializar_CierreTarjeta_Auto() Then
                    Throw New System.Exception(_MsgError)
                End If
            End If

            ' Commit is reached only after every step above has returned True.
            _Transaccion.Commit()

            Return True

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Modify reports success without writing anything and Remove returns False, so this class
    ''' offers no way to change or delete a stored withdrawal.
    ''' </summary>
    Public Overrides Function Modify() As Boolean

        Return True

    End Function
#End Region

    Public Overrides Function Remove() As Boolean

        Return False

    End Function

#Region "Listas Estandar"

    ''' <summary>
    ''' Lists withdrawals of one register (Param.Empresa, Param.Sucursal, Param.Caja), ordered by
    ''' closing and then by withdrawal id, and puts the result in _Data.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean

        Try

            Dim Query As New TQuery(_Transaccion.Conexion)

            Query.Selected(New TField("A", "Emp_id"))
            Query.Selected(New TField("A", "Suc_id"))
            Query.Selected(New TField("A", "Caja_id"))
            Query.Selected(New TField("A", "Cierre_id"))
            Query.Selected(New TField("A", "Retiro_id"))
            Query.Selected(New TField("A", "Operacion_id"))
            Query.Selected(New TField("A", "Usuario_id"))
            Query.Selected(New TField("A", "Retiro_Fecha"))
            Query.Selected(New TField("A", "Retiro_Usuario_Autoriza"))
            Query.Selected(New TField("A", "Retiro_Efectivo"))
            Query.Selected(New TField("A", "Retiro_MonedaExt"))
            Query.Selected(New TField("A", "Retiro_Cheque"))
            Query.Selected(New TField("A", "Retiro_Tarjeta"))
            Query.Selected(New TField("A", "Retiro_Monedero"))
            Query.Selected(New TField("A", "Retiro_Cupon"))
            Query.Selected(New TField("A", "Retiro_NotaCredito"))
            Query.Selected(New TField("A", "Retiro_FondoCaja"))
            Query.Selected(New TField("A", "Retiro_Tipo"))
            Query.Selected(New TField("A", "TipoGasto_id"))
            Query.From(New TFrom("Caja_Cierre_Retiro", "A", True))

            Query.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Query.Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
            Query.Where(New TField("Caja_id"), OperadoresFiltros.Igual, New TValue(Param.Caja))

            ' The filter is trimmed and upper-cased, so " fecha" selects the date range. CIERRE
            ' narrows the list to closing Param.Id. FECHA keeps withdrawals from FechaDesde to
            ' FechaHasta, both ends included. Any other text adds no condition and returns every
            ' withdrawal of the register. A Nothing Filtro throws, and the Catch returns False.
            Select Case Param.Filtro.ToUpper.Trim
                Case "CIERRE"
                    Query.Where(New TField("Cierre_id"), OperadoresFiltros.Igual, New TValue(Param.Id))
                Case "FECHA"
                    Query.Where(New TField("Retiro_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(Param.FechaDesde))
                    Query.Where(New TField("Retiro_Fecha"), OperadoresFiltros.MenorOIgual, New TValue(Param.FechaHasta))
                Case Else

            End Select

            Query.OrdenBy(New TField("A", "Cierre_id"))
            Query.OrdenBy(New TField("A", "Retiro_id"))

            ' As in the other list methods, an empty result is still True, and _Eof is what tells
            ' the caller that nothing matched.
            If Query.Open Then
                _Eof = (Query.RowCount <= 0)
                Clear()
                _Data.Tables.Add(Query.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, Query.MSG_Error, "Retiro Caja List")
                _MsgError = Query.MSG_Error
                Return False
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Loads one withdrawal by the full key in _Cols. The header goes into _Cols through
    ''' Record_Load, and the detail tables follow through Carga_Detalle_Retiro. After success _Data
    ''' holds Encabezado, Monedas, Tarjetas, Cheques and Denominaciones. _Eof ends up reflecting the
    ''' last detail query (denominations), not the header, because each loader overwrites it.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean

        Try

            Dim Query As New TQuery(_Transaccion.Conexion)

            Query.Selected(New TField("A", "Emp_id"))
            Query.Selected(New TField("A", "Suc_id"))
            Query.Selected(New TField("A", "Caja_id"))
            Query.Selected(New TField("A", "Cierre_id"))
            Query.Selected(New TField("A", "Retiro_id"))
            Query.Selected(New TField("A", "Operacion_id"))
            Query.Selected(New TField("A", "Usuario_id"))
            Query.Selected(New TField("A", "Retiro_Fecha"))
            Query.Selected(New TField("A", "Retiro_Usuario_Autoriza"))
            Query.Selected(New TField("A", "Retiro_Efectivo"))
            Query.Selected(New TField("A", "Retiro_MonedaExt"))
            Query.Selected(New TField("A", "Retiro_Cheque"))
            Query.Selected(New TField("A", "Retiro_Tarjeta"))
            Query.Selected(New TField("A", "Retiro_Monedero"))
            Query.Selected(New TField("A", "Retiro_Cupon"))
            Query.Selected(New TField("A", "Retiro_NotaCredito"))
            Query.Selected(New TField("A", "Retiro_FondoCaja"))
            Query.Selected(New TField("A", "Retiro_Tipo"))
            Query.Selected(New TField("A", "TipoGasto_id"))
            Query.From(New TFrom("Caja_Cierre_Retiro", "A", True))

            Query.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            Query.Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            Query.Where(New TField("Caja_id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_id))
            Query.Where(New TField("Cierre_id"), OperadoresFiltros.Igual, New TValue(_Cols.Cierre_id))
            Query.Where(New TField("Retiro_id"), OperadoresFiltros.Igual, New TValue(_Cols.Retiro_id))

            If Query.Open Then
                If Query.RowCount > 0 Then
                    _Eof = False
                    ' Record_Load reads the first table of _Data, so the header has to be the
                    ' first table added after Clear.
                    Clear()
                    Query.Data.TableName = "Encabezado"
                    _Data.Tables.Add(Query.Data)
                    Record_Load()
                    ' If any detail load fails, the header already copied into _Cols is discarded
                    ' and a generic message replaces _MsgError. The detail loader's own error was
                    ' logged before that.
                    If Carga_Detalle_Retiro() Then
                        Return True
                    Else
                        _MsgError = "No se pudo cargar el detalle del retiro"
                        _Cols.Initialize()
                        Return False
                    End If
                Else
                    ' A key that matches nothing is not logged; it only sets _Eof and the "No hay
                    ' datos" message.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                MENSAJES.Metodos.Save_Msg(Me, Query.MSG_Error, "Retiro Caja ListKey")
                _MsgError = Query.MSG_Error
                Return False
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function
#End Region

    ''' <summary>
    ''' Runs the same budget test as Validar_Retiro_Diversificado but never creates the month's
    ''' accumulated row nor adds to it, so a withdrawal can be checked without changing stored
    ''' totals. Its errors carry the same "[Validar_Retiro_Diversificado]" prefix as the writing
    ''' version.
    ''' </summary>
    Public Function Validar_Retiro_Diversificado_Adic() As Boolean

        Try

            ' The period key is the current year and month from the clock, with the year as four
            ' digits and the month as two, so month 3 ends in "03". The withdrawal's own Fecha is
            ' not used.
            Dim strPeriodo As String = Format(Now.Year, "0000") + Format(Now.Month, "00")
            Dim MontoMaximo As Double = 0
            Dim MontoAcumulado As Double = 0
            ' The amount charged to the budget is every payment form withdrawn minus the cash
            ' float. For example, Efectivo 500, Cheque 200 and Retiro_FondoCaja 100, with the rest
            ' at 0, give 600.
            Dim MontoRetiroDiv As Double = _Cols.Efectivo + _Cols.MonedaExt + _Cols.Cheque + _Cols.Tarjeta + _Cols.Monedero + _Cols.Cupon + _Cols.NotaCredito - _Cols.Retiro_FondoCaja

            'Consulto el saldo del gasto en la tabla Tipo_Gasto_X_Sucursal_Acumulado
            Dim Qry As New TQuery(_Transaccion.Conexion)

            Qry.Selected(New TField("A", "TGS_MontoMaximo", "Maximo"))
            Qry.Selected(New TField("A", "TGS_MontoAcumulado", "Acumulado"))
            Qry.From(New TFrom("Tipo_Gasto_X_Sucursal_Acumulado", "A", True))
            Qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            Qry.Where(New TField("A", "TipoGasto_Id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoGasto_id))
            Qry.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            Qry.Where(New TField("A", "Periodo"), OperadoresFiltros.Igual, New TValue(strPeriodo))

            If Qry.Open Then
                ' A month that already has an accumulated row uses its stored maximum and running
                ' total. Both values are converted implicitly to Double, so a NULL in either
                ' column throws and the method returns False.
                If Qry.RowCount > 0 Then
                    MontoMaximo = Qry.Data.Rows(0).Item("Maximo")
                    MontoAcumulado = Qry.Data.Rows(0).Item("Acumulado")
                Else

                    'Si no tiene registros en la tabla de acumulados, obtengo el máximo desde la tabla base
                    Qry = New TQuery(_Transaccion.Conexion)
                    Qry.Selected(New TField("A", "TGS_MontoMaximo", "Maximo"))
                    Qry.From(New TFrom("Tipo_Gasto_X_Sucursal", "A", True))
                    Qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                    Qry.Where(New TField("A", "TipoGasto_Id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoGasto_id))
                    Qry.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))

                    If Qry.Open Then
                        ' With no row for the month, the base table's maximum applies with nothing
                        ' accumulated. Without a base row the expense type is not set up for the
                        ' branch, and the withdrawal is rejected.
                        If Qry.RowCount > 0 Then
                            MontoMaximo = Qry.Data.Rows(0).Item("Maximo")
                            MontoAcumulado = 0
                        Else
                            Throw New System.Exception("El tipo de gasto es inválido o no se encuentra activo en la sucursal.")
                        End If
                    Else
                        Throw New System.Exception(Qry.MSG_Error)
                    End If

                End If
            Else
                Throw New System.Exception(Qry.MSG_Error)
            End If

            ' The test is strictly greater-than, so reaching the maximum exactly is allowed. With
            ' a maximum of 10,000, an accumulated 9,400 plus 600 passes, while 9,500 plus 600
            ' fails.
            If MontoAcumulado + MontoRetiroDiv > MontoMaximo Then
                Throw New System.Exception("El total del retiro diversificado más su acumulado sobrepasa el máximo permitido en la sucursal para el tipo de gasto.")
            End If

            Return True

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, "[Validar_Retiro_Diversificado] " + ex.Message, ex.Source)
            _MsgError = "[Validar_Retiro_Diversificado] " + ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Lists the closing's automatic card rows that are not yet tied to a withdrawal (Retiro_id 0),
    ''' with the card and authorizer names. These are the same rows that
    ''' Inicializar_CierreTarjeta_Auto deletes when a closing withdrawal is inserted.
    ''' </summary>
    Public Function Lista_TarjetaAuto_Pendiente() As Boolean

        Try

            ' Left joins keep every pending row even when its card or authorizer has no match in
            ' the catalogues; the name columns then come back NULL.
            Dim JT As New TJoin(TTipoJoin.Left, "Tarjeta", "T", True)
            With JT
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("T", "Emp_Id"))
                .Where(New TField("A", "Tarjeta_Id"), OperadoresFiltros.Igual, New TField("T", "Tarjeta_Id"))
            End With

            Dim JA As New TJoin(TTipoJoin.Left, "Autorizador_Tarjeta", "AT", True)
            With JA
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("AT", "Emp_Id"))
                .Where(New TField("A", "Autorizador_id"), OperadoresFiltros.Igual, New TField("AT", "Autorizador_id"))
            End With

            Dim Qry As New TQuery(_Transaccion.Conexion)

            Qry.Selected(New TField("A", "Emp_id"))
            Qry.Selected(New TField("A", "Suc_id"))
            Qry.Selected(New TField("A", "Caja_id"))
            Qry.Selected(New TField("A", "Cierre_id"))
            Qry.Selected(New TField("A", "Retiro_id"))
            Qry.Selected(New TField("A", "Tarjeta_id"))
            Qry.Selected(New TField("A", "Autorizador_id"))
            Qry.Selected(New TField("A", "Tarjeta_Monto"))
            Qry.Selected(New TField("A", "Tarjeta_Impuesto"))
            Qry.Selected(New TField("T", "Tarjeta_Nombre"))
            Qry.Selected(New TField("AT", "Autorizador_Nombre"))

            Qry.From(New TFrom("Caja_Cierre_Retiro_Tarjetas_Auto", "A", True))
            Qry.From(JT)
            Qry.From(JA)

            Qry.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            Qry.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            Qry.Where(New TField("A", "Caja_id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_id))
            Qry.Where(New TField("A", "Cierre_id"), OperadoresFiltros.Igual, New TValue(_Cols.Cierre_id))
            Qry.Where(New TField("A", "Retiro_id"), OperadoresFiltros.Igual, New TValue(0))

            If Qry.Open Then
                _Eof = (Qry.RowCount <= 0)
                Clear()
                _Data.Tables.Add(Qry.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                ' A failed query is turned into an exception so that the single Catch logs it and
                ' returns False.
                Throw New System.Exception(Qry.MSG_Error)
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Lista_TarjetaAuto_Pendiente")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

#Region "Load"
    ''' <summary>
    ''' Copies row 0 of the first table in _Data into _Cols with direct casts. A NULL in any column
    ''' makes CType throw, which ListKey's Catch turns into False. Retiro_Estado is not read back,
    ''' and Detalle and Denominaciones are filled later by Carga_Detalle_Retiro.
    ''' </summary>
    Protected Overrides Sub Record_Load()

        _Cols.Initialize()

        With _Data.Tables(0).Rows(0)
            _Cols.Emp_id = CType(.Item("Emp_id"), Integer)
            _Cols.Suc_id = CType(.Item("Suc_id"), Integer)
            _Cols.Caja_id = CType(.Item("Caja_id"), Integer)
            _Cols.Cierre_id = CType(.Item("Cierre_id"), Integer)
            _Cols.Retiro_id = CType(.Item("Retiro_id"), Integer)
            _Cols.Operacion_id = CType(.Item("Operacion_id"), Integer)
            _Cols.Usuario_id = CType(.Item("Usuario_id"), Integer)
            _Cols.Fecha = CType(.Item("Retiro_Fecha"), Date)
            _Cols.Usuario_Autoriza = CType(.Item("Retiro_Usuario_Autoriza"), Integer)
            _Cols.Efectivo = CType(.Item("Retiro_Efectivo"), Double)
            _Cols.MonedaExt = CType(.Item("Retiro_MonedaExt"), Double)
            _Cols.Cheque = CType(.Item("Retiro_Cheque"), Double)
            _Cols.Tarjeta = CType(.Item("Retiro_Tarjeta"), Double)
            _Cols.Monedero = CType(.Item("Retiro_Monedero"), Double)
            _Cols.Cupon = CType(.Item("Retiro_Cupon"), Double)
            _Cols.NotaCredito = CType(.Item("Retiro_NotaCredito"), Double)
            _Cols.Retiro_FondoCaja = CType(.Item("Retiro_FondoCaja"), Double)
            _Cols.Retiro_Tipo = CType(.Item("Retiro_Tipo"), String)
            _Cols.TipoGasto_id = CType(.Item("TipoGasto_id"), Integer)
        End With

    End Sub
#End Region

#Region "Otras Funciones"

    ''' <summary>
    ''' The next id is the highest Retiro_id in the closing plus one, or 1 when the closing has none;
    ''' a failed query throws with its error. The inventory range is included, so ids 1, 2 and 100
    ''' give 101.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        ' Unlike Obtener_Retiro_Id_Inventario, a failing query here throws instead of falling
        ' back, and the exception passes through Insertar_Encabezado to Insert's Catch, which
        ' rolls the insert back.
        Dim Query As New TQuery(_Transaccion.Conexion)

        Query.Selected(New TMax(New TField("A", "Retiro_id"), "Maximo"))
        Query.From(New TFrom("Caja_Cierre_Retiro", "A", True))
        Query.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
        Query.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
        Query.Where(New TField("A", "Caja_id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_id))
        Query.Where(New TField("A", "Cierre_id"), OperadoresFiltros.Igual, New TValue(_Cols.Cierre_id))

        If Query.Open Then
            ' MAX over no matching rows yields one row holding NULL, so DBNull, not an empty
            ' result, marks a closing that has no withdrawals yet.
            If IsDBNull(Query.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return CType(Query.Data.Rows(0).Item("Maximo") + 1, Long)
            End If
        Else
            Throw New System.Exception(Query.MSG_Error)
        End If
    End Function

    ''' <summary>
    ''' Withdrawals from the inventory origin take ids from 100 up. The result is the highest id of
    ''' at least 100 in the closing plus one, or 100 when there is none. Ids 1, 2, 100 and 101 give
    ''' 102, while ids 1 and 2 give 100. A failed query also yields 100 instead of an error.
    ''' </summary>
    Private Function Obtener_Retiro_Id_Inventario() As Long
        Dim Query As New TQuery(_Transaccion.Conexion)

        Query.Selected(New TMax(New TField("A", "Retiro_id"), "Maximo"))
        Query.From(New TFrom("Caja_Cierre_Retiro", "A", True))
        Query.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
        Query.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
        Query.Where(New TField("A", "Caja_id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_id))
        Query.Where(New TField("A", "Cierre_id"), OperadoresFiltros.Igual, New TValue(_Cols.Cierre_id))
        Query.Where(New TField("A", "Retiro_id"), OperadoresFiltros.MayorOIgual, New TValue(100))

        If Query.Open Then
            If IsDBNull(Query.Data.Rows(0).Item("Maximo")) Then
                Return 100
            Else
                Return CType(Query.Data.Rows(0).Item("Maximo") + 1, Long)
            End If
        Else
            Return 100
        End If
    End Function

    ''' <summary>
    ''' Looks for a stored withdrawal that equals the one in _Cols on the key, operation, user,
    ''' date, authorizer, every amount, type and expense type; Retiro_Estado is not compared. For
    ''' the inventory and FactCedi origins, the Retiro_id compared is the one in _Cols before
    ''' Insertar_Encabezado assigns a new one. Query errors and exceptions both answer False.
    ''' </summary>
    Private Function Retiro_Sincronizado() As Boolean

        Try

            Dim Qr As New TQuery(_Transaccion.Conexion)

            With Qr
                .Selected(New TField("Retiro_Id"))
                .From(New TFrom("Caja_Cierre_Retiro", True))
                .Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                .Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
                .Where(New TField("Caja_id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_id))
                .Where(New TField("Cierre_id"), OperadoresFiltros.Igual, New TValue(_Cols.Cierre_id))
                .Where(New TField("Retiro_id"), OperadoresFiltros.Igual, New TValue(_Cols.Retiro_id))
                .Where(New TField("Operacion_id"), OperadoresFiltros.Igual, New TValue(_Cols.Operacion_id))
                .Where(New TField("Usuario_id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_id))
                .Where(New TField("Retiro_Fecha"), OperadoresFiltros.Igual, New TValue(_Cols.Fecha))
                .Where(New TField("Retiro_Usuario_Autoriza"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Autoriza))
                .Where(New TField("Retiro_Efectivo"), OperadoresFiltros.Igual, New TValue(_Cols.Efectivo))
                .Where(New TField("Retiro_MonedaExt"), OperadoresFiltros.Igual, New TValue(_Cols.MonedaExt))
                .Where(New TField("Retiro_Cheque"), OperadoresFiltros.Igual, New TValue(_Cols.Cheque))
                .Where(New TField("Retiro_Tarjeta"), OperadoresFiltros.Igual, New TValue(_Cols.Tarjeta))
                .Where(New TField("Retiro_Monedero"), OperadoresFiltros.Igual, New TValue(_Cols.Monedero))
                .Where(New TField("Retiro_Cupon"), OperadoresFiltros.Igual, New TValue(_Cols.Cupon))
                .Where(New TField("Retiro_NotaCredito"), OperadoresFiltros.Igual, New TValue(_Cols.NotaCredito))
                .Where(New TField("Retiro_FondoCaja"), OperadoresFiltros.Igual, New TValue(_Cols.Retiro_FondoCaja))
                .Where(New TField("Retiro_Tipo"), OperadoresFiltros.Igual, New TValue(_Cols.Retiro_Tipo))
                .Where(New TField("TipoGasto_id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoGasto_id))
            End With

            If Qr.Open Then
                If Qr.RowCount > 0 Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If

        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' The version Insert uses: besides the budget test, it writes to
    ''' Tipo_Gasto_X_Sucursal_Acumulado. It has to run inside Insert's transaction so that a later
    ''' failure undoes both the new month row and the added amount.
    ''' </summary>
    Private Function Validar_Retiro_Diversificado() As Boolean

        Try

            ' As in the read-only check, the period comes from the clock, not from the withdrawal
            ' date.
            Dim strPeriodo As String = Format(Now.Year, "0000") + Format(Now.Month, "00")
            Dim MontoMaximo As Double = 0
            Dim MontoAcumulado As Double = 0
            Dim MontoRetiroDiv As Double = _Cols.Efectivo + _Cols.MonedaExt + _Cols.Cheque + _Cols.Tarjeta + _Cols.Monedero + _Cols.Cupon + _Cols.NotaCredito - _Cols.Retiro_FondoCaja

            'Consulto el saldo del gasto en la tabla Tipo_Gasto_X_Sucursal_Acumulado
            Dim Qry As New TQuery(_Transaccion.Conexion)

            Qry.Selected(New TField("A", "TGS_MontoMaximo", "Maximo"))
            Qry.Selected(New TField("A", "TGS_MontoAcumulado", "Acumulado"))
            Qry.From(New TFrom("Tipo_Gasto_X_Sucursal_Acumulado", "A", True))
            Qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            Qry.Where(New TField("A", "TipoGasto_Id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoGasto_id))
            Qry.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            Qry.Where(New TField("A", "Periodo"), OperadoresFiltros.Igual, New TValue(strPeriodo))

            If Qry.Open Then
                If Qry.RowCount > 0 Then
                    MontoMaximo = Qry.Data.Rows(0).Item("Maximo")
                    MontoAcumulado = Qry.Data.Rows(0).Item("Acumulado")
                Else

                    'Si no tiene registros en la tabla de acumulados, obtengo el máximo desde la tabla base
                    Qry = New TQuery(_Transaccion.Conexion)
                    Qry.Selected(New TField("A", "TGS_MontoMaximo", "Maximo"))
                    Qry.From(New TFrom("Tipo_Gasto_X_Sucursal", "A", True))
                    Qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                    Qry.Where(New TField("A", "TipoGasto_Id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoGasto_id))
                    Qry.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))

                    If Qry.Open Then
                        If Qry.RowCount > 0 Then
                            ' The first diversified withdrawal of a month creates the month's row,
                            ' copying the base maximum and starting the total at 0, so the update
                            ' below finds a row to add to.
                            Dim ItmAcum As New TInsert(_Transaccion.Conexion)
                            With ItmAcum
                                .Table = "Tipo_Gasto_X_Sucursal_Acumulado"
                                .Into("Emp_id", New TValue(_Cols.Emp_id))
                                .Into("TipoGasto_Id", New TValue(_Cols.TipoGasto_id))
                                .Into("Suc_Id", New TValue(_Cols.Suc_id))
                                .Into("Periodo", New TValue(strPeriodo))
                                .Into("TGS_MontoMaximo", New TValue(Qry.Data.Rows(0).Item("Maximo")))
                                .Into("TGS_MontoAcumulado", New TValue(0))
                                .Into("TGS_Fec_Actualizacion", New TValue(Now))
                            End With

                            If ItmAcum.Execute Then
                                MontoMaximo = Qry.Data.Rows(0).Item("Maximo")
                                MontoAcumulado = 0
                            Else
                                Throw New System.Exception(ItmAcum.MSG_Error)
                            End If
                        Else
                            Throw New System.Exception("El tipo de gasto es inválido o no se encuentra activo en la sucursal.")
                        End If
                    Else
                        Throw New System.Exception(Qry.MSG_Error)
                    End If

                End If
            Else
                Throw New System.Exception(Qry.MSG_Error)
            End If

            ' The update below runs only after this test passes, so a rejected withdrawal leaves
            ' the month's total as it was.
            If MontoAcumulado + MontoRetiroDiv > MontoMaximo Then
                Throw New System.Exception("El total del retiro diversificado más su acumulado sobrepasa el máximo permitido en la sucursal para el tipo de gasto.")
            End If

            ' The database adds the amount to the stored column instead of writing back the value
            ' read earlier, so the total grows by exactly this withdrawal. When the cash float
            ' exceeds the other amounts, the amount is negative and the total goes down.
            Dim ItmUpdate As New TUpdate(_Transaccion.Conexion)
            With ItmUpdate
                .Table = "Tipo_Gasto_X_Sucursal_Acumulado"
                .SetValue("TGS_MontoAcumulado", New TExpOperation(New TField("TGS_MontoAcumulado"), OperacionExp.Suma, New TValue(MontoRetiroDiv)))
                .SetValue("TGS_Fec_Actualizacion", New TValue(Now))
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                .Where(New TField("TipoGasto_Id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoGasto_id))
                .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
                .Where(New TField("Periodo"), OperadoresFiltros.Igual, New TValue(strPeriodo))
            End With

            If Not ItmUpdate.Execute Then
                Throw New System.Exception(ItmUpdate.MSG_Error)
            End If

            Return True

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, "[Validar_Retiro_Diversificado] " + ex.Message, ex.Source)
            _MsgError = "[Validar_Retiro_Diversificado] " + ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Picks the Retiro_id by origin and then writes every header column, including the state
    ''' chosen in Insert. The id written stays in _Cols.Retiro_id, where the detail inserts,
    ''' Aplicar_Retiro_caja and Insertar_Denominaciones pick it up. An exception from
    ''' GetNext_Identity is not caught here and reaches Insert's Catch.
    ''' </summary>
    Protected Function Insertar_Encabezado() As Boolean

        Dim Iqr As New TInsert(_Transaccion.Conexion)

        If _Modulo_Origen = cModulo_Inventario Then
            _Cols.Retiro_id = Obtener_Retiro_Id_Inventario()
        ElseIf _Modulo_Origen = cModulo_FactCedi Then
            _Cols.Retiro_id = GetNext_Identity()
        End If

        With Iqr

            .Table = "Caja_Cierre_Retiro"
            .Into("Emp_id", New TValue(_Cols.Emp_id))
            .Into("Suc_id", New TValue(_Cols.Suc_id))
            .Into("Caja_id", New TValue(_Cols.Caja_id))
            .Into("Cierre_id", New TValue(_Cols.Cierre_id))
            .Into("Retiro_id", New TValue(_Cols.Retiro_id))
            .Into("Operacion_id", New TValue(_Cols.Operacion_id))
            .Into("Usuario_id", New TValue(_Cols.Usuario_id))
            .Into("Retiro_Fecha", New TValue(_Cols.Fecha))
            .Into("Retiro_Usuario_Autoriza", New TValue(_Cols.Usuario_Autoriza))
            .Into("Retiro_Efectivo", New TValue(_Cols.Efectivo))
            .Into("Retiro_MonedaExt", New TValue(_Cols.MonedaExt))
            .Into("Retiro_Cheque", New TValue(_Cols.Cheque))
            .Into("Retiro_Tarjeta", New TValue(_Cols.Tarjeta))
            .Into("Retiro_Monedero", New TValue(_Cols.Monedero))
            .Into("Retiro_Cupon", New TValue(_Cols.Cupon))
            .Into("Retiro_NotaCredito", New TValue(_Cols.NotaCredito))
            .Into("Retiro_FondoCaja", New TValue(_Cols.Retiro_FondoCaja))
            .Into("Retiro_Tipo", New TValue(_Cols.Retiro_Tipo))
            .Into("TipoGasto_id", New TValue(_Cols.TipoGasto_id))
            .Into("Retiro_Estado", New TValue(_Cols.Retiro_Estado))

        End With

        If Iqr.Execute Then
            Return True
        Else
            _MsgError = Iqr.MSG_Error
            Return False
        End If
    End Function

    ''' <summary>
    ''' Writes one Caja_Cierre_Retiro_Monedas row per row of Detalle's "Monedas" table, keyed by the
    ''' header key and the row's Moneda_id, and stamps each with the withdrawal's state. An empty
    ''' table inserts nothing and succeeds. The first failed row stops the loop, and the rows before
    ''' it are left for Insert's rollback. A missing table or a Nothing Detalle throws, and Insert
    ''' catches it.
    ''' </summary>
    Protected Function Insertar_Detalle_Monedas() As Boolean

        Dim Iqr As New TInsert(_Transaccion.Conexion)

        For Each dr As DataRow In _Cols.Detalle.Tables("Monedas").Rows

            With Iqr
                .Clear()
                .Table = "Caja_Cierre_Retiro_Monedas"
                .Into("Emp_id", New TValue(_Cols.Emp_id))
                .Into("Suc_id", New TValue(_Cols.Suc_id))
                .Into("Caja_id", New TValue(_Cols.Caja_id))
                .Into("Cierre_id", New TValue(_Cols.Cierre_id))
                .Into("Retiro_id", New TValue(_Cols.Retiro_id))
                .Into("Moneda_id", New TValue(dr.Item("Moneda_id")))
                .Into("Moneda_Monto", New TValue(dr.Item("Moneda_Monto")))
                .Into("Moneda_Cambio", New TValue(dr.Item("Moneda_Cambio")))
                .Into("Retiro_Estado", New TValue(_Cols.Retiro_Estado))
            End With

            If Not Iqr.Execute Then
                _MsgError = Iqr.MSG_Error
                Return False
            End If

        Next dr

        Return True

    End Function

    ''' <summary>
    ''' Follows the currency pattern for the "Tarjetas" table. Each row must carry Tarjeta_id,
    ''' Tarjeta_Monto, Autorizador_id and Tarjeta_Impuesto, and unlike the currency rows no state is
    ''' stored.
    ''' </summary>
    Protected Function Insertar_Detalle_Tarjetas() As Boolean

        Dim Iqr As New TInsert(_Transaccion.Conexion)

        For Each dr As DataRow In _Cols.Detalle.Tables("Tarjetas").Rows

            With Iqr
                .Clear()
                .Table = "Caja_Cierre_Retiro_Tarjetas"
                .Into("Emp_id", New TValue(_Cols.Emp_id))
                .Into("Suc_id", New TValue(_Cols.Suc_id))
                .Into("Caja_id", New TValue(_Cols.Caja_id))
                .Into("Cierre_id", New TValue(_Cols.Cierre_id))
                .Into("Retiro_id", New TValue(_Cols.Retiro_id))
                .Into("Tarjeta_id", New TValue(dr.Item("Tarjeta_id")))
                .Into("Tarjeta_Monto", New TValue(dr.Item("Tarjeta_Monto")))
                .Into("Autorizador_Id", New TValue(dr.Item("Autorizador_id")))
                .Into("Tarjeta_Impuesto", New TValue(dr.Item("Tarjeta_Impuesto")))

            End With

            If Not Iqr.Execute Then
                _MsgError = Iqr.MSG_Error
                Return False
            End If

        Next

        Return True

    End Function

    ''' <summary>
    ''' Follows the same pattern for the "Cheques" table, storing only the cheque id and amount of
    ''' each row.
    ''' </summary>
    Protected Function Insertar_Detalle_Cheques() As Boolean

        Dim Iqr As New TInsert(_Transaccion.Conexion)

        For Each dr As DataRow In _Cols.Detalle.Tables("Cheques").Rows

            With Iqr
                .Clear()
                .Table = "Caja_Cierre_Retiro_cheques"
                .Into("Emp_id", New TValue(_Cols.Emp_id))
                .Into("Suc_id", New TValue(_Cols.Suc_id))
                .Into("Caja_id", New TValue(_Cols.Caja_id))
                .Into("Cierre_id", New TValue(_Cols.Cierre_id))
                .Into("Retiro_id", New TValue(_Cols.Retiro_id))
                .Into("Cheque_id", New TValue(dr.Item("Cheque_id")))
                .Into("Cheque_Monto", New TValue(dr.Item("Cheque_Monto")))
            End With

            If Not Iqr.Execute Then
                _MsgError = Iqr.MSG_Error
                Return False
            End If
        Next

        Return True

    End Function

    ''' <summary>
    ''' Hands the withdrawal's totals to TOperacionCaja on the same connection so that the closing's
    ''' withdrawn amounts are updated. Cash and foreign currency are merged into one figure, so
    ''' Efectivo 300 and MonedaExt 50 are posted as Ret_Efectivo 350. The cash float goes in as
    ''' Cierre_Retiro_Monto_Apertura.
    ''' </summary>
    Protected Function Aplicar_Retiro_caja() As Boolean

        Dim CCR As New TOperacionCaja(_Transaccion.Conexion)

        CCR.Col.Emp_id = _Cols.Emp_id
        CCR.Col.Suc_id = _Cols.Suc_id
        CCR.Col.Caja_id = _Cols.Caja_id
        CCR.Col.Cierre_id = _Cols.Cierre_id
        CCR.Col.Ret_Cheque = _Cols.Cheque
        CCR.Col.Ret_Cupon = _Cols.Cupon
        CCR.Col.Ret_Efectivo = _Cols.Efectivo + _Cols.MonedaExt
        CCR.Col.Ret_Monedero = _Cols.Monedero
        CCR.Col.Ret_NotaCredito = _Cols.NotaCredito
        CCR.Col.Ret_Tarjeta = _Cols.Tarjeta
        CCR.Col.Retiro = _Cols.Retiro_id
        CCR.Col.Cierre_Retiro_Monto_Apertura = _Cols.Retiro_FondoCaja


        If Not CCR.Modify_Montos_Retirados Then
            _MsgError = CCR.MSG_Error
            Return False
        Else
            Return True
        End If

    End Function

    'Se agrega insertar denominaciones sobre el retiro 
    Private Function Insertar_Denominaciones() As Boolean
        ' Only rows with a positive TotalDenominacion are stored. A NULL total makes CDbl throw,
        ' and the Catch then returns False without logging.
        Try
            Dim Iqr As New TInsert(_Transaccion.Conexion)

            If Not IsNothing(_Cols.Denominaciones) Then
                ' Only the first table of the Denominaciones DataSet is read.
                For Each dr As DataRow In _Cols.Denominaciones.Tables(0).Rows
                    If CDbl(dr.Item("TotalDenominacion")) > 0.0 Then
                        With Iqr
                            .Clear()
                            .Table = "Caja_Cierre_Retiro_Denom"
                            .Into("Emp_id", New TValue(_Cols.Emp_id))
                            .Into("Suc_id", New TValue(_Cols.Suc_id))
                            .Into("Caja_id", New TValue(_Cols.Caja_id))
                            .Into("Cierre_id", New TValue(_Cols.Cierre_id))
                            .Into("Retiro_Id", New TValue(_Cols.Retiro_id))
                            .Into("Denominacion_id", New TValue(dr.Item("Denominacion_id")))
                            .Into("Denominacion_CantXGrupo", New TValue(dr.Item("CantXGrupo")))
                            .Into("Denominacion_Grupos", New TValue(dr.Item("Grupos")))
                            .Into("Denominacion_TotalGrupo", New TValue(dr.Item("TotalGrupo")))
                            .Into("Denominacion_Sueltos", New TValue(dr.Item("Sueltos")))
                            .Into("Denominacion_TotalSueltos", New TValue(dr.Item("TotalSueltos")))
                            .Into("Denominacion_Cantidad", New TValue(dr.Item("TotalUnidades")))
                            .Into("Denominacion_Monto", New TValue(dr.Item("TotalDenominacion")))
                        End With
                        If Not Iqr.Execute Then
                            ' The statement's SQL text is appended to the error, so the caller's
                            ' message shows what was sent.
                            _MsgError = Iqr.MSG_Error + " " + Iqr.SQL
                            Return False
                        End If
                    End If
                Next
            End If
            Return True

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Deletes only the closing's automatic card rows with Retiro_Id 0; rows already tied to a
    ''' withdrawal are kept. Insert calls this inside its transaction, so the deletion is undone
    ''' whenever the insert rolls back.
    ''' </summary>
    Private Function Inicializar_CierreTarjeta_Auto() As Boolean

        Try
            Dim QryDelete As New TDelete(_Transaccion.Conexion)
            With QryDelete
                .Table = "Caja_Cierre_Retiro_Tarjetas_Auto"
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
                .Where(New TField("Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_id))
                .Where(New TField("Cierre_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cierre_id))
                .Where(New TField("Retiro_Id"), OperadoresFiltros.Igual, New TValue(0))

                If Not .Execute() Then
                    Throw New System.Exception(.MSG_Error)
                End If

            End With

            Return True

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Builds new Detalle and Denominaciones DataSets and fills them from four loaders in a fixed
    ''' order, stopping at the first failure with a message that names the part. Each loader adds
    ''' its named table to _Data. A Copy goes into _Cols because a DataTable can belong to only one
    ''' DataSet, and adding the original would throw.
    ''' </summary>
    Private Function Carga_Detalle_Retiro() As Boolean

        Try
            _Cols.Detalle = New DataSet
            _Cols.Denominaciones = New DataSet

            If Carga_Detalle_Retiro_Monedas() Then
                _Cols.Detalle.Tables.Add(_Data.Tables("Monedas").Copy)
            Else
                Throw New System.Exception("No se pudo cargar el detalle de monedas para el retiro")
            End If

            If Carga_Detalle_Retiro_Tarjetas() Then
                _Cols.Detalle.Tables.Add(_Data.Tables("Tarjetas").Copy)
            Else
                Throw New System.Exception("No se pudo cargar el detalle de tarjetas para el retiro")
            End If

            If Carga_Detalle_Retiro_Cheques() Then
                _Cols.Detalle.Tables.Add(_Data.Tables("Cheques").Copy)
            Else
                Throw New System.Exception("No se pudo cargar el detalle de cheques para el retiro")
            End If

            If Carga_Detalle_Retiro_Denominaciones() Then
                _Cols.Denominaciones.Tables.Add(_Data.Tables("Denominaciones").Copy)
            Else
                Throw New System.Exception("No se pudo cargar el detalle de denominaciones para el retiro")
            End If

            Return True

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Reads the withdrawal's currency lines joined to the Moneda catalogue by company and currency
    ''' id, ordered by currency name, so lines whose currency has no catalogue row are left out. The
    ''' table is named "Monedas" so that Carga_Detalle_Retiro can find it in _Data.
    ''' </summary>
    Private Function Carga_Detalle_Retiro_Monedas() As Boolean

        Try

            Dim Query As New TQuery(_Transaccion.Conexion)

            Query.Selected(New TField("A", "Moneda_Id", "Moneda_Id"))
            Query.Selected(New TField("B", "Moneda_Nombre", "Moneda_Nombre"))
            Query.Selected(New TField("A", "Moneda_Monto", "Moneda_Monto"))
            Query.Selected(New TField("A", "Moneda_Cambio", "Moneda_Cambio"))
            Query.From(New TFrom("Caja_Cierre_Retiro_Monedas", "A", True))
            Query.From(New TFrom("Moneda", "B", True))

            Query.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            Query.Where(New TField("A", "Moneda_id"), OperadoresFiltros.Igual, New TField("B", "Moneda_Id"))
            Query.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            Query.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            Query.Where(New TField("A", "Caja_id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_id))
            Query.Where(New TField("A", "Cierre_id"), OperadoresFiltros.Igual, New TValue(_Cols.Cierre_id))
            Query.Where(New TField("A", "Retiro_id"), OperadoresFiltros.Igual, New TValue(_Cols.Retiro_id))
            Query.OrdenBy(New TField("B", "Moneda_Nombre"))

            If Query.Open Then
                _Eof = (Query.RowCount <= 0)
                Query.Data.TableName = "Monedas"
                _Data.Tables.Add(Query.Data)
                _MsgError = ""
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, Query.MSG_Error, "Carga_Detalle_Retiro_Monedas")
                _MsgError = Query.MSG_Error
                Return False
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Reads the card lines as table "Tarjetas", with the card name from the Tarjeta catalogue and
    ''' ordered by it; lines without a matching card are left out.
    ''' </summary>
    Private Function Carga_Detalle_Retiro_Tarjetas() As Boolean

        Try

            Dim Query As New TQuery(_Transaccion.Conexion)

            Query.Selected(New TField("A", "Tarjeta_id", "Tarjeta_id"))
            Query.Selected(New TField("B", "Tarjeta_Nombre", "Tarjeta_Nombre"))
            Query.Selected(New TField("A", "Tarjeta_Monto", "Tarjeta_Monto"))
            Query.From(New TFrom("Caja_Cierre_Retiro_Tarjetas", "A", True))
            Query.From(New TFrom("Tarjeta", "B", True))

            Query.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            Query.Where(New TField("A", "Tarjeta_id"), OperadoresFiltros.Igual, New TField("B", "Tarjeta_Id"))
            Query.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            Query.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            Query.Where(New TField("A", "Caja_id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_id))
            Query.Where(New TField("A", "Cierre_id"), OperadoresFiltros.Igual, New TValue(_Cols.Cierre_id))
            Query.Where(New TField("A", "Retiro_id"), OperadoresFiltros.Igual, New TValue(_Cols.Retiro_id))
            Query.OrdenBy(New TField("B", "Tarjeta_Nombre"))

            If Query.Open Then
                _Eof = (Query.RowCount <= 0)
                Query.Data.TableName = "Tarjetas"
                _Data.Tables.Add(Query.Data)
                _MsgError = ""
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, Query.MSG_Error, "Carga_Detalle_Retiro_Tarjetas")
                _MsgError = Query.MSG_Error
                Return False
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Reads the cheque lines as table "Cheques". The cheque id is matched against Banco_Id, so
    ''' each line's name is the bank's name, exposed under the alias Cheque_Nombre and ordered by
    ''' it.
    ''' </summary>
    Private Function Carga_Detalle_Retiro_Cheques() As Boolean

        Try

            Dim Query As New TQuery(_Transaccion.Conexion)

            Query.Selected(New TField("A", "Cheque_id", "Cheque_id"))
            Query.Selected(New TField("B", "Banco_Nombre", "Cheque_Nombre"))
            Query.Selected(New TField("A", "Cheque_Monto", "Cheque_Monto"))
            Query.From(New TFrom("Caja_Cierre_Retiro_Cheques", "A", True))
            Query.From(New TFrom("Banco", "B", True))

            Query.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            Query.Where(New TField("A", "Cheque_id"), OperadoresFiltros.Igual, New TField("B", "Banco_Id"))
            Query.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            Query.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            Query.Where(New TField("A", "Caja_id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_id))
            Query.Where(New TField("A", "Cierre_id"), OperadoresFiltros.Igual, New TValue(_Cols.Cierre_id))
            Query.Where(New TField("A", "Retiro_id"), OperadoresFiltros.Igual, New TValue(_Cols.Retiro_id))
            Query.OrdenBy(New TField("B", "Banco_Nombre"))

            If Query.Open Then
                _Eof = (Query.RowCount <= 0)
                Query.Data.TableName = "Cheques"
                _Data.Tables.Add(Query.Data)
                _MsgError = ""
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, Query.MSG_Error, "Carga_Detalle_Retiro_Cheques")
                _MsgError = Query.MSG_Error
                Return False
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    'Se agrega el llenado de los datos de denominaciones de retiro al Data .
    Private Function Carga_Detalle_Retiro_Denominaciones() As Boolean

        ' Starts from the Denominacion catalogue and inner-joins the stored rows of this
        ' withdrawal, so only denominations recorded for it come back, highest value first. The
        ' ISNULL wrappers turn NULL stored columns into 0. The aliases CantXGrupo, Grupos,
        ' TotalGrupo, Sueltos, TotalSueltos, TotalUnidades and TotalDenominacion are the names
        ' Insertar_Denominaciones reads, so a loaded set can be written back as it is.
        Try

            Dim JB As New TJoin(TTipoJoin.Inner, "Caja_Cierre_Retiro_Denom", "B", True)
            With JB
                .Where(New TField("B", "Denominacion_id"), OperadoresFiltros.Igual, New TField("A", "Denominacion_id"))
                .Where(New TField("B", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                .Where(New TField("B", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
                .Where(New TField("B", "Caja_id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_id))
                .Where(New TField("B", "Cierre_id"), OperadoresFiltros.Igual, New TValue(_Cols.Cierre_id))
                .Where(New TField("B", "Retiro_id"), OperadoresFiltros.Igual, New TValue(_Cols.Retiro_id))
            End With

            Dim Query As New TQuery(_Transaccion.Conexion)

            Query.Selected(New TField("A", "Denominacion_Id", "Denominacion_Id"))
            Query.Selected(New TField("A", "Denominacion_Valor", "Denominacion"))
            Query.Selected(New TIsNull(New TField("B", "Denominacion_CantXGrupo"), New TValue(0), "CantXGrupo"))
            Query.Selected(New TIsNull(New TField("B", "Denominacion_Grupos"), New TValue(0), "Grupos"))
            Query.Selected(New TIsNull(New TField("B", "Denominacion_TotalGrupo"), New TValue(0), "TotalGrupo"))
            Query.Selected(New TIsNull(New TField("B", "Denominacion_Sueltos"), New TValue(0), "Sueltos"))
            Query.Selected(New TIsNull(New TField("B", "Denominacion_TotalSueltos"), New TValue(0), "TotalSueltos"))
            Query.Selected(New TIsNull(New TField("B", "Denominacion_Cantidad"), New TValue(0), "TotalUnidades"))
            Query.Selected(New TIsNull(New TField("B", "Denominacion_Monto"), New TValue(0), "TotalDenominacion"))
            Query.From(New TFrom("Denominacion", "A", True))
            Query.From(JB)
            Query.OrdenBy("A", "Denominacion_Valor", TipoOrden.Descendente)

            If Query.Open Then
                _Eof = (Query.RowCount <= 0)
                ' The table name "Denominaciones" is how Carga_Detalle_Retiro finds this result in
                ' _Data before copying it into _Cols.Denominaciones.
                Query.Data.TableName = "Denominaciones"
                _Data.Tables.Add(Query.Data)
                _MsgError = ""
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, Query.MSG_Error, "Carga_Detalle_Retiro_Denominaciones")
                _MsgError = Query.MSG_Error
                Return False
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function
#End Region


End Class
