' Lists documents that have a row in FE_Cola_Contingencia, reads the state of sponsor coupons,
' inserts a regalia in one transaction and reloads a regalia for reprinting. Every method runs
' through _Transaccion.Conexion and reports failure through _MsgError. The listing and coupon
' methods put their result in _Data. Insertar_Regalia works in the other direction: it reads its
' input from _Data.Tables("Encabezado") into _Cols, so that table must already hold a first row.
' Reimprimir_Regalia fills _Cols with header, customer, preventa, seller and user data.
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Inventario
Imports WELVAVEX.Seguridad
Imports Welvavex.Parametros
Imports WELVAVEX.MENSAJES

Partial Public Class TFactura
    Inherits TManagerTable


    ''' <summary>
    ''' Builds two queries with the same column list: one over Ticket_Encabezado, tagged "TE", and
    ''' one over Factura_Encabezado, tagged "FE". The inner join to the queue table B means only
    ''' documents with a queue row appear. Both queries are merged by TUnion into a single table of
    ''' _Data. The method returns True on success; on any failure it copies the message to _MsgError
    ''' and returns False.
    ''' </summary>
    Public Function BitacoraFE_Listar(ByVal pParam As ParamFilter) As Boolean

        Dim SQL1 As New TQuery(_Transaccion.Conexion)
        Dim SQL2 As New TUpdate(_Transaccion.Conexion)
        Dim SQL3 As New TQuery(_Transaccion.Conexion)
        Dim Union As New TUnion(_Transaccion.Conexion)

        Dim NumeroFormateado As String
        Dim NumeroSecuencialPro As String
        Dim Posicion As String = ""

        Dim Despliegue_DocumentoInicio As String = ""
        Dim NumFactura As String = ""
        Dim IntUpdate As Integer = 0
        Dim Cadena As String = ""

        Try

            NumeroFormateado = "                         "
            NumeroSecuencialPro = "0000000000000000000000000"

            ' The join objects are built once and shared by SQL1 and SQL3. Alias A names whichever
            ' header table each query selects from, so the same six-column key links either one to
            ' its queue row.
            Dim joinECC As New TJoin(TTipoJoin.Inner, "FE_Cola_Contingencia", "B", True)
            joinECC.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            joinECC.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            joinECC.Where(New TField("B", "TipoDoc_Id"), OperadoresFiltros.Igual, New TField("A", "TipoDoc_Id"))
            joinECC.Where(New TField("B", "SubDoc_id"), OperadoresFiltros.Igual, New TField("A", "SubDoc_id"))
            joinECC.Where(New TField("B", "Caja_Id"), OperadoresFiltros.Igual, New TField("A", "Caja_Id"))
            joinECC.Where(New TField("B", "Factura_Id"), OperadoresFiltros.Igual, New TField("A", "Factura_Id"))

            Dim JoinSucursal As New TJoin(TTipoJoin.Inner, "Sucursal", "S", True)
            JoinSucursal.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
            JoinSucursal.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))

            ' This join refers to alias S, so it must be added to a query after JoinSucursal,
            ' which defines S.
            Dim JoinCadena As New TJoin(TTipoJoin.Inner, "Cadena", "CA", True)
            JoinCadena.Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TField("CA", "Emp_Id"))
            JoinCadena.Where(New TField("S", "Cadena_Id"), OperadoresFiltros.Igual, New TField("CA", "Cadena_Id"))

            Dim JoinCaja As New TJoin(TTipoJoin.Inner, "Caja", "C", True)
            JoinCaja.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            JoinCaja.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("C", "Suc_Id"))
            JoinCaja.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TField("C", "Caja_Id"))

            Dim JoinSubDoc_Tipo_Consecutivo As New TJoin(TTipoJoin.Inner, "Subdocumento_Tipo_Consecutivo", "SD", True)
            JoinSubDoc_Tipo_Consecutivo.Where(New TField("A", "SubDoc_Tipo_Consecutivo"), OperadoresFiltros.Igual, New TField("SD", "SubDoc_Tipo_Consecutivo"))

            SQL1.Clear()
            ' The column order and aliases must stay identical to SQL3's list, because a UNION
            ' pairs columns by position, not by name.
            SQL1.Selected(New TField("B", "Cola_id", "Id"))
            SQL1.Selected(New TField("A", "Emp_Id", "Empresa"))
            ' Concatenates id and name for display; for example, Cadena_Id 12 and name "Norte"
            ' give "12 - Norte".
            SQL1.Selected(New TField("cast(CA.Cadena_Id as varchar(3)) + ' - ' + CA.Cadena_Nombre Cadena"))
            SQL1.Selected(New TField("cast(S.Suc_Id as varchar(3)) + ' - ' + S.Suc_Nombre Sucursal"))
            SQL1.Selected(New TField("cast(C.Caja_Id as varchar(3)) + ' - ' + C.Caja_Nombre Caja"))
            SQL1.Selected(New TField("SD.SubDoc_Tipo_Nombre TipoDocumento"))
            SQL1.Selected(New TField("A", "TipoDoc_Id", "TipoId"))
            SQL1.Selected(New TField("A", "SubDoc_Id", "Subdocumento"))
            SQL1.Selected(New TField("A", "Caja_id", "Caja_id"))
            SQL1.Selected(New TField("A", "Suc_Id", "Suc_Id"))
            SQL1.Selected(New TField("A", "Identificacion_Id", "NIT"))
            SQL1.Selected(New TField("A", "Factura_Id", "Factura_Id"))
            SQL1.Selected(New TField("A", "Factura_Fecha", "Fecha"))
            SQL1.Selected(New TField("A", "Factura_Total", "Monto"))
            SQL1.Selected(New TField("B", "Cola_MSG_ERROR", "ErrorEnvio"))
            SQL1.Selected(New TField("B", "Cola_Intento", "IntentosEnvio"))
            SQL1.Selected(New TField("A", "Factura_Numero_CAI", "IdentificacionDTE"))
            ' A constant column that marks rows coming from ticket headers; SQL3 puts "FE" in the
            ' same position so callers can tell the two sources apart.
            SQL1.Selected(New TValue("TE", "Origen"))
            SQL1.Selected(New TField("B", "Factura_Numero_Acceso", "Acceso"))

            SQL1.From(New TFrom("Ticket_Encabezado", "A", True))
            SQL1.From(joinECC)
            SQL1.From(JoinSucursal)
            SQL1.From(JoinCadena)
            SQL1.From(JoinCaja)
            SQL1.From(JoinSubDoc_Tipo_Consecutivo)
            SQL1.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pParam.Empresa))
            ' A Sucursal of -99 adds no branch filter, so every branch of the company is included.
            If pParam.Sucursal <> -99 Then
                SQL1.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pParam.Sucursal))
            End If
            ' With EsCedi set, only branches whose Suc_Cedi is 1 are kept.
            If pParam.EsCedi Then
                SQL1.Where(New TField("S", "Suc_Cedi"), OperadoresFiltros.Igual, New TValue(1))
            End If
            SQL1.Where(New TField("A", "Factura_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(pParam.FechaDesde))
            ' The range is half-open with the upper bound moved one day forward, so rows stamped
            ' at any time on FechaHasta's day are included. For example, with FechaHasta at
            ' midnight on day 10, the bound is day 11 at 00:00, and a row at 23:59 on day 10 still
            ' passes.
            SQL1.Where(New TField("A", "Factura_Fecha"), OperadoresFiltros.Menor, New TValue(pParam.FechaHasta.AddDays(1)))
            ' Only these four document types narrow the result. Any other TipoDocumento value adds
            ' no type filter and lists all types.
            If pParam.TipoDocumento = TTipoDoc.Facturas_Cash Then
                SQL1.Where(New TField("A", "TipoDoc_Id"), OperadoresFiltros.Igual, New TValue(TTipoDoc.Facturas_Cash))
            Else
                If pParam.TipoDocumento = TTipoDoc.REMISION_EXTERNA Then
                    SQL1.Where(New TField("A", "TipoDoc_Id"), OperadoresFiltros.Igual, New TValue(TTipoDoc.REMISION_EXTERNA))
                Else
                    If pParam.TipoDocumento = TTipoDoc.Devolucion_Efectivo Then
                        SQL1.Where(New TField("A", "TipoDoc_Id"), OperadoresFiltros.Igual, New TValue(TTipoDoc.Devolucion_Efectivo))
                    Else
                        If pParam.TipoDocumento = TTipoDoc.Devolucion_Mercancia Then
                            SQL1.Where(New TField("A", "TipoDoc_Id"), OperadoresFiltros.Igual, New TValue(TTipoDoc.Devolucion_Mercancia))
                        End If
                    End If
                End If
            End If

            ' Mirrors SQL1 over Factura_Encabezado, with the same joins and filters; a filter
            ' change made to one query has to be repeated here.
            SQL3.Clear()
            SQL3.Selected(New TField("B", "Cola_id", "Id"))
            SQL3.Selected(New TField("A", "Emp_Id", "Empresa"))
            SQL3.Selected(New TField("cast(CA.Cadena_Id as varchar(3)) + ' - ' + CA.Cadena_Nombre Cadena"))
            SQL3.Selected(New TField("cast(S.Suc_Id as varchar(3)) + ' - ' + S.Suc_Nombre Sucursal"))
            SQL3.Selected(New TField("cast(C.Caja_Id as varchar(3)) + ' - ' + C.Caja_Nombre Caja"))
            SQL3.Selected(New TField("SD.SubDoc_Tipo_Nombre TipoDocumento"))
            SQL3.Selected(New TField("A", "TipoDoc_Id", "TipoId"))
            SQL3.Selected(New TField("A", "SubDoc_Id", "Subdocumento"))
            SQL3.Selected(New TField("A", "Caja_id", "Caja_id"))
            SQL3.Selected(New TField("A", "Suc_Id", "Suc_Id"))
            SQL3.Selected(New TField("A", "Identificacion_Id", "NIT"))
            SQL3.Selected(New TField("A", "Factura_Id", "Factura_Id"))
            SQL3.Selected(New TField("A", "Factura_Fecha", "Fecha"))
            SQL3.Selected(New TField("A", "Factura_Total", "Monto"))
            SQL3.Selected(New TField("B", "Cola_MSG_ERROR", "ErrorEnvio"))
            SQL3.Selected(New TField("B", "Cola_Intento", "IntentosEnvio"))
            SQL3.Selected(New TField("A", "Factura_Numero_CAI", "IdentificacionDTE"))
            SQL3.Selected(New TValue("FE", "Origen"))
            SQL3.Selected(New TField("B", "Factura_Numero_Acceso", "Acceso"))

            SQL3.From(New TFrom("Factura_Encabezado", "A", True))
            SQL3.From(joinECC)
            SQL3.From(JoinSucursal)
            SQL3.From(JoinCadena)
            SQL3.From(JoinCaja)
            SQL3.From(JoinSubDoc_Tipo_Consecutivo)
            SQL3.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pParam.Empresa))
            If pParam.Sucursal <> -99 Then
                SQL3.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pParam.Sucursal))
            End If
            If pParam.EsCedi Then
                SQL3.Where(New TField("S", "Suc_Cedi"), OperadoresFiltros.Igual, New TValue(1))
            End If
            SQL3.Where(New TField("A", "Factura_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(pParam.FechaDesde))
            SQL3.Where(New TField("A", "Factura_Fecha"), OperadoresFiltros.Menor, New TValue(pParam.FechaHasta.AddDays(1)))
            If pParam.TipoDocumento = TTipoDoc.Facturas_Cash Then
                SQL3.Where(New TField("A", "TipoDoc_Id"), OperadoresFiltros.Igual, New TValue(TTipoDoc.Facturas_Cash))
            Else
                If pParam.TipoDocumento = TTipoDoc.REMISION_EXTERNA Then
                    SQL3.Where(New TField("A", "TipoDoc_Id"), OperadoresFiltros.Igual, New TValue(TTipoDoc.REMISION_EXTERNA))
                Else
                    If pParam.TipoDocumento = TTipoDoc.Devolucion_Efectivo Then
                        SQL3.Where(New TField("A", "TipoDoc_Id"), OperadoresFiltros.Igual, New TValue(TTipoDoc.Devolucion_Efectivo))
                    Else
                        If pParam.TipoDocumento = TTipoDoc.Devolucion_Mercancia Then
                            SQL3.Where(New TField("A", "TipoDoc_Id"), OperadoresFiltros.Igual, New TValue(TTipoDoc.Devolucion_Mercancia))
                        End If
                    End If
                End If
            End If
            ' The ascending Factura_Fecha ordering is set only on this second query.
            SQL3.OrdenBy("A", "Factura_Fecha", TipoOrden.Ascendente)

            Union.AddSql(SQL1)
            Union.AddSql(SQL3)

            ' Clear is called before the union result is added to _Data. If the union fails to
            ' open, its message is thrown so that the catch block stores it in _MsgError.
            If Union.Open Then
                Me.Clear()
                Me._Data.Tables.Add(Union.Data)
                Return True
            Else
                Throw New Exception(Union.MSG_Error)
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' pCupones is turned into an IN set by TConjuntoString. Each matching coupon comes back with
    ''' its number and an "Activo" flag. The method returns True only when at least one row comes
    ''' back. No rows gives False with "No hay datos", and an error gives False with the exception
    ''' message, so callers tell the two cases apart only through _MsgError.
    ''' </summary>
    Public Function Obtener_Estado_Cupon_Patrocinador(ByVal pCupones As String) As Boolean
        Dim SQL As TQuery
        Dim Case_Estado As TCase
        Try
            ' AddWhen maps the state 'AC' to 1, and the TValue(0) passed to the constructor covers
            ' every other state. For example, a coupon in state 'AC' gives Activo 1, and one in
            ' any other state gives 0.
            Case_Estado = New TCase(New TField("FDPPC", "Promocion_Patrocinador_Cupon_Estado"), New TValue(0), "Activo")
            With Case_Estado
                .AddWhen(New TValue("AC"), New TValue(1))
            End With
            SQL = New TQuery(_Transaccion.Conexion)
            With SQL
                .Selected(New TField("FDPPC", "Promocion_Patrocinador_Cupon_Numero", "Cupon"))
                .Selected(Case_Estado)
                .From(New TFrom("Factura_Detalle_Promocion_Patrocinador_Cupon", "FDPPC", True))
                .Where(New TField("FDPPC", "Promocion_Patrocinador_Cupon_Numero"), OperadoresFiltros.En, New TConjuntoString(pCupones))
            End With
            If SQL.Open Then
                If SQL.RowCount > 0 Then
                    Me.Clear()
                    Me._Data.Tables.Add(SQL.Data)
                    _MsgError = String.Empty
                    Return True
                Else
                    _MsgError = "No hay datos"
                    Return False
                End If
            Else
                Throw New Exception(SQL.MSG_Error)
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Obtener_Estado_Cupon_Patrocinador")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Requires _Data.Tables("Encabezado") to hold the source row at index 0. The method copies
    ''' that row's keys into _Cols and then runs four inserts in a fixed order inside one
    ''' transaction: header, detail, express, traslado. Each helper reports failure by returning
    ''' False and leaving its reason in _MsgError. That reason is rethrown, so the catch rolls
    ''' everything back and logs it, and no partial regalia remains.
    ''' </summary>
    Public Function Insertar_Regalia(ByVal pPreventa_Id As Long) As Boolean
        Dim ParametroComprometer As TParametrosEmpresa
        Try
            _Transaccion.BeginTransaction()
            With _Data.Tables("Encabezado").Rows(0)
                _Cols.Emp_Id = .Item("Emp_Id")
                _Cols.TipoDoc_id = CType(.Item("TipoDoc_id"), TTipoDoc)
                _Cols.Suc_Id = .Item("Suc_Id")
                _Cols.Caja_Id = .Item("Caja_Id")
                _Cols.Bodega_Id = .Item("Bodega_Id")
                ' The next id is taken after BeginTransaction, so it is read inside the same
                ' transaction as the inserts. It is kept in _Regalia_Id and also reused as
                ' _Cols.Factura_Id.
                _Regalia_Id = Obtener_Siguiente_Id_Regalia()
                _Cols.Factura_Id = _Regalia_Id
                ' The regalia is stamped with the current time, not with the date of the source
                ' row.
                _Cols.Fecha = Now
                _Cols.Usuario_Id = .Item("Usuario_Id")
                _Cols.Factura_Origen = .Item("Factura_Origen")
            End With
            ParametroComprometer = New TParametrosEmpresa(_Transaccion.Conexion)
            ' Only the exact parameter value "SI" sets _AplicaComprometidoExpress to True; any
            ' other value, including a different letter case, sets it to False. The flag is set
            ' before any of the inserts are called.
            _AplicaComprometidoExpress = IIf(ParametroComprometer.ParametroValor(_Cols.Emp_Id, "Comprometer_Existencia_Express_Preventa") = "SI", True, False)
            If Not Insertar_Regalia_Encabezado(pPreventa_Id) Then
                Throw New Exception(_MsgError)
            End If
            If Not Insertar_Regalia_Detalle() Then
                Throw New Exception(_MsgError)
            End If
            If Not Insertar_Express_Regalia(_Cols.Usuario_Id) Then
                Throw New Exception(_MsgError)
            End If
            If Not Insertar_Traslado_Regalia() Then
                Throw New Exception(_MsgError)
            End If
            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            ' The message is captured before RollBack, so _MsgError holds the original cause and
            ' not any later error.
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Save_Msg(Me, ex.Message, "Insertar_Regalia")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True only when Consulta_Encabezado_Regalia succeeds; the result of the detail query
    ''' is ignored. Regalia is set before the lookups run, so an exception thrown during the lookups
    ''' is logged and stored but the method still returns True.
    ''' </summary>
    Public Function Reimprimir_Regalia() As Boolean
        Dim Regalia As Boolean = False
        Dim Cliente As TCliente
        Dim Vendedor As TVendedor
        Dim Usuario As TSegUsuario
        Try
            If Consulta_Encabezado_Regalia() Then
                Consulta_Detalle_Regalia()
                Regalia = True
            End If
            If Regalia Then
                Cliente = New TCliente(_Transaccion.Conexion)
                Vendedor = New TVendedor(_Transaccion.Conexion)
                Usuario = New TSegUsuario(_Transaccion.Conexion)
                With Cliente
                    .Col.Emp_Id = _Cols.Emp_Id
                    .Col.Cliente_Id = _Cols.Cliente_Id
                    ' Customer fields are filled only when ListKey finds the customer; otherwise
                    ' they keep their previous values. The due date is Fecha plus Plazo days; for
                    ' example, Plazo 30 gives a date 30 days after the regalia date.
                    If .ListKey Then
                        _Cols.Cliente_Telefono = .Col.Telefono
                        _Cols.Cliente_Direccion = .Col.Direccion
                        _Cols.Cliente_Cedula = .Col.Cedula
                        _Cols.Cliente_Plazo = .Col.Plazo
                        _Cols.Cliente_Precio = .Col.Precio
                        _Cols.Fecha_Vence = _Cols.Fecha.AddDays(.Col.Plazo)
                    End If
                End With
                Dim Preventa As New TPreventa(_Transaccion.Conexion, False)
                With Preventa
                    .Col.Emp_Id = _Cols.Emp_Id
                    .Col.TipoDoc_id = TTipoDoc.PREVENTA
                    .Col.Suc_Id = _Cols.Suc_Id
                    ' The preventa id is read from the first table of _Data, so this relies on the
                    ' header query having left the regalia header there.
                    .Col.Preventa_Id = _Data.Tables(0).Rows(0).Item("Preventa_Id")
                    ' When the preventa header is found, its identification fields replace those
                    ' of the regalia in _Cols.
                    If .Consulta_Encabezado("PV_Preventa_Encabezado") Then
                        _Cols.Identificacion_Id = .Data.Tables(0).Rows(0).Item("Identificacion_Id")
                        _Cols.Identificacion_Nombre = .Data.Tables(0).Rows(0).Item("Identificacion_Nombre")
                        _Cols.Identificacion_Direccion = .Data.Tables(0).Rows(0).Item("Identificacion_Direccion")
                    End If
                End With
                ' The seller's full name and the user's name are filled only when each ListKey
                ' lookup succeeds; a failed lookup leaves the field unchanged.
                With Vendedor
                    .Col.Emp_Id = _Cols.Emp_Id
                    .Col.Vendedor_Id = _Cols.Vendedor_Id
                    If .ListKey Then _Cols.Vendedor = .Col.Nombre_Completo
                End With
                With Usuario
                    .Col.Usuario_Id = _Cols.Usuario_Id
                    If .ListKey Then _Cols.Usuario = .Col.Nombre
                End With
            End If
        Catch ex As Exception
            ' Logs the error with ex.Source as the context name, where the other methods pass
            ' their own method name.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
        End Try
        Return Regalia
    End Function

End Class
