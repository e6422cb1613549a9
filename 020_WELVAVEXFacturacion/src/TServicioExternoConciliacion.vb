' Keeps the Servicio_Externo_Conciliacion_Autorizador table and fills the companion
' Servicio_Externo_Conciliacion_Local table with the day's local operations for the same company
' and authorizer. Single-row work goes through the Col record: Insert, Modify and Remove read its
' fields, and ListKey loads the first matching row back into it through Record_Load. ConciliarDia
' drives the day-level flow by calling RemoveDia and then InsertList with the same ParamFilter, so
' a day is rebuilt from scratch. Builder errors and exceptions are logged through MENSAJES and
' copied to _MsgError before False is returned.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos

Public Class TServicioExternoConciliacion
    Inherits TManagerTable

    ''' <summary>
    ''' Single record shared by the methods: Insert, Modify and Remove read it, Record_Load writes
    ''' it, and ListKey reads Emp_Id, Suc_Id and Caja_Id from it as filters before overwriting it
    ''' with the row it finds.
    ''' </summary>
    Private _Cols As New TRegServicioExternoConciliacion

    ''' <summary>
    ''' Only passes the connection on to TManagerTable; nothing else is set up here.
    ''' </summary>
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Returns the record itself, not a copy, so setting fields on Col is how callers give Insert,
    ''' Modify, Remove and ListKey their input.
    ''' </summary>
    Public Property Col() As TRegServicioExternoConciliacion
        Get
            Return _Cols
        End Get
        Set(ByVal Value As TRegServicioExternoConciliacion)
            _Cols = Value
        End Set
    End Property

    ''' <summary>
    ''' Writes Col as one new row. Consecutivo is not among the columns written, while Modify and
    ''' Remove find rows only by Consecutivo, so those methods need the value loaded into Col by a
    ''' read such as ListKey.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim str_query As New TInsert(_Transaccion.Conexion)

            With str_query
                .Table = "Servicio_Externo_Conciliacion_Autorizador"

                .Into("Emp_Id", New TValue(_Cols.Emp_Id))
                .Into("Suc_Id", New TValue(_Cols.Suc_Id))
                .Into("Caja_Id", New TValue(_Cols.Caja_Id))
                .Into("Factura_Id", New TValue(_Cols.Factura_Id))
                .Into("Autorizador_Id", New TValue(_Cols.Autorizador_Id))
                .Into("Servicio_Id", New TValue(_Cols.Servicio_Id))
                .Into("Tipo_Documento", New TValue(_Cols.Tipo_Documento))
                .Into("Conciliacion_Estado", New TValue(_Cols.Conciliacion_Estado))
                .Into("Conciliacion_FechaHora", New TValue(_Cols.Conciliacion_FechaHora))
                .Into("Conciliacion_Llave", New TValue(_Cols.Conciliacion_Llave))
                .Into("Conciliacion_Periodo", New TValue(_Cols.Conciliacion_Periodo))
                .Into("Conciliacion_Recaudador", New TValue(_Cols.Conciliacion_Recaudador))
                .Into("Conciliacion_Referencia", New TValue(_Cols.Conciliacion_Referencia))
                .Into("Conciliacion_Servicio", New TValue(_Cols.Conciliacion_Servicio))
                .Into("Conciliacion_Total", New TValue(_Cols.Conciliacion_Total))
                .Into("Conciliacion_Comision", New TValue(_Cols.Conciliacion_Comision))
                .Into("Conciliacion_Recibo", New TValue(_Cols.Conciliacion_Recibo))
                .Into("Conciliacion_Trans_Proveedor", New TValue(_Cols.Conciliacion_Trans_Proveedor))
                .Into("Conciliacion_Factura_Autorizador", New TValue(_Cols.Conciliacion_Factura_Autorizador))
                .Into("Factura_Servicio_Externo", New TValue(_Cols.Factura_Servicio_Externo))

                ' A False from Execute is logged with the builder's own error text and the tag
                ' "Insert"; exceptions go to the Catch instead.
                If .Execute() Then
                    Return True
                Else
                    MENSAJES.Save_Msg(Me, .MSG_Error, "Insert")
                    Me._MsgError = .MSG_Error
                    Return False
                End If
            End With

        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rewrites every column except Consecutivo from Col, including Emp_Id, Suc_Id and Caja_Id, so
    ''' a Col that was not loaded first overwrites the row with whatever values it holds.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim str_query As New TUpdate(_Transaccion.Conexion)

            With str_query
                .Table = "Servicio_Externo_Conciliacion_Autorizador"

                .SetValue("Emp_Id", New TValue(_Cols.Emp_Id))
                .SetValue("Suc_Id", New TValue(_Cols.Suc_Id))
                .SetValue("Caja_Id", New TValue(_Cols.Caja_Id))
                .SetValue("Factura_Id", New TValue(_Cols.Factura_Id))
                .SetValue("Autorizador_Id", New TValue(_Cols.Autorizador_Id))
                .SetValue("Servicio_Id", New TValue(_Cols.Servicio_Id))
                .SetValue("Tipo_Documento", New TValue(_Cols.Tipo_Documento))
                .SetValue("Conciliacion_Estado", New TValue(_Cols.Conciliacion_Estado))
                .SetValue("Conciliacion_FechaHora", New TValue(_Cols.Conciliacion_FechaHora))
                .SetValue("Conciliacion_Llave", New TValue(_Cols.Conciliacion_Llave))
                .SetValue("Conciliacion_Periodo", New TValue(_Cols.Conciliacion_Periodo))
                .SetValue("Conciliacion_Recaudador", New TValue(_Cols.Conciliacion_Recaudador))
                .SetValue("Conciliacion_Referencia", New TValue(_Cols.Conciliacion_Referencia))
                .SetValue("Conciliacion_Servicio", New TValue(_Cols.Conciliacion_Servicio))
                .SetValue("Conciliacion_Total", New TValue(_Cols.Conciliacion_Total))
                .SetValue("Conciliacion_Comision", New TValue(_Cols.Conciliacion_Comision))
                .SetValue("Conciliacion_Recibo", New TValue(_Cols.Conciliacion_Recibo))
                .SetValue("Conciliacion_Trans_Proveedor", New TValue(_Cols.Conciliacion_Trans_Proveedor))
                .SetValue("Conciliacion_Factura_Autorizador", New TValue(_Cols.Conciliacion_Factura_Autorizador))
                .SetValue("Factura_Servicio_Externo", New TValue(_Cols.Factura_Servicio_Externo))

                ' Consecutivo is the only condition: only rows whose Consecutivo equals
                ' Col.Consecutivo change, and it must be set before calling.
                .Where(New TField("Consecutivo"), , New TValue(_Cols.Consecutivo))

                If .Execute() Then
                    Return True
                Else
                    MENSAJES.Save_Msg(Me, .MSG_Error, "Modify")
                    Me._MsgError = .MSG_Error
                    Return False
                End If
            End With

        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes by Consecutivo alone; every other field of Col is ignored.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim str_query As New TDelete(_Transaccion.Conexion)

            With str_query
                .Table = "Servicio_Externo_Conciliacion_Autorizador"

                .Where(New TField("Consecutivo"), , New TValue(_Cols.Consecutivo))

                If .Execute() Then
                    Return True
                Else
                    MENSAJES.Save_Msg(Me, .MSG_Error, "Remove")
                    Me._MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            ' ex.Source is passed where the other branches pass the method name, so log entries
            ' from exceptions carry the failing component instead.
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Looks up rows for the company, branch and cash register held in Col and loads the first one
    ''' back into Col; any further rows stay in _Data.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim str_query As New TQuery(_Transaccion.Conexion)

            With str_query
                'Campos a mostrar 
                .Selected(New TField("A", "Consecutivo"))
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Suc_Id"))
                .Selected(New TField("A", "Caja_Id"))
                .Selected(New TField("A", "Factura_Id"))
                .Selected(New TField("A", "Autorizador_Id"))
                .Selected(New TField("A", "Servicio_Id"))
                .Selected(New TField("A", "Tipo_Documento"))
                .Selected(New TField("A", "Conciliacion_Estado"))
                .Selected(New TField("A", "Conciliacion_FechaHora"))
                .Selected(New TField("A", "Conciliacion_Llave"))
                .Selected(New TField("A", "Conciliacion_Periodo"))
                .Selected(New TField("A", "Conciliacion_Recaudador"))
                .Selected(New TField("A", "Conciliacion_Referencia"))
                .Selected(New TField("A", "Conciliacion_Servicio"))
                .Selected(New TField("A", "Conciliacion_Total"))
                .Selected(New TField("A", "Conciliacion_Comision"))
                .Selected(New TField("A", "Conciliacion_Recibo"))
                .Selected(New TField("A", "Conciliacion_Trans_Proveedor"))
                .Selected(New TField("A", "Conciliacion_Factura_Autorizador"))
                .Selected(New TField("A", "Factura_Servicio_Externo"))

                'Tablas
                .From(New TFrom("Servicio_Externo_Conciliacion_Autorizador", "A"))

                'filtros
                .Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
                ' The filter columns are written without the A alias; they resolve to the only
                ' table in FROM.
                .Where(New TField("Suc_Id"), , New TValue(_Cols.Suc_Id))
                .Where(New TField("Caja_Id"), , New TValue(_Cols.Caja_Id))

                If .Open() Then
                    If .RowCount > 0 Then
                        _Eof = False
                        ' Clear empties _Data before the result is added, so _Data.Tables(0) is
                        ' this result when Record_Load reads its first row.
                        Clear()
                        _Data.Tables.Add(.Data)
                        Record_Load()
                        Return True
                    Else
                        ' No rows sets _Eof, resets Col and returns False with "No hay datos"; by
                        ' the return value alone a caller can't tell this from a query failure,
                        ' only by _MsgError.
                        _Eof = True
                        Me._MsgError = "No hay datos"
                        Me._Cols.Initialize()
                        Return False
                    End If
                Else
                    MENSAJES.Save_Msg(Me, .MSG_Error, "ListKey")
                    Me._MsgError = .MSG_Error
                    Return False
                End If
            End With

        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Loads the authorizer's rows for one day and reconciles them with local sales in five steps.
    ''' First it bulk copies pDtServicioExterno. Next, one UPDATE fills document, branch, register,
    ''' invoice, service and amount on the authorizer rows from three local sources. Last, three
    ''' INSERT…SELECT statements copy the day's local operations into
    ''' Servicio_Externo_Conciliacion_Local. Each step runs only after the previous one succeeded. A
    ''' failure returns False, with later steps not run and earlier ones already written. RemoveDia
    ''' is expected to have cleared the day first, as ConciliarDia does.
    ''' </summary>
    Public Function InsertList(pDtServicioExterno As DataTable, pParam As ParamFilter) As Boolean
        Try

            ' SqlBulkCopy opens its own connection from the connection string instead of using the
            ' command connection of _Transaccion. With no ColumnMappings added, DataTable columns
            ' are matched to the destination by position, so pDtServicioExterno must list its
            ' columns in the table's column order.
            Using bulkCopy As New SqlClient.SqlBulkCopy(_Transaccion.Conexion.StringDeConexion)
                bulkCopy.DestinationTableName = "dbo.Servicio_Externo_Conciliacion_Autorizador"
                ' The timeout is in seconds; a load that runs longer makes WriteToServer throw,
                ' which the inner Catch turns into False.
                bulkCopy.BulkCopyTimeout = 30

                ' The inner Try makes a bulk copy failure return False before any of the
                ' reconciliation statements are built.
                Try
                    bulkCopy.WriteToServer(pDtServicioExterno)
                Catch ex As Exception
                    MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
                    Me._MsgError = ex.Message
                    Return False
                End Try
            End Using


            ' Monto for ticket lines is a CASE on Servicio_Recibo_Moneda: pMonto /
            ' Factura_Moneda_Tipo_Cambio when the code is 2, plain pMonto otherwise. With pMonto
            ' 5350, rate 535 and code 2 it gives 10; with code 1 it stays 5350. A rate of 0 with
            ' code 2 makes SQL Server raise a divide-by-zero error.
            Dim Expr_Monto As New TExpOperation(New TField("A", "pMonto"), OperacionExp.Div, New TField("A", "Factura_Moneda_Tipo_Cambio"))
            Dim Case_Monto As New TCase(New TField("A", "Servicio_Recibo_Moneda"), New TField("A", "pMonto"), "Monto")

            Case_Monto.AddWhen(New TValue(2), Expr_Monto)

            ' Ticket lines of the requested company and authorizer, paired with authorizer rows B
            ' of the same company and authorizer. The columns Empresa, Documento, Sucursal, Caja,
            ' Factura, Servicio, Servicio_Externo, Monto and Autorizacion feed the union below.
            Dim str_facturas As New TQuery(_Transaccion.Conexion)
            With str_facturas
                .Selected(New TField("A", "Emp_Id", "Empresa"))
                .Selected(New TField("A", "TipoDoc_Id", "Documento"))
                .Selected(New TField("A", "Suc_Id", "Sucursal"))
                .Selected(New TField("A", "Caja_Id", "Caja"))
                .Selected(New TField("A", "Factura_Id", "Factura"))
                .Selected(New TField("A", "Servicio_Id", "Servicio"))
                .Selected(New TField("A", "Factura_Servicio_Externo", "Servicio_Externo"))
                .Selected(Case_Monto)
                ' Autorizacion is the text of NumAutorizacion before its first '|': "12345|XYZ"
                ' yields "12345". With no '|', CharIndex returns 0 and the length becomes -1,
                ' which SQL Server rejects with an error, so every row reaching this column must
                ' contain the separator.
                .Selected(New TField(" ", "Substring(A.NumAutorizacion, 1, CharIndex('|', A.NumAutorizacion) - 1)", "Autorizacion"))
                .From(New TFrom("Ticket_Detalle_ServExterno", "A"))
                .From(New TFrom("Servicio_Externo_Conciliacion_Autorizador", "B"))
                .Where(New TField("A", "Emp_Id"), , New TValue(pParam.Empresa))
                .Where(New TField("A", "Autorizador_Id"), , New TValue(pParam.Autorizador))
                .Where(New TField("A", "Emp_Id"), , New TField("B", "Emp_Id"))
                .Where(New TField("A", "Autorizador_Id"), , New TField("B", "Autorizador_Id"))
                ' Two ways of pairing a local line with an authorizer row. When the authorizer id
                ' is 13, only lines with response code "00" qualify, and the authorization prefix
                ' is matched against Conciliacion_Trans_Proveedor. For any other authorizer, lines
                ' with a nonzero Factura_Servicio_Externo are paired on that number. The UPDATE
                ' below uses the same switch, so its match agrees with this one.
                If pParam.Autorizador = 13 Then
                    .Where(New TField("A", "rCodigoRespuesta"), , New TValue("00"))
                    .Where(New TField("", "Substring(A.NumAutorizacion, 1, CharIndex('|', A.NumAutorizacion) - 1)"), , New TField("B", "Conciliacion_Trans_Proveedor"))
                Else
                    .Where(New TField("A", "Factura_Servicio_Externo"), OperadoresFiltros.Diferente, New TValue(0))
                    .Where(New TField("A", "Factura_Servicio_Externo"), , New TField("B", "Factura_Servicio_Externo"))
                End If
                ' This window uses pParam.FechaDesde as passed, time included: a FechaDesde at
                ' 08:00 covers 08:00 up to 08:00 of the next day. RemoveDia and the local inserts
                ' cut the time to midnight first.
                .Where(New TField("B", "Conciliacion_FechaHora"), OperadoresFiltros.MayorOIgual, New TValue(pParam.FechaDesde))
                .Where(New TField("B", "Conciliacion_FechaHora"), OperadoresFiltros.Menor, New TValue(pParam.FechaDesde.AddDays(1)))
            End With


            ' Invoice lines use the same invoice-rate conversion as the ticket lines.
            Dim Expr_Monto2 As New TExpOperation(New TField("A", "pMonto"), OperacionExp.Div, New TField("A", "Factura_Moneda_Tipo_Cambio"))
            Dim Case_Monto2 As New TCase(New TField("A", "Servicio_Recibo_Moneda"), New TField("A", "pMonto"), "Monto")

            Case_Monto2.AddWhen(New TValue(2), Expr_Monto2)

            ' Same shape as the ticket query but reading Factura_Detalle_ServExterno; the aliases
            ' must match the ticket query one for one so the union lines up by column.
            Dim str_facturas_det As New TQuery(_Transaccion.Conexion)
            With str_facturas_det
                .Selected(New TField("A", "Emp_Id", "Empresa"))
                .Selected(New TField("A", "TipoDoc_Id", "Documento"))
                .Selected(New TField("A", "Suc_Id", "Sucursal"))
                .Selected(New TField("A", "Caja_Id", "Caja"))
                .Selected(New TField("A", "Factura_Id", "Factura"))
                .Selected(New TField("A", "Servicio_Id", "Servicio"))
                .Selected(New TField("A", "Factura_Servicio_Externo", "Servicio_Externo"))
                .Selected(Case_Monto2)
                .Selected(New TField(" ", "Substring(A.NumAutorizacion, 1, CharIndex('|', A.NumAutorizacion) - 1)", "Autorizacion"))
                .From(New TFrom("Factura_Detalle_ServExterno", "A"))
                .From(New TFrom("Servicio_Externo_Conciliacion_Autorizador", "B"))
                .Where(New TField("A", "Emp_Id"), , New TValue(pParam.Empresa))
                .Where(New TField("A", "Autorizador_Id"), , New TValue(pParam.Autorizador))
                .Where(New TField("A", "Emp_Id"), , New TField("B", "Emp_Id"))
                .Where(New TField("A", "Autorizador_Id"), , New TField("B", "Autorizador_Id"))
                If pParam.Autorizador = 13 Then
                    .Where(New TField("A", "rCodigoRespuesta"), , New TValue("00"))
                    .Where(New TField("", "Substring(A.NumAutorizacion, 1, CharIndex('|', A.NumAutorizacion) - 1)"), , New TField("B", "Conciliacion_Trans_Proveedor"))
                Else
                    .Where(New TField("A", "Factura_Servicio_Externo"), OperadoresFiltros.Diferente, New TValue(0))
                    .Where(New TField("A", "Factura_Servicio_Externo"), , New TField("B", "Factura_Servicio_Externo"))
                End If
                .Where(New TField("B", "Conciliacion_FechaHora"), OperadoresFiltros.MayorOIgual, New TValue(pParam.FechaDesde))
                .Where(New TField("B", "Conciliacion_FechaHora"), OperadoresFiltros.Menor, New TValue(pParam.FechaDesde.AddDays(1)))
            End With

            ' Receipts convert with Recibo_Moneda_Tipo_Cambio rather than the invoice rate; the
            ' rule on code 2 is otherwise the same.
            Dim Expr_Monto3 As New TExpOperation(New TField("A", "pMonto"), OperacionExp.Div, New TField("A", "Recibo_Moneda_Tipo_Cambio"))
            Dim Case_Monto3 As New TCase(New TField("A", "Servicio_Recibo_Moneda"), New TField("A", "pMonto"), "Monto")

            Case_Monto3.AddWhen(New TValue(2), Expr_Monto3)

            ' Receipts use Tipo_Id, Recibo_Id and Recibo_Servicio_Externo in place of TipoDoc_Id,
            ' Factura_Id and Factura_Servicio_Externo, aliased to the same output names so the
            ' three queries union column by column.
            Dim str_recibos As New TQuery(_Transaccion.Conexion)
            With str_recibos
                .Selected(New TField("A", "Emp_Id", "Empresa"))
                .Selected(New TField("A", "Tipo_Id", "Documento"))
                .Selected(New TField("A", "Suc_Id", "Sucursal"))
                .Selected(New TField("A", "Caja_Id", "Caja"))
                .Selected(New TField("A", "Recibo_Id", "Factura"))
                .Selected(New TField("A", "Servicio_Id", "Servicio"))
                .Selected(New TField("A", "Recibo_Servicio_Externo", "Servicio_Externo"))
                .Selected(Case_Monto3)
                .Selected(New TField(" ", "Substring(A.NumAutorizacion, 1, CharIndex('|', A.NumAutorizacion) - 1)", "Autorizacion"))
                .From(New TFrom("CxC_Recibo_ServExterno", "A"))
                .From(New TFrom("Servicio_Externo_Conciliacion_Autorizador", "B"))
                .Where(New TField("A", "Emp_Id"), , New TValue(pParam.Empresa))
                .Where(New TField("A", "Autorizador_Id"), , New TValue(pParam.Autorizador))
                .Where(New TField("A", "Emp_Id"), , New TField("B", "Emp_Id"))
                .Where(New TField("A", "Autorizador_Id"), , New TField("B", "Autorizador_Id"))
                If pParam.Autorizador = 13 Then
                    .Where(New TField("A", "rCodigoRespuesta"), , New TValue("00"))
                    .Where(New TField("", "Substring(A.NumAutorizacion, 1, CharIndex('|', A.NumAutorizacion) - 1)"), , New TField("B", "Conciliacion_Trans_Proveedor"))
                Else
                    .Where(New TField("A", "Recibo_Servicio_Externo"), OperadoresFiltros.Diferente, New TValue(0))
                    .Where(New TField("A", "Recibo_Servicio_Externo"), , New TField("B", "Factura_Servicio_Externo"))
                End If
                .Where(New TField("B", "Conciliacion_FechaHora"), OperadoresFiltros.MayorOIgual, New TValue(pParam.FechaDesde))
                .Where(New TField("B", "Conciliacion_FechaHora"), OperadoresFiltros.Menor, New TValue(pParam.FechaDesde.AddDays(1)))
            End With

            ' The three pairings are combined into the derived table T. Aplicar_Union_All is set
            ' to False here, while Facturas_List_Conciliacion leaves the flag at its default.
            Dim str_union As New TUnion(_Transaccion.Conexion)
            With str_union
                .Aplicar_Union_All = False
                .AddSql(str_facturas)
                .AddSql(str_facturas_det)
                .AddSql(str_recibos)
            End With

            ' Copies local document data onto the day's authorizer rows: each row S of the
            ' requested authorizer inside the window takes Tipo_Documento, Suc_Id, Caja_Id,
            ' Factura_Id, Servicio_Id and Conciliacion_Total from its matching T row. Rows with no
            ' match keep what the bulk copy wrote. When several T rows match one S row, SQL
            ' Server's UPDATE…FROM applies one of them with no defined choice.
            Dim str_update1 As New TUpdate(_Transaccion.Conexion)
            With str_update1

                .Table = "Servicio_Externo_Conciliacion_Autorizador"
                .SetValue("Tipo_Documento", New TField("T", "Documento"))
                .SetValue("Suc_Id", New TField("T", "Sucursal"))
                .SetValue("Caja_Id", New TField("T", "Caja"))
                .SetValue("Factura_Id", New TField("T", "Factura"))
                .SetValue("Servicio_Id", New TField("T", "Servicio"))
                .SetValue("Conciliacion_Total", New TField("T", "Monto"))
                .From(New TFrom("Servicio_Externo_Conciliacion_Autorizador", "S"))
                .From(New TFrom(str_union, "T"))

                .Where(New TField("S", "Emp_Id"), , New TField("T", "Empresa"))
                ' The authorizer comes from pParam, and the company comes from T, which is already
                ' restricted to pParam.Empresa.
                .Where(New TField("S", "Autorizador_Id"), , New TValue(pParam.Autorizador))
                .Where(New TField("S", "Conciliacion_FechaHora"), OperadoresFiltros.MayorOIgual, New TValue(pParam.FechaDesde))
                .Where(New TField("S", "Conciliacion_FechaHora"), OperadoresFiltros.Menor, New TValue(pParam.FechaDesde.AddDays(1)))

                ' The match key follows the union's switch: the authorization prefix against
                ' Conciliacion_Trans_Proveedor for authorizer 13, the external service number
                ' otherwise.
                If pParam.Autorizador = 13 Then
                    .Where(New TField("S", "Conciliacion_Trans_Proveedor"), , New TField("T", "Autorizacion"))
                Else
                    .Where(New TField("S", "Factura_Servicio_Externo"), OperadoresFiltros.Igual, New TField("T", "Servicio_Externo"))
                End If

                ' The tag "_UpdateServExternoConciliacion" sets this step apart from the other
                ' failures logged by this method.
                If Not .Execute Then
                    MENSAJES.Save_Msg(Me, .MSG_Error, "_UpdateServExternoConciliacion")
                    Me._MsgError = .MSG_Error
                    Return False
                End If

            End With

            ' Conciliacion_Mensaje is empty for response code "00" and is the line's Mensaje for
            ' anything else, including "0", which still passes the approval filter. This one TCase
            ' object is selected by all three local queries.
            Dim Iif_Concil_Mensaje As New TCase(New TField("A", "rCodigoRespuesta"), New TField("A", "Mensaje"), "Conciliacion_Mensaje")
            Iif_Concil_Mensaje.AddWhen(New TValue("00"), New TValue(""))

            ' Same currency rule as the union queries, applied to the invoice lines copied into
            ' the local table.
            Dim Expr_Monto_Inserts As New TExpOperation(New TField("A", "pMonto"), OperacionExp.Div, New TField("A", "Factura_Moneda_Tipo_Cambio"))
            Dim Case_Monto_Inserts As New TCase(New TField("A", "Servicio_Recibo_Moneda"), New TField("A", "pMonto"), "Monto")

            Case_Monto_Inserts.AddWhen(New TValue(2), Expr_Monto_Inserts)

            ' Invoice detail lines of the day, joined to Factura_Encabezado on company, document
            ' type, branch, register and invoice; the aliases are the names the INSERT below reads
            ' from derived table A.
            Dim str_local_facturas As New TQuery(_Transaccion.Conexion)
            With str_local_facturas
                .Selected(New TField("A", "Emp_Id", "Emp_Id"))
                .Selected(New TField("A", "Suc_Id", "Suc_Id"))
                .Selected(New TField("A", "Caja_Id", "Caja_Id"))
                .Selected(New TField("A", "Factura_Id", "Factura_Id"))
                .Selected(New TField("A", "Autorizador_Id", "Autorizador_Id"))
                .Selected(New TField("A", "Servicio_Id", "Servicio_Id"))
                .Selected(New TField("A", "TipoDoc_Id", "TipoDoc_Id"))
                ' The stored date is the header's Factura_Fecha, while the day filter is applied
                ' to the line's own FechaTransaccion.
                .Selected(New TField("B", "Factura_Fecha", "FechaTransaccion"))
                .Selected(New TField("A", "pReferencia", "pReferencia"))
                .Selected(Case_Monto_Inserts)
                .Selected(New TField("A", "Comision", "Comision"))
                .Selected(Iif_Concil_Mensaje)
                .Selected(New TField("A", "Factura_Servicio_Externo", "Factura_ServExterno"))
                .From(New TFrom("Factura_Detalle_ServExterno", "A"))
                .From(New TFrom("Factura_Encabezado", "B"))
                .Where(New TField("A", "Emp_Id"), , New TValue(pParam.Empresa))
                .Where(New TField("A", "Autorizador_Id"), , New TValue(pParam.Autorizador))
                ' Formatting to "yyyy-MM-dd" and converting back with CDate drops the time, so the
                ' window is the whole calendar day: a FechaDesde at 15:45 filters from that day's
                ' 00:00 up to, but not including, the next day's 00:00.
                .Where(New TField("A", "FechaTransaccion"), OperadoresFiltros.MayorOIgual, New TValue(CDate(Format(pParam.FechaDesde, "yyyy-MM-dd"))))
                .Where(New TField("A", "FechaTransaccion"), OperadoresFiltros.Menor, New TValue(CDate(Format(pParam.FechaDesde.AddDays(1), "yyyy-MM-dd"))))
                ' The two texts are split so that, joined by the equality the builder puts between
                ' a field and its value, they read as one grouped condition: ((rCodigoRespuesta =
                ' '00' OR rCodigoRespuesta = '0') AND Servicio_Recibo_Estado <> 'RE') OR Mensaje =
                ' 'TimeOut' OR pTipoMensaje = 1. A line with code '00' and state 'RE' is dropped
                ' unless it timed out or has pTipoMensaje 1.
                .Where(New TField("((((A.rCodigoRespuesta"), , New TField("'00' OR A.rCodigoRespuesta = '0') AND A.Servicio_Recibo_Estado <> 'RE') OR A.Mensaje = 'TimeOut' OR A.pTipoMensaje = 1))"))
                .Where(New TField("A", "Emp_Id"), , New TField("B", "Emp_Id"))
                .Where(New TField("A", "TipoDoc_Id"), , New TField("B", "TipoDoc_Id"))
                .Where(New TField("A", "Suc_Id"), , New TField("B", "Suc_Id"))
                .Where(New TField("A", "Caja_Id"), , New TField("B", "Caja_Id"))
                .Where(New TField("A", "Factura_Id"), , New TField("B", "Factura_Id"))
            End With

            ' INSERT…SELECT from the query above as derived table A; each Into pairs a local
            ' column with an alias of A, and only these thirteen columns are written.
            Dim str_local_facturas_ins As New TInsert(_Transaccion.Conexion)
            With str_local_facturas_ins
                .Clear()
                .Table = "Servicio_Externo_Conciliacion_Local"

                .Into("Emp_Id", New TField("A", "Emp_Id"))
                .Into("Suc_Id", New TField("A", "Suc_Id"))
                .Into("Caja_Id", New TField("A", "Caja_Id"))
                .Into("Factura_Id", New TField("A", "Factura_Id"))
                .Into("Autorizador_Id", New TField("A", "Autorizador_Id"))
                .Into("Servicio_Id", New TField("A", "Servicio_Id"))
                .Into("Tipo_Documento", New TField("A", "TipoDoc_Id"))
                .Into("Conciliacion_FechaHora", New TField("A", "FechaTransaccion"))
                .Into("Conciliacion_Llave", New TField("A", "pReferencia"))
                .Into("Conciliacion_Total", New TField("A", "Monto"))
                .Into("Conciliacion_Comision", New TField("A", "Comision"))
                .Into("Conciliacion_Mensaje", New TField("A", "Conciliacion_Mensaje"))
                .Into("Factura_Servicio_Externo", New TField("A", "Factura_ServExterno"))
                .From(New TFrom(str_local_facturas, "A"))

                ' Logged under the tag "Insert", like the other two local inserts and the
                ' single-row Insert, so only the message text tells them apart.
                If Not .Execute() Then
                    MENSAJES.Save_Msg(Me, .MSG_Error, "Insert")
                    Me._MsgError = .MSG_Error
                    Return False
                End If

            End With

            Dim Expr_Monto2_Inserts As New TExpOperation(New TField("A", "pMonto"), OperacionExp.Div, New TField("A", "Factura_Moneda_Tipo_Cambio"))
            Dim Case_Monto2_Inserts As New TCase(New TField("A", "Servicio_Recibo_Moneda"), New TField("A", "pMonto"), "Monto")

            Case_Monto2_Inserts.AddWhen(New TValue(2), Expr_Monto2_Inserts)

            ' Same as the invoice copy but reading ticket lines and their Ticket_Encabezado
            ' headers, whose Factura_Fecha supplies the stored date.
            Dim str_local_facturas_det As New TQuery(_Transaccion.Conexion)
            With str_local_facturas_det
                .Selected(New TField("A", "Emp_Id", "Emp_Id"))
                .Selected(New TField("A", "Suc_Id", "Suc_Id"))
                .Selected(New TField("A", "Caja_Id", "Caja_Id"))
                .Selected(New TField("A", "Factura_Id", "Factura_Id"))
                .Selected(New TField("A", "Autorizador_Id", "Autorizador_Id"))
                .Selected(New TField("A", "Servicio_Id", "Servicio_Id"))
                .Selected(New TField("A", "TipoDoc_Id", "TipoDoc_Id"))
                .Selected(New TField("B", "Factura_Fecha", "FechaTransaccion"))
                .Selected(New TField("A", "pReferencia", "pReferencia"))
                .Selected(Case_Monto2_Inserts)
                .Selected(New TField("A", "Comision", "Comision"))
                .Selected(Iif_Concil_Mensaje)
                .Selected(New TField("A", "Factura_Servicio_Externo", "Factura_ServExterno"))
                .From(New TFrom("Ticket_Detalle_ServExterno", "A"))
                .From(New TFrom("Ticket_Encabezado", "B"))
                .Where(New TField("A", "Emp_Id"), , New TValue(pParam.Empresa))
                .Where(New TField("A", "Autorizador_Id"), , New TValue(pParam.Autorizador))
                .Where(New TField("A", "FechaTransaccion"), OperadoresFiltros.MayorOIgual, New TValue(CDate(Format(pParam.FechaDesde, "yyyy-MM-dd"))))
                .Where(New TField("A", "FechaTransaccion"), OperadoresFiltros.Menor, New TValue(CDate(Format(pParam.FechaDesde.AddDays(1), "yyyy-MM-dd"))))
                .Where(New TField("((((A.rCodigoRespuesta"), , New TField("'00' OR A.rCodigoRespuesta = '0') AND A.Servicio_Recibo_Estado <> 'RE') OR A.Mensaje = 'TimeOut' OR A.pTipoMensaje = 1))"))
                .Where(New TField("A", "Emp_Id"), , New TField("B", "Emp_Id"))
                .Where(New TField("A", "TipoDoc_Id"), , New TField("B", "TipoDoc_Id"))
                .Where(New TField("A", "Suc_Id"), , New TField("B", "Suc_Id"))
                .Where(New TField("A", "Caja_Id"), , New TField("B", "Caja_Id"))
                .Where(New TField("A", "Factura_Id"), , New TField("B", "Factura_Id"))
            End With


            ' Same column list as the invoice insert, fed by the ticket query.
            Dim str_local_facturas_det_ins As New TInsert(_Transaccion.Conexion)
            With str_local_facturas_det_ins
                .Clear()
                .Table = "Servicio_Externo_Conciliacion_Local"

                .Into("Emp_Id", New TField("A", "Emp_Id"))
                .Into("Suc_Id", New TField("A", "Suc_Id"))
                .Into("Caja_Id", New TField("A", "Caja_Id"))
                .Into("Factura_Id", New TField("A", "Factura_Id"))
                .Into("Autorizador_Id", New TField("A", "Autorizador_Id"))
                .Into("Servicio_Id", New TField("A", "Servicio_Id"))
                .Into("Tipo_Documento", New TField("A", "TipoDoc_Id"))
                .Into("Conciliacion_FechaHora", New TField("A", "FechaTransaccion"))
                .Into("Conciliacion_Llave", New TField("A", "pReferencia"))
                .Into("Conciliacion_Total", New TField("A", "Monto"))
                .Into("Conciliacion_Comision", New TField("A", "Comision"))
                .Into("Conciliacion_Mensaje", New TField("A", "Conciliacion_Mensaje"))
                .Into("Factura_Servicio_Externo", New TField("A", "Factura_ServExterno"))
                .From(New TFrom(str_local_facturas_det, "A"))

                If Not .Execute() Then
                    MENSAJES.Save_Msg(Me, .MSG_Error, "Insert")
                    Me._MsgError = .MSG_Error
                    Return False
                End If

            End With

            Dim Expr_Monto3_Inserts As New TExpOperation(New TField("A", "pMonto"), OperacionExp.Div, New TField("A", "Recibo_Moneda_Tipo_Cambio"))
            Dim Case_Monto3_Inserts As New TCase(New TField("A", "Servicio_Recibo_Moneda"), New TField("A", "pMonto"), "Monto")

            Case_Monto3_Inserts.AddWhen(New TValue(2), Expr_Monto3_Inserts)

            ' Receipt lines of the day, joined to CxC_Recibo on company, branch, register, receipt
            ' and type; the stored date comes from Recibo_Fecha.
            Dim str_local_recibos As New TQuery(_Transaccion.Conexion)
            With str_local_recibos
                .Selected(New TField("A", "Emp_Id", "Emp_Id"))
                .Selected(New TField("A", "Suc_Id", "Suc_Id"))
                .Selected(New TField("A", "Caja_Id", "Caja_Id"))
                .Selected(New TField("A", "Recibo_Id", "Recibo_Id")) ' valor del campo factura
                .Selected(New TField("A", "Autorizador_Id", "Autorizador_Id"))
                .Selected(New TField("A", "Servicio_Id", "Servicio_Id"))
                .Selected(New TField("A", "Tipo_Id", "Tipo_Id"))
                .Selected(New TField("B", "Recibo_Fecha", "FechaTransaccion"))
                .Selected(New TField("A", "pReferencia", "pReferencia"))
                .Selected(Case_Monto3_Inserts)
                .Selected(New TField("A", "Comision", "Comision"))
                .Selected(Iif_Concil_Mensaje)
                .Selected(New TField("A", "Recibo_Servicio_Externo", "Recibo_ServExterno"))
                .From(New TFrom("CxC_Recibo_ServExterno", "A"))
                .From(New TFrom("CxC_Recibo", "B"))
                .Where(New TField("A", "Emp_Id"), , New TValue(pParam.Empresa))
                .Where(New TField("A", "Autorizador_Id"), , New TValue(pParam.Autorizador))
                .Where(New TField("A", "FechaTransaccion"), OperadoresFiltros.MayorOIgual, New TValue(CDate(Format(pParam.FechaDesde, "yyyy-MM-dd"))))
                .Where(New TField("A", "FechaTransaccion"), OperadoresFiltros.Menor, New TValue(CDate(Format(pParam.FechaDesde.AddDays(1), "yyyy-MM-dd"))))
                .Where(New TField("((((A.rCodigoRespuesta"), , New TField("'00' OR A.rCodigoRespuesta = '0') AND A.Servicio_Recibo_Estado <> 'RE') OR A.Mensaje = 'TimeOut' OR A.pTipoMensaje = 1))"))
                .Where(New TField("A", "Emp_Id"), , New TField("B", "Emp_Id"))
                .Where(New TField("A", "Suc_Id"), , New TField("B", "Suc_Id"))
                .Where(New TField("A", "Caja_Id"), , New TField("B", "Caja_Id"))
                .Where(New TField("A", "Recibo_Id"), , New TField("B", "Recibo_Id"))
                .Where(New TField("A", "Tipo_Id"), , New TField("B", "Tipo_Id"))
            End With

            ' Receipts go into the same local table: Recibo_Id goes to Factura_Id, Tipo_Id to
            ' Tipo_Documento and Recibo_Servicio_Externo to Factura_Servicio_Externo, so a receipt
            ' row differs from an invoice row only in those values.
            Dim str_local_recibos_ins As New TInsert(_Transaccion.Conexion)
            With str_local_recibos_ins
                .Clear()
                .Table = "Servicio_Externo_Conciliacion_Local"

                .Into("Emp_Id", New TField("A", "Emp_Id"))
                .Into("Suc_Id", New TField("A", "Suc_Id"))
                .Into("Caja_Id", New TField("A", "Caja_Id"))
                .Into("Factura_Id", New TField("A", "Recibo_Id"))
                .Into("Autorizador_Id", New TField("A", "Autorizador_Id"))
                .Into("Servicio_Id", New TField("A", "Servicio_Id"))
                .Into("Tipo_Documento", New TField("A", "Tipo_Id"))
                .Into("Conciliacion_FechaHora", New TField("A", "FechaTransaccion"))
                .Into("Conciliacion_Llave", New TField("A", "pReferencia"))
                .Into("Conciliacion_Total", New TField("A", "Monto"))
                .Into("Conciliacion_Comision", New TField("A", "Comision"))
                .Into("Conciliacion_Mensaje", New TField("A", "Conciliacion_Mensaje"))
                .Into("Factura_Servicio_Externo", New TField("A", "Recibo_ServExterno"))
                .From(New TFrom(str_local_recibos, "A"))

                If Not .Execute() Then
                    MENSAJES.Save_Msg(Me, .MSG_Error, "Insert")
                    Me._MsgError = .MSG_Error
                    Return False
                End If

            End With

            ' Reached only when the bulk copy, the UPDATE and all three local inserts succeeded.
            Return True

        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Clears one day for a company and authorizer from both tables, the authorizer table first.
    ''' The local table is touched only if that delete succeeded, so a failure there leaves the
    ''' local rows in place. The window is the calendar day of FechaDesde with the time cut to
    ''' midnight, the same window the local inserts of InsertList use.
    ''' </summary>
    Public Function RemoveDia(pParam As ParamFilter) As Boolean
        Try
            Dim str_query As New TDelete(_Transaccion.Conexion)

            With str_query
                .Table = "Servicio_Externo_Conciliacion_Autorizador"

                .Where(New TField("Emp_Id"), , New TValue(pParam.Empresa))
                .Where(New TField("Autorizador_Id"), , New TValue(pParam.Autorizador))
                .Where(New TField("Conciliacion_FechaHora"), OperadoresFiltros.MayorOIgual, New TValue(CDate(Format(pParam.FechaDesde, "yyyy-MM-dd"))))
                .Where(New TField("Conciliacion_FechaHora"), OperadoresFiltros.Menor, New TValue(CDate(Format(pParam.FechaDesde.AddDays(1), "yyyy-MM-dd"))))

                If .Execute() Then

                    ' A fresh TDelete in a nested With; inside it the dot members refer to this
                    ' builder, not to str_query.
                    With New TDelete(_Transaccion.Conexion)

                        .Table = "Servicio_Externo_Conciliacion_Local"

                        .Where(New TField("Emp_Id"), , New TValue(pParam.Empresa))
                        .Where(New TField("Autorizador_Id"), , New TValue(pParam.Autorizador))
                        .Where(New TField("Conciliacion_FechaHora"), OperadoresFiltros.MayorOIgual, New TValue(CDate(Format(pParam.FechaDesde, "yyyy-MM-dd"))))
                        .Where(New TField("Conciliacion_FechaHora"), OperadoresFiltros.Menor, New TValue(CDate(Format(pParam.FechaDesde.AddDays(1), "yyyy-MM-dd"))))

                        If .Execute() Then
                            Return True
                        Else
                            MENSAJES.Save_Msg(Me, .MSG_Error, "Remove")
                            Me._MsgError = .MSG_Error
                            Return False
                        End If

                    End With

                Else
                    MENSAJES.Save_Msg(Me, .MSG_Error, "Remove")
                    Me._MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds a day. Removal runs first, so the bulk copy and inserts of InsertList don't add to
    ''' rows already stored for that day. If RemoveDia fails, nothing is inserted. If InsertList
    ''' fails, the day's earlier rows are already deleted, and whatever InsertList wrote before
    ''' failing remains.
    ''' </summary>
    Public Function ConciliarDia(pDtServicioExterno As DataTable, pParam As ParamFilter) As Boolean

        If RemoveDia(pParam) Then
            If InsertList(pDtServicioExterno, pParam) Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Finds the local operations carrying the external service number pParam.Factura among ticket
    ''' lines, invoice lines and receipts of the company, adding the Cadena_Id of each branch from
    ''' Sucursal. The rows replace _Data; Record_Load is not called, so Col keeps its earlier
    ''' contents and callers read the result from _Data.
    ''' </summary>
    Public Function Facturas_List_Conciliacion(ByVal pParam As ParamFilter) As Boolean

        Try

            Dim str_query_cadena_s As New TQuery(_Transaccion.Conexion)
            Dim str_query_cadena_s_det As New TQuery(_Transaccion.Conexion)
            Dim str_query_cadena_c As New TQuery(_Transaccion.Conexion)
            Dim str_facturas_union As New TUnion(_Transaccion.Conexion)

            With str_query_cadena_s
                .Selected(New TField("A", "Emp_Id", "Empresa"))
                .Selected(New TField("A", "TipoDoc_Id", "Documento"))
                .Selected(New TField("A", "Suc_Id", "Sucursal"))
                .Selected(New TField("A", "Caja_Id", "Caja"))
                .Selected(New TField("A", "Factura_Id", "Factura"))
                .Selected(New TField("A", "Servicio_Id", "Servicio"))
                .Selected(New TField("B", "Cadena_Id", "Cadena"))
                .From(New TFrom("Ticket_Detalle_ServExterno", "A"))
                .From(New TFrom("Sucursal", "B"))
                .Where(New TField("A", "Emp_Id"), , New TValue(pParam.Empresa))
                .Where(New TField("A", "Factura_Servicio_Externo"), , New TValue(pParam.Factura))
                .Where(New TField("A", "Emp_Id"), , New TField("B", "Emp_Id"))
                .Where(New TField("A", "Suc_Id"), , New TField("B", "Suc_Id"))
            End With

            With str_query_cadena_s_det
                .Selected(New TField("A", "Emp_Id", "Empresa"))
                .Selected(New TField("A", "TipoDoc_Id", "Documento"))
                .Selected(New TField("A", "Suc_Id", "Sucursal"))
                .Selected(New TField("A", "Caja_Id", "Caja"))
                .Selected(New TField("A", "Factura_Id", "Factura"))
                .Selected(New TField("A", "Servicio_Id", "Servicio"))
                .Selected(New TField("B", "Cadena_Id", "Cadena"))
                .From(New TFrom("Factura_Detalle_ServExterno", "A"))
                .From(New TFrom("Sucursal", "B"))
                .Where(New TField("A", "Emp_Id"), , New TValue(pParam.Empresa))
                .Where(New TField("A", "Factura_Servicio_Externo"), , New TValue(pParam.Factura))
                .Where(New TField("A", "Emp_Id"), , New TField("B", "Emp_Id"))
                .Where(New TField("A", "Suc_Id"), , New TField("B", "Suc_Id"))
            End With

            With str_query_cadena_c
                .Selected(New TField("A", "Emp_Id", "Empresa"))
                .Selected(New TField("A", "Tipo_Id", "Documento"))
                .Selected(New TField("A", "Suc_Id", "Sucursal"))
                .Selected(New TField("A", "Caja_Id", "Caja"))
                .Selected(New TField("A", "Recibo_Id", "Factura"))
                .Selected(New TField("A", "Servicio_Id", "Servicio"))
                .Selected(New TField("B", "Cadena_Id", "Cadena"))
                .From(New TFrom("CxC_Recibo_ServExterno", "A"))
                .From(New TFrom("Sucursal", "B"))
                .Where(New TField("A", "Emp_Id"), , New TValue(pParam.Empresa))
                .Where(New TField("A", "Recibo_Servicio_Externo"), , New TValue(pParam.Factura))
                .Where(New TField("A", "Emp_Id"), , New TField("B", "Emp_Id"))
                .Where(New TField("A", "Suc_Id"), , New TField("B", "Suc_Id"))
            End With


            With str_facturas_union
                .AddSql(str_query_cadena_s)
                .AddSql(str_query_cadena_s_det)
                .AddSql(str_query_cadena_c)

                ' A failed Open is rethrown as an exception, so the outer Catch logs it and
                ' returns False. No rows instead sets _Eof, resets Col and returns False with "No
                ' hay datos", without logging.
                If .Open() Then
                    If .RowCount > 0 Then
                        Clear()
                        _Data.Tables.Add(.Data)
                        ' _MsgError is cleared only on this success path.
                        Me._MsgError = ""
                        Return True
                    Else
                        _Eof = True
                        Me._MsgError = "No hay datos"
                        Me._Cols.Initialize()
                        Return False
                    End If
                Else
                    Throw New Exception(.MSG_Error)
                End If
            End With

        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Resets Col, then copies the first row of the first table in _Data into it. Callers must have
    ''' put a table with at least one row there, as ListKey does. Columns are read by name, so the
    ''' feeding query must select every one of them.
    ''' </summary>
    Protected Overrides Sub Record_Load()

        Me._Cols.Initialize()

        With Me._Data.Tables(0).Rows(0)
            _Cols.Consecutivo = .Item("Consecutivo")
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Suc_Id = .Item("Suc_Id")
            _Cols.Caja_Id = .Item("Caja_Id")
            _Cols.Factura_Id = .Item("Factura_Id")
            _Cols.Autorizador_Id = .Item("Autorizador_Id")
            _Cols.Servicio_Id = .Item("Servicio_Id")
            _Cols.Tipo_Documento = .Item("Tipo_Documento")
            _Cols.Conciliacion_Estado = .Item("Conciliacion_Estado")
            _Cols.Conciliacion_FechaHora = .Item("Conciliacion_FechaHora")
            _Cols.Conciliacion_Llave = .Item("Conciliacion_Llave")
            _Cols.Conciliacion_Periodo = .Item("Conciliacion_Periodo")
            _Cols.Conciliacion_Recaudador = .Item("Conciliacion_Recaudador")
            _Cols.Conciliacion_Referencia = .Item("Conciliacion_Referencia")
            _Cols.Conciliacion_Servicio = .Item("Conciliacion_Servicio")
            _Cols.Conciliacion_Total = .Item("Conciliacion_Total")
            _Cols.Conciliacion_Comision = .Item("Conciliacion_Comision")
            _Cols.Conciliacion_Recibo = .Item("Conciliacion_Recibo")
            _Cols.Conciliacion_Trans_Proveedor = .Item("Conciliacion_Trans_Proveedor")
            _Cols.Conciliacion_Factura_Autorizador = .Item("Conciliacion_Factura_Autorizador")
            _Cols.Factura_Servicio_Externo = .Item("Factura_Servicio_Externo")
        End With
    End Sub

    Protected Overrides Function GetNext_Identity() As Long
        GetNext_Identity = 1
    End Function
End Class
