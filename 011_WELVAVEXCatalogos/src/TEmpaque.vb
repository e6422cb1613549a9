' Manages the packaging catalogue table Inv_Empaque through the TManagerTable base class. It
' inserts, updates, deletes and loads rows by the key Emp_Id plus Consecutivo, and lists rows for
' grids or as typed lists. It also checks a package's state and pending queue entries before
' dispatch, reception or shipment, and queues packages in Inv_Cola_Empaque. The shared _Cols
' record carries input values into each call and the loaded record out of ListKey. Results replace
' the base _Data set, and outcomes are reported through _Eof and _MsgError. Failures are caught
' inside each method, which then returns False or Nothing instead of throwing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

''' <summary>
''' Every query runs on the base class's _Transaccion.Conexion. _Cols must hold the company, and for
''' most calls the code or the key, before a method is called, because the methods read their
''' filters from it.
''' </summary>
Public Class TEmpaque
    Inherits TManagerTable


    ''' <summary>
    ''' The connection goes straight to TManagerTable; this class keeps no connection of its own and
    ''' reaches it only through _Transaccion.
    ''' </summary>
    Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' This one record is both input and output. Insert and Modify read it, the Verificar methods
    ''' read Emp_Id and Codigo from it, and Record_Load overwrites it. List,
    ''' Consultar_Lista_Empaques and the empty-result branches reset it, so callers must set the
    ''' filter values again before each call.
    ''' </summary>
    Private _Cols As New TRegEmpaque
    Public Property Col() As TRegEmpaque
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegEmpaque)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Writes a new row from _Cols with fixed starting values: state 'CEDI', destination branch 0,
    ''' zero cycles and the application clock as update time. After a successful Execute it reads
    ''' the generated identity into _Cols.Consecutivo so that Modify or Remove can follow on the
    ''' same record. If the identity query fails to open, Consecutivo keeps its previous value and
    ''' the method still returns True.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Insert = False

        Try

            Dim sql As New TInsert(_Transaccion.Conexion)
            With sql
                .Table = "Inv_Empaque"
                .Into("Emp_Id", New TValue(_Cols.Emp_Id))
                .Into("Empaque_Codigo", New TValue(_Cols.Codigo))
                .Into("Empaque_Descripcion", New TValue(_Cols.Descripcion))
                .Into("Empaque_Tipo", New TValue(_Cols.Tipo))
                .Into("Empaque_Activo", New TValue(_Cols.Activo))
                ' 'CEDI' is the state that Verificar_Parametros_Empaques requires of a package and
                ' that Consultar_Lista_Empaques shows as "En CEDI".
                .Into("Empaque_Estado", New TValue("CEDI"))  ''Estado inicial
                .Into("Suc_Id_Origen", New TValue(_Cols.Suc_Id_Origen))
                ' Modify never writes destination, cycles, state or origin branch, so these
                ' starting values change only through code outside this class.
                .Into("Suc_Id_Destino", New TValue(0))
                .Into("Empaque_Ciclos", New TValue(0))
                ' Now is the client's clock, whereas Inserta_Cola_Empaque takes its timestamp from
                ' the database server's GetDate().
                .Into("Empaque_Fec_Actualizacion", New TValue(Now))

                ' A failed Execute is turned into an exception so that the single catch block does
                ' the logging. The method-name prefix shows which operation failed.
                If .Execute Then

                    Dim qlkey As New TQuery(_Transaccion.Conexion)
                    With qlkey
                        ' @@IDENTITY gives the last identity value this connection generated. It
                        ' becomes Consecutivo, which together with Emp_Id is the key that ListKey,
                        ' Modify and Remove filter on.
                        .Selected(New TField("@@IDENTITY"))
                        If .Open Then
                            _Cols.Consecutivo = .Data.Rows(0)(0)
                        End If
                    End With
                    Return True
                Else
                    Throw New Exception("Insert: " & .MSG_Error)
                End If

            End With
        Catch ex As Exception
            ' Same pattern in every method: record the message through Save_Msg, keep it in
            ' _MsgError for the caller, and report failure through the return value.
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)

            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Updates only the descriptive columns and the timestamp, matching on both key parts.
    ''' _Cols.Emp_Id and _Cols.Consecutivo must therefore hold an existing key, such as the one set
    ''' by Insert.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim sql As New TUpdate(_Transaccion.Conexion)
            With sql
                .Table = "Inv_Empaque"
                .SetValue("Empaque_Codigo", New TValue(_Cols.Codigo))
                .SetValue("Empaque_Descripcion", New TValue(_Cols.Descripcion))
                .SetValue("Empaque_Tipo", New TValue(_Cols.Tipo))
                .SetValue("Empaque_Activo", New TValue(_Cols.Activo))
                .SetValue("Empaque_Fec_Actualizacion", New TValue(Now))

                ' Both conditions are added with Where, so a row is touched only when company and
                ' consecutive number both match; neither part alone identifies a package.
                .Where(New TField("Emp_Id"), Nothing, New TValue(_Cols.Emp_Id))
                .Where(New TField("Consecutivo"), Nothing, New TValue(_Cols.Consecutivo))

                If .Execute Then
                    Return True
                Else
                    Throw New Exception("Modify: " & .MSG_Error)
                End If

            End With
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)

            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the single row identified by the key in _Cols. Rows in Inv_Cola_Empaque or in the
    ''' dispatch and shipment detail tables that refer to the same code are not touched here.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim sql As New TDelete(_Transaccion.Conexion)
            With sql
                .Table = "Inv_Empaque"
                .Where(New TField("Emp_Id"), Nothing, New TValue(_Cols.Emp_Id))
                .Where(New TField("Consecutivo"), Nothing, New TValue(_Cols.Consecutivo))

                If .Execute Then
                    Return True
                Else
                    Throw New Exception("Remove: " & .MSG_Error)
                End If

            End With
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)

            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads one package by key into _Data and then into _Cols through Record_Load. On zero rows it
    ''' sets _Eof, stores "No hay datos" and resets _Cols, which clears the key too, so a retry
    ''' needs the key set again.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim sql As New TQuery(_Transaccion.Conexion)
            With sql
                .Selected(New TField("E", "Emp_Id"))
                .Selected(New TField("E", "Empaque_Codigo"))
                .Selected(New TField("E", "Empaque_Descripcion"))
                .Selected(New TField("E", "Empaque_Tipo"))
                .Selected(New TField("E", "Empaque_Activo"))
                .Selected(New TField("E", "Suc_Id_Origen"))
                .Selected(New TField("E", "Consecutivo"))

                .From(New TFrom("Inv_Empaque", "E", True))

                .Where(New TField("E", "Emp_Id"), Nothing, New TValue(_Cols.Emp_Id))
                .Where(New TField("E", "Consecutivo"), Nothing, New TValue(_Cols.Consecutivo))

                If .Open Then
                    If .RowCount > 0 Then
                        _Eof = False
                        ' Clear must come first so that the new result becomes _Data.Tables(0),
                        ' which is the table Record_Load reads.
                        Clear()
                        _Data.Tables.Add(.Data)
                        Record_Load()
                        Return True
                    Else
                        _Eof = True
                        _MsgError = "No hay datos"
                        _Cols.Initialize()
                        Return False
                    End If
                Else
                    Throw New Exception("ListKey: " & .MSG_Error)
                End If
            End With
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)

            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Grid listing filtered by Param.Empresa rather than _Cols.Emp_Id. Columns are aliased to
    ''' Codigo, Descripcion, Tipo and Activo. Here the Nombre filter matches the code column, while
    ''' in Lista it matches the description.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try
            Dim Sql As New TQuery(_Transaccion.Conexion)
            With Sql
                .Selected(New TField("E", "Empaque_Codigo", "Codigo"))
                .Selected(New TField("E", "Empaque_Descripcion", "Descripcion"))
                .Selected(New TField("E", "Empaque_Tipo", "Tipo"))
                .Selected(New TField("E", "Empaque_Activo", "Activo"))
                .From(New TFrom("Inv_Empaque", "E", True))

                .Where(New TField("E", "Emp_Id"), Nothing, New TValue(Param.Empresa))
                ' Nombre does a Parecido match of Param.Nombre against the code, and Codigo does
                ' an exact match on Param.Id. Any other TipoFiltro returns every package of the
                ' company.
                If Param.TipoFiltro = TParam.Nombre Then
                    .Where(New TField("E", "Empaque_Codigo"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
                ElseIf Param.TipoFiltro = TParam.Codigo Then
                    .Where(New TField("E", "Empaque_Codigo"), Nothing, New TValue(Param.Id))
                End If
                .OrdenBy(New TField("E", "Empaque_Codigo"), TipoOrden.Ascendente)

                If .Open Then
                    ' An empty result still counts as success; callers tell it apart through _Eof.
                    ' _Cols is reset because a list does not describe a single record.
                    _Eof = (.RowCount <= 0)
                    Clear()
                    _Data.Tables.Add(.Data)
                    _MsgError = String.Empty
                    _Cols.Initialize()

                    Return True
                Else
                    Throw (New Exception("List: " & .MSG_Error))
                End If
            End With
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)

            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies row 0 of the first table into _Cols after resetting it. Emp_Id, Suc_Id_Origen and
    ''' Codigo are converted directly, so the query must return them. A null description becomes ""
    ''' and a null type becomes 0.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()

        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = CType(.Item("Emp_Id"), Integer)
            _Cols.Suc_Id_Origen = CType(.Item("Suc_Id_Origen"), Integer)

            _Cols.Codigo = CStr(.Item("Empaque_Codigo"))
            _Cols.Descripcion = CStr(IIf(Not IsDBNull(.Item("Empaque_Descripcion")), .Item("Empaque_Descripcion"), ""))
            _Cols.Tipo = CInt(IIf(Not IsDBNull(.Item("Empaque_Tipo")), .Item("Empaque_Tipo"), 0))
            _Cols.Activo = CBool(IIf(Not IsDBNull(.Item("Empaque_Activo")), .Item("Empaque_Activo"), ""))
        End With

    End Sub

    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function

    ''' <summary>
    ''' Returns typed records instead of filling _Data. The result is an empty list when nothing
    ''' matches and Nothing when the query fails, so callers must check for Nothing separately from
    ''' Count = 0.
    ''' </summary>
    Public Function Lista(Param As ParamFilter) As List(Of TRegEmpaque)
        Dim Resultado As New List(Of TRegEmpaque)
        Try
            Dim Sql As New TQuery(_Transaccion.Conexion)
            With Sql
                .Selected(New TField("E", "Empaque_Codigo", "Codigo"))
                .Selected(New TField("E", "Consecutivo", "Consecutivo"))
                .Selected(New TField("E", "Empaque_Descripcion", "Descripcion"))
                .Selected(New TField("E", "Empaque_Tipo", "Tipo"))
                .Selected(New TField("E", "Empaque_Activo", "Activo"))

                .From(New TFrom("Inv_Empaque", "E", True))

                .Where(New TField("E", "Emp_Id"), Nothing, New TValue(Param.Empresa))
                ' A TipoElemento of 0 means no type filter. For example, TipoElemento 3 keeps only
                ' rows whose Empaque_Tipo is 3, which the CASE expressions elsewhere label
                ' Hielera.
                If Param.TipoElemento <> 0 Then .Where(New TField("E", "Empaque_Tipo"), Nothing, New TValue(Param.TipoElemento))
                If Param.TipoFiltro = TParam.NombreCodigo Then
                    ' WhereOR lets the text match either the code or the description. The Nombre
                    ' and Codigo branches below narrow the search to one column each.
                    .WhereOR(New TField("E", "Empaque_Codigo"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
                    .WhereOR(New TField("E", "Empaque_Descripcion"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
                ElseIf Param.TipoFiltro = TParam.Nombre Then
                    .Where(New TField("E", "Empaque_Descripcion"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
                ElseIf Param.TipoFiltro = TParam.Codigo Then
                    .Where(New TField("E", "Empaque_Codigo"), Nothing, New TValue(Param.Id))
                End If
                .OrdenBy(New TField("E", "Empaque_Codigo"), TipoOrden.Ascendente)

                If .Open Then
                    ' Each row is read late-bound through the aliases chosen above. Emp_Id and
                    ' Suc_Id_Origen are not selected, so they keep their defaults in the returned
                    ' records.
                    Resultado = (From A As Object In .Data.Rows
                             Select New TRegEmpaque With {.Codigo = A("Codigo"), .Consecutivo = A("Consecutivo"), .Descripcion = A("Descripcion"), .Tipo = A("Tipo"), .Activo = A("Activo")}).ToList
                Else
                    Throw (New Exception(.MSG_Error))
                End If
            End With
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)

            _MsgError = ex.Message
            ' Nothing, rather than the partial or empty list, is how this method reports a
            ' failure.
            Resultado = Nothing
        End Try
        Return Resultado
    End Function

    ''' <summary>
    ''' Looks up the package in _Cols (Emp_Id and Codigo). When a flag is set, it also requires the
    ''' package to appear in that document: dispatch detail for the given CEDI, branch, order and
    ''' sub-order, or shipment detail for the given branch, destination CEDI, warehouse and
    ''' shipment. Parameters belonging to a flag that is off are ignored. The rows stay in _Data;
    ''' _Cols is not filled.
    ''' </summary>
    Public Function Verificar_Existencia_Empaque(pCEDI_Id As Integer, pSuc_Id As Integer, pPedido_Id As Integer, _
                                          pSubPedido_Id As Integer, pBodega_Destino_Id As Integer, pEnvio_Id As Integer _
                                          , pEsRecepcionDespacho As Boolean, pEsRecepcionEmpaques As Boolean) As Boolean

        Try
            ' Translates type codes 1 to 3 into labels, with an empty string for any other value.
            ' Consultar_Lista_Empaques builds the same mapping, so the two must be kept in step.
            Dim Tipo As New TCase(New TField("IE", "Empaque_Tipo"), New TValue(""), "Tipo")
            With Tipo
                .AddWhen(New TValue("1"), New TValue("Bandeja"))
                .AddWhen(New TValue("2"), New TValue("Corrugado"))
                .AddWhen(New TValue("3"), New TValue("Hielera"))
            End With

            ' Inner join, so when pEsRecepcionDespacho is set, a package missing from that
            ' dispatch yields zero rows and a False result with "No hay datos".
            Dim JoinDespacho As New TJoin(TTipoJoin.Inner, "Inv_Despacho_Detalle_Empaque", "IDDE", True)
            With JoinDespacho
                .Where(New TField("IE", "Emp_Id"), Nothing, New TField("IDDE", "Emp_Id"))
                .Where(New TField("IDDE", "CEDI_Id"), Nothing, New TValue(pCEDI_Id))
                .Where(New TField("IDDE", "Suc_Id"), Nothing, New TValue(pSuc_Id))
                .Where(New TField("IDDE", "Pedido_Id"), Nothing, New TValue(pPedido_Id))
                .Where(New TField("IDDE", "SubPedido_Id"), Nothing, New TValue(pSubPedido_Id))
                .Where(New TField("IE", "Empaque_Codigo"), Nothing, New TField("IDDE", "Empaque_Codigo"))
            End With

            Dim JoinEnvio As New TJoin(TTipoJoin.Inner, "Inv_Envio_Empaque_Detalle", "IEED", True)
            With JoinEnvio
                .Where(New TField("IE", "Emp_Id"), Nothing, New TField("IEED", "Emp_Id"))
                .Where(New TField("IEED", "Suc_Id"), Nothing, New TValue(pSuc_Id))
                .Where(New TField("IEED", "CEDI_Destino_Id"), Nothing, New TValue(pCEDI_Id))
                .Where(New TField("IEED", "Bodega_Destino_Id"), Nothing, New TValue(pBodega_Destino_Id))
                .Where(New TField("IEED", "Envio_Id"), Nothing, New TValue(pEnvio_Id))
                .Where(New TField("IE", "Empaque_Codigo"), Nothing, New TField("IEED", "Empaque_Codigo"))
            End With


            Dim Sql As New TQuery(_Transaccion.Conexion)
            With Sql
                .Selected(New TField("IE", "Empaque_Descripcion", "Descripcion"))
                .Selected(Tipo)
                .Selected(New TField("IE", "Empaque_Estado", "Estado"))
                .Selected(New TField("IE", "Suc_Id_Origen", "Suc_Id_Origen"))
                .Selected(New TField("IE", "Empaque_Activo", "Activo"))

                ' The Despacho and Envio columns are added only under the same flag that adds
                ' their join, because their aliases exist in the FROM only then.
                If pEsRecepcionDespacho Then .Selected(New TIsNull(New TField("IDDE", "Pedido_Id"), New TValue(0), "Despacho"))
                If pEsRecepcionEmpaques Then .Selected(New TIsNull(New TField("IEED", "Envio_Id"), New TValue(0), "Envio"))

                .From(New TFrom("Inv_Empaque", "IE", True))
                If pEsRecepcionDespacho Then .From(JoinDespacho)
                If pEsRecepcionEmpaques Then .From(JoinEnvio)

                .Where(New TField("IE", "Emp_Id"), Nothing, New TValue(_Cols.Emp_Id))
                .Where(New TField("IE", "Empaque_Codigo"), Nothing, New TValue(_Cols.Codigo))

                If .Open Then
                    If .RowCount > 0 Then
                        _Eof = False
                        Clear()
                        _Data.Tables.Add(.Data)
                        _MsgError = String.Empty
                        Return True
                    Else
                        _Eof = True
                        _MsgError = "No hay datos"
                        _Cols.Initialize()
                        Return False
                    End If
                Else
                    Throw New Exception("Validar_Empaque: " & .MSG_Error)
                End If
            End With
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)

            _MsgError = ex.Message

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Checks a set of package codes belonging to one dispatch. For each row it returns Error (1
    ''' when the package is inactive, not in 'CEDI', queued in Inv_Cola_Empaque, or tied to a
    ''' dispatch whose header state is 'AP') and a Msg_Error text. Rows are sorted with errors
    ''' first, so the caller can judge the whole set from the first row.
    ''' </summary>
    Public Function Verificar_Parametros_Empaques(pEmpaques As String, _
                                         pCEDI_Id As Integer, pSuc_Id As Integer, pPedido_Id As Integer, pSubPedido_Id As Integer) As Boolean
        Try
            ' The CASE is built on an empty field, so each When carries a complete SQL condition.
            ' Those conditions name the aliases IE, ICE and IDE, which must therefore all be
            ' present in the FROM below.
            Dim Error_Estado As New TCase(New TField("", ""), New TValue(0), "Error")
            With Error_Estado
                .AddWhen(New TField("", "(IE.Empaque_Activo = 0 Or IE.Empaque_Estado <> 'CEDI' Or IsNull(ICE.Emp_Id, 0) > 0 Or (IsNull(IDE.Pedido_Id, 0) > 0 And IsNull(IDE.Desp_Estado, 'AU') = 'AP'))"), New TValue(1))
            End With

            Dim Msg_Error_Estado As New TCase(New TField("", ""), New TValue(""), "Msg_Error")
            With Msg_Error_Estado
                ' The CASE takes the first When that matches, so the combined message must stay
                ' ahead of the single-cause ones. Example: a package that is active, in state
                ' 'SUCU' and has no queue entry skips the first two Whens and gets "El Empaque X
                ' no se encuentra en estado En CEDI".
                .AddWhen(New TField("", "(IE.Empaque_Activo = 0 And IE.Empaque_Estado <> 'CEDI' And IsNull(ICE.Emp_Id, 0) > 0) And IsNull(IDE.Pedido_Id, 0) > 0 And IsNull(IDE.Desp_Estado, 'AU') = 'AP'"), New TField("", "'El Empaque ' + IE.Empaque_Codigo + ' está Inactivo, no se encuentra en estado En CEDI, tiene Envíos Pendientes y está asociado a un Despacho Aplicado'"))
                .AddWhen(New TField("", "IE.Empaque_Activo = 0"), New TField("", "'El Empaque ' + IE.Empaque_Codigo + ' está Inactivo'"))
                .AddWhen(New TField("", "IE.Empaque_Estado <> 'CEDI'"), New TField("", "'El Empaque ' + IE.Empaque_Codigo + ' no se encuentra en estado En CEDI'"))
                .AddWhen(New TField("", "IsNull(ICE.Emp_Id, 0) > 0"), New TField("", "'El Empaque ' + IE.Empaque_Codigo + ' tiene Envíos Pendientes'"))
                .AddWhen(New TField("", "(IsNull(IDE.Pedido_Id, 0) > 0 And IsNull(IDE.Desp_Estado, 'AU') = 'AP')"), New TField("", "'El Empaque ' + IE.Empaque_Codigo + ' está asociado a un Despacho Aplicado'"))
            End With


            ' The joins form a chain: dispatch detail to the package by company and code, the
            ' dispatch header to the detail by its five-part key, and the queue to the package by
            ' company and code.
            Dim JoinDespacho As New TJoin(TTipoJoin.Inner, "Inv_Despacho_Detalle_Empaque", "IDDE", True)
            With JoinDespacho
                .Where(New TField("IE", "Emp_Id"), Nothing, New TField("IDDE", "Emp_Id"))
                .Where(New TField("IE", "Empaque_Codigo"), Nothing, New TField("IDDE", "Empaque_Codigo"))
            End With

            Dim JoinDespachoEncabezado As New TJoin(TTipoJoin.Inner, "Inv_Despacho_Encabezado", "IDE", True)
            With JoinDespachoEncabezado
                .Where(New TField("IDDE", "Emp_Id"), Nothing, New TField("IDE", "Emp_Id"))
                .Where(New TField("IDDE", "CEDI_Id"), Nothing, New TField("IDE", "CEDI_Id"))
                .Where(New TField("IDDE", "Suc_Id"), Nothing, New TField("IDE", "Suc_Id"))
                .Where(New TField("IDDE", "Pedido_Id"), Nothing, New TField("IDE", "Pedido_Id"))
                .Where(New TField("IDDE", "SubPedido_Id"), Nothing, New TField("IDE", "SubPedido_Id"))
            End With

            Dim JoinColaEmpaque As New TJoin(TTipoJoin.Inner, "Inv_Cola_Empaque", "ICE", True)
            With JoinColaEmpaque
                .Where(New TField("IE", "Emp_Id"), Nothing, New TField("ICE", "Emp_Id"))
                .Where(New TField("IE", "Empaque_Codigo"), Nothing, New TField("ICE", "Empaque_Codigo"))
            End With

            Dim Sql As New TQuery(_Transaccion.Conexion)
            With Sql
                .Selected(Error_Estado)
                .Selected(Msg_Error_Estado)
                .From(New TFrom("Inv_Empaque", "IE", True))
                .From(JoinDespacho)
                .From(JoinDespachoEncabezado)
                .From(JoinColaEmpaque)

                .Where(New TField("IE", "Emp_Id"), Nothing, New TValue(_Cols.Emp_Id))
                ' pEmpaques is passed whole to TConjuntoString to build the IN list, so its format
                ' is whatever that class expects.
                .Where(New TField("IE", "Empaque_Codigo"), OperadoresFiltros.En, New TConjuntoString(pEmpaques))
                .Where(New TField("IDE", "CEDI_Id"), Nothing, New TValue(pCEDI_Id))
                .Where(New TField("IDE", "Suc_Id"), Nothing, New TValue(pSuc_Id))
                .Where(New TField("IDE", "Pedido_Id"), Nothing, New TValue(pPedido_Id))
                .Where(New TField("IDE", "SubPedido_Id"), Nothing, New TValue(pSubPedido_Id))
                ' Sorting by the Error alias in descending order puts rows with Error 1 ahead of
                ' rows with 0.
                .OrdenBy(New TField("", "Error"), TipoOrden.Descendente)

                If .Open Then
                    If .RowCount > 0 Then
                        _Eof = False
                        Clear()
                        _Data.Tables.Add(.Data)
                        _MsgError = String.Empty
                        Return True
                    Else
                        _Eof = True
                        _MsgError = "No hay datos"
                        _Cols.Initialize()
                        Return False
                    End If
                Else
                    Throw New Exception("Verificar_Parametros_Empaques: " & .MSG_Error)
                End If
            End With
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)

            _MsgError = ex.Message

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reception variant of the check. The expected state and the text shown for it come from the
    ''' caller, and only the state and pending queue entries are tested. Dispatch detail is limited
    ''' to the given company, CEDI and branch, and to the order and sub-order only when they are
    ''' positive.
    ''' </summary>
    Public Function Verificar_Parametros_Empaques_Recepcion(pEmpaques As String, pEstadoConsulta As String, pEtiquetaEstadoConsulta As String, _
                                            pCEDI_Id As Integer, pSuc_Id As Integer, pPedido_Id As Integer, pSubPedido_Id As Integer) As Boolean

        Try
            ' Both values are spliced into SQL text, so each quote is doubled: an input of A'B
            ' becomes A''B and stays inside the literal instead of ending it. Example: state
            ' 'RUSU' with label "En Ruta a Sucursal" gives a package in 'SUCU' Error 1 and the
            ' message "...no se encuentra en En Ruta a Sucursal".
            Dim EstadoConsulta As String = Replace(pEstadoConsulta, "'", "''")
            Dim EtiquetaEstadoConsulta As String = Replace(pEtiquetaEstadoConsulta, "'", "''")

            Dim Error_Estado As New TCase(New TField("", ""), New TValue(0), "Error")
            With Error_Estado
                .AddWhen(New TField("", "(IE.Empaque_Estado <> '" & EstadoConsulta & "' Or IsNull(ICE.Emp_Id, 0) > 0)"), New TValue(1))
            End With

            Dim Msg_Error_Estado As New TCase(New TField("", ""), New TValue(""), "Msg_Error")
            With Msg_Error_Estado
                .AddWhen(New TField("", "(IE.Empaque_Estado <> '" & EstadoConsulta & "' And IsNull(ICE.Emp_Id, 0) > 0)"), New TField("", "'El Empaque ' + IE.Empaque_Codigo + ' no se encuentra en " & EtiquetaEstadoConsulta & " y tiene Envíos Pendientes'"))
                .AddWhen(New TField("", "IE.Empaque_Estado <> '" & EstadoConsulta & "'"), New TField("", "'El Empaque ' + IE.Empaque_Codigo + ' no se encuentra en " & EtiquetaEstadoConsulta & "'"))
                .AddWhen(New TField("", "IsNull(ICE.Emp_Id, 0) > 0"), New TField("", "'El Empaque ' + IE.Empaque_Codigo + ' tiene Envíos Pendientes'"))
            End With

            Dim JoinDespacho As New TJoin(TTipoJoin.Inner, "Inv_Despacho_Detalle_Empaque", "IDDE", True)
            With JoinDespacho
                .Where(New TField("IE", "Emp_Id"), Nothing, New TField("IDDE", "Emp_Id"))
                .Where(New TField("IE", "Empaque_Codigo"), Nothing, New TField("IDDE", "Empaque_Codigo"))
                .Where(New TField("IDDE", "Emp_Id"), Nothing, New TValue(_Cols.Emp_Id))
                .Where(New TField("IDDE", "CEDI_Id"), Nothing, New TValue(pCEDI_Id))
                .Where(New TField("IDDE", "Suc_Id"), Nothing, New TValue(pSuc_Id))
                ' A zero or negative order or sub-order number drops that filter, so the check
                ' covers every dispatch of the branch at that CEDI.
                If pPedido_Id > 0 Then .Where(New TField("IDDE", "Pedido_Id"), Nothing, New TValue(pPedido_Id))
                If pSubPedido_Id > 0 Then .Where(New TField("IDDE", "SubPedido_Id"), Nothing, New TValue(pSubPedido_Id))
            End With

            Dim JoinDespachoEncabezado As New TJoin(TTipoJoin.Inner, "Inv_Despacho_Encabezado", "IDE", True)
            With JoinDespachoEncabezado
                .Where(New TField("IDDE", "Emp_Id"), Nothing, New TField("IDE", "Emp_Id"))
                .Where(New TField("IDDE", "CEDI_Id"), Nothing, New TField("IDE", "CEDI_Id"))
                .Where(New TField("IDDE", "Suc_Id"), Nothing, New TField("IDE", "Suc_Id"))
                .Where(New TField("IDDE", "Pedido_Id"), Nothing, New TField("IDE", "Pedido_Id"))
                .Where(New TField("IDDE", "SubPedido_Id"), Nothing, New TField("IDE", "SubPedido_Id"))
            End With

            Dim JoinColaEmpaque As New TJoin(TTipoJoin.Inner, "Inv_Cola_Empaque", "ICE", True)
            With JoinColaEmpaque
                .Where(New TField("IE", "Emp_Id"), Nothing, New TField("ICE", "Emp_Id"))
                .Where(New TField("IE", "Empaque_Codigo"), Nothing, New TField("ICE", "Empaque_Codigo"))
            End With

            Dim Sql As New TQuery(_Transaccion.Conexion)
            With Sql
                .Selected(Error_Estado)
                .Selected(Msg_Error_Estado)

                .From(New TFrom("Inv_Empaque", "IE", True))
                .From(JoinDespacho)
                .From(JoinDespachoEncabezado)
                .From(JoinColaEmpaque)

                .Where(New TField("IE", "Emp_Id"), Nothing, New TValue(_Cols.Emp_Id))
                .Where(New TField("IE", "Empaque_Codigo"), OperadoresFiltros.En, New TConjuntoString(pEmpaques))
                .OrdenBy(New TField("", "Error"), TipoOrden.Descendente)

                If .Open Then
                    If .RowCount > 0 Then
                        _Eof = False
                        Clear()
                        _Data.Tables.Add(.Data)
                        _MsgError = String.Empty
                        Return True
                    Else
                        _Eof = True
                        _MsgError = "No hay datos"
                        _Cols.Initialize()
                        Return False
                    End If
                Else
                    Throw New Exception("Verificar_Parametros_Empaques_Recepcion: " & .MSG_Error)
                End If
            End With
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)

            _MsgError = ex.Message

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Shipment variant: the same state and queue test as the reception check, but with no dispatch
    ''' tables and no company-level document filters. Failures are logged with the same method
    ''' prefix as Verificar_Parametros_Empaques_Recepcion.
    ''' </summary>
    Public Function Verificar_Parametros_Empaques_Envio(pEmpaques As String, pEstadoConsulta As String, pEtiquetaEstadoConsulta As String) As Boolean
        Try
            Dim EstadoConsulta As String = Replace(pEstadoConsulta, "'", "''")
            Dim EtiquetaEstadoConsulta As String = Replace(pEtiquetaEstadoConsulta, "'", "''")

            Dim Error_Estado As New TCase(New TField("", ""), New TValue(0), "Error")
            With Error_Estado
                .AddWhen(New TField("", "(IE.Empaque_Estado <> '" & EstadoConsulta & "' Or IsNull(ICE.Emp_Id, 0) > 0)"), New TValue(1))
            End With

            Dim Msg_Error_Estado As New TCase(New TField("", ""), New TValue(""), "Msg_Error")
            With Msg_Error_Estado
                .AddWhen(New TField("", "(IE.Empaque_Estado <> '" & EstadoConsulta & "' And IsNull(ICE.Emp_Id, 0) > 0)"), New TField("", "'El Empaque ' + IE.Empaque_Codigo + ' no se encuentra en " & EtiquetaEstadoConsulta & " y tiene Envíos Pendientes'"))
                .AddWhen(New TField("", "IE.Empaque_Estado <> '" & EstadoConsulta & "'"), New TField("", "'El Empaque ' + IE.Empaque_Codigo + ' no se encuentra en " & EtiquetaEstadoConsulta & "'"))
                .AddWhen(New TField("", "IsNull(ICE.Emp_Id, 0) > 0"), New TField("", "'El Empaque ' + IE.Empaque_Codigo + ' tiene Envíos Pendientes'"))
            End With


            Dim JoinColaEmpaque As New TJoin(TTipoJoin.Inner, "Inv_Cola_Empaque", "ICE", True)
            With JoinColaEmpaque
                .Where(New TField("IE", "Emp_Id"), Nothing, New TField("ICE", "Emp_Id"))
                .Where(New TField("IE", "Empaque_Codigo"), Nothing, New TField("ICE", "Empaque_Codigo"))
            End With

            Dim Sql As New TQuery(_Transaccion.Conexion)
            With Sql
                .Selected(Error_Estado)
                .Selected(Msg_Error_Estado)

                .From(New TFrom("Inv_Empaque", "IE", True))

                .From(JoinColaEmpaque)

                .Where(New TField("IE", "Emp_Id"), Nothing, New TValue(_Cols.Emp_Id))
                .Where(New TField("IE", "Empaque_Codigo"), OperadoresFiltros.En, New TConjuntoString(pEmpaques))
                .OrdenBy(New TField("", "Error"), TipoOrden.Descendente)

                If .Open Then
                    If .RowCount > 0 Then
                        _Eof = False
                        Clear()
                        _Data.Tables.Add(.Data)
                        _MsgError = String.Empty
                        Return True
                    Else
                        _Eof = True
                        _MsgError = "No hay datos"
                        _Cols.Initialize()
                        Return False
                    End If
                Else
                    Throw New Exception("Verificar_Parametros_Empaques_Recepcion: " & .MSG_Error)
                End If
            End With
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)

            _MsgError = ex.Message

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Adds one queue row built entirely from the parameters, not from _Cols. These
    ''' Inv_Cola_Empaque rows are what the Verificar methods report as "Envíos Pendientes". Unlike
    ''' the other methods, a failure here only sets _MsgError and is not passed to Save_Msg.
    ''' </summary>
    Public Function Inserta_Cola_Empaque(pEmp_Id As Integer, pSuc_Origen As Integer, pSuc_Destino As Integer, _
                                       pDocumento As Integer, pSubDocumento As Integer, _
                                       pTipo_Documento As String, pEmpaque_Codigo As String, _
                                       pEstado As String, pUsuario_Aplica As Integer, Optional pComentario As String = "") As Boolean

        Try

            Dim sql As New TInsert(_Transaccion.Conexion)
            With sql
                .Table = "Inv_Cola_Empaque"
                .Into("Emp_Id", New TValue(pEmp_Id))
                .Into("Suc_Origen", New TValue(pSuc_Origen))
                .Into("Suc_Destino", New TValue(pSuc_Destino))
                .Into("Documento", New TValue(pDocumento))
                .Into("SubDocumento", New TValue(pSubDocumento))
                .Into("Tipo_Documento", New TValue(pTipo_Documento))
                .Into("Empaque_Codigo", New TValue(pEmpaque_Codigo))
                .Into("Estado", New TValue(pEstado))
                ' The raw GetDate() expression stamps the row with the database server's time
                ' instead of the client's.
                .Into("Cola_Fecha", New TField("", "GetDate()"))
                .Into("Usuario_Id_Aplica", New TValue(pUsuario_Aplica))
                .Into("Comentario", New TValue(pComentario))

                If .Execute Then
                    Return True
                Else
                    Throw New Exception("Inserta_Cola_Empaque: " & .MSG_Error)
                End If

            End With
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Function Consultar_Lista_Empaques() As Boolean
        Try
            Dim Tipo As New TCase(New TField("IE", "Empaque_Tipo"), New TValue(""), "Tipo")
            With Tipo
                .AddWhen(New TValue("1"), New TValue("Bandeja"))
                .AddWhen(New TValue("2"), New TValue("Corrugado"))
                .AddWhen(New TValue("3"), New TValue("Hielera"))
            End With

            ' Maps the state codes to readable labels. Any code not listed falls through to the
            ' default "Inactivo".
            Dim Estado As New TCase(New TField("", ""), New TValue("Inactivo"), "Estado")
            With Estado
                .AddWhen(New TField("", "IE.Empaque_Estado = 'CEDI'"), New TValue("En CEDI"))
                .AddWhen(New TField("", "IE.Empaque_Estado = 'RUSU'"), New TValue("En Ruta a Sucursal"))
                .AddWhen(New TField("", "IE.Empaque_Estado = 'SUCU'"), New TValue("En Sucursal"))
                .AddWhen(New TField("", "IE.Empaque_Estado = 'RUCE'"), New TValue("En Ruta a CEDI"))
                .AddWhen(New TField("", "IE.Empaque_Estado = 'PEAN'"), New TValue("Pendiente de Análisis"))
                .AddWhen(New TField("", "IE.Empaque_Estado = 'PERD'"), New TValue("Perdido"))
            End With

            ' The Sucursal table is joined twice under different aliases, once through
            ' Suc_Id_Origen and once through Suc_Id_Destino, to get both branch names in one row.
            Dim JoinSucursalOrigen As New TJoin(TTipoJoin.Inner, "Sucursal", "S", True)
            With JoinSucursalOrigen
                .Where(New TField("IE", "Emp_Id"), Nothing, New TField("S", "Emp_Id"))
                .Where(New TField("IE", "Suc_Id_Origen"), Nothing, New TField("S", "Suc_Id"))
            End With

            Dim JoinSucursalDestino As New TJoin(TTipoJoin.Inner, "Sucursal", "SAux", True)
            With JoinSucursalDestino
                .Where(New TField("IE", "Emp_Id"), Nothing, New TField("SAux", "Emp_Id"))
                .Where(New TField("IE", "Suc_Id_Destino"), Nothing, New TField("SAux", "Suc_Id"))
            End With

            Dim Sql As New TQuery(_Transaccion.Conexion)
            With Sql
                .Selected(New TField("IE", "Empaque_Codigo", "Codigo"))
                .Selected(New TField("IE", "Empaque_Descripcion", "Descripcion"))
                .Selected(Tipo)
                .Selected(Estado)
                .Selected(New TField("IE", "Empaque_Ciclos", "Ciclos"))
                .Selected(New TIsNull(New TField("S", "Suc_Nombre"), New TValue("-"), "Origen"))
                .Selected(New TIsNull(New TField("SAux", "Suc_Nombre"), New TValue("-"), "Destino"))
                ' Missing branch ids come back as "0", and missing names as "-".
                .Selected(New TIsNull(New TField("IE", "Suc_Id_Origen"), New TValue("0"), "Origen_Id"))
                .Selected(New TIsNull(New TField("IE", "Suc_Id_Destino"), New TValue("0"), "Destino_Id"))

                .From(New TFrom("Inv_Empaque", "IE", True))
                .From(JoinSucursalOrigen)
                .From(JoinSucursalDestino)

                .Where(New TField("IE", "Emp_Id"), Nothing, New TValue(_Cols.Emp_Id))
                .Where(New TField("IE", "Suc_Id_Origen"), Nothing, New TValue(_Cols.Suc_Id_Origen))
                If Not String.IsNullOrEmpty(_Cols.Codigo) Then .Where(New TField("IE", "Empaque_Codigo"), Nothing, New TValue(_Cols.Codigo))
                If _Cols.Estado <> "TODO" Then .Where(New TField("IE", "Empaque_Estado"), Nothing, New TValue(_Cols.Estado))
                If _Cols.Tipo <> 0 Then .Where(New TField("IE", "Empaque_Tipo"), Nothing, New TValue(_Cols.Tipo))
                ' The opening parenthesis sits in the field text and the closing one in the value
                ' text, so the two must change together. Because AND binds tighter than OR in SQL,
                ' the condition keeps every active package plus inactive ones whose state is
                ' neither 'CEDI' nor 'PERD'.
                .Where(New TField("", "(IE.Empaque_Activo = 1 Or IE.Empaque_Activo = 0 And IE.Empaque_Estado"), OperadoresFiltros.No_En, New TField("", "'CEDI','PERD')"))

                If .Open Then
                    ' An empty result still returns True; _Eof tells the caller that nothing
                    ' matched.
                    _Eof = (.RowCount <= 0)
                    Clear()
                    _Data.Tables.Add(.Data)
                    _MsgError = String.Empty
                    _Cols.Initialize()
                    Return True

                Else
                    Throw (New Exception("Consultar_Lista_Empaques: " & .MSG_Error))
                End If
            End With

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)

            _MsgError = ex.Message
            Return False
        End Try
    End Function
End Class
