' Reads and writes the tables behind the CEDI interface. It finds CEDI branches and their
' interface parameters, loads order and pedido headers and lines, movement types and default
' units, and writes dispatch (Inv_Despacho) headers and lines. Every statement is built with the
' TQuery, TInsert, TUpdate or TDelete builders on _Transaccion.Conexion. Results go either into
' the Cols* record objects or into named tables of the inherited _Data DataSet. The usual flow is:
' fill a Cols* object with keys, call an Obtener_* or ListKey_* method, then read the record or
' table back; on failure methods return False and leave the text in _MsgError. Insert_Despacho
' needs a filled _ColsDespacho and should run before the Actualizar_Unidad_* methods, which
' recompute volume or weight from the lines it writes.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES.Metodos

''' <summary>
''' Manager that uses TManagerTable only for its connection, _Data, _Eof and _MsgError plumbing; the
''' generic CRUD overrides below do no work, so callers must use the named methods.
''' </summary>
Public Class TCediInterfazMasiva
    Inherits TManagerTable

    ''' <summary>
    ''' Operation kinds a caller can classify work with; the chosen value is held in
    ''' _Tipo_Operacion, which has no public property here.
    ''' </summary>
    Public Enum Tipo_Operacion
        Traslado
        Recepcion_Traslado
        Ajuste
        Devolucion_Proveedor
        Orden
        Pedido
        Conteo
    End Enum

#Region "Declaraciones"
    ''' <summary>
    ''' Matched against the Interfaz_Cedi_Tipo branch parameter in ListKey_Sucursal_Cedi, so set it
    ''' through TipoInterfaz before that call.
    ''' </summary>
    Protected _TipoInterfaz As String
    Protected _TipoMovimiento As String
    ''' <summary>
    ''' Starts as False and is only exposed through AplicaTransaccion; no method in this class
    ''' branches on it.
    ''' </summary>
    Protected _AplicaTransaccion As Boolean = False
    Protected _Tipo_Operacion As Tipo_Operacion
    ''' <summary>
    ''' Input and output record for Obtener_Orden_Local_Encabezado: keys go in, provider and state
    ''' come back, and it is replaced by Nothing when the order is not found.
    ''' </summary>
    Protected _ColsOrden As New TRegOrdenLocal
    ''' <summary>
    ''' Input and output record for Obtener_Pedido_Encabezado; it is set to Nothing when no matching
    ''' pedido exists.
    ''' </summary>
    Protected _ColsPedido As New TRegPedidoEncabezado
    ''' <summary>
    ''' The only Cols* field not created with New. It stays Nothing until a caller assigns
    ''' ColsDespacho, and every despacho and unit method reads it, so calling them first ends in a
    ''' caught NullReferenceException and a False result.
    ''' </summary>
    Protected _ColsDespacho As TRegDespacho
    Protected _ColsBitacoraInt As New TRegBitacoraInterfaz
    ''' <summary>
    ''' Keys in, Nombre and Tipo_Movimiento out for Obtener_Tipo_Movimiento; it is set to Nothing on
    ''' a miss.
    ''' </summary>
    Protected _ColsTipoMovimiento As New TRegTipoMovimiento
    Protected _ColsBoletaLocal As New TRegBoletaLocal
    Protected _ColsAjuste As New TRegAjuste
    Protected _ColsConteo As New TRegConteoEntrada

    ''' <summary>
    ''' Interface state codes. The header lookups filter on the literal "EN", which is the value of
    ''' Enviado.
    ''' </summary>
    Public Structure Estado_Interfaz
        Const Pendiente = "PE"
        Const Enviado = "EN"
        Const NoAplica = "NA"
    End Structure
#End Region

#Region "Propiedades"

    Protected _Top As Integer

    ''' <summary>
    ''' The connection is handed to TManagerTable; every method here builds its statements on
    ''' _Transaccion.Conexion.
    ''' </summary>
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Plain flag with no effect on the statements this class builds.
    ''' </summary>
    Public Property AplicaTransaccion() As Boolean
        Get

            Return _AplicaTransaccion
        End Get
        Set(ByVal Value As Boolean)
            _AplicaTransaccion = Value
        End Set
    End Property

    ''' <summary>
    ''' Value compared with each branch's Interfaz_Cedi_Tipo parameter; ListKey_Sucursal_Cedi_Nuevo
    ''' ignores it.
    ''' </summary>
    Public Property TipoInterfaz() As String
        Get
            Return _TipoInterfaz
        End Get
        Set(ByVal Value As String)
            _TipoInterfaz = Value
        End Set
    End Property

    ''' <summary>
    ''' After Obtener_Orden_Local_Encabezado misses, this returns Nothing, so reassign it before the
    ''' next lookup.
    ''' </summary>
    Public Property ColsOrden() As TRegOrdenLocal
        Get
            Return _ColsOrden
        End Get
        Set(ByVal Value As TRegOrdenLocal)
            _ColsOrden = Value
        End Set
    End Property

    ''' <summary>
    ''' After Obtener_Pedido_Encabezado misses, this returns Nothing; test for it before reading
    ''' Estado or TipoArticulo_Id.
    ''' </summary>
    Public Property ColsPedido() As TRegPedidoEncabezado

        Get
            Return _ColsPedido
        End Get
        Set(ByVal Value As TRegPedidoEncabezado)
            _ColsPedido = Value
        End Set

    End Property

    ''' <summary>
    ''' Must be assigned before Insert_Despacho, Obtener_Unidad_Default, the Actualizar_Unidad_*
    ''' methods or GetNext_Identity_Despacho. Its Detalle DataSet supplies the explicit dispatch
    ''' lines.
    ''' </summary>
    Public Property ColsDespacho() As TRegDespacho
        Get
            Return _ColsDespacho
        End Get
        Set(value As TRegDespacho)
            _ColsDespacho = value
        End Set
    End Property

    Public Property ColsBitacoraInt() As TRegBitacoraInterfaz
        Get
            Return _ColsBitacoraInt
        End Get
        Set(ByVal Value As TRegBitacoraInterfaz)
            _ColsBitacoraInt = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns Nothing after Obtener_Tipo_Movimiento fails to find the type.
    ''' </summary>
    Public Property ColsTipoMovimiento() As TRegTipoMovimiento
        Get
            Return _ColsTipoMovimiento
        End Get
        Set(value As TRegTipoMovimiento)
            _ColsTipoMovimiento = value
        End Set
    End Property

    Public Property ColsBoletaLocal() As TRegBoletaLocal
        Get
            Return _ColsBoletaLocal
        End Get
        Set(value As TRegBoletaLocal)
            _ColsBoletaLocal = value
        End Set
    End Property

    Public Property ColsAjuste() As TRegAjuste
        Get
            Return _ColsAjuste
        End Get
        Set(value As TRegAjuste)
            _ColsAjuste = value
        End Set
    End Property

    Public Property ColsConteo() As TRegConteoEntrada
        Get
            Return _ColsConteo
        End Get
        Set(value As TRegConteoEntrada)
            _ColsConteo = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Generic insert is not supported here and reports False without touching the database.
    ''' </summary>
    Public Overrides Function Insert() As Boolean

        Return False

    End Function

    Public Overrides Function Remove() As Boolean

        Return False

    End Function

    Public Overrides Function Modify() As Boolean

        Return False

    End Function

    Public Overrides Function ListKey() As Boolean

        Return False

    End Function

    Public Overrides Function List(Param As ParamFilter) As Boolean

        Return False

    End Function

    Protected Overrides Function GetNext_Identity() As Long

    End Function

    Protected Overrides Sub Record_Load()

    End Sub

    ''' <summary>
    ''' Lists CEDI branches (Suc_Cedi = 1) whose Interfaz_Cedi_Tipo parameter equals _TipoInterfaz
    ''' and whose Interfaz_Tercero parameter is "SI". It returns Emp_Id, Suc_Id, the interface type,
    ''' and the Bodega_RecepcionMercaderia value renamed Bodega_Id. Each Parametro_Sucursal alias is
    ''' joined only on company and branch; the parameter name is chosen in the WHERE clause. Because
    ''' those name tests sit in WHERE, a branch lacking any of the three parameters yields no row
    ''' even though the joins are LEFT.
    ''' </summary>
    Public Function ListKey_Sucursal_Cedi() As Boolean

        Try

            ' Alias B supplies the Interfaz_Cedi_Tipo parameter row of the branch.
            Dim vPSucursal_Interfaz As New TJoin(TTipoJoin.Left, "Parametro_Sucursal", "B", True)
            With vPSucursal_Interfaz

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
            End With

            ' Alias C supplies the Interfaz_Tercero parameter; it is only filtered on and is not
            ' in the selected columns.
            Dim vPTercero As New TJoin(TTipoJoin.Left, "Parametro_Sucursal", "C", True)
            With vPTercero
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("C", "Suc_Id"))

            End With

            ' Alias D supplies the Bodega_RecepcionMercaderia parameter, whose value is returned
            ' as Bodega_Id.
            Dim vPSucursal_Bodega As New TJoin(TTipoJoin.Left, "Parametro_Sucursal", "D", True)
            With vPSucursal_Bodega
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("D", "Suc_Id"))
            End With

            Dim vQuery As New TQuery(_Transaccion.Conexion)
            With vQuery

                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Suc_Id"))
                ' The third argument is the output column name, so callers read these values by
                ' the parameter name, not Parametro_Valor.
                .Selected(New TField("B", "Parametro_Valor", "Interfaz_Cedi_Tipo"))
                .Selected(New TField("D", "Parametro_Valor", "Bodega_Id"))

                .From(New TFrom("Sucursal", "A", True))
                .From(vPSucursal_Interfaz)
                .From(vPTercero)
                .From(vPSucursal_Bodega)
                ' Suc_Cedi is compared with the string "1", so only branches flagged as CEDI
                ' qualify.
                .Where(New TField("A", "Suc_Cedi"), OperadoresFiltros.Igual, New TValue("1"))
                .Where(New TField("B", "Parametro_Nombre"), OperadoresFiltros.Igual, New TValue("Interfaz_Cedi_Tipo"))
                .Where(New TField("B", "Parametro_Valor"), OperadoresFiltros.Igual, New TValue(_TipoInterfaz))


                .Where(New TField("C", "Parametro_Nombre"), OperadoresFiltros.Igual, New TValue("Interfaz_Tercero"))
                ' Only branches whose third-party interface parameter is exactly "SI" are
                ' returned.
                .Where(New TField("C", "Parametro_Valor"), OperadoresFiltros.Igual, New TValue("SI"))


                .Where(New TField("D", "Parametro_Nombre"), OperadoresFiltros.Igual, New TValue("Bodega_RecepcionMercaderia"))


            End With

            ' A query that runs but matches nothing still returns True with _Eof set; only a
            ' failed query returns False.
            If vQuery.Open Then
                _Eof = vQuery.RowCount <= 0
                Clear()

                ' Callers find the result in _Data under this name. If a table with the same name
                ' were still in _Data after Clear, Tables.Add would throw and the catch would
                ' return False.
                vQuery.Data.TableName = "Sucursal_Cedi_Interfaz"

                _Data.Tables.Add(vQuery.Data)
                _MsgError = ""
                Return True
            Else
                ' Logs through Save_Msg and copies the builder's error so the caller can read it
                ' from _MsgError.
                Save_Msg(Me, vQuery.MSG_Error, "ListKey_Sucursal_Cedi")
                _MsgError = vQuery.MSG_Error
                Return False
            End If

        Catch ex As Exception
            ' Any exception, including from Tables.Add, becomes a False result with the exception
            ' text in _MsgError.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns every CEDI branch with seven of its parameters as columns: Interfaz_Tercero,
    ''' Interfaz_Cedi_Tipo, Bodega_Id, Interfaz_Url, the third-party database, user and contrasena.
    ''' Unlike ListKey_Sucursal_Cedi it does not filter on _TipoInterfaz or on Interfaz_Tercero =
    ''' "SI", so callers must test those columns themselves. A branch is dropped if any of the seven
    ''' parameter rows is missing, because each name test sits in WHERE. The table name matches the
    ''' older method, so readers of _Data handle both.
    ''' </summary>
    Public Function ListKey_Sucursal_Cedi_Nuevo() As Boolean

        Try

            Dim vPSucursal_Interfaz As New TJoin(TTipoJoin.Left, "Parametro_Sucursal", "B", True)
            With vPSucursal_Interfaz

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
            End With

            Dim vPTercero As New TJoin(TTipoJoin.Left, "Parametro_Sucursal", "C", True)
            With vPTercero
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("C", "Suc_Id"))

            End With

            Dim vPSucursal_Bodega As New TJoin(TTipoJoin.Left, "Parametro_Sucursal", "D", True)
            With vPSucursal_Bodega
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("D", "Suc_Id"))
            End With

            ' Aliases E through H follow the same pattern, one alias per parameter. Adding a
            ' parameter needs a new join, a Selected column and a Parametro_Nombre filter, or the
            ' alias would multiply rows by every parameter of the branch.
            Dim vPUrl As New TJoin(TTipoJoin.Left, "Parametro_Sucursal", "E", True)
            With vPUrl
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("E", "Suc_Id"))

            End With

            Dim vPDatabase As New TJoin(TTipoJoin.Left, "Parametro_Sucursal", "F", True)
            With vPDatabase
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("F", "Emp_Id"))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("F", "Suc_Id"))
            End With


            Dim vPUsuario As New TJoin(TTipoJoin.Left, "Parametro_Sucursal", "G", True)
            With vPUsuario
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("G", "Emp_Id"))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("G", "Suc_Id"))
            End With

            Dim vPPass As New TJoin(TTipoJoin.Left, "Parametro_Sucursal", "H", True)
            With vPPass
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("H", "Emp_Id"))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("H", "Suc_Id"))
            End With

            Dim vQuery As New TQuery(_Transaccion.Conexion)
            With vQuery

                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Suc_Id"))
                ' Unlike the older query, the Interfaz_Tercero value itself is returned so the
                ' caller can decide whether to use the branch.
                .Selected(New TField("C", "Parametro_Valor", "Interfaz_Tercero"))
                .Selected(New TField("B", "Parametro_Valor", "Interfaz_Cedi_Tipo"))
                .Selected(New TField("D", "Parametro_Valor", "Bodega_Id"))
                .Selected(New TField("E", "Parametro_Valor", "Interfaz_Url"))
                .Selected(New TField("F", "Parametro_Valor", "Interfaz_Tercero_Base_Datos"))
                .Selected(New TField("G", "Parametro_Valor", "Interfaz_Tercero_Usuario"))
                .Selected(New TField("H", "Parametro_Valor", "Interfaz_Tercero_Contrasena"))


                .From(New TFrom("Sucursal", "A", True))
                .From(vPSucursal_Interfaz)
                .From(vPTercero)
                .From(vPSucursal_Bodega)
                .From(vPUrl)
                .From(vPDatabase)
                .From(vPUsuario)
                .From(vPPass)
                .Where(New TField("A", "Suc_Cedi"), OperadoresFiltros.Igual, New TValue("1"))
                .Where(New TField("B", "Parametro_Nombre"), OperadoresFiltros.Igual, New TValue("Interfaz_Cedi_Tipo"))
                .Where(New TField("C", "Parametro_Nombre"), OperadoresFiltros.Igual, New TValue("Interfaz_Tercero"))
                .Where(New TField("D", "Parametro_Nombre"), OperadoresFiltros.Igual, New TValue("Bodega_RecepcionMercaderia"))
                .Where(New TField("E", "Parametro_Nombre"), OperadoresFiltros.Igual, New TValue("Interfaz_Url"))
                .Where(New TField("F", "Parametro_Nombre"), OperadoresFiltros.Igual, New TValue("Interfaz_Tercero_Base_Datos"))
                .Where(New TField("G", "Parametro_Nombre"), OperadoresFiltros.Igual, New TValue("Interfaz_Tercero_Usuario"))
                .Where(New TField("H", "Parametro_Nombre"), OperadoresFiltros.Igual, New TValue("Interfaz_Tercero_Contrasena"))


            End With

            ' Same result handling as ListKey_Sucursal_Cedi: an empty result is True with _Eof
            ' set.
            If vQuery.Open Then
                _Eof = vQuery.RowCount <= 0
                Clear()

                vQuery.Data.TableName = "Sucursal_Cedi_Interfaz"

                _Data.Tables.Add(vQuery.Data)
                _MsgError = ""
                Return True
            Else
                ' Errors are logged under the label "ListKey_Sucursal_Cedi", the same label as the
                ' older method.
                Save_Msg(Me, vQuery.MSG_Error, "ListKey_Sucursal_Cedi")
                _MsgError = vQuery.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Looks up one local order header by the keys already in _ColsOrden, requiring
    ''' Orden_Estado_Interfaz = "EN". On a hit it copies Prov_Id and Orden_Estado into _ColsOrden
    ''' and stamps Estado_Interfaz and Observacion. On a miss it replaces _ColsOrden with Nothing
    ''' and sets a message, but still returns True. Callers must therefore check ColsOrden or the
    ''' Eof state; False means only a query or conversion error.
    ''' </summary>
    Public Function Obtener_Orden_Local_Encabezado() As Boolean

        Try

            Dim vQuery As New TQuery(_Transaccion.Conexion)


            With vQuery

                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Suc_Id"))
                .Selected(New TField("A", "Orden_Id"))
                .Selected(New TField("A", "Bodega_Id"))
                .Selected(New TField("A", "Prov_Id"))
                .Selected(New TField("A", "Orden_Estado"))
                .Selected(New TField("A", "Orden_Estado_Interfaz"))

                .From(New TFrom("Orden_Local_Encabezado", "A", True))

                ' Emp_Id, Suc_Id, Orden_Id and Bodega_Id must be filled beforehand. If _ColsOrden
                ' is Nothing from a previous miss, this line throws and the method returns False.
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_ColsOrden.Emp_Id))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_ColsOrden.Suc_Id))
                .Where(New TField("A", "Orden_Id"), OperadoresFiltros.Igual, New TValue(_ColsOrden.Orden_Id))
                .Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(_ColsOrden.Bodega_Id))
                ' Orders in any other interface state are treated as not found.
                .Where(New TField("A", "Orden_Estado_Interfaz"), OperadoresFiltros.Igual, New TValue("EN"))

            End With

            If vQuery.Open Then
                _Eof = vQuery.RowCount <= 0
                If vQuery.RowCount > 0 Then
                    Clear()
                    With vQuery.Data.Rows(0)
                        ' CInt throws on a DBNull Prov_Id, which lands in the catch and returns
                        ' False.
                        _ColsOrden.Prov_Id = CInt(.Item("Prov_Id"))
                        _ColsOrden.Estado = CStr(.Item("Orden_Estado"))
                    End With
                    ' Estado_Interfaz is set to the value the row was filtered on, not read from
                    ' the row.
                    _ColsOrden.Estado_Interfaz = "EN"
                    ' Fixed label naming the document kind; Obtener_Pedido_Encabezado writes its
                    ' own label.
                    _ColsOrden.Observacion = "la orden"
                    _MsgError = ""
                Else
                    ' Replacing the record with Nothing is the not-found signal; _MsgError carries
                    ' the text even though the result is True.
                    _ColsOrden = Nothing
                    _MsgError = "No existe la orden local."
                End If

                Return True
            Else
                Save_Msg(Me, vQuery.MSG_Error, "Obtener_Orden_Local_Encabezado")
                _MsgError = vQuery.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Looks up one pedido header by Emp_Id, Suc_Id, CEDI_Id, Pedido_Id and Bodega_Cedi from
    ''' _ColsPedido, requiring Pedido_Estado_Interfaz = "EN". Only Pedido_Estado and
    ''' Tipo_Articulo_Id are copied back; the other selected columns are not kept. A miss sets
    ''' _ColsPedido to Nothing and returns True, as in the order lookup.
    ''' </summary>
    Public Function Obtener_Pedido_Encabezado() As Boolean

        Try

            Dim vQuery As New TQuery(_Transaccion.Conexion)


            With vQuery

                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Suc_Id"))
                .Selected(New TField("A", "Pedido_Id"))
                .Selected(New TField("A", "Bodega_Cedi"))
                .Selected(New TField("A", "CEDI_Id"))
                .Selected(New TField("A", "Prov_Id"))
                .Selected(New TField("A", "Pedido_Estado"))
                .Selected(New TField("A", "Pedido_Estado_Interfaz"))
                .Selected(New TField("A", "Pedido_Usuario_Aplica"))
                .Selected(New TField("A", "Pedido_Usuario_Crea"))
                .Selected(New TField("A", "Tipo_Articulo_Id"))

                .From(New TFrom("Pedido_Encabezado", "A", True))

                ' All five keys must be set on _ColsPedido before the call, and _ColsPedido must
                ' not be Nothing from an earlier miss.
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_ColsPedido.Emp_Id))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_ColsPedido.Suc_Id))
                .Where(New TField("A", "CEDI_Id"), OperadoresFiltros.Igual, New TValue(_ColsPedido.CEDI_Id))
                .Where(New TField("A", "Pedido_Id"), OperadoresFiltros.Igual, New TValue(_ColsPedido.Pedido_Id))
                .Where(New TField("A", "Bodega_Cedi"), OperadoresFiltros.Igual, New TValue(_ColsPedido.Bodega_Cedi))
                .Where(New TField("A", "Pedido_Estado_Interfaz"), OperadoresFiltros.Igual, New TValue("EN"))


            End With

            If vQuery.Open Then
                _Eof = vQuery.RowCount <= 0
                If vQuery.RowCount > 0 Then

                    Clear()
                    With vQuery.Data.Rows(0)
                        _ColsPedido.Estado = CStr(.Item("Pedido_Estado"))
                        ' The source column Tipo_Articulo_Id is stored in the record's
                        ' TipoArticulo_Id; a NULL value makes CInt throw and the method return
                        ' False.
                        _ColsPedido.TipoArticulo_Id = CInt(.Item("Tipo_Articulo_Id"))
                    End With
                    _ColsPedido.Estado_Interfaz = "EN"
                    _ColsPedido.Observacion = "El pedido"
                    _MsgError = ""
                Else
                    ' Callers detect a missing pedido by ColsPedido being Nothing or by _Eof, not
                    ' by the return value.
                    _ColsPedido = Nothing
                    _MsgError = "No existe pedido a cedi."
                End If

                Return True
            Else
                Save_Msg(Me, vQuery.MSG_Error, "Obtener_Pedido_Encabezado")
                _MsgError = vQuery.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Loads all lines of one pedido into _Data as table "Detalle", replacing any earlier
    ''' "Detalle". Two window columns repeat per-pedido totals on every row. Example: lines with
    ''' quantities 3, 5 and 2 each carry Cantidad_Items 10 and Cantidad_Lineas 3. An empty pedido
    ''' still returns True with _Eof set and an empty table.
    ''' </summary>
    Public Function Obtener_Pedido_Detalle(ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pPedido_Id As Integer) As Boolean

        Try

            Dim vQuery As New TQuery(_Transaccion.Conexion)


            With vQuery

                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Suc_Id"))
                .Selected(New TField("A", "Pedido_Id"))
                .Selected(New TField("A", "SubPedido_Id"))
                .Selected(New TField("A", "Detalle_Id"))
                .Selected(New TField("A", "Articulo_Id"))
                .Selected(New TField("A", "Detalle_Cantidad"))
                .Selected(New TField("A", "Detalle_Costo_Bruto"))
                .Selected(New TField("A", "Detalle_Impuesto"))
                .Selected(New TField("A", "Detalle_Costo_Neto"))
                .Selected(New TField("A", "Detalle_Precio_Unitario"))
                .Selected(New TField("A", "Detalle_Comprometido"))
                .Selected(New TField("A", "Detalle_Factor_Unitario"))

                ' An empty table alias passes the text through as a raw SQL expression;
                ' COUNT(Articulo_Id) skips lines whose Articulo_Id is NULL.
                .Selected(New TField("", "SUM(A.Detalle_Cantidad) over (partition by  A.Pedido_Id)", "Cantidad_Items"))
                .Selected(New TField("", "Count(A.Articulo_Id) over (partition by  A.Pedido_Id)", "Cantidad_Lineas"))


                .From(New TFrom("Pedido_Detalle", "A", True))

                ' The keys come from parameters, not from _ColsPedido, so this can run without a
                ' header lookup.
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
                .Where(New TField("A", "Pedido_Id"), OperadoresFiltros.Igual, New TValue(pPedido_Id))

            End With

            If vQuery.Open Then
                _Eof = vQuery.RowCount <= 0

                vQuery.Data.TableName = "Detalle"

                ' A DataSet refuses two tables with the same name, so the previous "Detalle" is
                ' dropped first. Only this table is replaced; other tables in _Data remain.
                ' Obtener_Orden_Local_Detalle uses the same name, so loading one discards the
                ' other.
                If _Data.Tables.Contains("Detalle") Then
                    _Data.Tables.Remove("Detalle")
                    _Data.AcceptChanges()
                End If

                _Data.Tables.Add(vQuery.Data)

                _MsgError = ""

                Return True
            Else
                Save_Msg(Me, vQuery.MSG_Error, "Obtener_Pedido_Detalle")
                _MsgError = vQuery.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Loads all lines of one local order into _Data as "Detalle", replacing any earlier table of
    ''' that name. Cantidad_Items adds ordered and bonus quantities across the order: lines (10 + 2)
    ''' and (4 + 0) give 16 on every row. If either value on a line is NULL, that line's sum is NULL
    ''' and SUM skips it.
    ''' </summary>
    Public Function Obtener_Orden_Local_Detalle(ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pOrden_Id As Integer) As Boolean

        Try

            Dim vQuery As New TQuery(_Transaccion.Conexion)

            With vQuery

                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Suc_Id"))
                .Selected(New TField("A", "Orden_Id"))
                .Selected(New TField("A", "Detalle_Id"))
                .Selected(New TField("A", "Articulo_Id"))
                .Selected(New TField("A", "Detalle_Cantidad"))
                .Selected(New TField("A", "Detalle_Bonifica"))
                .Selected(New TField("A", "Detalle_Estado"))
                .Selected(New TField("", "SUM(A.Detalle_Cantidad + A.Detalle_Bonifica) over (partition by  A.Orden_Id)", "Cantidad_Items"))


                .From(New TFrom("Orden_Local_Detalle", "A", True))

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
                .Where(New TField("A", "Orden_Id"), OperadoresFiltros.Igual, New TValue(pOrden_Id))

            End With

            If vQuery.Open Then
                _Eof = vQuery.RowCount <= 0

                vQuery.Data.TableName = "Detalle"

                ' Dropped first so Tables.Add does not fail on a duplicate name; this also
                ' discards a pedido "Detalle" loaded earlier.
                If _Data.Tables.Contains("Detalle") Then
                    _Data.Tables.Remove("Detalle")
                    _Data.AcceptChanges()
                End If

                _Data.Tables.Add(vQuery.Data)

                _MsgError = ""

                Return True
            Else
                Save_Msg(Me, vQuery.MSG_Error, "Obtener_Orden_Local_Detalle")
                _MsgError = vQuery.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Loads Nombre and Tipo_Movimiento for the type whose Emp_Id and Tipo_Id are set in
    ''' _ColsTipoMovimiento. Unlike the header lookups, a missing type returns False, with
    ''' _ColsTipoMovimiento set to Nothing and "No existe Tipo Movimiento" in _MsgError. A False
    ''' result therefore means either not found or a query failure; _Eof tells them apart.
    ''' </summary>
    Public Function Obtener_Tipo_Movimiento() As Boolean


        Try

            Dim vQuery As New TQuery(_Transaccion.Conexion)

            Dim vResult As Boolean

            ' Stays False unless a row is found, which makes a miss report False.
            vResult = False


            With vQuery

                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Tipo_Id"))
                .Selected(New TField("A", "Tipo_Nombre"))
                .Selected(New TField("A", "Tipo_Tipo_Movimiento"))


                .From(New TFrom("Tipo_Mov_Inventario", "A", True))

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_ColsTipoMovimiento.Emp_Id))
                .Where(New TField("A", "Tipo_Id"), OperadoresFiltros.Igual, New TValue(_ColsTipoMovimiento.Tipo_Id))

            End With

            If vQuery.Open Then
                _Eof = vQuery.RowCount <= 0

                If vQuery.RowCount > 0 Then
                    Clear()
                    With vQuery.Data.Rows(0)
                        _ColsTipoMovimiento.Emp_Id = _ColsTipoMovimiento.Emp_Id
                        _ColsTipoMovimiento.Tipo_Id = _ColsTipoMovimiento.Tipo_Id
                        ' Values are assigned straight from the row's Object items; a type
                        ' mismatch with the record's properties would throw and be caught.
                        _ColsTipoMovimiento.Nombre = .Item("Tipo_Nombre")
                        _ColsTipoMovimiento.Tipo_Movimiento = .Item("Tipo_Tipo_Movimiento")
                    End With


                    _MsgError = ""
                    vResult = True
                Else
                    _ColsTipoMovimiento = Nothing
                    _MsgError = "No existe Tipo Movimiento"
                End If

                Return vResult
            Else
                Save_Msg(Me, vQuery.MSG_Error, "Obtener_Tipo_Movimiento")
                _MsgError = vQuery.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Writes a dispatch for _ColsDespacho: the header first, then the lines, both with pNuevo
    ''' False. The line step therefore deletes existing lines of the pedido before inserting. A
    ''' failure in either step is rethrown, logged and returned as False. Nothing here undoes a
    ''' header already inserted when the line step fails; that is left to whoever controls
    ''' _Transaccion.
    ''' </summary>
    Public Function Insert_Despacho() As Boolean

        Try

            ' The header must come first because Insert_Encabezado_Despacho sets
            ' _ColsDespacho.SubPedido_Id to 1, and the pedido-detail insert reads it.
            If Not Insert_Encabezado_Despacho(False) Then Throw New Exception(_MsgError)
            If Not Insert_Detalle_Despacho(False) Then Throw New Exception(_MsgError)

            Return True

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Finds the default unit (Unidad_Default = 1) of the given Unidad_Tipo for
    ''' _ColsDespacho.Emp_Id and returns it through pUnidad_Id. When several units qualify, the
    ''' first returned row wins. With no match it returns True, sets _Eof and leaves pUnidad_Id as
    ''' the caller passed it, so callers must check Eof before using the value.
    ''' </summary>
    Public Function Obtener_Unidad_Default(ByVal pUnidadTipo As Integer, ByRef pUnidad_Id As Integer) As Boolean

        Try

            Dim vQuery As New TQuery(_Transaccion.Conexion)
            vQuery.Selected(New TField("A", "Unidad_Id"))
            vQuery.From(New TFrom("Unidad", "A", True))
            ' The company comes from _ColsDespacho, so ColsDespacho must be assigned even though
            ' this is only a unit lookup.
            vQuery.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_ColsDespacho.Emp_Id))
            vQuery.Where(New TField("Unidad_Tipo"), OperadoresFiltros.Igual, New TValue(pUnidadTipo))
            vQuery.Where(New TField("Unidad_Default"), OperadoresFiltros.Igual, New TValue(1))

            If vQuery.Open Then
                If vQuery.RowCount > 0 Then
                    pUnidad_Id = vQuery.Data.Rows(0)("Unidad_Id")
                    _Eof = False
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                End If
                Return True
            Else
                ' Errors are logged under the label "ListKey".
                Save_Msg(Me, vQuery.MSG_Error, "ListKey")
                _MsgError = vQuery.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Sets the volume or weight of every line of the current dispatch (Suc_Id, CEDI_Id, Pedido_Id
    ''' and SubPedido_Id from _ColsDespacho) in the unit pUnidad_Default. Each line joins its
    ''' article, then the Unidad_Conversion row whose Unidad_Conversion_Id is the article's own
    ''' volume or weight unit and whose Unidad_Id is pUnidad_Default. The new value is factor × the
    ''' article's packaging measure. Example: factor 0.001 and Articulo_Peso_Empaque 500 give
    ''' Detalle_Peso 0.5. Lines with no such conversion row are left untouched because that join is
    ''' INNER.
    ''' </summary>
    Public Function Actualizar_Unidad_Despacho_Detalle(ByVal pUnidad_Default As Integer, ByVal PTipo As TTipo_Unidad_Medida) As Boolean
        Try
            Dim vUpdate As New TUpdate(_Transaccion.Conexion)

            Dim vJoin_Articulo As New TJoin(TTipoJoin.Left, "Articulo", "A", True)
            With vJoin_Articulo
                .Where(New TField("Inv_Despacho_Detalle", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                .Where(New TField("Inv_Despacho_Detalle", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
            End With

            Dim vJoin_Unidad_Conversion As New TJoin(TTipoJoin.Inner, "Unidad_Conversion", "U", True)
            With vJoin_Unidad_Conversion
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("U", "Emp_Id"))
                ' Only Volumen and Peso add SET columns; any other PTipo leaves the update with no
                ' columns to set.
                If PTipo = TTipo_Unidad_Medida.Volumen Then

                    .Where(New TField("A", "Unidad_Id_Volumen"), OperadoresFiltros.Igual, New TField("U", "Unidad_Conversion_Id"))
                    vUpdate.SetValue("Inv_Despacho_Detalle.Detalle_Unidad_Volumen", New TValue(pUnidad_Default))
                    ' TIsNull turns a missing factor or cubicaje into 0 instead of writing NULL.
                    vUpdate.SetValue("Inv_Despacho_Detalle.Detalle_Volumen", New TIsNull(New TExpOperation(New TField("U", "Unidad_Conversion_Factor"), OperacionExp.Mult, New TField("A", "Articulo_Cubicaje_Empaque")), New TValue(0)))

                ElseIf PTipo = TTipo_Unidad_Medida.Peso Then

                    .Where(New TField("A", "Unidad_Id_Peso"), OperadoresFiltros.Igual, New TField("U", "Unidad_Conversion_Id"))
                    vUpdate.SetValue("Inv_Despacho_Detalle.Detalle_Unidad_Peso", New TValue(pUnidad_Default))
                    vUpdate.SetValue("Inv_Despacho_Detalle.Detalle_Peso", New TIsNull(New TExpOperation(New TField("U", "Unidad_Conversion_Factor"), OperacionExp.Mult, New TField("A", "Articulo_Peso_Empaque")), New TValue(0)))

                End If
            End With

            With vUpdate
                vUpdate.Table = "Inv_Despacho_Detalle"

                .From(New TFrom("Inv_Despacho_Detalle", True))
                .From(vJoin_Articulo)
                .From(vJoin_Unidad_Conversion)

                .Where(New TField("Inv_Despacho_Detalle", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_ColsDespacho.Suc_Id))
                .Where(New TField("Inv_Despacho_Detalle", "CEDI_Id"), OperadoresFiltros.Igual, New TValue(_ColsDespacho.CEDI_Id))
                .Where(New TField("Inv_Despacho_Detalle", "Pedido_Id"), OperadoresFiltros.Igual, New TValue(_ColsDespacho.Pedido_Id))
                .Where(New TField("Inv_Despacho_Detalle", "SubPedido_Id"), OperadoresFiltros.Igual, New TValue(_ColsDespacho.SubPedido_Id))
                ' The company is limited through the conversion row, which is tied to the
                ' article's company and hence to the line's company.
                .Where(New TField("U", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_ColsDespacho.Emp_Id))
                ' Picks the conversion that targets pUnidad_Default, so each line gets exactly the
                ' factor from its article's unit into that unit.
                .Where(New TField("U", "Unidad_Id"), OperadoresFiltros.Igual, New TValue(pUnidad_Default))

                If Not vUpdate.Execute Then Throw New Exception(vUpdate.MSG_Error)

            End With
            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rolls the line values up into the dispatch header. A grouped subquery D sums
    ''' Detalle_Cantidad_Pedida × Detalle_Volumen (or × Detalle_Peso) over the current dispatch's
    ''' lines. The header's unit column and total are then set from D. Example: lines (qty 10,
    ''' weight 0.5) and (qty 4, weight 2) give Desp_Peso 5 + 8 = 13. It reads the line values, so
    ''' run Actualizar_Unidad_Despacho_Detalle with the same unit first.
    ''' </summary>
    Public Function Actualizar_Unidad_Despacho_Encabezado(ByVal pUnidad_Default As Integer, ByVal PTipo As TTipo_Unidad_Medida) As Boolean
        Try
            Dim vUpdate As New TUpdate(_Transaccion.Conexion)
            Dim vQueryTot As New TQuery(_Transaccion.Conexion)

            ' The volume branch is taken when PTipo equals 4; the weight branch tests the enum
            ' member Peso.
            If PTipo = 4 Then
                ' TIsNull guards the SUM, so a dispatch whose line products are all NULL totals 0
                ' instead of NULL.
                vQueryTot.Selected(New TIsNull(New TSum(New TExpOperation(New TField("Detalle_Cantidad_Pedida"), OperacionExp.Mult, New TField("Detalle_Volumen"))), New TValue(0), "Suma"))

                vUpdate.SetValue("Inv_Despacho_Encabezado.Desp_Unidad_Volumen", New TValue(pUnidad_Default))
                vUpdate.SetValue("Inv_Despacho_Encabezado.Desp_Volumen", New TField("D", "Suma"))


            ElseIf PTipo = TTipo_Unidad_Medida.Peso Then
                vQueryTot.Selected(New TIsNull(New TSum(New TExpOperation(New TField("Detalle_Cantidad_Pedida"), OperacionExp.Mult, New TField("Detalle_Peso"))), New TValue(0), "Suma"))

                vUpdate.SetValue("Inv_Despacho_Encabezado.Desp_Unidad_Peso", New TValue(pUnidad_Default))
                vUpdate.SetValue("Inv_Despacho_Encabezado.Desp_Peso", New TField("D", "Suma"))

            End If

            ' The five key columns are selected and grouped on so the subquery yields one row per
            ' dispatch, which the join can match to its header.
            With vQueryTot
                .Selected(New TField("Emp_Id"))
                .Selected(New TField("Suc_Id"))
                .Selected(New TField("CEDI_Id"))
                .Selected(New TField("Pedido_Id"))
                .Selected(New TField("SubPedido_Id"))

                .From(New TFrom("Inv_Despacho_Detalle", True))

                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_ColsDespacho.Emp_Id))
                .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_ColsDespacho.Suc_Id))
                .Where(New TField("CEDI_Id"), OperadoresFiltros.Igual, New TValue(_ColsDespacho.CEDI_Id))
                .Where(New TField("Pedido_Id"), OperadoresFiltros.Igual, New TValue(_ColsDespacho.Pedido_Id))
                .Where(New TField("SubPedido_Id"), OperadoresFiltros.Igual, New TValue(_ColsDespacho.SubPedido_Id))

                .GroupBy("", "Emp_Id")
                .GroupBy("", "Suc_Id")
                .GroupBy("", "CEDI_Id")
                .GroupBy("", "Pedido_Id")
                .GroupBy("", "SubPedido_Id")
            End With

            ' Header rows are paired with their totals through this join on all five keys; the
            ' subquery's WHERE limits D to the current dispatch.
            Dim vJoin As New TJoin(TTipoJoin.Left, vQueryTot, "D")
            With vJoin
                .Where(New TField("Inv_Despacho_Encabezado", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
                .Where(New TField("Inv_Despacho_Encabezado", "CEDI_Id"), OperadoresFiltros.Igual, New TField("D", "CEDI_Id"))
                .Where(New TField("Inv_Despacho_Encabezado", "Suc_Id"), OperadoresFiltros.Igual, New TField("D", "Suc_Id"))
                .Where(New TField("Inv_Despacho_Encabezado", "Pedido_Id"), OperadoresFiltros.Igual, New TField("D", "Pedido_Id"))
                .Where(New TField("Inv_Despacho_Encabezado", "SubPedido_Id"), OperadoresFiltros.Igual, New TField("D", "SubPedido_Id"))
            End With

            With vUpdate
                vUpdate.Table = "Inv_Despacho_Encabezado"

                .From(New TFrom("Inv_Despacho_Encabezado", True))
                .From(vJoin)

                If Not vUpdate.Execute Then Throw New Exception(vUpdate.MSG_Error)

            End With
            Return True
        Catch ex As Exception
            ' Failures only fill _MsgError and are not logged with Save_Msg.
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds an empty table with the schema Insert_Detalle_Despacho expects in
    ''' _ColsDespacho.Detalle. The table name and the column names read through vRow.Item must match
    ''' it. The *_Desp cost columns are part of the schema, but Insert_Detalle_Despacho does not
    ''' write them.
    ''' </summary>
    Public Function GenerarTablaDetalle_Despacho() As DataTable

        Dim vDetalle As New DataTable("Inv_Despacho_Detalle")
        With vDetalle
            .Columns.Add(New DataColumn("Emp_Id", System.Type.GetType("System.Int32")))
            .Columns.Add(New DataColumn("CEDI_Id", System.Type.GetType("System.Int32")))
            .Columns.Add(New DataColumn("Suc_Id", System.Type.GetType("System.Int32")))
            .Columns.Add(New DataColumn("Bodega_CEDI", System.Type.GetType("System.Int32")))

            .Columns.Add(New DataColumn("Pedido_Id", System.Type.GetType("System.Int32")))
            .Columns.Add(New DataColumn("SubPedido_Id", System.Type.GetType("System.Int32")))
            .Columns.Add(New DataColumn("Detalle_Id", System.Type.GetType("System.Int32")))
            ' Articulo_Id is a string while the other keys are Int32.
            .Columns.Add(New DataColumn("Articulo_Id", System.Type.GetType("System.String")))

            .Columns.Add(New DataColumn("Detalle_Fecha", System.Type.GetType("System.DateTime")))
            .Columns.Add(New DataColumn("Detalle_Bulto", System.Type.GetType("System.Int32")))
            .Columns.Add(New DataColumn("Detalle_Cantidad_Pedida", System.Type.GetType("System.Decimal")))
            .Columns.Add(New DataColumn("Detalle_Cantidad_Auditada", System.Type.GetType("System.Decimal")))
            .Columns.Add(New DataColumn("Detalle_Costo_Bruto_Ped", System.Type.GetType("System.Decimal")))
            .Columns.Add(New DataColumn("Detalle_Descuento_Ped", System.Type.GetType("System.Decimal")))

            .Columns.Add(New DataColumn("Detalle_Impuesto_Ped", System.Type.GetType("System.Decimal")))
            .Columns.Add(New DataColumn("Detalle_Costo_Neto_Ped", System.Type.GetType("System.Decimal")))
            .Columns.Add(New DataColumn("Detalle_Precio_Ped", System.Type.GetType("System.Decimal")))
            .Columns.Add(New DataColumn("Detalle_Costo_Bruto_Desp", System.Type.GetType("System.Decimal")))
            .Columns.Add(New DataColumn("Detalle_Descuento_Desp", System.Type.GetType("System.Decimal")))
            .Columns.Add(New DataColumn("Detalle_Impuesto_Desp", System.Type.GetType("System.Decimal")))

            .Columns.Add(New DataColumn("Detalle_Costo_Neto_Desp", System.Type.GetType("System.Decimal")))
            .Columns.Add(New DataColumn("Detalle_Precio_Desp", System.Type.GetType("System.Decimal")))

            .Columns.Add(New DataColumn("Detalle_Estado", System.Type.GetType("System.String")))
            .Columns.Add(New DataColumn("Detalle_Comprometido", System.Type.GetType("System.Boolean")))

        End With

        Return vDetalle

    End Function

    ''' <summary>
    ''' Empty schema for a local boleta header, with money columns as Double. No method in this
    ''' class fills or reads it.
    ''' </summary>
    Public Function GenerarTablaEncabezado_BoletaLocal() As DataTable

        Dim vEncabezado As New DataTable("Encabezado")
        With vEncabezado.Columns

            .Add(New DataColumn("Emp_Id", System.Type.GetType("System.Int32")))
            .Add(New DataColumn("Suc_Id", System.Type.GetType("System.Int32")))
            .Add(New DataColumn("Bodega_Id", System.Type.GetType("System.Int32")))
            .Add(New DataColumn("Boleta_Id", System.Type.GetType("System.Int32")))
            .Add(New DataColumn("Orden_Id", System.Type.GetType("System.Int32")))
            .Add(New DataColumn("Prov_Id", System.Type.GetType("System.Int32")))
            .Add(New DataColumn("Pedido_Id", System.Type.GetType("System.Int32")))
            .Add(New DataColumn("Agencia_Id", System.Type.GetType("System.Int32")))
            .Add(New DataColumn("Usuario_Id", System.Type.GetType("System.Int32")))
            .Add(New DataColumn("Boleta_Fecha", System.Type.GetType("System.DateTime")))
            .Add(New DataColumn("Boleta_Subtotal", System.Type.GetType("System.Double")))
            .Add(New DataColumn("Boleta_Descuento", System.Type.GetType("System.Double")))
            .Add(New DataColumn("Boleta_Impuesto", System.Type.GetType("System.Double")))
            .Add(New DataColumn("Boleta_Gasto", System.Type.GetType("System.Double")))
            .Add(New DataColumn("Boleta_Gasto_Externo", System.Type.GetType("System.Double")))
            .Add(New DataColumn("Boleta_Gasto_Externo_Prorrateo", System.Type.GetType("System.Boolean")))
            .Add(New DataColumn("Boleta_Total", System.Type.GetType("System.Double")))
            .Add(New DataColumn("Boleta_Bonificacion_Monto", System.Type.GetType("System.Double")))
            .Add(New DataColumn("Boleta_Estado", System.Type.GetType("System.String")))
            .Add(New DataColumn("Boleta_Fecha_Aplica", System.Type.GetType("System.DateTime")))
            .Add(New DataColumn("Boleta_Usuario_Aplica", System.Type.GetType("System.Int32")))
            .Add(New DataColumn("Boleta_Fecha_Calculo", System.Type.GetType("System.DateTime")))
            .Add(New DataColumn("Boleta_Usuario_Calculo", System.Type.GetType("System.Int32")))
            .Add(New DataColumn("Boleta_CEDI", System.Type.GetType("System.Boolean")))
            .Add(New DataColumn("Prov_Distribuye", System.Type.GetType("System.Boolean")))
            .Add(New DataColumn("Tipo_Orden", System.Type.GetType("System.String")))

        End With
        Return vEncabezado

    End Function

    ''' <summary>
    ''' Empty schema for local boleta lines. Its name "Detalle" is the same one the
    ''' Obtener_*_Detalle methods put into _Data, so adding both to one DataSet would fail on the
    ''' duplicate name.
    ''' </summary>
    Public Function GenerarTablaDetalle_BoletaLocal() As DataTable

        Dim vDetalle As New DataTable("Detalle")
        With vDetalle.Columns

            .Add(New DataColumn("Emp_Id", System.Type.GetType("System.Int32")))
            .Add(New DataColumn("Suc_Id", System.Type.GetType("System.Int32")))
            .Add(New DataColumn("Bodega_Id", System.Type.GetType("System.Int32")))
            .Add(New DataColumn("Boleta_Id", System.Type.GetType("System.Int32")))

            .Add(New DataColumn("Detalle_Id", System.Type.GetType("System.Int32")))
            .Add(New DataColumn("Detalle_Num_Factura", System.Type.GetType("System.String")))
            .Add(New DataColumn("Detalle_Tipo_Linea", System.Type.GetType("System.String")))
            .Add(New DataColumn("Articulo_Id", System.Type.GetType("System.String")))
            .Add(New DataColumn("Detalle_Art_Nombre", System.Type.GetType("System.String")))
            .Add(New DataColumn("Detalle_Fecha", System.Type.GetType("System.DateTime")))
            .Add(New DataColumn("Detalle_Transito", System.Type.GetType("System.Boolean")))
            .Add(New DataColumn("Detalle_Bulto", System.Type.GetType("System.Double")))
            .Add(New DataColumn("Detalle_Cantidad_Pedida", System.Type.GetType("System.Double")))
            .Add(New DataColumn("Detalle_Cantidad_Entrada", System.Type.GetType("System.Double")))
            .Add(New DataColumn("Detalle_Cantidad_Facturada", System.Type.GetType("System.Double")))
            .Add(New DataColumn("Detalle_Cantidad_Scaneo", System.Type.GetType("System.Double")))
            .Add(New DataColumn("Detalle_Bonificacion", System.Type.GetType("System.Double")))
            .Add(New DataColumn("Detalle_Porc_Pronto_Pago", System.Type.GetType("System.Double")))
            .Add(New DataColumn("Detalle_Pronto_Pago", System.Type.GetType("System.Double")))
            .Add(New DataColumn("Detalle_Costo_Bruto", System.Type.GetType("System.Double")))
            .Add(New DataColumn("Detalle_Costo_Bruto_Orden", System.Type.GetType("System.Double")))
            .Add(New DataColumn("Detalle_Porc_Descuento", System.Type.GetType("System.Double")))
            .Add(New DataColumn("Detalle_Descuento", System.Type.GetType("System.Double")))
            .Add(New DataColumn("Detalle_Descuento_Orden", System.Type.GetType("System.Double")))

            .Add(New DataColumn("Detalle_Costo_Neto", System.Type.GetType("System.Double")))
            .Add(New DataColumn("Detalle_Porc_Impuesto", System.Type.GetType("System.Double")))
            .Add(New DataColumn("Detalle_Impuesto", System.Type.GetType("System.Double")))
            .Add(New DataColumn("Detalle_Impuesto_Orden", System.Type.GetType("System.Double")))

            .Add(New DataColumn("Detalle_SubTotal_Bruto", System.Type.GetType("System.Double")))
            .Add(New DataColumn("Detalle_SubTotal_Neto", System.Type.GetType("System.Double")))
            .Add(New DataColumn("Detalle_Gasto", System.Type.GetType("System.Double")))
            .Add(New DataColumn("Detalle_Gasto_Externo", System.Type.GetType("System.Double")))

            .Add(New DataColumn("Detalle_Bonificacion_Monto", System.Type.GetType("System.Double")))
            .Add(New DataColumn("Detalle_Total", System.Type.GetType("System.Double")))
            .Add(New DataColumn("Detalle_Costo_Promedio_Inv", System.Type.GetType("System.Double")))
            .Add(New DataColumn("Detalle_Ultimo_Costo_Inv", System.Type.GetType("System.Double")))
            .Add(New DataColumn("Detalle_Factor_Unidades", System.Type.GetType("System.Double")))
            .Add(New DataColumn("Detalle_Pedido_Esp", System.Type.GetType("System.Int32")))
            .Add(New DataColumn("Articulo_Decimales", System.Type.GetType("System.Boolean")))
            .Add(New DataColumn("Articulo_Impto_Especifico", System.Type.GetType("System.Double")))
            .Add(New DataColumn("Articulo_Monto_Estiba", System.Type.GetType("System.Double")))
            .Add(New DataColumn("Detalle_Bonifica_CalcIV", System.Type.GetType("System.Boolean")))
            .Add(New DataColumn("Detalle_Bonifica_AfectaCosto", System.Type.GetType("System.Boolean")))

        End With
        Return vDetalle

    End Function

    ''' <summary>
    ''' Empty discount table keyed per boleta line, with Int16 ids. Bodega_Id and Boleta_Id default
    ''' to 0, so rows added without them hold 0 until set.
    ''' </summary>
    Public Function GenerarTablaDetalleDescuento_BoletaLocal() As DataTable

        Dim vDetalleDescuento As New DataTable("Descuentos")
        With vDetalleDescuento.Columns
            .Add(New DataColumn("Emp_Id", System.Type.GetType("System.Int16")))
            .Add(New DataColumn("Suc_Id", System.Type.GetType("System.Int16")))
            .Add(New DataColumn("Bodega_Id", System.Type.GetType("System.Int16")))
            .Add(New DataColumn("Boleta_Id", System.Type.GetType("System.Int32")))
            .Add(New DataColumn("Detalle_Id", System.Type.GetType("System.Int16")))
            .Add(New DataColumn("Articulo_Id", System.Type.GetType("System.String")))
            .Add(New DataColumn("Id", System.Type.GetType("System.Int16")))
            .Add(New DataColumn("Nombre", System.Type.GetType("System.String")))
            .Add(New DataColumn("Detalle_Porcentaje", System.Type.GetType("System.Decimal")))
            .Add(New DataColumn("Detalle_Monto", System.Type.GetType("System.Decimal")))

        End With

        vDetalleDescuento.Columns("Bodega_Id").DefaultValue = 0
        vDetalleDescuento.Columns("Boleta_Id").DefaultValue = 0

        Return vDetalleDescuento

    End Function

    ''' <summary>
    ''' Empty tax table with the same key layout and 0 defaults as the discount table; it holds a
    ''' base, percentage and amount per tax id.
    ''' </summary>
    Public Function GenerarTablaDetalleImpuesto_BoletaLocal() As DataTable

        Dim vDetalleImpuesto As New DataTable("Impuestos")
        With vDetalleImpuesto.Columns
            .Add(New DataColumn("Emp_Id", System.Type.GetType("System.Int16")))
            .Add(New DataColumn("Suc_Id", System.Type.GetType("System.Int16")))
            .Add(New DataColumn("Bodega_Id", System.Type.GetType("System.Int16")))
            .Add(New DataColumn("Boleta_Id", System.Type.GetType("System.Int32")))
            .Add(New DataColumn("Detalle_Id", System.Type.GetType("System.Int16")))
            .Add(New DataColumn("Articulo_Id", System.Type.GetType("System.String")))
            .Add(New DataColumn("Impuesto_id", System.Type.GetType("System.Int16")))
            .Add(New DataColumn("Detalle_CostoConDesc", System.Type.GetType("System.Decimal")))
            .Add(New DataColumn("Detalle_Impuesto_Porc", System.Type.GetType("System.Decimal")))
            .Add(New DataColumn("Detalle_Impuesto_Monto", System.Type.GetType("System.Decimal")))

        End With

        vDetalleImpuesto.Columns("Bodega_Id").DefaultValue = 0
        vDetalleImpuesto.Columns("Boleta_Id").DefaultValue = 0

        Return vDetalleImpuesto

    End Function

    ''' <summary>
    ''' Inserts one Inv_Despacho_Encabezado row from the values in _ColsDespacho, one column per
    ''' record property. On failure it logs with Save_Msg, stores the builder error and returns
    ''' False.
    ''' </summary>
    Private Function Insert_Encabezado_Despacho(ByVal pNuevo As Boolean) As Boolean

        Try

            ' SubPedido_Id is forced to 1 and written back into _ColsDespacho. The later INSERT
            ' ... SELECT of pedido lines and the Actualizar_Unidad_* filters all use this value.
            _ColsDespacho.SubPedido_Id = 1
            Dim vInsert As New TInsert(_Transaccion.Conexion)
            With vInsert
                vInsert.Table = "Inv_Despacho_Encabezado"
                .Into("Emp_Id", New TValue(_ColsDespacho.Emp_Id))
                .Into("CEDI_Id", New TValue(_ColsDespacho.CEDI_Id))
                .Into("Suc_Id", New TValue(_ColsDespacho.Suc_Id))
                .Into("Bodega_CEDI", New TValue(_ColsDespacho.Bodega_CEDI))
                .Into("Pedido_Id", New TValue(_ColsDespacho.Pedido_Id))
                .Into("SubPedido_Id", New TValue(_ColsDespacho.SubPedido_Id))

                .Into("Guia_id", New TValue(_ColsDespacho.Guia_id))
                .Into("Cliente_id", New TValue(_ColsDespacho.Cliente_Id))
                .Into("Desp_tipo", New TValue(_ColsDespacho.Tipo))

                .Into("Desp_Subtotal", New TValue(_ColsDespacho.Subtotal))
                .Into("Desp_Descuento", New TValue(_ColsDespacho.Descuento))
                .Into("Desp_Impuesto", New TValue(_ColsDespacho.Impuesto))
                .Into("Desp_Total", New TValue(_ColsDespacho.Total))
                .Into("Desp_Precio_Total", New TValue(_ColsDespacho.Precio_Total))
                .Into("Desp_Comentario", New TValue(_ColsDespacho.Comentario))

                .Into("Desp_Estado", New TValue(_ColsDespacho.Estado))
                .Into("Desp_Original_Lineas", New TValue(_ColsDespacho.Original_Lineas))
                .Into("Desp_Original_Cantidad", New TValue(_ColsDespacho.Original_Cantidad))
                .Into("Desp_Despachado_Lineas", New TValue(_ColsDespacho.Despachado_Lineas))
                .Into("Desp_Despachado_Cantidad", New TValue(_ColsDespacho.Despachado_Cantidad))

                .Into("Desp_Fecha_Prepara", New TValue(_ColsDespacho.Fecha_Prepara))
                .Into("Desp_Usuario_Prepara", New TValue(_ColsDespacho.Usuario_Prepara))
                .Into("Desp_Fecha_Auditoria", New TValue(_ColsDespacho.Fecha_Auditoria))
                .Into("Desp_Usuario_Auditoria", New TValue(_ColsDespacho.Usuario_Auditoria))

                .Into("Desp_Fecha_Aplicado", New TValue(_ColsDespacho.Fecha_Aplicado))
                .Into("Desp_Usuario_Aplica", New TValue(_ColsDespacho.Usuario_Aplica))
                .Into("Desp_Fecha_Transporte", New TValue(_ColsDespacho.Fecha_Transporte))
                .Into("Desp_Fecha_Recibido", New TValue(_ColsDespacho.Fecha_Recibido))

                .Into("Desp_Fecha_Anulado", New TValue(_ColsDespacho.Fecha_Anulado))
                .Into("Desp_Usuario_Anula", New TValue(_ColsDespacho.Usuario_Anula))
                .Into("Desp_Fecha_Conteo", New TValue(_ColsDespacho.Fecha_Conteo))
                .Into("Desp_Usuario_Conteo", New TValue(_ColsDespacho.Usuario_Conteo))
            End With

            ' The builder reports failure through its return value and MSG_Error rather than by
            ' throwing.
            If vInsert.Execute Then
                Return True
            Else
                Save_Msg(Me, vInsert.MSG_Error, "Insert_Encabezado_Despacho")
                _MsgError = vInsert.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Rewrites the lines of the current dispatch in two passes. First, unless pNuevo is True, it
    ''' deletes the pedido's existing lines. The explicit rows in _ColsDespacho.Detalle are inserted
    ''' with Detalle_Id renumbered 1, 2, 3. Then one INSERT ... SELECT adds every Pedido_Detalle
    ''' line whose article has no dispatch line yet, continuing the numbering. Example: three
    ''' explicit rows get ids 1 to 3, and two missing pedido articles get 4 and 5.
    ''' </summary>
    Private Function Insert_Detalle_Despacho(ByVal pNuevo As Boolean) As Boolean

        Try
            If Not pNuevo Then
                ' Runs before numbering restarts at 1, so the new ids do not meet ids left from a
                ' previous write.
                Delete_Detalle_Despacho()
            End If

            Dim vConsecutivo As Integer = 1
            Dim vInsert As New TInsert(_Transaccion.Conexion)
            With _ColsDespacho.Detalle

                ' The Detalle DataSet must contain a table named "Inv_Despacho_Detalle". If it
                ' does not, the lookup yields Nothing and the loop throws into the catch.
                For Each vRow As DataRow In .Tables("Inv_Despacho_Detalle").Rows
                    With vInsert
                        ' One TInsert is reused for every row and cleared before the next set of
                        ' columns.
                        .Clear()
                        vInsert.Table = "Inv_Despacho_Detalle"

                        .Into("Emp_Id", New TValue(vRow.Item("Emp_Id")))
                        .Into("CEDI_Id", New TValue(vRow.Item("CEDI_Id")))
                        .Into("Suc_Id", New TValue(vRow.Item("Suc_Id")))
                        .Into("Bodega_CEDI", New TValue(vRow.Item("Bodega_CEDI")))

                        .Into("Pedido_Id", New TValue(vRow.Item("Pedido_Id")))
                        .Into("SubPedido_Id", New TValue(vRow.Item("SubPedido_Id")))
                        ' The row's own Detalle_Id is ignored; ids follow row order.
                        .Into("Detalle_Id", New TValue(vConsecutivo))
                        .Into("Articulo_Id", New TValue(vRow.Item("Articulo_Id")))

                        .Into("Detalle_Fecha", New TValue(vRow.Item("Detalle_Fecha")))
                        .Into("Detalle_Bulto", New TValue(vRow.Item("Detalle_Bulto")))
                        .Into("Detalle_Cantidad_Pedida", New TValue(vRow.Item("Detalle_Cantidad_Pedida")))
                        .Into("Detalle_Cantidad_Auditada", New TValue(vRow.Item("Detalle_Cantidad_Auditada")))
                        .Into("Detalle_Costo_Bruto_Ped", New TValue(vRow.Item("Detalle_Costo_Bruto_Ped")))
                        .Into("Detalle_Descuento_Ped", New TValue(vRow.Item("Detalle_Descuento_Ped")))

                        .Into("Detalle_Impuesto_Ped", New TValue(vRow.Item("Detalle_Impuesto_Ped")))
                        .Into("Detalle_Costo_Neto_Ped", New TValue(vRow.Item("Detalle_Costo_Neto_Ped")))
                        .Into("Detalle_Precio_Ped", New TValue(vRow.Item("Detalle_Precio_Ped")))
                        .Into("Detalle_Comprometido", New TValue(vRow.Item("Detalle_Comprometido")))
                        .Into("Detalle_Estado", New TValue(vRow.Item("Detalle_Estado")))

                        ' Stops at the first failed row with the SQL text appended to the message;
                        ' rows inserted before it stay in place.
                        If Not vInsert.Execute Then
                            _MsgError = "Detalle " & vInsert.MSG_Error & vInsert.SQL
                            Return False
                        End If
                    End With

                    vConsecutivo = vConsecutivo + 1

                Next

            End With

            ' Anti-join: B is matched on company, branch, pedido and article, and the WHERE keeps
            ' only rows where B is absent. CEDI_Id and SubPedido_Id are not part of the match, so
            ' any existing dispatch line for that article in the pedido excludes it.
            Dim vJoin As New TJoin(TTipoJoin.Left, "Inv_Despacho_Detalle", "B", True)
            With vJoin
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
                .Where(New TField("A", "Pedido_Id"), OperadoresFiltros.Igual, New TField("B", "Pedido_Id"))
                .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))
            End With

            With vInsert
                ' The loop leaves the counter one past the last id used, so it is stepped back to
                ' serve as the offset.
                vConsecutivo = vConsecutivo - 1
                .Clear()
                vInsert.Table = "Inv_Despacho_Detalle"

                .Into("Emp_Id", New TValue(_ColsDespacho.Emp_Id))
                .Into("CEDI_Id", New TValue(_ColsDespacho.CEDI_Id))
                .Into("Suc_Id", New TValue(_ColsDespacho.Suc_Id))
                .Into("Bodega_CEDI", New TValue(_ColsDespacho.Bodega_CEDI))

                .Into("Pedido_Id", New TValue(_ColsDespacho.Pedido_Id))
                .Into("SubPedido_Id", New TValue(_ColsDespacho.SubPedido_Id))
                ' Row_Number starts at 1, so with offset 3 the added lines get 4, 5 and so on.
                ' With no explicit rows, the offset is 0 and numbering starts at 1.
                .Into("Detalle_Id", New TField("", "(Row_Number() Over (Order By b.Emp_Id, b.Suc_Id, b.Pedido_id) + " & vConsecutivo.ToString & ")", "Consecutivo"))
                .Into("Articulo_Id", New TField("A", "Articulo_Id"))
                ' The date is taken on the client when the statement is built, not by the
                ' database.
                .Into("Detalle_Fecha", New TValue(Now()))
                .Into("Detalle_Bulto", New TValue(1))
                ' Pedido quantity, costs, tax, price and committed flag are copied from the pedido
                ' line; discount and audited quantity start at 0.
                .Into("Detalle_Cantidad_Pedida", New TField("A", "Detalle_Cantidad"))
                .Into("Detalle_Cantidad_Auditada", New TValue(0))
                .Into("Detalle_Costo_Bruto_Ped", New TField("A", "Detalle_Costo_Bruto"))
                .Into("Detalle_Descuento_Ped", New TValue(0))
                .Into("Detalle_Impuesto_Ped", New TField("A", "Detalle_Impuesto"))
                .Into("Detalle_Costo_Neto_Ped", New TField("A", "Detalle_Costo_Neto"))
                .Into("Detalle_Precio_Ped", New TField("A", "Detalle_Precio_Unitario"))
                .Into("Detalle_Comprometido", New TField("A", "Detalle_Comprometido"))
                .Into("Detalle_Estado", New TValue("AP")) 'Aprobado

                .From(New TFrom("Pedido_Detalle", "A", True))
                .From(vJoin)

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_ColsDespacho.Emp_Id))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_ColsDespacho.Suc_Id))
                .Where(New TField("A", "Pedido_Id"), OperadoresFiltros.Igual, New TValue(_ColsDespacho.Pedido_Id))
                ' This is the NULL test that turns the LEFT join into "not yet dispatched".
                .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Es_Nulo, New TValue(Nothing))


                If vInsert.Execute Then
                    ' The builder is cleared after success.
                    .Clear()
                Else
                    _MsgError = vInsert.MSG_Error
                    Return False
                End If
            End With

            Return True

        Catch ex As Exception
            ' Failures here only fill _MsgError; Insert_Despacho turns that into an exception and
            ' logs it.
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Deletes every Inv_Despacho_Detalle row of the pedido for _ColsDespacho's company, branch and
    ''' CEDI, whatever its SubPedido_Id. Returns False with the builder error if the delete fails.
    ''' </summary>
    Private Function Delete_Detalle_Despacho() As Boolean

        Try

            Dim vDelete As New TDelete(_Transaccion.Conexion)
            With vDelete
                vDelete.Table = "Inv_Despacho_Detalle"
                .Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_ColsDespacho.Emp_Id))
                .Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(_ColsDespacho.Suc_Id))
                .Where(New TField("Cedi_Id"), OperadoresFiltros.Igual, New TValue(_ColsDespacho.CEDI_Id))
                .Where(New TField("Pedido_Id"), OperadoresFiltros.Igual, New TValue(_ColsDespacho.Pedido_Id))

                If Not vDelete.Execute Then
                    _MsgError = vDelete.MSG_Error
                    Return False
                End If
            End With

            Return True

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Next SubPedido_Id for the pedido: MAX(SubPedido_Id) + 1 over its existing headers, so ids 1
    ''' and 2 give 3. An aggregate without GROUP BY always returns one row, and its NULL (no headers
    ''' yet) gives 1. A failed query also gives 1, so the two cases cannot be told apart.
    ''' </summary>
    Protected Function GetNext_Identity_Despacho() As Long

        Dim vQuery As New TQuery(_Transaccion.Conexion)

        vQuery.Selected(New TMax(New TField("A", "SubPedido_Id"), "Maximo"))
        vQuery.From(New TFrom("Inv_Despacho_Encabezado", "A", True))
        vQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_ColsDespacho.Emp_Id))
        vQuery.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_ColsDespacho.Suc_Id))
        ' The key columns come from _ColsDespacho, which must be assigned before the call.
        vQuery.Where(New TField("A", "Cedi_Id"), OperadoresFiltros.Igual, New TValue(_ColsDespacho.CEDI_Id))
        vQuery.Where(New TField("A", "Pedido_Id"), OperadoresFiltros.Igual, New TValue(_ColsDespacho.Pedido_Id))

        If vQuery.Open Then
            If IsDBNull(vQuery.Data.Rows(0)("Maximo")) Then
                Return 1
            Else
                Return vQuery.Data.Rows(0)("Maximo") + 1
            End If

        Else
            Return 1
        End If

    End Function

End Class
