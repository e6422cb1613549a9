' Moves control, delivery, order and return records between the application and a third-party
' interface, either as SQL statements on a separate interface database or as JSON POSTs to a web
' API. The first constructor looks up the branch's interface connection string and, when it
' validates, opens _Transaccion_Interfaz, which every *_SQL method runs on. The second constructor
' takes credentials whose Url and user fields drive every *_SELTAVEX method. Callers fill _Cols
' (through Cols) with tables shaped by the GenerarTabla* functions before sending, and read
' results from _Data, where _Eof and _MsgError report emptiness and failure. Each public method
' catches its own errors and turns them into a False return plus _MsgError, and most also log
' through Save_Msg.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.InterfazCedi.Models

''' <summary>
''' Relies on the inherited _Data, _Eof, _MsgError, _Transaccion and Clear for its state. Results
''' land in _Data and errors in _MsgError rather than being thrown to the caller.
''' </summary>
Public Class TCediInterfaz
    Inherits TManagerTable

#Region "DECLARACIONES"    
    ' Almacenan el url del interfaz Tercero
    Protected _Url_InterfazTercero As String
    ' Almacenan las credenciales del usuario 
    Protected _Credenciales As CredencialesOracle
    ' Almacena el tipo de publicacion de E= entrega, R=recepcion
    Protected _Tipo As String
    ' Almacena el tipo de linea
    Protected _Tipo_Linea As String
    ' Almacena el tipo de Pedido
    Protected _Tipo_Pedido As String
    ' Almacena el modo E o R
    Protected _Modo As String
    ' Almacena el Dataset donde se almacena las tablas
    Protected _Cols As DataSet
    ' Almacena la cantidad de registros que se sacara de la base de datos tercero
    Protected _Top As Integer
    ' Usuario por defecto que utilizara el interfaz tercero
    Private Const _UsuarioDefault As Integer = 3
    ' Valida sino ha habido error al conectar con el interfaz tercero
    Protected _Conexion_Valida As Boolean = False
    ' Valida que si el interfaz tercero aplica, caso contrario ejecuta la aplicacion
    Protected _Aplica_Interfaz As Boolean = False
    ''' <summary>
    ''' Set only by ValidaConexion when the connection string validates. It stays Nothing after the
    ''' credentials constructor or a failed validation, so the *_SQL methods then fail inside their
    ''' Try and return False.
    ''' </summary>
    Protected _Transaccion_Interfaz As TTransaction = Nothing
#End Region

#Region "CONSTRUCTOR DE CLASE"
    ''' <summary>
    ''' ValidaConexion reads branch parameters through the base transaction, so it runs right after
    ''' MyBase.New. Its Boolean result is discarded: callers must check Conexion_Valida and
    ''' Aplica_Interfaz. This constructor leaves _Credenciales unset, so the web API methods need
    ''' the other constructor.
    ''' </summary>
    Public Sub New(ByVal pConexion As Acceso_Generico, ByVal pEmp_Id As Integer, ByVal pCEDI_Id As Integer)
        MyBase.New(pConexion)
        ValidaConexion(pEmp_Id, pCEDI_Id)
        ' Defaults are type and mode "E", line type "N" (TipoLinea.PorDefecto) and order type "T"
        ' (TipoPedido.Terceros), with at most 100 control rows per List_Control_SQL.
        _Tipo = "E"
        _Tipo_Linea = "N"
        _Tipo_Pedido = "T"
        _Modo = "E"
        _Cols = New DataSet
        _Top = 100
    End Sub
    ''' <summary>
    ''' Used for the web API path. No parameter lookup happens, Aplica_Interfaz and Conexion_Valida
    ''' keep False, and _Transaccion_Interfaz stays Nothing, so the *_SQL methods cannot run on an
    ''' instance built this way.
    ''' </summary>
    Public Sub New(ByVal pConexion As Acceso_Generico, ByVal pCredenciales As CredencialesOracle)
        MyBase.New(pConexion)
        _Tipo = "E"
        _Tipo_Linea = "N"
        _Tipo_Pedido = "T"
        _Modo = "E"
        _Cols = New DataSet
        _Top = 100
        ' Solicitud_Web_SELTAVEX reads Url from these credentials on every request, and
        ' ObtenerJsonCuerpo fills in Tipo and, when blank, the LDCOM user before serializing them.
        _Credenciales = pCredenciales
    End Sub
#End Region

#Region "PROPERTYS PARA TIPO DE SQL ACTUAL"
    Public Property Tipo_Control() As Integer
        Get
            Return _Tipo
        End Get
        Set(ByVal value As Integer)
            _Tipo = value
        End Set
    End Property

    ''' <summary>
    ''' A value of zero or less drops the Top clause in List_Control_SQL, so every matching control
    ''' row is read.
    ''' </summary>
    Public Property Top() As Integer
        Get
            Return _Top
        End Get
        Set(ByVal value As Integer)
            _Top = value
        End Set
    End Property

    ''' <summary>
    ''' True only after ValidaConexion has validated the string and created _Transaccion_Interfaz.
    ''' </summary>
    Public ReadOnly Property Conexion_Valida() As Boolean
        Get
            Return _Conexion_Valida
        End Get

    End Property

    Public ReadOnly Property UsuarioDefault As Integer
        Get
            Return _UsuarioDefault
        End Get
    End Property

    Public ReadOnly Property Transaccion_Interfaz As WELVAVEX.AccesoDatos.TTransaction
        Get
            Return _Transaccion_Interfaz
        End Get
    End Property

    ''' <summary>
    ''' True whenever the branch has interface parameters, even if connecting failed. False when the
    ''' parameter lookup answered "NO", or after the credentials constructor.
    ''' </summary>
    Public ReadOnly Property Aplica_Interfaz As Boolean
        Get
            Return _Aplica_Interfaz
        End Get
    End Property

    ''' <summary>
    ''' Input for the Enviar_* and Insertar_* methods, which look tables up by name.
    ''' Modify_Mensaja_Error_*_SELTAVEX and Remove_Control_Entrega_SELTAVEX replace it with a new
    ''' DataSet.
    ''' </summary>
    Public Property Cols As DataSet
        Get
            Return _Cols
        End Get
        Set(value As DataSet)
            _Cols = value
        End Set
    End Property
#End Region

#Region "IMPLEMENTACION DE MAMEJADOR ABSTRACTO"
    ''' <summary>
    ''' The generic manager operations are not used by this class. Each reports False, and the work
    ''' goes through the *_SQL and *_SELTAVEX methods instead.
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
    ''' <summary>
    ''' Return Nothing on a Long function yields 0.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return Nothing
    End Function
    Protected Overrides Sub Record_Load()

    End Sub

#End Region

#Region "ESTRUCTURAS PUBLICA RELACIONADO CON VALORES PRESTABLECIDOS"
    ''' <summary>
    ''' The same two-letter code can mean different things across these structures: "CO" is
    ''' Confirmado here but Conteo in EstadoDespacho. Compare a value only against the structure it
    ''' came from.
    ''' </summary>
    Public Structure Estado
        Public Const Aplicado As String = "AP"
        Public Const Recibido As String = "RE"
        Public Const Anulado As String = "AN"
        Public Const Confirmado As String = "CO"
        Public Const Finalizado As String = "FI"
    End Structure
    Public Structure EstadoDespacho
        Public Const Picking As String = "PK"
        Public Const Conteo As String = "CO"
        Public Const Pendiente As String = "PR"
        Public Const Auditado As String = "AU"
        Public Const Aplicado As String = "AP"
        Public Const NoDespachar As String = "NO"
        Public Const Carga As String = "CA"
        Public Const Recibido As String = "RE"
        Public Const Ruta As String = "RU"
        Public Const Entregado As String = "EN"
        Public Const ProveedorDistribuye As String = "PD"
    End Structure
    ''' <summary>
    ''' "EN" here is Enviado, while in EstadoDespacho the same code is Entregado.
    ''' </summary>
    Public Structure Estado_Interfaz
        Public Const Pendiente As String = "PE"
        Public Const Enviado As String = "EN"
        Public Const NoAplica As String = "NA"
        Public Const Automatica As String = "IN"
    End Structure
    Public Structure TipoDevolucion
        Public Const Exceso As String = "DE"
        Public Const Proveedor As String = "DP"
        Public Const Cedi As String = "DC"
        Public Const Terceros As String = "DT"
    End Structure
    ''' <summary>
    ''' TipoEncabezado.Entrega, ModoEncabezado.Entrega and TipoPedido.Eos all equal "E", which is
    ''' also the constructors' default for _Tipo and _Modo.
    ''' </summary>
    Public Structure TipoEncabezado
        Public Const Entrega As String = "E"
        Public Const Pedido As String = "P"
    End Structure
    Public Structure TipoLinea
        Public Const PorDefecto As String = "N"
    End Structure
    Public Structure TipoPedido
        Public Const Terceros As String = "T"
        Public Const Eos As String = "E"
        Public Const Cega As String = "C"
    End Structure
    Public Structure ModoEncabezado
        Public Const Entrega As String = "E"
        Public Const Recepcion As String = "R"
    End Structure
    ''' <summary>
    ''' Solicitud_Web_SELTAVEX appends these paths to Credenciales.Url by plain concatenation, so
    ''' that Url needs its own trailing separator.
    ''' </summary>
    Public Structure UrlWebApi
        Public Const Insertar As String = "InterfazQualeDex/InsertaDocumento"
        Public Const Actualizar As String = "InterfazQualeDex/ActualizaDocumento"
        Public Const Listar As String = "InterfazQualeDex/ListarDocumento"
        Public Const Eliminar As String = "InterfazQualeDex/EliminaDocumento"
    End Structure
    ''' <summary>
    ''' These values select the endpoint by range in Solicitud_Web_SELTAVEX, and they are also sent
    ''' to the server as Credenciales.Tipo.
    ''' </summary>
    Public Structure UrlWebApiAcciones
        ''' <summary>
        ''' Keep the actions for each endpoint contiguous. Values 1-2 insert, 3-4 list, 5-6 update
        ''' and 7 deletes, and Solicitud_Web_SELTAVEX rejects any number outside 1-7.
        ''' </summary>
        Public Const Enviar_Control_Pedido As Integer = 1
        Public Const Enviar_Control_Devolucion As Integer = 2
        Public Const Listar_Control As Integer = 3
        Public Const Listar_Entrega As Integer = 4
        Public Const Actualizar_Control As Integer = 5
        Public Const Actualizar_Entrega As Integer = 6
        Public Const Remover_Control_Entrega As Integer = 7
    End Structure
#End Region

#Region "LOGICA DE LAS ACCIONES SQL EN LA INTERFAZ TERCERO"

    ''' <summary>
    ''' Inserts the first control row of _Cols, then every order row, on the interface connection.
    ''' The first failure stops the sequence and is rethrown so its text reaches the log and
    ''' _MsgError. Nothing is committed or rolled back here, so rows already inserted are left for
    ''' the caller's transaction handling.
    ''' </summary>
    Public Function Enviar_Control_Pedido_SQL() As Boolean
        Try
            If Not Insertar_Control() Then Throw New Exception(_MsgError)
            If Not Insertar_Pedido() Then Throw New Exception(_MsgError)
            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same sequence as Enviar_Control_Pedido_SQL, but the detail rows come from
    ''' LORLEREN_SELTAVEX_REC_DEVOLUCION.
    ''' </summary>
    Public Function Enviar_Control_Devolucion_SQL() As Boolean
        Try
            If Not Insertar_Control() Then Throw New Exception(_MsgError)
            If Not Insertar_Devolucion() Then Throw New Exception(_MsgError)
            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads up to _Top control rows of type and mode "E" that have no error message into _Data as
    ''' LORLEREN_SELTAVEX_CONTROL. Returns True even when no rows come back; Eof tells callers
    ''' whether there is anything to process.
    ''' </summary>
    Public Function List_Control_SQL() As Boolean
        Try
            Dim _Lsql As New TQuery(_Transaccion_Interfaz.Conexion)
            With _Lsql
                ' Top is glued onto the first selected field, so _Top = 100 yields "Top 100 Tipo".
                ' With _Top = 0 the clause is dropped.
                If _Top > 0 Then
                    .Selected(New TField(" Top " & _Top & " Tipo"))
                Else
                    .Selected(New TField("Tipo"))
                End If
                .Selected(New TField("Referencia1"))
                .Selected(New TField("Referencia2"))
                .Selected(New TField("Referencia3"))
                .Selected(New TField("Referencia4"))
                .Selected(New TField("Referencia5"))
                .Selected(New TField("Cantidad_Lineas"))
                .Selected(New TField("Cantidad_Items"))
                .Selected(New TField("Modo"))
                .Selected(New TField("Observacion"))
                .Selected(New TField("FechaPublicacion"))
                .From(New TFrom("LORLEREN_SELTAVEX_CONTROL", True))
                ' Rows that already carry an error message are skipped. Writing a non-empty
                ' message through Modify_Mensaja_Error_Control_SQL therefore takes a control row
                ' out of later listings.
                .Where(New TField("Mensaje_Error"), OperadoresFiltros.Igual, New TValue(String.Empty))
                .Where(New TField("Tipo"), OperadoresFiltros.Igual, New TValue("E"))
                .Where(New TField("Modo"), OperadoresFiltros.Igual, New TValue("E"))
            End With

            ' Clear() runs only when rows came back, so an empty result leaves the other tables of
            ' _Data as they were.
            If _Lsql.Open Then
                If _Lsql.RowCount > 0 Then
                    _Eof = False
                    'Limpiar DS
                    Clear()
                Else
                    _Eof = True
                    _MsgError = "No hay datos de control en la base de datos interfaz"
                End If

                ' The table is added even when empty, so callers always find
                ' LORLEREN_SELTAVEX_CONTROL in _Data with its column layout.
                _Lsql.Data.TableName = "LORLEREN_SELTAVEX_CONTROL"
                ' The previous copy is removed first because Tables.Add rejects a second table
                ' with the same name.
                If _Data.Tables.Contains("LORLEREN_SELTAVEX_CONTROL") Then _Data.Tables.Remove("LORLEREN_SELTAVEX_CONTROL")
                _Data.Tables.Add(_Lsql.Data)
                'Retornar 
                Return True
            Else
                ' On a failed query the method logs and returns False, and _Eof keeps its earlier
                ' value.
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _Lsql.MSG_Error, "List_Control")
                _MsgError = _Lsql.MSG_Error
            End If
            'Retornar 
            Return False
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message()
            'Retornar 
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the delivery lines matching pDrEntrega into _Data as LORLEREN_SELTAVEX_ENV_ENTREGA,
    ''' replacing any earlier copy. Unlike List_Control_SQL, an empty result returns False with Eof
    ''' set.
    ''' </summary>
    Public Function List_Entrega_SQL(ByVal pDrEntrega As DataRow, Optional ByVal pLimpiarDS As Boolean = True) As Boolean
        Try
            Dim _Lsql As New TQuery(_Transaccion_Interfaz.Conexion)

            With _Lsql
                .Selected(New TField("Proveedor"))
                .Selected(New TField("Numero_Entrega"))
                .Selected(New TField("ID_Farmacia"))
                .Selected(New TField("Tipo_Pedido"))
                .Selected(New TField("Numero_Solicitud"))
                .Selected(New TField("ID_Producto"))
                .Selected(New TField("Tipo_Linea"))
                .Selected(New TField("Cantidad_Solicitada"))
                .Selected(New TField("Cantidad_Entregada"))
                .Selected(New TField("Factura"))
                .Selected(New TField("Costo"))

                ' The window totals are computed over the filtered result. For Numero_Entrega 10
                ' with three lines delivering 2, 3 and 5, each of its rows gets Cantidad_Lineas 3
                ' and Cantidad_Items 10. COUNT skips null Cantidad_Entregada. The ID_Producto sums
                ' add a product across every entrega the filters let through.
                .Selected(New TField("", "COUNT(Cantidad_Entregada) over (partition by  Numero_Entrega)", "Cantidad_Lineas"))
                .Selected(New TField("", "SUM(Cantidad_Entregada) over (partition by  Numero_Entrega)", "Cantidad_Items"))
                .Selected(New TField("", "SUM(Cantidad_Solicitada) over (partition by  ID_Producto)", "Sum_Cantidad_Solicitada"))
                .Selected(New TField("", "SUM(Cantidad_Entregada) over (partition by  ID_Producto)", "Sum_Cantidad_Entregada"))

                .From(New TFrom("LORLEREN_SELTAVEX_ENV_ENTREGA", True))
                ' Each filter is added only when the row's value is not DBNull, so a row with all
                ' of them null selects the whole table. The row must still have the
                ' Numero_Entrega, ID_Farmacia and Numero_Solicitud columns, or the lookup throws
                ' and the method returns False.
                If Not IsDBNull(pDrEntrega("Numero_Entrega")) Then
                    .Where(New TField("Numero_Entrega"), OperadoresFiltros.Igual, New TValue(pDrEntrega("Numero_Entrega")))
                End If

                If Not IsDBNull(pDrEntrega("ID_Farmacia")) Then
                    .Where(New TField("ID_Farmacia"), OperadoresFiltros.Igual, New TValue(pDrEntrega("ID_Farmacia")))
                End If
                If Not IsDBNull(pDrEntrega("Numero_Solicitud")) Then
                    .Where(New TField("Numero_Solicitud"), OperadoresFiltros.Igual, New TValue(pDrEntrega("Numero_Solicitud")))
                End If

                ' Tipo_Pedido is optional in the input row's schema, so rows without that column
                ' still work.
                If pDrEntrega.Table.Columns.Contains("Tipo_Pedido") Then
                    If Not IsDBNull(pDrEntrega("Tipo_Pedido")) Then
                        .Where(New TField("Tipo_Pedido"), OperadoresFiltros.Igual, New TValue(pDrEntrega("Tipo_Pedido")))
                    End If
                End If

            End With
            If _Lsql.Open Then
                If _Lsql.RowCount > 0 Then
                    ' Passing pLimpiarDS = False keeps the other tables already in _Data alongside
                    ' this result.
                    _Eof = False
                    'Limpiar DS
                    If pLimpiarDS Then Clear()

                    _Lsql.Data.TableName = "LORLEREN_SELTAVEX_ENV_ENTREGA"
                    'Limpiamos Si ya existe 
                    If _Data.Tables.Contains("LORLEREN_SELTAVEX_ENV_ENTREGA") Then
                        _Data.Tables.Remove("LORLEREN_SELTAVEX_ENV_ENTREGA")
                        ' AcceptChanges commits the table removal in the DataSet before the new
                        ' table is added.
                        _Data.AcceptChanges()
                    End If
                    _Data.Tables.Add(_Lsql.Data)
                    'Retornar 
                    Return True
                Else
                    ' No table is added on an empty result, so an LORLEREN_SELTAVEX_ENV_ENTREGA
                    ' table from an earlier call stays in _Data.
                    _Eof = True
                    _MsgError = "No hay datos de entrega en la base de datos interfaz"
                    Return False
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _Lsql.MSG_Error, "List_Entrega")
                _MsgError = _Lsql.MSG_Error

            End If
            Return False
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' As a Sub it returns no status. On success _MsgError ends up holding the message just
    ''' written, and on failure it holds the database or exception text. A Nothing pDrControl raises
    ''' the exception handled below.
    ''' </summary>
    Public Sub Modify_Mensaja_Error_Control_SQL(ByVal pMensaje_Error As String, ByVal pDrControl As DataRow)
        Try
            If IsNothing(pDrControl) Then Throw New Exception("Error al modificar el mensaje en interfaz tercero, El registro control no existe o es nulo")
            Dim _Usql As New TUpdate(_Transaccion_Interfaz.Conexion)
            With _Usql
                .Table = "LORLEREN_SELTAVEX_CONTROL"
                .SetValue("Mensaje_Error", New TValue(pMensaje_Error))
                ' Referencia4 and Referencia5 are not part of the key, so every control row
                ' sharing Tipo and Referencia1-3 receives the message.
                .Where(New TField("Tipo"), OperadoresFiltros.Igual, New TValue(pDrControl("Tipo")))
                .Where(New TField("Referencia1"), OperadoresFiltros.Igual, New TValue(pDrControl("Referencia1")))
                .Where(New TField("Referencia2"), OperadoresFiltros.Igual, New TValue(pDrControl("Referencia2")))
                .Where(New TField("Referencia3"), OperadoresFiltros.Igual, New TValue(pDrControl("Referencia3")))

            End With

            If _Usql.Execute Then
                _MsgError = pMensaje_Error
            Else
                Throw New Exception(_Usql.MSG_Error)

            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message()
        End Try
    End Sub

    ''' <summary>
    ''' A Nothing row returns False without logging. The key is the full six-column line identity,
    ''' so only the one product line is marked. _MsgError is cleared on success.
    ''' </summary>
    Public Function Modify_Mensaja_Error_Entrega_SQL(ByVal pMensaje_Error As String, ByVal pDrEntrega As DataRow) As Boolean
        Try
            If IsNothing(pDrEntrega) Then
                _MsgError = "El Artículo no existe en la entrega"
                Return False
            End If
            Dim _Usql As New TUpdate(_Transaccion_Interfaz.Conexion)
            With _Usql
                .Table = "LORLEREN_SELTAVEX_ENV_ENTREGA"
                .SetValue("Mensaje_Error", New TValue(pMensaje_Error))
                .Where(New TField("Proveedor"), OperadoresFiltros.Igual, New TValue(pDrEntrega("Proveedor")))
                .Where(New TField("Numero_Entrega"), OperadoresFiltros.Igual, New TValue(pDrEntrega("Numero_Entrega")))
                .Where(New TField("Tipo_Pedido"), OperadoresFiltros.Igual, New TValue(pDrEntrega("Tipo_Pedido")))
                .Where(New TField("Numero_Solicitud"), OperadoresFiltros.Igual, New TValue(pDrEntrega("Numero_Solicitud")))
                .Where(New TField("ID_Producto"), OperadoresFiltros.Igual, New TValue(pDrEntrega("ID_Producto")))
                .Where(New TField("Tipo_Linea"), OperadoresFiltros.Igual, New TValue(pDrEntrega("Tipo_Linea")))
            End With

            If _Usql.Execute Then
                _Usql.Clear()
                _MsgError = ""

            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _Usql.MSG_Error, "LORLEREN_SELTAVEX_ENV_ENTREGA")
                _MsgError = _Usql.MSG_Error
                Return False
            End If
            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the delivery lines first and then the control row, both on the interface connection.
    ''' Any failure, including a failed Borrar_Entrega, ends in the catch that calls RollBack on
    ''' _Transaccion_Interfaz. Success does not commit.
    ''' </summary>
    Public Function Remove_Control_Entrega_SQL(ByVal pDrControl As DataRow) As Boolean
        Try
            If Borrar_Entrega(pDrControl) Then
                Dim _Dsql As New TDelete(_Transaccion_Interfaz.Conexion)
                With _Dsql
                    .Table = "LORLEREN_SELTAVEX_CONTROL"
                    .Where(New TField("Tipo"), OperadoresFiltros.Igual, New TValue(pDrControl("Tipo")))
                    .Where(New TField("Referencia1"), OperadoresFiltros.Igual, New TValue(pDrControl("Referencia1")))
                    .Where(New TField("Referencia2"), OperadoresFiltros.Igual, New TValue(pDrControl("Referencia2")))

                    ' Referencia3 and Referencia4 narrow the delete only when the column exists
                    ' and holds text. Otherwise every control row with that Tipo, Referencia1 and
                    ' Referencia2 is deleted.
                    If pDrControl.Table.Columns.Contains("Referencia3") Then
                        If Not IsDBNull(pDrControl("Referencia3")) AndAlso Not String.IsNullOrEmpty(pDrControl("Referencia3")) Then
                            .Where(New TField("Referencia3"), OperadoresFiltros.Igual, New TValue(pDrControl("Referencia3")))
                        End If
                    End If
                    If pDrControl.Table.Columns.Contains("Referencia4") Then
                        If Not IsDBNull(pDrControl("Referencia4")) AndAlso Not String.IsNullOrEmpty(pDrControl("Referencia4")) Then
                            .Where(New TField("Referencia4"), OperadoresFiltros.Igual, New TValue(pDrControl("Referencia4")))
                        End If
                    End If

                End With
                If _Dsql.Execute Then
                    Return True
                Else
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _Dsql.MSG_Error, "Remove")
                    Throw New Exception(_Dsql.MSG_Error)
                End If
            Else
                ' Borrar_Entrega has already set _MsgError. Rethrowing it sends the failure
                ' through the rollback below.
                Throw New Exception(_MsgError)
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message()
            If _Transaccion_Interfaz IsNot Nothing Then _Transaccion_Interfaz.RollBack()
            Return False
        End Try
    End Function

#End Region

#Region "LOGICA DE LAS ACCIONES WEB API EN LA INTERFAZ TERCERO"
    ''' <summary>
    ''' A missing table throws a NullReferenceException whose text ends up in _MsgError. Unlike the
    ''' SQL variant, the whole of _Cols goes in one request to the insert endpoint. Failures here
    ''' are not logged again beyond what Solicitud_Web_SELTAVEX logs.
    ''' </summary>
    Public Function Enviar_Control_Pedido_SELTAVEX() As Boolean
        Try
            If _Cols.Tables("LORLEREN_SELTAVEX_CONTROL").Rows.Count = 0 Then Throw New Exception("No existe registro de control")
            If _Cols.Tables("LORLEREN_SELTAVEX_REC_PEDIDO").Rows.Count = 0 Then Throw New Exception("No existe registros de pedidos")
            If Not Solicitud_Web_SELTAVEX(UrlWebApiAcciones.Enviar_Control_Pedido, _Cols) Then Throw New Exception(_MsgError)
            Return True
        Catch ex As Exception
            _MsgError = ex.Message()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same checks as the order variant, but against the return table.
    ''' </summary>
    Public Function Enviar_Control_Devolucion_SELTAVEX() As Boolean
        Try
            If _Cols.Tables("LORLEREN_SELTAVEX_CONTROL").Rows.Count = 0 Then Throw New Exception("No existe registro de control")
            If _Cols.Tables("LORLEREN_SELTAVEX_REC_DEVOLUCION").Rows.Count = 0 Then Throw New Exception("No existe registros de traslados")
            If Not Solicitud_Web_SELTAVEX(UrlWebApiAcciones.Enviar_Control_Devolucion, _Cols) Then Throw New Exception(_MsgError)
            Return True
        Catch ex As Exception
            _MsgError = ex.Message()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sends the current _Cols to the list endpoint, and the reply replaces _Data. True with _Eof
    ''' set means an empty but valid reply. False covers a failed request, a Nothing _Data, or a
    ''' reply without LORLEREN_SELTAVEX_CONTROL, whose lookup throws.
    ''' </summary>
    Public Function List_Control_SELTAVEX() As Boolean
        Try
            Dim _Dt As New DataTable
            If Not Solicitud_Web_SELTAVEX(UrlWebApiAcciones.Listar_Control, _Cols) Then Throw New Exception(_MsgError)

            If Not IsNothing(_Data) Then
                If _Data.Tables("LORLEREN_SELTAVEX_CONTROL").Rows.Count > 0 Then
                    _Eof = False
                Else
                    _Eof = True
                    _MsgError = "No hay datos de control en la base de datos interfaz"
                End If
                Return True
            End If
            Return False
        Catch ex As Exception
            _MsgError = ex.Message()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same flow as List_Control_SELTAVEX, but the reply must carry LORLEREN_SELTAVEX_ENV_ENTREGA.
    ''' </summary>
    Public Function List_Entrega_SELTAVEX() As Boolean
        Try
            Dim _Dt As New DataTable

            If Not Solicitud_Web_SELTAVEX(UrlWebApiAcciones.Listar_Entrega, _Cols) Then Throw New Exception(_MsgError)

            If Not IsNothing(_Data) Then
                If _Data.Tables("LORLEREN_SELTAVEX_ENV_ENTREGA").Rows.Count > 0 Then
                    _Eof = False
                Else
                    _Eof = True
                    _MsgError = "No hay datos de entrega en la base de datos interfaz"
                End If
                Return True
            End If
            Return False
        Catch ex As Exception
            _MsgError = ex.Message()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds a one-row control table holding the message and the Tipo/Referencia1-3 key, and posts
    ''' it as the whole of _Cols to the update endpoint. Anything _Cols held before is discarded.
    ''' </summary>
    Public Function Modify_Mensaja_Error_Control_SELTAVEX(ByVal pMensaje_Error As String, ByVal pDrControl As DataRow) As Boolean
        Try
            If IsNothing(pDrControl) Then Throw New Exception("Error al modificar el mensaje en interfaz tercero, El registro control no existe o es nulo")
            Dim _Dt As DataTable = GenerarTablaControl()
            Dim _Dr As DataRow = _Dt.NewRow
            With _Dr
                .Item("Mensaje_Error") = pMensaje_Error
                .Item("Tipo") = pDrControl("Tipo")
                .Item("Referencia1") = pDrControl("Referencia1")
                .Item("Referencia2") = pDrControl("Referencia2")
                ' Referencia3 is copied as it is, DBNull included, unlike the Remove methods,
                ' which skip blank references.
                .Item("Referencia3") = pDrControl("Referencia3")

            End With
            _Dt.Rows.Add(_Dr)
            _Cols = New DataSet
            _Cols.Tables.Add(_Dt)
            _Cols.AcceptChanges()

            If Not Solicitud_Web_SELTAVEX(UrlWebApiAcciones.Actualizar_Control, _Cols) Then Return False
            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Numero_Entrega and Numero_Solicitud are Int32 columns in the generated table. A value from
    ''' pDrEntrega that does not convert throws, and the method returns False.
    ''' </summary>
    Public Function Modify_Mensaja_Error_Entrega_SELTAVEX(ByVal pMensaje_Error As String, ByVal pDrEntrega As DataRow) As Boolean
        Try
            If IsNothing(pDrEntrega) Then Throw New Exception("Error al modificar el mensaje en interfaz tercero, El registro control no existe o es nulo")
            Dim _Dt As DataTable = GenerarTablaEntrega()
            Dim _Dr As DataRow = _Dt.NewRow
            With _Dr
                .Item("Mensaje_Error") = pMensaje_Error
                .Item("Proveedor") = pDrEntrega("Proveedor")
                .Item("Numero_Entrega") = pDrEntrega("Numero_Entrega")
                .Item("Tipo_Pedido") = pDrEntrega("Tipo_Pedido")
                .Item("Numero_Solicitud") = pDrEntrega("Numero_Solicitud")
                .Item("ID_Producto") = pDrEntrega("ID_Producto")
                .Item("Tipo_Linea") = pDrEntrega("Tipo_Linea")
            End With
            _Dt.Rows.Add(_Dr)
            _Cols = New DataSet
            _Cols.Tables.Add(_Dt)
            _Cols.AcceptChanges()

            If Not Solicitud_Web_SELTAVEX(UrlWebApiAcciones.Actualizar_Entrega, _Cols) Then Return False
            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Mirrors Remove_Control_Entrega_SQL for the web path. The control row is translated into an
    ''' entrega key (Referencia2 to Numero_Entrega, Referencia1 to ID_Farmacia, Referencia3 to
    ''' Numero_Solicitud, Referencia4 to Tipo_Pedido), and both one-row tables go to the delete
    ''' endpoint. No rollback happens here.
    ''' </summary>
    Public Function Remove_Control_Entrega_SELTAVEX(ByVal pDrControl As DataRow, Optional ByVal pTipoIntercompany As String = "") As Boolean
        Try
            Dim _Dt As DataTable = GenerarTablaEntrega()
            Dim _Dr As DataRow = _Dt.NewRow
            With _Dr
                ' Numero_Entrega is an Int32 column, so a non-numeric Referencia2 throws here and
                ' the method returns False.
                .Item("Numero_Entrega") = pDrControl("Referencia2")
                .Item("ID_Farmacia") = pDrControl("Referencia1")
                If pDrControl.Table.Columns.Contains("Referencia3") Then
                    If Not IsDBNull(pDrControl("Referencia3")) AndAlso Not String.IsNullOrEmpty(pDrControl("Referencia3")) Then
                        .Item("Numero_Solicitud") = pDrControl("Referencia3")
                    End If
                End If
                ' A non-empty pTipoIntercompany always becomes Tipo_Pedido. When it is empty,
                ' Tipo_Pedido stays DBNull unless Referencia4 has text. Either way, the control
                ' row below keeps the original Referencia4.
                If pTipoIntercompany = "" Then
                    If pDrControl.Table.Columns.Contains("Referencia4") Then
                        If Not IsDBNull(pDrControl("Referencia4")) AndAlso Not String.IsNullOrEmpty(pDrControl("Referencia4")) Then
                            .Item("Tipo_Pedido") = pDrControl("Referencia4")
                        End If
                    End If
                Else
                    .Item("Tipo_Pedido") = pTipoIntercompany
                End If
            End With
            _Dt.Rows.Add(_Dr)

            Dim _DtC As DataTable = GenerarTablaControl()
            Dim _DrC As DataRow = _DtC.NewRow
            With _DrC
                .Item("Tipo") = pDrControl("Tipo")
                .Item("Referencia1") = pDrControl("Referencia1")
                .Item("Referencia2") = pDrControl("Referencia2")
                If pDrControl.Table.Columns.Contains("Referencia3") Then
                    If Not IsDBNull(pDrControl("Referencia3")) AndAlso Not String.IsNullOrEmpty(pDrControl("Referencia3")) Then
                        .Item("Referencia3") = pDrControl("Referencia3")
                    End If
                End If
                If pDrControl.Table.Columns.Contains("Referencia4") Then
                    If Not IsDBNull(pDrControl("Referencia4")) AndAlso Not String.IsNullOrEmpty(pDrControl("Referencia4")) Then
                        .Item("Referencia4") = pDrControl("Referencia4")
                    End If
                End If
            End With
            _DtC.Rows.Add(_DrC)

            ' ObtenerJsonCuerpo picks tables by name, so the order of the two tables does not
            ' change the request.
            _Cols = New DataSet
            _Cols.Tables.Add(_DtC)
            _Cols.Tables.Add(_Dt)
            _Cols.AcceptChanges()

            If Not Solicitud_Web_SELTAVEX(UrlWebApiAcciones.Remover_Control_Entrega, _Cols) Then Return False
            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message()
            Return False
        End Try
    End Function
#End Region

#Region "FUNCIONES PUBLICAS PARA LA GENERACION DE TABLAS CON ESTRUTURAS DESIGUAL AL MANEJADOR "
    ''' <summary>
    ''' La estructura del Documento Json que se gerenera 
    ''' a partir de la importacion del las funciones que traducen el documento 
    ''' es siguiente:
    '''                        Credenciales 
    '''                            User_LDCOM
    '''                            Password_LDCOM
    '''                            User_Cedi
    '''                            Password_Cedi
    '''                            Servidor
    '''                            Type
    '''                            Tipo
    '''                        Data
    '''                            Control
    '''                            Entrega
    '''                            Pedido
    '''                            Devolucion
    '''                            Documento
    ''' </summary>
    ''' 


    ''' <summary>
    ''' Function que genera la tabla de control 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GenerarTablaControl() As DataTable
        ' Same columns that List_Control_SQL selects, plus Mensaje_Error for the update request.
        ' Cantidad_Lineas and Cantidad_Items are Int32 to match the CInt conversions in
        ' Insertar_Control.
        Dim _Dt As New DataTable("LORLEREN_SELTAVEX_CONTROL")
        With _Dt
            .Columns.Add(New DataColumn("Tipo", Type.GetType("System.String")))
            .Columns.Add(New DataColumn("Referencia1", Type.GetType("System.String")))
            .Columns.Add(New DataColumn("Referencia2", Type.GetType("System.String")))
            .Columns.Add(New DataColumn("Referencia3", Type.GetType("System.String")))
            .Columns.Add(New DataColumn("Referencia4", Type.GetType("System.String")))
            .Columns.Add(New DataColumn("Referencia5", Type.GetType("System.String")))
            .Columns.Add(New DataColumn("Cantidad_Lineas", Type.GetType("System.Int32")))
            .Columns.Add(New DataColumn("Cantidad_Items", Type.GetType("System.Int32")))
            .Columns.Add(New DataColumn("Modo", Type.GetType("System.String")))
            .Columns.Add(New DataColumn("Observacion", Type.GetType("System.String")))
            .Columns.Add(New DataColumn("FechaPublicacion", Type.GetType("System.DateTime")))
            .Columns.Add(New DataColumn("Mensaje_Error", Type.GetType("System.String")))
        End With
        Return _Dt
    End Function

    ''' <summary>
    ''' Funcion que genera la tabla de entrega 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GenerarTablaEntrega() As DataTable
        ' ID_Farmacia is String here but Int32 in the return and document tables. Factura, Costo
        ' and the window totals that List_Entrega_SQL reads have no column here.
        Dim _Dt As New DataTable("LORLEREN_SELTAVEX_ENV_ENTREGA")
        With _Dt
            .Columns.Add(New DataColumn("Proveedor", Type.GetType("System.String")))
            .Columns.Add(New DataColumn("Numero_Entrega", Type.GetType("System.Int32")))
            .Columns.Add(New DataColumn("ID_Farmacia", Type.GetType("System.String")))
            .Columns.Add(New DataColumn("Tipo_Pedido", Type.GetType("System.String")))
            .Columns.Add(New DataColumn("Numero_Solicitud", Type.GetType("System.Int32")))
            .Columns.Add(New DataColumn("ID_Producto", Type.GetType("System.String")))
            .Columns.Add(New DataColumn("Tipo_Linea", Type.GetType("System.String")))
            .Columns.Add(New DataColumn("Cantidad_Solicitada", Type.GetType("System.Int32")))
            .Columns.Add(New DataColumn("Cantidad_Entregada", Type.GetType("System.Int32")))
            .Columns.Add(New DataColumn("Mensaje_Error", Type.GetType("System.String")))
        End With
        Return _Dt
    End Function

    ''' <summary>
    ''' Funcion que genera la tabla de devolucion 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GenerarTablaDevolucion() As DataTable
        Dim _Dt As New DataTable("LORLEREN_SELTAVEX_REC_DEVOLUCION")
        With _Dt
            .Columns.Add(New DataColumn("ID_Farmacia", Type.GetType("System.Int32")))
            .Columns.Add(New DataColumn("Tipo", Type.GetType("System.String")))
            .Columns.Add(New DataColumn("Numero_Devolucion", Type.GetType("System.Int32")))
            .Columns.Add(New DataColumn("ID_Producto", Type.GetType("System.String")))
            .Columns.Add(New DataColumn("Cantidad", Type.GetType("System.Int32")))
            .Columns.Add(New DataColumn("Observacion", Type.GetType("System.String")))
        End With
        Return _Dt
    End Function

    ''' <summary>
    ''' Funcion que genera la tabla de documento 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GenerarTablaDocumento() As DataTable
        Dim _Dt As New DataTable("LORLEREN_SELTAVEX_REC_DOCUMENTO")
        With _Dt
            .Columns.Add(New DataColumn("Tipo", Type.GetType("System.String")))
            .Columns.Add(New DataColumn("Dia", Type.GetType("System.Int32")))
            .Columns.Add(New DataColumn("ID_Farmacia", Type.GetType("System.Int32")))
            .Columns.Add(New DataColumn("Factura", Type.GetType("System.String")))
            .Columns.Add(New DataColumn("ID_Proveedor", Type.GetType("System.String")))
            .Columns.Add(New DataColumn("Monto", Type.GetType("System.Double")))
            .Columns.Add(New DataColumn("Impuesto", Type.GetType("System.Double")))
            .Columns.Add(New DataColumn("Fecha", Type.GetType("System.Int32")))
            .Columns.Add(New DataColumn("Plazo", Type.GetType("System.Int32")))
            .Columns.Add(New DataColumn("Descripcion", Type.GetType("System.String")))
            .Columns.Add(New DataColumn("Moneda", Type.GetType("System.String")))
            .Columns.Add(New DataColumn("Tipo_Cambio", Type.GetType("System.Double")))
            .Columns.Add(New DataColumn("Concepto", Type.GetType("System.String")))
            .Columns.Add(New DataColumn("Comision", Type.GetType("System.Double")))
        End With
        Return _Dt
    End Function

    ''' <summary>
    ''' Funcion que genera la tabla de pedido 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GenerarTablaPedido() As DataTable
        ' Insertar_Pedido reads exactly these six columns. Numero_Solicitud and both quantities
        ' pass through CInt, so DBNull in any of them fails that row's insert.
        Dim _Dt As New DataTable("LORLEREN_SELTAVEX_REC_PEDIDO")
        With _Dt
            .Columns.Add(New DataColumn("Cliente_Sucursal", Type.GetType("System.String")))
            .Columns.Add(New DataColumn("Numero_Solicitud", Type.GetType("System.Int32")))
            .Columns.Add(New DataColumn("Codigo_Barra", Type.GetType("System.String")))
            .Columns.Add(New DataColumn("Cantidad_Bonificada", Type.GetType("System.Int32")))
            .Columns.Add(New DataColumn("Cantidad_Solicitada", Type.GetType("System.Int32")))
            .Columns.Add(New DataColumn("ID_Proveedor", Type.GetType("System.String")))
        End With
        Return _Dt
    End Function
#End Region

#Region "FUNCIONES PRIVADAS EXCLUSIVAS PARA EL TRABAJO CON EL INTERFAZ TERCERO"
    ''' <summary>
    ''' Only row 0 of the control table is inserted, and extra rows are ignored. A missing table
    ''' throws and is caught, while an empty one returns False with its own message. CInt on the two
    ''' counts means DBNull there fails the insert.
    ''' </summary>
    Private Function Insertar_Control() As Boolean
        Try
            Dim _Isql As New TInsert(_Transaccion_Interfaz.Conexion)

            If _Cols.Tables("LORLEREN_SELTAVEX_CONTROL").Rows.Count <> 0 Then
                Dim _Dr As DataRow = _Cols.Tables("LORLEREN_SELTAVEX_CONTROL").Rows(0)
                With _Isql
                    .Table = "LORLEREN_SELTAVEX_CONTROL"
                    .Into("Tipo", New TValue(_Dr("Tipo")))
                    .Into("Referencia1", New TValue(_Dr("Referencia1")))
                    .Into("Referencia2", New TValue(_Dr("Referencia2")))
                    .Into("Referencia3", New TValue(_Dr("Referencia3")))
                    .Into("Referencia4", New TValue(_Dr("Referencia4")))
                    .Into("Referencia5", New TValue(_Dr("Referencia5")))
                    .Into("Cantidad_Lineas", New TValue(CInt(_Dr("Cantidad_Lineas"))))
                    .Into("Cantidad_Items", New TValue(CInt(_Dr("Cantidad_Items"))))
                    .Into("Modo", New TValue(_Dr("Modo")))
                    .Into("Observacion", New TValue(_Dr("Observacion")))
                    .Into("FechaPublicacion", New TValue(_Dr("FechaPublicacion")))
                End With
                If _Isql.Execute Then
                Else
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _Isql.MSG_Error, "LORLEREN_SELTAVEX_CONTROL")
                    _MsgError = _Isql.MSG_Error
                    Return False
                End If
            Else
                _MsgError = "No hay tabla de control"
                Return False
            End If
            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message()
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Inserts the order rows one at a time, reusing one TInsert. The first failing row stops the
    ''' loop, and the rows inserted before it remain on the interface connection.
    ''' </summary>
    Private Function Insertar_Pedido() As Boolean
        Try
            If _Cols.Tables("LORLEREN_SELTAVEX_REC_PEDIDO").Rows.Count <> 0 Then
                Dim _Isql As New TInsert(_Transaccion_Interfaz.Conexion)
                Dim _Dr As DataRow
                Dim _i As Integer = 1
                For Each _Dr In _Cols.Tables("LORLEREN_SELTAVEX_REC_PEDIDO").Rows
                    With _Isql
                        ' Clear resets the statement so that each row is built from scratch.
                        .Clear()
                        .Table = "LORLEREN_SELTAVEX_REC_PEDIDO"
                        .Into("Cliente_Sucursal", New TValue(_Dr("Cliente_Sucursal")))
                        .Into("Numero_Solicitud", New TValue(CInt(_Dr("Numero_Solicitud"))))
                        .Into("Codigo_Barra", New TValue(_Dr("Codigo_Barra")))
                        .Into("Cantidad_Bonificada", New TValue(CInt(_Dr("Cantidad_Bonificada"))))
                        .Into("Cantidad_Solicitada", New TValue(CInt(_Dr("Cantidad_Solicitada"))))
                        .Into("ID_Proveedor", New TValue(_Dr("ID_Proveedor")))
                    End With
                    If _Isql.Execute Then
                        _i += 1
                        _MsgError = ""
                    Else
                        WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _Isql.MSG_Error, "LORLEREN_SELTAVEX_REC_PEDIDO")
                        _MsgError = _Isql.MSG_Error
                        Return False
                    End If
                Next
            Else
                _MsgError = "No hay tabla de pedido"
                Return False
            End If
            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message()
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same loop as Insertar_Pedido. ID_Farmacia, Numero_Devolucion and Cantidad go through CInt,
    ''' so DBNull or non-numeric text in any of them fails at that row.
    ''' </summary>
    Private Function Insertar_Devolucion() As Boolean
        Try
            If _Cols.Tables("LORLEREN_SELTAVEX_REC_DEVOLUCION").Rows.Count <> 0 Then
                Dim _Isql As New TInsert(_Transaccion_Interfaz.Conexion)
                Dim _Dr As DataRow
                Dim _i As Integer = 1
                For Each _Dr In _Cols.Tables("LORLEREN_SELTAVEX_REC_DEVOLUCION").Rows
                    With _Isql
                        .Clear()
                        .Table = "LORLEREN_SELTAVEX_REC_DEVOLUCION"
                        .Into("ID_Farmacia", New TValue(CInt(_Dr("ID_Farmacia"))))
                        .Into("Tipo", New TValue(_Dr("Tipo")))
                        .Into("Numero_Devolucion", New TValue(CInt(_Dr("Numero_Devolucion"))))
                        .Into("ID_Producto", New TValue(_Dr("ID_Producto")))
                        .Into("Cantidad", New TValue(CInt(_Dr("Cantidad"))))
                        .Into("Observacion", New TValue(_Dr("Observacion")))
                    End With
                    If _Isql.Execute Then
                        _i += 1
                        _MsgError = ""
                    Else
                        WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _Isql.MSG_Error, "LORLEREN_SELTAVEX_REC_DEVOLUCION")
                        _MsgError = _Isql.MSG_Error
                        Return False
                    End If
                Next
            Else
                _MsgError = "No hay tabla de devolución"
                Return False
            End If
            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message()
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Uses the same Referencia-to-column mapping as Remove_Control_Entrega_SELTAVEX. When
    ''' Referencia3 and Referencia4 are blank or absent, every line of that Numero_Entrega and
    ''' ID_Farmacia is deleted.
    ''' </summary>
    Private Function Borrar_Entrega(ByVal pDrControl As DataRow) As Boolean
        Try
            Dim _Dsql As New TDelete(_Transaccion_Interfaz.Conexion)
            With _Dsql
                .Table = "LORLEREN_SELTAVEX_ENV_ENTREGA"
                .Where(New TField("Numero_Entrega"), OperadoresFiltros.Igual, New TValue(pDrControl("Referencia2")))
                .Where(New TField("ID_Farmacia"), OperadoresFiltros.Igual, New TValue(pDrControl("Referencia1")))
                If pDrControl.Table.Columns.Contains("Referencia3") Then
                    If Not IsDBNull(pDrControl("Referencia3")) AndAlso Not String.IsNullOrEmpty(pDrControl("Referencia3")) Then
                        .Where(New TField("Numero_Solicitud"), OperadoresFiltros.Igual, New TValue(pDrControl("Referencia3")))
                    End If
                End If
                If pDrControl.Table.Columns.Contains("Referencia4") Then
                    If Not IsDBNull(pDrControl("Referencia4")) AndAlso Not String.IsNullOrEmpty(pDrControl("Referencia4")) Then
                        .Where(New TField("Tipo_Pedido"), OperadoresFiltros.Igual, New TValue(pDrControl("Referencia4")))
                    End If
                End If
            End With
            If _Dsql.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _Dsql.MSG_Error, "Borrar_Detalle")
                _MsgError = _Dsql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sets the two flags according to the outcome. An empty string (a parameter error) means the
    ''' interface applies but the connection is not valid. "NO" means the interface does not apply.
    ''' A failed validation means it applies but is not valid. Success means it applies, the
    ''' connection is valid, and _Transaccion_Interfaz is opened on the validated string.
    ''' </summary>
    Private Function ValidaConexion(ByVal pEmp_Id As Integer, ByVal pCEDI_Id As Integer) As Boolean
        Dim _Sucursal As New Welvavex.Parametros.TParametrosSucursal(_Transaccion.Conexion)
        'BUSCAR SI TIENE SUCURSAL ACTIVA LA INTERFAZ TERCERO
        Dim StrConexion As String = _Sucursal.CrearStrConexionInterfazCedi(pEmp_Id, pCEDI_Id)
        If StrConexion = String.Empty Then
            'CUANDO SUCEDE UN ERROR EN PARAMETROS 
            _MsgError = _Sucursal.MSG_Error
            _Aplica_Interfaz = True
            _Conexion_Valida = False
            Return False
        End If
        If StrConexion = "NO" Then
            _Aplica_Interfaz = False
            _Conexion_Valida = False
            Return False
        End If
        If Not _Sucursal.ValidarConexionInterfazCedi(StrConexion) Then
            ' When the parameter layer's message contains "Conexion=", a fixed message is stored
            ' instead of that text.
            If _Sucursal.MSG_Error.Contains("Conexion=") Then
                _MsgError = " No se estableció conexión con interfaz tercero."
            Else
                _MsgError = _Sucursal.MSG_Error
            End If
            _Aplica_Interfaz = True
            _Conexion_Valida = False
            Return False
        Else
            _Aplica_Interfaz = True
            _Conexion_Valida = True
            ' This is the only place _Transaccion_Interfaz is created.
            _Transaccion_Interfaz = New TTransaction(GalvoVel.InterfazCedi.ToString, StrConexion)
            Return True
        End If
    End Function

    ''' <summary>
    ''' Builds the JSON request body: the credentials with the action number in Tipo, plus each
    ''' known table from pData that exists and has rows. Returns String.Empty on failure, which
    ''' Solicitud_Web_SELTAVEX treats as an error.
    ''' </summary>
    Private Function ObtenerJsonCuerpo(pData As DataSet, pTipo As Integer) As String
        Dim _Cuerpo As String = String.Empty
        Try
            Dim _Doc As New Documento
            With _Doc
                .Credenciales = _Credenciales
            End With
            ' The action number is sent as Tipo, so the server can tell which action was requested
            ' even though actions 1-2, 3-4 and 5-6 share endpoints.
            _Doc.Credenciales.Tipo = CInt(pTipo.ToString)
            ' The built-in API user applies only when the caller gave none.
            If String.IsNullOrEmpty(_Doc.Credenciales.User_LDCOM) Then
                _Doc.Credenciales.User_LDCOM = "usuario_api"
                _Doc.Credenciales.Password_LDCOM = "PASSWORD_PLACEHOLDER"
            End If

            ' A table is attached only when present and non-empty, and only these four names are
            ' looked for. Any other table in pData, and any empty one, is left out of the body.
            If pData.Tables.Contains("LORLEREN_SELTAVEX_CONTROL") Then
                If pData.Tables("LORLEREN_SELTAVEX_CONTROL").Rows.Count > 0 Then
                    _Doc.Data.Control = pData.Tables("LORLEREN_SELTAVEX_CONTROL")
                End If
            End If

            If pData.Tables.Contains("LORLEREN_SELTAVEX_ENV_ENTREGA") Then
                If pData.Tables("LORLEREN_SELTAVEX_ENV_ENTREGA").Rows.Count > 0 Then
                    _Doc.Data.Entrega = pData.Tables("LORLEREN_SELTAVEX_ENV_ENTREGA")
                End If
            End If

            If pData.Tables.Contains("LORLEREN_SELTAVEX_REC_PEDIDO") Then
                If pData.Tables("LORLEREN_SELTAVEX_REC_PEDIDO").Rows.Count > 0 Then
                    _Doc.Data.Pedido = pData.Tables("LORLEREN_SELTAVEX_REC_PEDIDO")
                End If
            End If

            If pData.Tables.Contains("LORLEREN_SELTAVEX_REC_DEVOLUCION") Then
                If pData.Tables("LORLEREN_SELTAVEX_REC_DEVOLUCION").Rows.Count > 0 Then
                    _Doc.Data.Devolucion = pData.Tables("LORLEREN_SELTAVEX_REC_DEVOLUCION")
                End If
            End If

            ' DataTables serialize as arrays of row objects keyed by column name, and Indented
            ' only adds whitespace.
            _Cuerpo = Newtonsoft.Json.JsonConvert.SerializeObject(_Doc, Newtonsoft.Json.Formatting.Indented)
            Return _Cuerpo
        Catch ex As Exception
            ' The exception text is dropped, and only this fixed message reaches the caller.
            _MsgError = "Error al crear el cuerpo de la solicitud para el web Api"
            Return String.Empty
        End Try
    End Function

    Private Function Solicitud_Web_SELTAVEX(pAccion As Integer, pData As DataSet) As Boolean
        Try
            ' A Nothing _Credenciales, as left by the first constructor, throws here and ends in
            ' the generic catch.
            Dim _Url As String = _Credenciales.Url

            Dim _MetodId As String = pAccion.ToString
            Dim _Metodo As String = "POST"

            ' For example, Listar_Entrega = 4 falls in 3 To 4 and posts to the list path, while 0
            ' or 8 throws before any request is made.
            Select Case pAccion
                Case UrlWebApiAcciones.Enviar_Control_Pedido To UrlWebApiAcciones.Enviar_Control_Devolucion
                    _Url &= UrlWebApi.Insertar
                Case UrlWebApiAcciones.Listar_Control To UrlWebApiAcciones.Listar_Entrega
                    _Url &= UrlWebApi.Listar
                Case UrlWebApiAcciones.Actualizar_Control To UrlWebApiAcciones.Actualizar_Entrega
                    _Url &= UrlWebApi.Actualizar
                Case UrlWebApiAcciones.Remover_Control_Entrega
                    _Url &= UrlWebApi.Eliminar
                Case Else
                    Throw New Exception("Se debe definir una accion a utilizar en el Web Api")
            End Select

            ' _MetodId is the action as text, and it converts back to ObtenerJsonCuerpo's Integer
            ' parameter.
            Dim _Cuerpo As String = ObtenerJsonCuerpo(pData, _MetodId)
            If String.IsNullOrEmpty(_Cuerpo) Then Throw New Exception(_MsgError)
            ' WebRequest.Create returns an HttpWebRequest for http and https URIs. Any other
            ' scheme fails the assignment and lands in the generic catch.
            Dim _Req As System.Net.HttpWebRequest = System.Net.WebRequest.Create(New Uri(_Url))
            With _Req
                .Accept = "application/json"
                .ContentType = "application/json"
                .Method = _Metodo
            End With

            ' UTF8Encoding(False) writes no byte-order mark, so the body starts directly with the
            ' JSON.
            Dim _Codigo As New Text.UTF8Encoding(False)
            Dim _Bytes As Byte() = _Codigo.GetBytes(_Cuerpo)
            ' Closing the request stream completes the body before GetResponse sends it and waits
            ' for the reply.
            Dim _Sw As IO.Stream = _Req.GetRequestStream()
            With _Sw
                .Write(_Bytes, 0, _Bytes.Length)
                .Close()
            End With

            Dim _Respuesta As String = String.Empty
            ' GetResponse throws a WebException for an HTTP error status, and the handler below
            ' reads the error body.
            Using _Sr As IO.Stream = _Req.GetResponse.GetResponseStream()
                Dim _Sr2 As New IO.StreamReader(_Sr)
                _Respuesta = _Sr2.ReadToEnd()
            End Using

            ' DeserializeObject returns Nothing for an empty reply, and resp.Data then throws into
            ' the generic catch.
            Dim resp As DocumentoResponse = Newtonsoft.Json.JsonConvert.DeserializeObject(_Respuesta, GetType(DocumentoResponse))
            ' _Data is replaced by what the response carries, not merged into. The List_*_SELTAVEX
            ' methods then look up their table by name in it, so the reply must contain
            ' LORLEREN_SELTAVEX_CONTROL or LORLEREN_SELTAVEX_ENV_ENTREGA respectively.
            _Data = resp.Data
            _MsgError = resp.Mensaje

            ' A reply with HuboError set returns False with the server's Mensaje in _MsgError,
            ' while _Data still takes whatever Data that reply carried.
            Return Not resp.HuboError
        Catch webex As System.Net.WebException
            Dim _SrError As String = String.Empty
            If webex.Response IsNot Nothing Then
                Using _RespErr As System.Net.WebResponse = webex.Response
                    Using _SrErr As New IO.StreamReader(_RespErr.GetResponseStream())
                        _SrError = _SrErr.ReadToEnd()
                    End Using
                End Using
            End If
            If Not String.IsNullOrEmpty(_SrError) Then
                Dim respErr As DocumentoResponse = Newtonsoft.Json.JsonConvert.DeserializeObject(_SrError, GetType(DocumentoResponse))
                _MsgError = respErr.Mensaje
            Else
                _MsgError = "Hubo un problema al conectarse con el web api de interfaz tercero"
            End If
            _Data = Nothing
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _MsgError, "InterfazQualeDexWebApi")
            Return False
        Catch ex As Exception
            _Data = Nothing
            _MsgError = ex.Message()
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _MsgError, "InterfazQualeDexWebApi")
            Return False
        End Try
    End Function
#End Region
End Class
