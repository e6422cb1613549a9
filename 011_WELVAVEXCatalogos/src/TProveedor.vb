' Keeps supplier rows of the Proveedor table in step with one in-memory record, the `_Cols` buffer
' exposed as `Col`, and with the result set held in the inherited `_Data`. Insert, Modify,
' ModifyCedula and Remove build statements from `_Cols`, keyed on Emp_Id plus Prov_Id, so callers
' fill `Col` before calling them. Insert also checks a general parameter and draws a per-chain
' counter to build the id. ListKey and Detalle_Cadena load one row and copy it into `_Cols`
' through Record_Load; the grid queries fill `_Data` and reset `_Cols`, while Lista returns new
' record objects instead. Every public query method catches its own exceptions, logs them, keeps
' the text in `_MsgError` and returns False or Nothing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.SEGURIDAD

Public Class TProveedor
    Inherits TManagerTable

    ''' <summary>
    ''' Single record buffer shared by all methods: the write methods read their values and key from
    ''' it, ListKey and Detalle_Cadena overwrite it from the database, and the grid queries reset it
    ''' through Initialize.
    ''' </summary>
    Private _Cols As New TRegProveedor

    ''' <summary>
    ''' Setting this swaps the whole buffer, so every later call reads and writes the new object
    ''' rather than the one created with the class.
    ''' </summary>
    Public Property Col() As TRegProveedor
        Get
            Return _Cols
        End Get
        Set(ByVal Value As TRegProveedor)
            _Cols = Value
        End Set
    End Property

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Counter key that Insert passes to TCadena, together with company and chain, to get the next
    ''' supplier number for that chain.
    ''' </summary>
    Public Const ProveedorLlave As String = "PROVEEDOR"
    Public Const ProveedorLlaveCXC As String = "CXP_PROVEEDORES"

    ''' <summary>
    ''' Inserts the row described by `_Cols` and assigns its Prov_Id on the way. On success,
    ''' `Col.Prov_Id` holds the generated id for the caller to read. Any failure is logged and
    ''' returns False: a blocking parameter, a bad counter or a failed statement.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try

            ' The general parameters are loaded before anything is drawn or written, so the block
            ' below can stop the insert first.
            Dim objParams As New Welvavex.Parametros.TParametrosGeneral(Me._Transaccion.Conexion)
            objParams.Load()
            Dim Consulta As New TInsert(Me._Transaccion.Conexion)

            ' When suppliers are maintained from the financial interface, adding one here is
            ' refused. The exception is caught by this method's own handler, so the caller sees
            ' False and `_MsgError` carries this text. Because this check comes first, no counter
            ' is drawn.
            If objParams.Param.Mantenimientos_Basicos_FAS_CXP = True Then
                Throw New Exception("No se pueden agregar Proveedores cuando el mantenimiento proviene de interfaz financiera")
            End If

            Dim TableConsecutivo As New TCadena(Me._Transaccion.Conexion)
            ' The id the caller put in `Col.Prov_Id`, if any, is overwritten. The chain counter
            ' decides the number, not GetNext_Identity.
            _Cols.Prov_Id = CType(TableConsecutivo.Contador_Cadena_Sig(_Cols.Emp_Id, _Cols.Cadena_Id, ProveedorLlave), Integer)

            ' A counter of zero or below is treated as a failed lookup and aborts the insert
            ' through the exception handler.
            If _Cols.Prov_Id > 0 Then
                ' The chain number becomes the leading digits of the id. For example, chain 3 with
                ' counter 42 gives 42 + 3 × 10000000 = 30000042. Each chain's block stays separate
                ' only while its counter stays below 10000000.
                _Cols.Prov_Id = _Cols.Prov_Id + (_Cols.Cadena_Id * 10000000)
            Else
                Throw New Exception("Problemas al obtener el consecutivo del proveedor")
            End If

            Consulta.Table = "Proveedor"
            Consulta.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            Consulta.Into("Prov_Id", New TValue(_Cols.Prov_Id))
            Consulta.Into("Categoria_Id", New TValue(_Cols.Categoria_Id))
            Consulta.Into("SubCategoria_Id", New TValue(_Cols.SubCategoria_Id))
            Consulta.Into("Moneda_Id", New TValue(_Cols.Moneda_Id))
            Consulta.Into("Pais_Id", New TValue(_Cols.Pais_Id))
            Consulta.Into("Prov_Nombre", New TValue(_Cols.Nombre))
            Consulta.Into("Prov_Cedula", New TValue(_Cols.Cedula))
            Consulta.Into("Prov_Direccion", New TValue(_Cols.Direccion))
            Consulta.Into("Prov_Email", New TValue(_Cols.Email))
            Consulta.Into("Prov_Fax", New TValue(_Cols.Fax))
            Consulta.Into("Prov_Telefono", New TValue(_Cols.Telefono))
            Consulta.Into("Prov_URL", New TValue(_Cols.URL))
            Consulta.Into("Prov_Razon_Social", New TValue(_Cols.Razon_Social))
            Consulta.Into("Prov_Extranjero", New TValue(_Cols.Extranjero))
            Consulta.Into("Prov_Custom1", New TValue(_Cols.Custom1))
            Consulta.Into("Prov_Custom2", New TValue(_Cols.Custom2))
            Consulta.Into("Prov_Custom3", New TValue(_Cols.Custom3))
            Consulta.Into("Prov_Custom4", New TValue(_Cols.Custom4))
            Consulta.Into("Prov_Custom5", New TValue(_Cols.Custom5))
            ' The update date is the clock time of the machine running this code at the moment of
            ' the call, not a value from `_Cols`.
            Consulta.Into("Prov_Fec_Actualizacion", New TValue(Now))
            Consulta.Into("Prov_Corporativo", New TValue(_Cols.Corporativo))
            Consulta.Into("Prov_GLN", New TValue(_Cols.GLN))
            Consulta.Into("Cadena_Id", New TValue(_Cols.Cadena_Id))
            Consulta.Into("Prov_distribuye", New TValue(_Cols.Distribuye))
            Consulta.Into("Prov_descuento_financiero", New TValue(_Cols.Descuento_Financiero))
            Consulta.Into("Prov_dias_reposicion", New TValue(_Cols.Dias_reposicion))
            Consulta.Into("Codigo_Interfaz", New TValue(_Cols.Codigo_Interfaz))
            Consulta.Into("Proveedor_Activo", New TValue(_Cols.Activo))
            Consulta.Into("Prov_Clasificacion_Id", New TValue(_Cols.Clasificacion_Id))
            Consulta.Into("Prov_Tipo_Compra", New TValue(_Cols.Tipo_Compra))
            Consulta.Into("Prov_Dias_Vencimiento_Compra", New TValue(_Cols.Dias_VencimientoCompra))

            If Consulta.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Save_Msg(Me, Consulta.MSG_Error, "Insert")
                Me._MsgError = Consulta.MSG_Error
                Return False
            End If
        Catch ex As Exception
            ' Exceptions raised here are logged with the exception's Source rather than a method
            ' name; the blocked-parameter case and the counter case land here too.
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Rewrites every stored column of the supplier identified by Emp_Id and Prov_Id with the
    ''' current `_Cols` values. Fields left at their initial values in `Col` are written as such, so
    ''' callers normally load the row with ListKey first and change only what they need.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim Consulta As New TUpdate(_Transaccion.Conexion)

            Consulta.Table = "Proveedor"
            Consulta.SetValue("Categoria_Id", New TValue(_Cols.Categoria_Id))
            Consulta.SetValue("SubCategoria_Id", New TValue(_Cols.SubCategoria_Id))
            Consulta.SetValue("Moneda_Id", New TValue(_Cols.Moneda_Id))
            Consulta.SetValue("Pais_Id", New TValue(_Cols.Pais_Id))
            Consulta.SetValue("Prov_Nombre", New TValue(_Cols.Nombre))
            Consulta.SetValue("Prov_Cedula", New TValue(_Cols.Cedula))
            Consulta.SetValue("Prov_Direccion", New TValue(_Cols.Direccion))
            Consulta.SetValue("Prov_Email", New TValue(_Cols.Email))
            Consulta.SetValue("Prov_Fax", New TValue(_Cols.Fax))
            Consulta.SetValue("Prov_Telefono", New TValue(_Cols.Telefono))
            Consulta.SetValue("Prov_URL", New TValue(_Cols.URL))
            Consulta.SetValue("Prov_Razon_Social", New TValue(_Cols.Razon_Social))
            Consulta.SetValue("Prov_Extranjero", New TValue(_Cols.Extranjero))
            Consulta.SetValue("Prov_Custom1", New TValue(_Cols.Custom1))
            Consulta.SetValue("Prov_Custom2", New TValue(_Cols.Custom2))
            Consulta.SetValue("Prov_Custom3", New TValue(_Cols.Custom3))
            Consulta.SetValue("Prov_Custom4", New TValue(_Cols.Custom4))
            Consulta.SetValue("Prov_Custom5", New TValue(_Cols.Custom5))
            ' The update date is refreshed on every Modify, whatever columns actually changed.
            Consulta.SetValue("Prov_Fec_Actualizacion", New TValue(Now))
            Consulta.SetValue("Prov_Corporativo", New TValue(_Cols.Corporativo))
            Consulta.SetValue("Prov_GLN", New TValue(_Cols.GLN))
            ' Cadena_Id can change here, but Prov_Id is only used as a key. A supplier moved to
            ' chain 5 keeps an id such as 30000042 that still carries the prefix of chain 3.
            Consulta.SetValue("Cadena_Id", New TValue(_Cols.Cadena_Id))
            Consulta.SetValue("Prov_distribuye", New TValue(_Cols.Distribuye))
            Consulta.SetValue("Prov_descuento_financiero", New TValue(_Cols.Descuento_Financiero))
            Consulta.SetValue("Prov_dias_reposicion", New TValue(_Cols.Dias_reposicion))
            Consulta.SetValue("Codigo_Interfaz", New TValue(_Cols.Codigo_Interfaz))
            Consulta.SetValue("Proveedor_Activo", New TValue(_Cols.Activo))
            Consulta.SetValue("Prov_Clasificacion_Id", New TValue(_Cols.Clasificacion_Id))
            Consulta.SetValue("Prov_Tipo_Compra", New TValue(_Cols.Tipo_Compra))
            Consulta.SetValue("Prov_Dias_Vencimiento_Compra", New TValue(_Cols.Dias_VencimientoCompra))
            ' Emp_Id and Prov_Id appear only in the filter, never in the set list, so this method
            ' cannot re-key a supplier.
            Consulta.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Consulta.Where(New TField("Prov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Prov_Id))
            If Consulta.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Save_Msg(Me, Consulta.MSG_Error, "Modify")
                Me._MsgError = Consulta.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the supplier with the Emp_Id and Prov_Id in `_Cols`; `_Cols` and `_Data` are left as
    ''' they were.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try

            Dim Consulta As New TDelete(Me._Transaccion.Conexion)

            Consulta.Table = "Proveedor"
            Consulta.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Consulta.Where(New TField("Prov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Prov_Id))

            If Consulta.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Save_Msg(Me, Consulta.MSG_Error, "Remove")
                Me._MsgError = Consulta.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads one supplier by Emp_Id and Prov_Id, taken from `_Cols`, and selects exactly the
    ''' columns Record_Load copies. On a hit, `_Data` holds that row and `_Cols` is refilled from
    ''' it. On a miss it returns False with `_Eof` True, the message "No hay datos" and a reset
    ''' `_Cols`.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try

            Dim Consulta As New TQuery(Me._Transaccion.Conexion)

            Consulta.Selected(New TField("A", "Emp_Id"))
            Consulta.Selected(New TField("A", "Prov_Id"))
            Consulta.Selected(New TField("A", "Categoria_Id"))
            Consulta.Selected(New TField("A", "SubCategoria_Id"))
            Consulta.Selected(New TField("A", "Moneda_Id"))
            Consulta.Selected(New TField("A", "Pais_Id"))
            Consulta.Selected(New TField("A", "Prov_Nombre"))
            Consulta.Selected(New TField("A", "Prov_Cedula"))
            Consulta.Selected(New TField("A", "Prov_Direccion"))
            Consulta.Selected(New TField("A", "Prov_Email"))
            Consulta.Selected(New TField("A", "Prov_Fax"))
            Consulta.Selected(New TField("A", "Prov_Telefono"))
            Consulta.Selected(New TField("A", "Prov_URL"))
            Consulta.Selected(New TField("A", "Prov_Razon_Social"))
            Consulta.Selected(New TField("A", "Prov_Extranjero"))
            Consulta.Selected(New TField("A", "Prov_Custom1"))
            Consulta.Selected(New TField("A", "Prov_Custom2"))
            Consulta.Selected(New TField("A", "Prov_Custom3"))
            Consulta.Selected(New TField("A", "Prov_Custom4"))
            Consulta.Selected(New TField("A", "Prov_Custom5"))
            Consulta.Selected(New TField("A", "Prov_Corporativo"))
            Consulta.Selected(New TField("A", "Prov_GLN"))
            Consulta.Selected(New TField("A", "Cadena_Id"))
            Consulta.Selected(New TField("A", "Prov_distribuye"))
            Consulta.Selected(New TField("A", "Prov_descuento_financiero"))
            Consulta.Selected(New TField("A", "Prov_dias_reposicion"))
            Consulta.Selected(New TField("A", "Codigo_Interfaz"))
            Consulta.Selected(New TField("A", "Proveedor_Activo"))
            Consulta.Selected(New TField("A", "Prov_Clasificacion_Id"))
            Consulta.Selected(New TField("A", "Prov_Tipo_Compra"))
            Consulta.Selected(New TField("A", "Prov_Dias_Vencimiento_Compra"))
            
            Consulta.From(New TFrom("Proveedor", "A", True))
            Consulta.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Consulta.Where(New TField("Prov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Prov_Id))

            ' If the query fails, `_Data`, `_Eof` and `_Cols` keep whatever an earlier call left
            ' there; only the message is updated.
            If Consulta.Open Then
                If Consulta.RowCount > 0 Then
                    Me._Eof = False
                    ' Record_Load reads the first row of table 0, so the new result has to be the
                    ' first table in `_Data` when Record_Load runs; Clear runs before the add for
                    ' that reason.
                    Me.Clear()
                    Me._Data.Tables.Add(Consulta.Data)
                    Me.Record_Load()
                    Return True
                Else
                    Me._Eof = True
                    Me._MsgError = "No hay datos"
                    ' After a miss the key fields in `Col` are reset as well, so a caller retrying
                    ' must set Emp_Id and Prov_Id again.
                    _Cols.Initialize()
                    Return False
                End If
            Else
                WELVAVEX.MENSAJES.Save_Msg(Me, Consulta.MSG_Error, "ListKey")
                Me._MsgError = Consulta.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fills `_Data` with a grid of suppliers for one company, with columns Id, Nombre, Teléfono
    ''' and Cadena, ordered by name. The filter is chosen by `Param.TipoFiltro`. The chain name
    ''' comes from a left join, so suppliers whose chain has no Cadena row still appear.
    ''' </summary>
    Public Overrides Function List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try

            ' The join matches on both company and chain, because chain numbers are only unique
            ' within a company.
            Dim oJoin As New TJoin(TTipoJoin.Left, "Cadena", "B", True)
            oJoin.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            oJoin.Where(New TField("B", "Cadena_Id"), OperadoresFiltros.Igual, New TField("A", "Cadena_Id"))
            Dim Consulta As New TQuery(Me._Transaccion.Conexion)
            Consulta.Selected(New TField("A", "Prov_Id", "Id"))
            Consulta.Selected(New TField("A", "Prov_Nombre", "Nombre"))
            Consulta.Selected(New TField("A", "Prov_Telefono", "Teléfono"))
            ' Unmatched chains show the text "Sin Definir" instead of a null in the Cadena column.
            Consulta.Selected(New TIsNull(New TField("B", "Cadena_Nombre"), New TValue("Sin Definir"), "Cadena"))

            Consulta.From(New TFrom("Proveedor", "A", True))
            Consulta.From(oJoin)
            Consulta.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            ' Only Codigo, Nombre, Cadena, Cadena_Nombre and Nombre_Estado add conditions. Any
            ' other TipoFiltro lists every supplier of the company.
            If Param.TipoFiltro = TParam.Codigo Then
                Consulta.Where(New TField("A", "Prov_ID"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.Nombre Then
                Consulta.Where(New TField("A", "Prov_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.Cadena Then
                Consulta.Where(New TField("A", "Cadena_ID"), OperadoresFiltros.Igual, New TValue(Param.Cadena))
            ElseIf Param.TipoFiltro = TParam.Cadena_Nombre Then
                Consulta.Where(New TField("A", "Cadena_ID"), OperadoresFiltros.Igual, New TValue(Param.Cadena))
                Consulta.Where(New TField("A", "Prov_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
                If Param.TipoElemento <> TTipoElemento.TODOS Then
                    Consulta.Where(New TField("A", "Prov_Extranjero"), OperadoresFiltros.Igual, New TConjunto(Param.TipoElemento))
                End If
            ElseIf Param.TipoFiltro = TParam.Nombre_Estado Then
                Consulta.Where(New TField("A", "Prov_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
                Consulta.Where(New TField("A", "Prov_Extranjero"), OperadoresFiltros.Igual, New TConjunto(Param.TipoElemento))
            End If
            Consulta.OrdenBy("A", "Prov_Nombre")

            If Consulta.Open Then
                ' An empty result still returns True, so callers tell "no rows" from "query
                ' failed" by `_Eof` rather than by the return value.
                Me._Eof = (Consulta.RowCount <= 0)
                Me.Clear()
                Me._Data.Tables.Add(Consulta.Data)
                Me._MsgError = ""
                ' The grid rows are not copied into `_Cols`; `Col` is reset so it matches no
                ' listed supplier.
                _Cols.Initialize()
                Return True
            Else
                WELVAVEX.MENSAJES.Save_Msg(Me, Consulta.MSG_Error, "List")
                Me._MsgError = Consulta.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the same filtered query as List and returns the rows as new TRegProveedor objects
    ''' instead of storing them in `_Data`. `_Data`, `_Eof` and `_Cols` are left untouched. Only
    ''' Prov_Id, Nombre, Telefono and Cadena_Nombre are set on each object; the other fields keep
    ''' whatever a new TRegProveedor holds.
    ''' </summary>
    Public Function Lista(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As List(Of TRegProveedor)
        Try
            Dim oJoin As New TJoin(TTipoJoin.Left, "Cadena", "B", True)
            Dim Registros As New List(Of TRegProveedor)

            oJoin.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            oJoin.Where(New TField("B", "Cadena_Id"), OperadoresFiltros.Igual, New TField("A", "Cadena_Id"))

            Dim Consulta As New TQuery(Me._Transaccion.Conexion)
            Consulta.Selected(New TField("A", "Prov_Id", "Id"))
            Consulta.Selected(New TField("A", "Prov_Nombre", "Nombre"))
            Consulta.Selected(New TField("A", "Prov_Telefono", "Teléfono"))
            Consulta.Selected(New TIsNull(New TField("B", "Cadena_Nombre"), New TValue("Sin Definir"), "Cadena"))

            Consulta.From(New TFrom("Proveedor", "A", True))
            Consulta.From(oJoin)

            Consulta.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            If Param.TipoFiltro = TParam.Codigo Then
                Consulta.Where(New TField("A", "Prov_ID"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.Nombre Then
                Consulta.Where(New TField("A", "Prov_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.Cadena Then
                Consulta.Where(New TField("A", "Cadena_ID"), OperadoresFiltros.Igual, New TValue(Param.Cadena))
            ElseIf Param.TipoFiltro = TParam.Cadena_Nombre Then
                Consulta.Where(New TField("A", "Cadena_ID"), OperadoresFiltros.Igual, New TValue(Param.Cadena))
                Consulta.Where(New TField("A", "Prov_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
                If Param.TipoElemento <> TTipoElemento.TODOS Then
                    Consulta.Where(New TField("A", "Prov_Extranjero"), OperadoresFiltros.Igual, New TConjunto(Param.TipoElemento))
                End If
            ElseIf Param.TipoFiltro = TParam.Nombre_Estado Then
                Consulta.Where(New TField("A", "Prov_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
                Consulta.Where(New TField("A", "Prov_Extranjero"), OperadoresFiltros.Igual, New TConjunto(Param.TipoElemento))
            End If
            ' Only Lista has this extra filter: when `Filtrar_x_Tipo` is set, Prov_Tipo_Compra
            ' must be among the values in `Param.Id_String`.
            If Param.Filtrar_x_Tipo Then
                Consulta.Where(New TField("A", "Prov_Tipo_Compra"), OperadoresFiltros.En, New TConjunto(Param.Id_String))
            End If
            Consulta.OrdenBy("A", "Prov_Nombre")

            If Consulta.Open Then

                ' Each object is filled from the aliased columns (Id, Nombre, Teléfono, Cadena),
                ' so renaming an alias in the select above breaks this mapping. An empty result
                ' gives an empty list.
                Registros = (From A In Consulta.Data.Rows Select New TRegProveedor With {.Prov_Id = A("Id"), .Nombre = A("Nombre"), .Telefono = A("Teléfono"), .Cadena_Nombre = A("Cadena")}).ToList()

            Else
                ' A failed query is turned into an exception so it goes through the same logging
                ' path as any other error below.
                Throw New Exception(Consulta.MSG_Error)
            End If

            Return Registros

        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            ' On any failure the result is Nothing, not an empty list, so callers must check for
            ' Nothing before iterating.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Like ListKey, but the row must also belong to the chain in `_Cols.Cadena_Id` and be active.
    ''' An inactive supplier or one from another chain counts as "No hay datos", returns False and
    ''' resets `_Cols`.
    ''' </summary>
    Public Function Detalle_Cadena() As Boolean
        Try

            Dim Consulta As New TQuery(Me._Transaccion.Conexion)

            Consulta.Selected(New TField("A", "Emp_Id"))
            Consulta.Selected(New TField("A", "Prov_Id"))
            Consulta.Selected(New TField("A", "Categoria_Id"))
            Consulta.Selected(New TField("A", "SubCategoria_Id"))
            Consulta.Selected(New TField("A", "Moneda_Id"))
            Consulta.Selected(New TField("A", "Pais_Id"))
            Consulta.Selected(New TField("A", "Prov_Nombre"))
            Consulta.Selected(New TField("A", "Prov_Cedula"))
            Consulta.Selected(New TField("A", "Prov_Direccion"))
            Consulta.Selected(New TField("A", "Prov_Email"))
            Consulta.Selected(New TField("A", "Prov_Fax"))
            Consulta.Selected(New TField("A", "Prov_Telefono"))
            Consulta.Selected(New TField("A", "Prov_URL"))
            Consulta.Selected(New TField("A", "Prov_Razon_Social"))
            Consulta.Selected(New TField("A", "Prov_Extranjero"))
            Consulta.Selected(New TField("A", "Prov_Custom1"))
            Consulta.Selected(New TField("A", "Prov_Custom2"))
            Consulta.Selected(New TField("A", "Prov_Custom3"))
            Consulta.Selected(New TField("A", "Prov_Custom4"))
            Consulta.Selected(New TField("A", "Prov_Custom5"))
            Consulta.Selected(New TField("A", "Prov_Corporativo"))
            Consulta.Selected(New TField("A", "Prov_GLN"))
            Consulta.Selected(New TField("A", "Cadena_Id"))
            Consulta.Selected(New TField("A", "Prov_distribuye"))
            Consulta.Selected(New TField("A", "Prov_descuento_financiero"))
            Consulta.Selected(New TField("A", "Prov_dias_reposicion"))
            Consulta.Selected(New TField("A", "Codigo_Interfaz"))
            Consulta.Selected(New TField("A", "Proveedor_Activo"))
            Consulta.Selected(New TField("A", "Prov_Clasificacion_Id"))
            Consulta.Selected(New TField("A", "Prov_Tipo_Compra"))
            Consulta.Selected(New TField("A", "Prov_Dias_Vencimiento_Compra"))

            Consulta.From(New TFrom("Proveedor", "A", True))
            Consulta.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Consulta.Where(New TField("Cadena_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cadena_Id))
            Consulta.Where(New TField("Prov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Prov_Id))
            ' Only rows whose Proveedor_Activo equals 1 are accepted.
            Consulta.Where(New TField("Proveedor_Activo"), OperadoresFiltros.Igual, New TValue(1))
            If Consulta.Open Then
                If Consulta.RowCount > 0 Then
                    Me._Eof = False
                    Me.Clear()
                    Me._Data.Tables.Add(Consulta.Data)
                    Me.Record_Load()
                    Return True
                Else
                    Me._Eof = True
                    Me._MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                WELVAVEX.MENSAJES.Save_Msg(Me, Consulta.MSG_Error, "ListKey")
                Me._MsgError = Consulta.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fills `_Data` with the suppliers of one company whose chain is in `Param.Cadenas`, showing
    ''' chain id and chain name next to each supplier. Like List, it returns True even on an empty
    ''' result, with `_Eof` True, and resets `_Cols`.
    ''' </summary>
    Public Function List_x_Cadenas(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try

            Dim oJoin As New TJoin(TTipoJoin.Left, "Cadena", "B", True)
            oJoin.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            oJoin.Where(New TField("B", "Cadena_Id"), OperadoresFiltros.Igual, New TField("A", "Cadena_Id"))
            Dim Consulta As New TQuery(Me._Transaccion.Conexion)
            Consulta.Selected(New TField("A", "Prov_Id", "Id"))
            Consulta.Selected(New TField("A", "Prov_Nombre", "Nombre"))
            ' Cadena_Id and Cadena_Nombre come from the joined Cadena table, not from the
            ' supplier. A supplier whose chain has no Cadena row shows nulls in these two columns.
            Consulta.Selected(New TField("B", "Cadena_Id", "Cadena_Id"))
            Consulta.Selected(New TField("B", "Cadena_Nombre", "Cadena_Nombre"))

            Consulta.From(New TFrom("Proveedor", "A", True))
            Consulta.From(oJoin)
            Consulta.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Consulta.Where(New TField("A", "Cadena_ID"), OperadoresFiltros.En, New TConjunto(Param.Cadenas))
            ' Rows are grouped by chain name first, then sorted by supplier name within each
            ' chain.
            Consulta.OrdenBy("B", "Cadena_Nombre")
            Consulta.OrdenBy("A", "Prov_Nombre")
            If Consulta.Open Then
                Me._Eof = (Consulta.RowCount <= 0)
                Me.Clear()
                Me._Data.Tables.Add(Consulta.Data)
                Me._MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                WELVAVEX.MENSAJES.Save_Msg(Me, Consulta.MSG_Error, "List_x_Cadenas")
                Me._MsgError = Consulta.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Search by text for one company's suppliers, limited to rows whose Prov_Extranjero is 0. The
    ''' company comes from `_Cols.Emp_Id`, so it must be set first, not from a parameter. The result
    ''' goes to `_Data` as Id and Nombre columns, ordered by name.
    ''' </summary>
    Public Function Lista_x_Id_Nombre(ByVal pValor As String) As Boolean
        Try
            Dim Consulta As New TQuery(Me._Transaccion.Conexion)

            Consulta.Selected(New TField("A", "Prov_Id", "Id"))
            Consulta.Selected(New TField("A", "Prov_Nombre", "Nombre"))

            Consulta.From(New TFrom("Proveedor", "A", True))
            Consulta.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Consulta.Where(New TField("A", "Prov_Extranjero"), OperadoresFiltros.Igual, New TValue(0))

            ' A value IsNumeric accepts, such as "123", is matched against both the id and the
            ' name through WhereOR. Any other text is matched against the name only.
            If IsNumeric(pValor) Then
                Consulta.WhereOR(New TField("A", "Prov_ID"), OperadoresFiltros.Parecido, New TConjunto(pValor))
                Consulta.WhereOR(New TField("A", "Prov_Nombre"), OperadoresFiltros.Parecido, New TConjunto(pValor))
            Else
                Consulta.Where(New TField("A", "Prov_Nombre"), OperadoresFiltros.Parecido, New TConjunto(pValor))
            End If

            Consulta.OrdenBy("A", "Prov_Nombre")
            If Consulta.Open Then
                Me._Eof = (Consulta.RowCount <= 0)
                Me.Clear()
                Me._Data.Tables.Add(Consulta.Data)
                Me._MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                WELVAVEX.MENSAJES.Save_Msg(Me, Consulta.MSG_Error, "Lista_x_Cadena")
                Me._MsgError = Consulta.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Tells whether the given company and supplier exist with Proveedor_Activo = 1. The keys
    ''' arrive as strings and are passed as they are to the filter.
    ''' </summary>
    Public Function Proveedor_Validar_Activo(ByVal pEmp As String, ByVal pProv As String) As Boolean
        Try

            Dim Consulta As New TQuery(Me._Transaccion.Conexion)

            Consulta.Selected(New TField("A", "Prov_Id", "Id"))
            Consulta.From(New TFrom("Proveedor", "A", True))
            Consulta.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp))
            Consulta.Where(New TField("A", "Prov_Id"), OperadoresFiltros.Igual, New TValue(pProv))
            Consulta.Where(New TField("A", "Proveedor_Activo"), OperadoresFiltros.Igual, New TValue(1))
            If Consulta.Open Then
                ' On a hit, `_Data` holds the single Id row and `_Cols` is reset. `_Eof` is not
                ' touched here.
                If Consulta.RowCount > 0 Then
                    Me.Clear()
                    Me._Data.Tables.Add(Consulta.Data)
                    Me._MsgError = ""
                    _Cols.Initialize()

                    Return True
                Else
                    ' A missing or inactive supplier returns False without logging and without
                    ' clearing `_MsgError`, so that message may still hold text from an earlier
                    ' call.
                    Return False
                End If
            Else
                WELVAVEX.MENSAJES.Save_Msg(Me, Consulta.MSG_Error, "Proveedor")
                Me._MsgError = Consulta.MSG_Error

                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Writes only Prov_Cedula for the supplier keyed by Emp_Id and Prov_Id in `_Cols`. Unlike
    ''' Modify, it leaves Prov_Fec_Actualizacion unchanged.
    ''' </summary>
    Public Function ModifyCedula() As Boolean
        Try
            Dim Consulta As New TUpdate(_Transaccion.Conexion)

            Consulta.Table = "Proveedor"
            Consulta.SetValue("Prov_Cedula", New TValue(_Cols.Cedula))

            Consulta.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Consulta.Where(New TField("Prov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Prov_Id))
            If Consulta.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Save_Msg(Me, Consulta.MSG_Error, "ModifyCedula")
                Me._MsgError = Consulta.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the first row of the first table in `_Data` into `_Cols`, reading columns by name. It
    ''' relies on the query having selected every column listed below; ListKey and Detalle_Cadena
    ''' do, while the grid queries never call it.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()

        ' An empty `_Data` would fail here, which is why ListKey and Detalle_Cadena call this only
        ' after checking RowCount > 0.
        Dim Dr As DataRow = _Data.Tables.Item(0).Rows.Item(0)

        _Cols.Emp_Id = Dr.Item("Emp_Id")
        _Cols.Prov_Id = Dr.Item("Prov_Id")
        _Cols.Categoria_Id = Dr.Item("Categoria_Id")
        _Cols.SubCategoria_Id = Dr.Item("SubCategoria_Id")
        _Cols.Moneda_Id = Dr.Item("Moneda_Id")
        _Cols.Pais_Id = Dr.Item("Pais_Id")
        ' Nullable text columns are turned into empty strings, so a missing name reads as ""
        ' rather than DBNull.
        _Cols.Nombre = IIf(Not IsDBNull(Dr.Item("Prov_Nombre")), Dr.Item("Prov_Nombre"), "")
        _Cols.Cedula = IIf(Not IsDBNull(Dr.Item("Prov_Cedula")), Dr.Item("Prov_Cedula"), "")
        _Cols.Direccion = IIf(Not IsDBNull(Dr.Item("Prov_Direccion")), Dr.Item("Prov_Direccion"), "")
        _Cols.Email = IIf(Not IsDBNull(Dr.Item("Prov_Email")), Dr.Item("Prov_Email"), "")
        _Cols.Fax = IIf(Not IsDBNull(Dr.Item("Prov_Fax")), Dr.Item("Prov_Fax"), "")
        _Cols.Telefono = IIf(Not IsDBNull(Dr.Item("Prov_Telefono")), Dr.Item("Prov_Telefono"), "")
        _Cols.URL = IIf(Not IsDBNull(Dr.Item("Prov_URL")), Dr.Item("Prov_URL"), "")
        _Cols.Razon_Social = IIf(Not IsDBNull(Dr.Item("Prov_Razon_Social")), Dr.Item("Prov_Razon_Social"), "")
        ' Nullable flags Prov_Extranjero and Prov_Corporativo default to False when the column is
        ' null.
        _Cols.Extranjero = IIf(Not IsDBNull(Dr.Item("Prov_Extranjero")), Dr.Item("Prov_Extranjero"), False)
        _Cols.Custom1 = IIf(Not IsDBNull(Dr.Item("Prov_Custom1")), Dr.Item("Prov_Custom1"), "")
        _Cols.Custom2 = IIf(Not IsDBNull(Dr.Item("Prov_Custom2")), Dr.Item("Prov_Custom2"), "")
        _Cols.Custom3 = IIf(Not IsDBNull(Dr.Item("Prov_Custom3")), Dr.Item("Prov_Custom3"), "")
        _Cols.Custom4 = IIf(Not IsDBNull(Dr.Item("Prov_Custom4")), Dr.Item("Prov_Custom4"), "")
        _Cols.Custom5 = IIf(Not IsDBNull(Dr.Item("Prov_Custom5")), Dr.Item("Prov_Custom5"), "")
        _Cols.Corporativo = IIf(Not IsDBNull(Dr.Item("Prov_Corporativo")), Dr.Item("Prov_Corporativo"), False)
        _Cols.GLN = IIf(Not IsDBNull(Dr.Item("Prov_GLN")), Dr.Item("Prov_GLN"), "")
        ' From here on, the columns are copied without a DBNull check, so these columns are
        ' expected to hold values in every row read.
        _Cols.Cadena_Id = Dr.Item("Cadena_Id")
        _Cols.Distribuye = Dr.Item("Prov_distribuye")
        _Cols.Descuento_Financiero = Dr.Item("Prov_descuento_financiero")
        _Cols.Dias_reposicion = Dr.Item("Prov_dias_reposicion")
        _Cols.Codigo_Interfaz = Dr.Item("Codigo_Interfaz")
        _Cols.Activo = Dr.Item("Proveedor_Activo")
        _Cols.Clasificacion_Id = Dr.Item("Prov_Clasificacion_Id")
        _Cols.Tipo_Compra = Dr.Item("Prov_Tipo_Compra")
        _Cols.Dias_VencimientoCompra = Dr.Item("Prov_Dias_Vencimiento_Compra")
        Dr = Nothing
    End Sub

    ''' <summary>
    ''' Gives the company-wide maximum Prov_Id plus one, ignoring chain ranges. For example, a
    ''' maximum of 30000042 gives 30000043. An empty table gives 1; a failed query raises. Insert
    ''' does not call this; it numbers from the chain counter instead.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long

        Dim Consulta As New TQuery(_Transaccion.Conexion)

        Consulta.Selected(New TMax(New TField("A", "Prov_id"), "Maximo"))
        Consulta.From(New TFrom("Proveedor", "A", True))
        Consulta.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))

        If Consulta.Open Then
            ' MAX over a company with no suppliers returns one row holding DBNull rather than no
            ' rows, which is why Rows(0) is read without a row-count check.
            If IsDBNull(Consulta.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return Consulta.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            Throw New Exception(Consulta.MSG_Error)
        End If
    End Function

End Class

''' <summary>
''' ParamFilter.TipoElemento in the supplier lists: the Prov_Extranjero value to keep, or TODOS
''' (the default) for every supplier.
''' </summary>
Public Enum TTipoElemento
    TODOS = 0
End Enum
