' Keeps one accounts-receivable invoice row of CxC_Facturas in the record held by Col, and builds
' insert, update, delete and select statements from it. Insertar_Factura_CxC runs the full posting
' in order: it swaps the customer number for the customer ID and adds the customer's term to
' Vencimiento, resolves each detail row's account code to a Catalogo ID, then calls Insert. Insert
' writes the header, one numbered detail line per row and the customer balance change inside one
' transaction that is committed or rolled back as a whole. Every method returns False on failure
' and leaves the reason in _MsgError, while ListKey, List and Obtener_Pantalla_Colores leave their
' result table in _Data.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos

Public Class TCXCFacturas
    Inherits TManagerTable


    ''' <summary>
    ''' The single record every statement reads its key (Empresa, Tipo, Numero) and values from, and
    ''' the one Record_Load fills from a query result.
    ''' </summary>
    Private _Cols As TRegCxCFacturas
    Private _Cliente_FAS As Integer
    Private _Cliente_Plazo As Integer
    ''' <summary>
    ''' Set only by the second constructor and used by Insert, Obtener_ID_Cuentas and
    ''' Obtener_Cliente_CXC, so Insertar_Factura_CxC needs an instance built with that constructor.
    ''' The other methods use the inherited _Transaccion instead.
    ''' </summary>
    Private _Transaccion_FAS As TTransaction

    ''' <summary>
    ''' Starts with a blank record and no _Transaccion_FAS, which suits Modify, Remove, ListKey,
    ''' List, GetNext_Identity and Obtener_Pantalla_Colores, all of which use _Transaccion.
    ''' </summary>
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        _Cols = New TRegCxCFacturas()
    End Sub

    ''' <summary>
    ''' Use this form when the invoice will be posted through Insertar_Factura_CxC or Insert,
    ''' because those go through the transaction passed here.
    ''' </summary>
    Public Sub New(ByVal pConexion As Acceso_Generico, ByVal pTransaccion_FAS As TTransaction)
        MyBase.New(pConexion)
        _Cols = New TRegCxCFacturas()
        _Transaccion_FAS = pTransaccion_FAS
    End Sub

    ''' <summary>
    ''' Setting this replaces the record wholesale. ListKey and List afterwards overwrite or reset
    ''' whatever was set.
    ''' </summary>
    Public Property Col() As TRegCxCFacturas
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegCxCFacturas)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Writes the header, the detail lines and the customer balance as one unit: any failed Execute
    ''' throws, and the Catch rolls back so none of the three is left half written. The caller gets
    ''' False and the message in _MsgError.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            'Begin Transaction
            Dim mCmd As New TInsert(_Transaccion_FAS.Conexion)

            ' The transaction is opened before the first statement, so the header insert, every
            ' detail insert and the balance update all fall inside the same Commit or RollBack.
            _Transaccion_FAS.BeginTransaction()

            'Carga Parámetros

            mCmd.Table = "CxC_Facturas"
            mCmd.Into("Empresa", New TValue(_Cols.Empresa))
            mCmd.Into("Tipo", New TValue(_Cols.Tipo))
            mCmd.Into("Numero", New TValue(_Cols.Numero))
            mCmd.Into("Cliente", New TValue(_Cols.Cliente))
            mCmd.Into("Vendedor", New TValue(_Cols.Vendedor))
            mCmd.Into("Cobrador", New TValue(_Cols.Cobrador))
            mCmd.Into("Fecha", New TValue(_Cols.Fecha))
            mCmd.Into("Vencimiento", New TValue(_Cols.Vencimiento))
            mCmd.Into("Monto", New TValue(_Cols.Monto))
            mCmd.Into("Saldo", New TValue(_Cols.Saldo))
            mCmd.Into("Estado", New TValue(_Cols.Estado))
            mCmd.Into("Moneda", New TValue(_Cols.Moneda))
            mCmd.Into("Contado", New TValue(_Cols.Contado))
            mCmd.Into("Sucursal", New TValue(_Cols.Sucursal))
            mCmd.Into("Concepto", New TValue(_Cols.Concepto))
            mCmd.Into("CreacionLocal", New TValue(_Cols.CreacionLocal))
            mCmd.Into("State", New TValue(_Cols.State))
            mCmd.Into("subtotal", New TValue(_Cols.subtotal))
            mCmd.Into("SubExento", New TValue(_Cols.SubExento))
            mCmd.Into("descuento", New TValue(_Cols.descuento))
            mCmd.Into("ImpVentas", New TValue(_Cols.ImpVentas))
            mCmd.Into("Cobro_capital", New TValue(_Cols.Capital))
            mCmd.Into("Pendiente", New TValue(_Cols.Pendiente))
            mCmd.Into("Capital", New TValue(_Cols.Capital))
            mCmd.Into("comision", New TValue(_Cols.comision))
            mCmd.Into("FechaTransaccion", New TValue(_Cols.FechaTransaccion))
            mCmd.Into("Puede_Tramitar", New TValue(_Cols.Tramitar))
            mCmd.Into("Fecha_Actualizacion", New TValue(_Cols.Actualizacion))

            ' Execute reports failure by returning False, so it is turned into an exception to
            ' reach the RollBack in the Catch.
            If Not mCmd.Execute Then
                Throw New Exception(mCmd.MSG_Error)
            End If

            ' Detail lines are numbered from 1 in the order of the Detalle_Conta rows, so three
            ' rows get NumLinea 1, 2 and 3 under the same Empresa, Tipo and Numero as the header.
            Dim consec As Integer = 1

            ' CuentaConta is read from each row as is. Insertar_Factura_CxC runs
            ' Obtener_ID_Cuentas first, which writes the Catalogo ID into CuentaConta on the rows
            ' of _Data.Tables(0).
            For Each x As DataRow In Data.Tables("Detalle_Conta").Rows
                ' The same command object is reused for each line, so Clear drops the previous
                ' table and values before the next insert is built.
                mCmd.Clear()
                mCmd.Table = "cxc_DetalleFactCuentas"
                mCmd.Into("Empresa", New TValue(_Cols.Empresa))
                mCmd.Into("TipoDocumento", New TValue(_Cols.Tipo))
                mCmd.Into("NumDocumento", New TValue(_Cols.Numero))
                mCmd.Into("NumLinea", New TValue(consec))
                mCmd.Into("CuentaConta", New TValue(x("CuentaConta")))
                mCmd.Into("Monto", New TValue(x("Monto")))
                mCmd.Into("Credito", New TValue(x("Credito")))
                mCmd.Into("Descripcion", New TValue(x("Descripcion")))
                mCmd.Into("Fecha_Actualizacion", New TValue(x("Actualizacion")))

                If Not mCmd.Execute Then
                    Throw New Exception(mCmd.MSG_Error)
                End If
                consec = consec + 1
            Next

            'Saldo_acreedor cliente
            Dim mCmd2 As New TUpdate(_Transaccion_FAS.Conexion)

            mCmd2.Table = "cxc_Clientes"
            ' The increment is done in the database as Saldo_Acreedor + Monto rather than read and
            ' written back, so a balance of 500 with a Monto of 120 becomes 620.
            mCmd2.SetValue("Saldo_Acreedor", New TExpOperation(New TField("Saldo_Acreedor"), OperacionExp.Suma, New TValue(_Cols.Monto)))
            mCmd2.Where(New TField("Empresa"), OperadoresFiltros.Igual, New TValue(_Cols.Empresa))
            ' The customer is matched on ID. When called from Insertar_Factura_CxC,
            ' Obtener_Cliente_CXC has already replaced the customer number in _Cols.Cliente with
            ' that ID.
            mCmd2.Where(New TField("ID"), OperadoresFiltros.Igual, New TValue(_Cols.Cliente))
            If Not mCmd2.Execute Then
                Throw New Exception(mCmd2.MSG_Error)
            End If

            ' Commit runs only after every statement has succeeded.
            _Transaccion_FAS.Commit()
            Return True
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Insert")
            _Transaccion_FAS.RollBack()
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ' Metodo para modificar registros
    Public Overrides Function Modify() As Boolean
        Try

            Dim mCmd As New TUpdate(_Transaccion.Conexion)
            mCmd.Table = "CxC_Facturas"
            mCmd.SetValue("Cliente", New TValue(_Cols.Cliente))
            mCmd.SetValue("Vendedor", New TValue(_Cols.Vendedor))
            mCmd.SetValue("Cobrador", New TValue(_Cols.Cobrador))
            mCmd.SetValue("Fecha", New TValue(_Cols.Fecha))
            mCmd.SetValue("Vencimiento", New TValue(_Cols.Vencimiento))
            mCmd.SetValue("Monto", New TValue(_Cols.Monto))
            mCmd.SetValue("Saldo", New TValue(_Cols.Saldo))
            mCmd.SetValue("Estado", New TValue(_Cols.Estado))
            mCmd.SetValue("Moneda", New TValue(_Cols.Moneda))
            mCmd.SetValue("Contado", New TValue(_Cols.Contado))
            mCmd.SetValue("Sucursal", New TValue(_Cols.Sucursal))
            mCmd.SetValue("Concepto", New TValue(_Cols.Concepto))
            mCmd.SetValue("CreacionLocal", New TValue(_Cols.CreacionLocal))
            mCmd.SetValue("State", New TValue(_Cols.State))
            mCmd.SetValue("FechaCierre", New TValue(_Cols.FechaCierre))
            mCmd.SetValue("Tramite", New TValue(_Cols.Tramite))
            mCmd.SetValue("DiaPrimero", New TValue(_Cols.DiaPrimero))
            mCmd.SetValue("FechaDiaPrimero", New TValue(_Cols.FechaDiaPrimero))
            mCmd.SetValue("subtotal", New TValue(_Cols.subtotal))
            mCmd.SetValue("SubExento", New TValue(_Cols.SubExento))
            mCmd.SetValue("descuento", New TValue(_Cols.descuento))
            mCmd.SetValue("ImpVentas", New TValue(_Cols.ImpVentas))
            mCmd.SetValue("Cobro_capital", New TValue(_Cols.Capital))
            mCmd.SetValue("Pendiente", New TValue(_Cols.Pendiente))
            mCmd.SetValue("Capital", New TValue(_Cols.Capital))
            mCmd.SetValue("plantilla", New TValue(_Cols.plantilla))
            mCmd.SetValue("id_tipodoc", New TValue(_Cols.tipodoc))
            mCmd.SetValue("comision", New TValue(_Cols.comision))
            mCmd.SetValue("FechaTransaccion", New TValue(_Cols.FechaTransaccion))
            mCmd.SetValue("Puede_Tramitar", New TValue(_Cols.Tramitar))
            mCmd.SetValue("Fecha_Tramitacion", New TValue(_Cols.Tramitacion))
            mCmd.SetValue("TramiteCad", New TValue(_Cols.TramiteCad))
            mCmd.SetValue("Fecha_Actualizacion", New TValue(_Cols.Actualizacion))

            mCmd.Where(New TField("Empresa"), OperadoresFiltros.Igual, New TValue(_Cols.Empresa))
            mCmd.Where(New TField("Tipo"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo))
            mCmd.Where(New TField("Numero"), OperadoresFiltros.Igual, New TValue(_Cols.Numero))

            ' Execute returning False is reported the same way as an exception: logged through
            ' Save_Msg under "Update" and copied to _MsgError.
            If mCmd.Execute Then
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, mCmd.MSG_Error, "Update")
                _MsgError = mCmd.MSG_Error
                Return False
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Update")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ' Método que elimina un registro de la tabla
    Public Overrides Function Remove() As Boolean
        Try
            Dim mCmd As New TDelete(_Transaccion.Conexion)
            mCmd.Table = "CxC_Facturas"
            mCmd.Where(New TField("Empresa"), OperadoresFiltros.Igual, New TValue(_Cols.Empresa))
            mCmd.Where(New TField("Tipo"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo))
            mCmd.Where(New TField("Numero"), OperadoresFiltros.Igual, New TValue(_Cols.Numero))

            If mCmd.Execute Then
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, mCmd.MSG_Error, "Remove")
                _MsgError = mCmd.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ' Metodo que sirve para traer un registro
    Public Overrides Function ListKey() As Boolean
        Try

            Dim mCmd As New TQuery(_Transaccion.Conexion)
            mCmd.Selected(New TField("A", "Empresa"))
            mCmd.Selected(New TField("A", "Tipo"))
            mCmd.Selected(New TField("A", "Numero"))
            mCmd.Selected(New TField("A", "Cliente"))
            mCmd.Selected(New TField("A", "Vendedor"))
            mCmd.Selected(New TField("A", "Cobrador"))
            mCmd.Selected(New TField("A", "Fecha"))
            mCmd.Selected(New TField("A", "Vencimiento"))
            mCmd.Selected(New TField("A", "Monto"))
            mCmd.Selected(New TField("A", "Saldo"))
            mCmd.Selected(New TField("A", "Estado"))
            mCmd.Selected(New TField("A", "Moneda"))
            mCmd.Selected(New TField("A", "Contado"))
            mCmd.Selected(New TField("A", "Sucursal"))
            mCmd.Selected(New TField("A", "Concepto"))
            mCmd.Selected(New TField("A", "CreacionLocal"))
            mCmd.Selected(New TField("A", "State"))
            mCmd.Selected(New TField("A", "FechaCierre"))
            mCmd.Selected(New TField("A", "Tramite"))
            mCmd.Selected(New TField("A", "DiaPrimero"))
            mCmd.Selected(New TField("A", "FechaDiaPrimero"))
            mCmd.Selected(New TField("A", "subtotal"))
            mCmd.Selected(New TField("A", "SubExento"))
            mCmd.Selected(New TField("A", "descuento"))
            mCmd.Selected(New TField("A", "ImpVentas"))
            mCmd.Selected(New TField("A", "Cobro_capital"))
            mCmd.Selected(New TField("A", "Pendiente"))
            mCmd.Selected(New TField("A", "Capital"))
            mCmd.Selected(New TField("A", "plantilla"))
            mCmd.Selected(New TField("A", "id_tipodoc"))
            mCmd.Selected(New TField("A", "comision"))
            mCmd.Selected(New TField("A", "FechaTransaccion"))
            mCmd.Selected(New TField("A", "Puede_Tramitar"))
            mCmd.Selected(New TField("A", "Fecha_Tramitacion"))
            mCmd.Selected(New TField("A", "TramiteCad"))
            mCmd.Selected(New TField("A", "Fecha_Actualizacion"))

            mCmd.From(New TFrom("CxC_Facturas", "A", True))
            mCmd.Where(New TField("A", "Empresa"), OperadoresFiltros.Igual, New TValue(_Cols.Empresa))
            mCmd.Where(New TField("A", "Tipo"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo))
            mCmd.Where(New TField("A", "Numero"), OperadoresFiltros.Igual, New TValue(_Cols.Numero))

            ' A result with rows sets _Eof to False, replaces _Data's tables and loads _Cols. An
            ' empty result sets _Eof to True, stores "No hay datos" and resets _Cols, so the
            ' caller cannot mistake the old record for a match.
            If mCmd.Open Then
                If mCmd.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(mCmd.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            End If

            ' Reached only when Open itself fails, because both row-count branches return.
            MENSAJES.Metodos.Save_Msg(Me, mCmd.MSG_Error, "ListKey")
            _MsgError = mCmd.MSG_Error
            Return False

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ' Método que toma los registros de la tabla
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim mCmd As New TQuery(_Transaccion.Conexion)

            mCmd.Selected(New TField("A", "Empresa"))
            mCmd.Selected(New TField("A", "Tipo"))
            mCmd.Selected(New TField("A", "Numero"))
            mCmd.Selected(New TField("A", "Cliente"))
            mCmd.Selected(New TField("A", "Vendedor"))
            mCmd.Selected(New TField("A", "Cobrador"))
            mCmd.Selected(New TField("A", "Fecha"))
            mCmd.Selected(New TField("A", "Vencimiento"))
            mCmd.Selected(New TField("A", "Monto"))
            mCmd.Selected(New TField("A", "Saldo"))
            mCmd.Selected(New TField("A", "Estado"))
            mCmd.Selected(New TField("A", "Moneda"))
            mCmd.Selected(New TField("A", "Contado"))
            mCmd.Selected(New TField("A", "Sucursal"))
            mCmd.Selected(New TField("A", "Concepto"))
            mCmd.Selected(New TField("A", "CreacionLocal"))
            mCmd.Selected(New TField("A", "State"))
            mCmd.Selected(New TField("A", "FechaCierre"))
            mCmd.Selected(New TField("A", "Tramite"))
            mCmd.Selected(New TField("A", "DiaPrimero"))
            mCmd.Selected(New TField("A", "FechaDiaPrimero"))
            mCmd.Selected(New TField("A", "subtotal"))
            mCmd.Selected(New TField("A", "SubExento"))
            mCmd.Selected(New TField("A", "descuento"))
            mCmd.Selected(New TField("A", "ImpVentas"))
            mCmd.Selected(New TField("A", "Cobro_capital"))
            mCmd.Selected(New TField("A", "Pendiente"))
            mCmd.Selected(New TField("A", "Capital"))
            mCmd.Selected(New TField("A", "plantilla"))
            mCmd.Selected(New TField("A", "id_tipodoc"))
            mCmd.Selected(New TField("A", "comision"))
            mCmd.Selected(New TField("A", "FechaTransaccion"))
            mCmd.Selected(New TField("A", "Puede_Tramitar"))
            mCmd.Selected(New TField("A", "Fecha_Tramitacion"))
            mCmd.Selected(New TField("A", "TramiteCad"))
            mCmd.Selected(New TField("A", "Fecha_Actualizacion"))

            mCmd.From(New TFrom("CxC_Facturas", "A", True))
            mCmd.Where(New TField("A", "Empresa"), OperadoresFiltros.Igual, New TValue(_Cols.Empresa))
            mCmd.Where(New TField("A", "Tipo"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo))
            mCmd.Where(New TField("A", "Numero"), OperadoresFiltros.Igual, New TValue(_Cols.Numero))

            If mCmd.Open Then
                ' With zero rows _Eof becomes True while the method still returns True, so callers
                ' must check Eof rather than the return value to detect an empty result.
                _Eof = (mCmd.RowCount <= 0)
                Clear()
                _Data.Tables.Add(mCmd.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, mCmd.MSG_Error, "List")
                _MsgError = mCmd.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' The order of the three steps matters. The customer lookup turns _Cols.Cliente into the ID
    ''' that Insert's balance update matches, and the account lookup fills the CuentaConta values
    ''' that Insert writes on each detail line. The first step to return False stops the chain with
    ''' its own message already in _MsgError.
    ''' </summary>
    Public Function Insertar_Factura_CxC() As Boolean

        ' Obtener_ID_Cuentas has no Try of its own, so an exception there is caught here and
        ' logged under this method's name.
        Try
            If Not Obtener_Cliente_CXC() Then Return False

            If Not Obtener_ID_Cuentas() Then Return False

            If Not Insert() Then Return False


            Return True

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Insertar_Factura_CxC")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Reads every name and value pair of cxc_Parametros_Pantalla for the given company into _Data,
    ''' replacing what was there. Unlike the other queries, it does not call Save_Msg on failure and
    ''' only sets _MsgError.
    ''' </summary>
    Public Function Obtener_Pantalla_Colores(ByVal pEmpresa As Integer) As Boolean
        Try


            Dim mCmd As New TQuery(_Transaccion.Conexion)

            mCmd.Selected(New TField("A", "Empresa"))
            mCmd.Selected(New TField("A", "Parametro_Nombre"))
            mCmd.Selected(New TField("A", "Parametro_Valor"))

            mCmd.From(New TFrom("cxc_Parametros_Pantalla", "A", True))
            mCmd.Where(New TField("A", "Empresa"), OperadoresFiltros.Igual, New TValue(pEmpresa))

            If mCmd.Open Then
                ' No parameters for the company still returns True, with _Eof set to True.
                _Eof = (mCmd.RowCount <= 0)
                Clear()
                _Data.Tables.Add(mCmd.Data)
                _MsgError = ""
                Return True
            Else
                _MsgError = mCmd.MSG_Error
                Return False
            End If
        Catch ex As Exception

            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Copies the first row of the first table in _Data into _Cols, so it must run only after a
    ''' query has left at least one row there, as ListKey ensures. CType throws on a DBNull in any
    ''' of these columns, and that exception reaches the caller's Catch.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()

        With _Data.Tables(0).Rows(0)
            _Cols.Empresa = CType(.Item("Empresa"), Long)
            _Cols.Tipo = CType(.Item("Tipo"), Long)
            _Cols.Numero = CType(.Item("Numero"), String)
            _Cols.Cliente = CType(.Item("Cliente"), Long)
            _Cols.Vendedor = CType(.Item("Vendedor"), Long)
            _Cols.Cobrador = CType(.Item("Cobrador"), Long)
            _Cols.Fecha = CType(.Item("Fecha"), Date)
            _Cols.Vencimiento = CType(.Item("Vencimiento"), Date)
            _Cols.Monto = CType(.Item("Monto"), Double)
            _Cols.Saldo = CType(.Item("Saldo"), Double)
            _Cols.Estado = CType(.Item("Estado"), Integer)
            _Cols.Moneda = CType(.Item("Moneda"), Long)
            _Cols.Contado = CType(.Item("Contado"), Boolean)
            _Cols.Sucursal = CType(.Item("Sucursal"), Integer)
            _Cols.Concepto = CType(.Item("Concepto"), String)
            _Cols.CreacionLocal = CType(.Item("CreacionLocal"), Boolean)
            _Cols.State = CType(.Item("State"), Long)
            _Cols.FechaCierre = CType(.Item("FechaCierre"), Date)
            _Cols.Tramite = CType(.Item("Tramite"), Long)
            _Cols.DiaPrimero = CType(.Item("DiaPrimero"), Boolean)
            _Cols.FechaDiaPrimero = CType(.Item("FechaDiaPrimero"), Date)
            _Cols.subtotal = CType(.Item("subtotal"), Double)
            _Cols.SubExento = CType(.Item("SubExento"), Double)
            _Cols.descuento = CType(.Item("descuento"), Double)
            _Cols.ImpVentas = CType(.Item("ImpVentas"), Double)
            _Cols.Capital = CType(.Item("Cobro_capital"), Boolean)
            _Cols.Pendiente = CType(.Item("Pendiente"), Boolean)
            _Cols.Capital = CType(.Item("Capital"), Boolean)
            _Cols.plantilla = CType(.Item("plantilla"), Boolean)
            _Cols.tipodoc = CType(.Item("id_tipodoc"), Long)
            _Cols.comision = CType(.Item("comision"), Double)
            _Cols.FechaTransaccion = CType(.Item("FechaTransaccion"), Date)
            _Cols.Tramitar = CType(.Item("Puede_Tramitar"), Boolean)
            _Cols.Tramitacion = CType(.Item("Fecha_Tramitacion"), Date)
            _Cols.TramiteCad = CType(.Item("TramiteCad"), Long)
            _Cols.Actualizacion = CType(.Item("Fecha_Actualizacion"), Date)
        End With
    End Sub

    ''' <summary>
    ''' Numbers only the invoices of the current Empresa and Tipo in _Cols, so each company and type
    ''' pair has its own sequence.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim miCmd As New TQuery(_Transaccion.Conexion)

        ' Numero is text, so it is cast to a number before MAX. Compared as text, "9" would beat
        ' "10", while cast it gives 10 and the next number becomes 11.
        miCmd.Selected(New TMax(New TCast(New TField("A", "Numero"), TypeField.Float), "Maximo"))
        miCmd.From(New TFrom("CxC_Facturas", "A", True))
        miCmd.Where(New TField("A", "Empresa"), OperadoresFiltros.Igual, New TValue(_Cols.Empresa))
        miCmd.Where(New TField("A", "Tipo"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo))
        ' The raw ISNUMERIC(A.Numero) expression is passed as the field so that only rows whose
        ' Numero the database reads as numeric take part. A value such as "A-7" is ignored and
        ' does not break the cast.
        miCmd.Where(New TField("ISNUMERIC(A.Numero)"), OperadoresFiltros.Igual, New TValue(1))

        If miCmd.Open Then
            ' MAX over no rows comes back as NULL, so the first number of an Empresa and Tipo
            ' series is 1. Otherwise the result is the highest numeric Numero plus one, so 41
            ' gives 42. A failed query throws with its error.
            If IsDBNull(miCmd.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return miCmd.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            Throw New Exception(miCmd.MSG_Error)
        End If
    End Function

    ''' <summary>
    ''' Resolves each row's account code in Cuenta to its Catalogo ID for the company and writes it
    ''' into that row's CuentaConta. An empty table returns True at once. The first code with no
    ''' Catalogo row returns False with that code in the message, and any rows already resolved keep
    ''' their new value.
    ''' </summary>
    Private Function Obtener_ID_Cuentas() As Boolean
        Dim miCmd As New TQuery(_Transaccion_FAS.Conexion)
        ' One command is reused for every row, so after a successful lookup Clear resets it before
        ' the next row's select and filters are added.
        For Each x As DataRow In _Data.Tables(0).Rows
            'Buscamos el id de la cuenta en catalogo para Grabar
            miCmd.Selected(New TField("ID"))
            miCmd.From(New TFrom("Catalogo", True))
            miCmd.Where(New TField("Empresa"), OperadoresFiltros.Igual, New TValue(_Cols.Empresa))
            miCmd.Where(New TField("Cuenta"), OperadoresFiltros.Igual, New TValue(x.Item("Cuenta")))

            If miCmd.Open Then
                If miCmd.RowCount > 0 Then
                    ' Only the first matching Catalogo row is used if several share the same
                    ' Empresa and Cuenta.
                    x.Item("CuentaConta") = miCmd.Data.Rows(0).Item("ID")
                    miCmd.Clear()
                Else
                    _MsgError = "Cuenta no definida en el Catálogo. " & x.Item("Cuenta")
                    Return False
                End If
            Else
                _MsgError = miCmd.MSG_Error
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Looks up the customer by company and customer Numero, then changes _Cols in place: Cliente
    ''' becomes the table's ID, and Vencimiento moves forward by the customer's Plazo in days, so a
    ''' Plazo of 30 puts it 30 days later.
    ''' </summary>
    Private Function Obtener_Cliente_CXC() As Boolean
        Try

            Dim mCmd As New TQuery(_Transaccion_FAS.Conexion)

            mCmd.Selected(New TField("ID"))
            mCmd.Selected(New TField("Plazo"))
            mCmd.From(New TFrom("cxc_clientes", True))
            mCmd.Where(New TField("Empresa"), OperadoresFiltros.Igual, New TValue(_Cols.Empresa))
            mCmd.Where(New TField("Numero"), OperadoresFiltros.Igual, New TValue(_Cols.Cliente))

            If mCmd.Open Then
                If mCmd.RowCount > 0 Then
                    _Cols.Cliente = mCmd.Data.Rows(0).Item("ID")
                    ' Vencimiento must hold the base date before this call, because the term is
                    ' added to it rather than replacing it. A second call would add the term again
                    ' and look up the customer by the ID now in Cliente.
                    _Cols.Vencimiento = _Cols.Vencimiento.AddDays(mCmd.Data.Rows(0).Item("Plazo"))
                    Return True
                Else
                    ' A customer that is not found returns False with the reason in _MsgError.
                    _MsgError = "Cliente no definido. " & _Cols.Cliente
                    Return False
                End If
            Else
                _MsgError = mCmd.MSG_Error
                Return False
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

End Class
