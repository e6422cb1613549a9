' Keeps the application's general settings as name and value text pairs in the Parametro_Generales
' table and exposes them as the typed TRegParamGenerales object in Param. Load reads every row,
' resets Param to built-in defaults and then overwrites each property whose key matches a pg_
' constant. Save goes the other way inside one transaction: it deletes the rows and inserts one
' row per setting. Booleans are stored as SI or NO and the financial interface as its
' TTipoInterfaz member name, so both directions must stay paired key by key. ParametroValor and
' Lista_Parametro_Nombre return stored text directly and never touch Param, and every failure is
' logged through MENSAJES.Metodos.Save_Msg and kept in MSG_Error.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Public Class TParametrosGeneral
    ''' <summary>
    ''' Wraps the connection given to the constructor. All queries run on its Conexion, so Save's
    ''' reads, delete, inserts and procedure call share one transaction.
    ''' </summary>
    Dim _Transaccion As TTransaction
    ''' <summary>
    ''' The settings object that Load fills and Save writes out. Load changes the object already
    ''' held here rather than creating a new one, so after a Param assignment Load fills the
    ''' caller's own instance.
    ''' </summary>
    Dim _Param As TRegParamGenerales
    ''' <summary>
    ''' The text of the last failure. Load clears it when it starts, while Save,
    ''' Lista_Parametro_Nombre and ParametroValor only set it when something fails.
    ''' </summary>
    Dim _MsgError As String

    ''' <summary>
    ''' Boolean settings are written as these texts. On reading, only a value equal to
    ''' Valor_Boolean_True gives True, so "NO", an empty string or any other text reads as False.
    ''' </summary>
    Const Valor_Boolean_True As String = "SI"
    Const Valor_Boolean_False As String = "NO"

    ''' <summary>
    ''' Each constant is the Parametro_Nombre text of one row, and the string is what matters, not
    ''' the constant's name. Several differ from their property: pg_Consulta_Art is
    ''' "Tiempo_Consulta_Art" and pg_Visualiza_Dashboard is "VISUALIZACION_DASHBOARD". Renaming a
    ''' string leaves existing rows unmatched, so Load ignores them. Save deletes every row and
    ''' inserts only the keys it lists, so a stored row not in that list disappears at the next
    ''' Save.
    ''' </summary>
    Const pg_PosicionW As String = "PosicionW"
    Const pg_PosicionX As String = "PosicionX"
    Const pg_PosicionY As String = "PosicionY"
    Const pg_PosicionZ As String = "PosicionZ"
    Const pg_Nivel1_Name As String = "Nivel1_Name"
    Const pg_Nivel2_Name As String = "Nivel2_Name"
    Const pg_Nivel3_Name As String = "Nivel3_Name"
    Const pg_Nivel4_Name As String = "Nivel4_Name"
    Const pg_Factura_Tipo1 As String = "Factura_Tipo1"
    Const pg_Factura_Tipo2 As String = "Factura_Tipo2"
    Const pg_Factura_Tipo3 As String = "Factura_Tipo3"
    Const pg_Factura_Tipo4 As String = "Factura_Tipo4"
    Const pg_Factura_Tipo5 As String = "Factura_Tipo5"
    Const pg_Precio1_name As String = "Precio1_name"
    Const pg_Precio2_name As String = "Precio2_name"
    Const pg_Precio3_name As String = "Precio3_name"
    Const pg_Precio4_name As String = "Precio4_name"
    Const pg_Precio5_name As String = "Precio5_name"
    Const pg_Precio6_name As String = "Precio6_name"
    Const pg_Tiempo_Despacho As String = "Tiempo_Despacho"
    Const pg_Tiempo_EnRuta As String = "Tiempo_EnRuta"
    Const pg_Tiempo_Factura As String = "Tiempo_Factura"
    Const pg_Tiempo_Refrescar_Monitoreo_CC As String = "Tiempo_Refrescar_Monitoreo_CC"
    Const pg_Tiempo_Refrescar_Monitoreo_Suc As String = "Tiempo_Refrescar_Monitoreo_Suc"
    Const pg_Intervalo_Sinc_LocalToServer As String = "Intervalo_Sinc_LocalToServer"
    Const pg_MailServerAddress As String = "MailServerAddress"
    Const pg_MailUsername As String = "MailUsername"
    Const pg_MailTo As String = "MailTo"
    Const pg_MailPassword As String = "MailPassword"
    Const pg_MailDomain As String = "MailDomain"
    Const pg_MailRequiereSSL As String = "MailRequiereSSL"
    Const pg_MailPort As String = "MailPort"
    Const pg_Dias_Bitacora_Ingreso_Validacion As String = "Dias_Bitacora_Ingreso_Validacion"
    Const pg_Pasar_Fact_Automaticamente As String = "Pasar_Fact_Automaticamente"
    Const pg_ws_Timeout_max As String = "ws_Timeout_max"
    Const pg_ws_Timeout_med As String = "ws_Timeout_med"
    Const pg_ws_Timeout_min As String = "ws_Timeout_min"
    Const pg_Consulta_Art As String = "Tiempo_Consulta_Art"
    Const pg_Paso_Imagenes As String = "Tiempo_Paso_Imagenes"
    Const pg_Paso_Noticias As String = "Tiempo_Paso_Noticias"
    Const pg_Servidor_Catalogo As String = "Servidor_Catalogo"
    Const pg_BD_Catalogo As String = "BD_Catalogo"
    Const pg_Servidor_Contabilidad As String = "Servidor_Contabilidad"
    Const pg_BD_Contabilidad As String = "BD_Contabilidad"
    Const pg_Servidor_CXC As String = "Servidor_CXC"
    Const pg_BD_CXC As String = "BD_CXC"
    Const pg_Servidor_CXP As String = "Servidor_CXP"
    Const pg_BD_CXP As String = "BD_CXP"
    Const pg_Mantenimientos_Base_FAS As String = "Mantenimientos_Base_FAS"
    Const pg_Mantenimientos_Base_FAS_CXP As String = "Mantenimientos_Base_FAS_CXP"
    Const pg_Maximo_Decimales_Articulo_Cantidad As String = "Maximo_Decimales_Articulo_Cantidad"
    Const pg_Prefijo_Codigo_Precio As String = "Prefijo_Codigo_Precio"
    Const pg_Cantidad_Decimal_Precio As String = "Cantidad_Decimal_Precio"
    Const pg_Etiqueta_Inicio_Codigo As String = "Etiqueta_Inicio_Codigo"
    Const pg_Etiqueta_Largo_Codigo As String = "Etiqueta_Largo_Codigo"
    Const pg_Etiqueta_Inicio_Precio As String = "Etiqueta_Inicio_Precio"
    Const pg_Etiqueta_Largo_Precio As String = "Etiqueta_Largo_Precio"
    Const pg_Mostrar_Saldos_Recibos As String = "Mostrar_Saldo_Recibos"
    Const pg_Aplicar_Documentos_Automaticamente As String = "Aplicar_Documentos_Auto"
    Const pg_Afectar_Costo_Prov_Agencia As String = "Afectar_Costo_Prov_Agencia"
    Const pg_Etiqueta_Deposito As String = "Etiqueta_Deposito"
    Const pg_Etiqueta_Descuento As String = "Etiqueta_Descuento"
    Const pg_CompletarCodigoCliente As String = "Completar_Codigo_Cliente"
    Const pg_CompletarCodigoVendedor As String = "Completar_Codigo_Vendedor"
    Const pg_CompletarCodigoProveedor As String = "Completar_Codigo_Proveedor"
    Const pg_LongitudMinimaComentarios As String = "Longitud_Minima_Comentarios_Inventario"
    Const pg_UtilizaInterfazDeposito As String = "Utiliza_Interfaz_Deposito"
    Const pg_InformacionJuridicaSucursal As String = "Informacion_Juridica_Sucursal"
    Const pg_LlenarCampoIdentificacion As String = "Llenar_Campo_Identificacion"
    Const pg_Latitud_Defecto As String = "Latitud_Defecto"
    Const pg_Longitud_Defecto As String = "Longitud_Defecto"
    Const pg_Tiempo_Consultar_Agente_Web As String = "Tiempo_Consultar_Agente_Web"
    Const pg_Tiempo_Aplicar_Agente_Web As String = "Tiempo_Aplicar_Agente_Web"
    Const pg_Interfaz_Financiera As String = "Interfaz_Financiera"
    Const pg_AsientosDepositoSAPNeteados As String = "Depositos_SAP_Neteados"

    Const pg_URL_SITE_DASHBOARD As String = "URL_SITE_DASHBOARD"
    Const pg_Identificacion_Tributaria As String = "Identificacion_Tributaria"

    Const pg_Transmitir_CXC_Auto As String = "Transmitir_CXC_Auto"
    Const pg_Transmitir_CXP_Auto As String = "Transmitir_CXP_Auto"
    Const pg_Transmitir_Conta_Auto As String = "Transmitir_Conta_Auto"
    Const pg_Transmitir_Bancos_Auto As String = "Transmitir_Bancos_Auto"
    Const pg_SubNiveles_Categoria As String = "SubNivelesCategoria"
    Const pg_Ws_Timeout_ImpulsoPV As String = "Ws_Timeout_ImpulsoPV"
    Const pg_Ws_Timeout_Desconexion As String = "Ws_Timeout_Desconexion"
    Const pg_Activar_Bitacora_OnLine As String = "Activar_Bitacora_OnLine"

    Const pg_Visualiza_Dashboard As String = "VISUALIZACION_DASHBOARD"
    Const pg_HealthCheck_Activo As String = "HealthCheck_Activo"
    Const pg_HealthCheck_URL_API As String = "HealthCheck_URL_API"
    Const pg_HealthCheck_Consulta_API As String = "HealthCheck_Consulta_API"

    Const pg_Intervalo_Sinc_ServertoLocal_Prioridad_A As String = "Intervalo_Sinc_ServertoLocal_Prioridad_A"
    Const pg_Intervalo_Sinc_ServertoLocal_Prioridad_B As String = "Intervalo_Sinc_ServertoLocal_Prioridad_B"
    Const pg_Intervalo_Sinc_ServertoLocal_Prioridad_C As String = "Intervalo_Sinc_ServertoLocal_Prioridad_C"

    Const pg_Url_Api_Padron As String = "Url_Api_Padron"
    Const pg_Cliente_Padron As String = "Cliente_Padron"

    Const pg_Etq_FP_Otra As String = "Etq_FP_Otra"
    Const pg_Utiliza_Marcas_Comerciales As String = "Utiliza_Marcas_Comerciales"
    ''' <summary>
    ''' Only builds the transaction wrapper and an empty settings object. Param keeps whatever
    ''' TRegParamGenerales starts with until Load runs, because the defaults are assigned in the
    ''' private Load.
    ''' </summary>
    Public Sub New(ByVal pConexion As Acceso_Generico)
        _Transaccion = New TTransaction(pConexion)
        _Param = New TRegParamGenerales
    End Sub

    ''' <summary>
    ''' Replacing the object here changes what Save writes and what the next Load fills.
    ''' </summary>
    Public Property Param() As TRegParamGenerales
        Set(ByVal Value As TRegParamGenerales)
            _Param = Value
        End Set
        Get
            Param = _Param
        End Get
    End Property

    ''' <summary>
    ''' Read it after a False or Nothing result to get the reason.
    ''' </summary>
    Public ReadOnly Property MSG_Error() As String
        Get
            MSG_Error = _MsgError
        End Get
    End Property

    ''' <summary>
    ''' Returns True when the table was read and every row was applied. On a failed query or a row
    ''' that cannot be applied it returns False with the reason in MSG_Error. In the second case
    ''' Param already holds the defaults plus the rows applied before the failing one.
    ''' </summary>
    Public Function Load() As Boolean
        Try
            ' Cleared first because the private Load reports failure only through this field, and
            ' the check below reads it.
            _MsgError = ""
            Dim Q1 As New TQuery(_Transaccion.Conexion)

            Q1.Selected(New TField("A", "Parametro_Nombre"))
            Q1.Selected(New TField("A", "Parametro_Valor"))
            ' Has no filter, so every stored setting comes back and the private Load sorts them
            ' out by name.
            Q1.From(New TFrom("Parametro_Generales", "A", True))

            If Q1.Open Then

                ' The private Load catches its own exceptions and leaves the text in _MsgError.
                Load(Q1.Data)

                ' Turns the silent failure of the private Load into an exception, so it follows
                ' the same logging and False path as any other error.
                If _MsgError <> "" Then
                    Throw New Exception(_MsgError)
                End If

                Load = True
            Else
                ' A failed Open raises nothing; the query object keeps the text in MSG_Error,
                ' which is logged and copied here.
                MENSAJES.Metodos.Save_Msg(Me, Q1.MSG_Error, "Load")
                _MsgError = Q1.MSG_Error
                Load = False
            End If
        Catch ex As Exception
            ' Logs with the exception's Source, while the branch above logs with the method name.
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Load = False
        End Try
    End Function

    ''' <summary>
    ''' Rewrites the whole table from Param in one transaction and returns True after the commit.
    ''' Any failed read, delete, insert or procedure call throws, is logged, rolls back and returns
    ''' False. A rollback restores the rows as they were, so a failed Save never leaves the table
    ''' half written.
    ''' </summary>
    Public Function Save() As Boolean
        Try
            ' The transaction starts before the two reads, so they see the same data that the
            ' delete below removes.
            _Transaccion.BeginTransaction()
            Dim Q1 As New TQuery(_Transaccion.Conexion)
            Dim I1 As New TInsert(_Transaccion.Conexion)
            Dim Del1 As New TDelete(_Transaccion.Conexion)
            Dim cambiarInterfaz As New TStoreProcedure(_Transaccion.Conexion)
            Dim interfazDb As String = ""
            Dim mailPassword As String = ""

            ' Reads the stored financial interface before the delete. It is needed at the end to
            ' decide whether PROCESO_Definicion_Datos must run, and after the delete the old value
            ' is gone.
            Q1.Selected(New TField("Parametro_Valor"))
            Q1.From(New TFrom("Parametro_Generales", True))
            Q1.Where(New TField("Parametro_Nombre"), OperadoresFiltros.Igual, New TValue(pg_Interfaz_Financiera))
            If Q1.Open Then
                If Q1.RowCount > 0 Then
                    ' Takes the first row. With no row, interfazDb stays "", which never equals a
                    ' TTipoInterfaz name, so the procedure below runs.
                    interfazDb = Q1.Data.Rows(0)("Parametro_Valor")
                End If
            Else
                Throw New Exception(Q1.MSG_Error)
            End If

            ' Clear resets the same query object so it can be reused for the second lookup.
            Q1.Clear()
            Q1.Selected(New TField("Parametro_Valor"))
            Q1.From(New TFrom("Parametro_Generales", True))
            ' The stored mail password is kept before the delete so that an empty password in
            ' Param does not wipe it.
            Q1.Where(New TField("Parametro_Nombre"), OperadoresFiltros.Igual, New TValue(pg_MailPassword))
            If Q1.Open Then
                If Q1.RowCount > 0 Then
                    mailPassword = Q1.Data.Rows(0)("Parametro_Valor")
                End If
            Else
                Throw New Exception(Q1.MSG_Error)
            End If
            ' Del1 gets only the table name and no filter, and every setting is inserted again
            ' afterwards, so the table ends up holding only what the calls below write.
            Del1.Table = "Parametro_Generales"
            If Not Del1.Execute Then
                Throw New Exception(Del1.MSG_Error)
            End If

            ' Each call inserts one row and throws on failure. That exception skips the remaining
            ' inserts and reaches the Catch, whose rollback brings the deleted rows back. Values
            ' go in as text, so numeric properties are converted to String on the way.
            Save(I1, pg_PosicionX, _Param.PosicionX)
            Save(I1, pg_PosicionY, _Param.PosicionY)
            Save(I1, pg_PosicionZ, _Param.PosicionZ)
            Save(I1, pg_Nivel1_Name, _Param.Nivel1_Name)
            Save(I1, pg_Nivel2_Name, _Param.Nivel2_Name)
            Save(I1, pg_Nivel3_Name, _Param.Nivel3_Name)
            Save(I1, pg_Nivel4_Name, _Param.Nivel4_Name)
            Save(I1, pg_Factura_Tipo1, _Param.Factura_Tipo1)
            Save(I1, pg_Factura_Tipo2, _Param.Factura_Tipo2)
            Save(I1, pg_Factura_Tipo3, _Param.Factura_Tipo3)
            Save(I1, pg_Factura_Tipo4, _Param.Factura_Tipo4)
            Save(I1, pg_Factura_Tipo5, _Param.Factura_Tipo5)
            Save(I1, pg_Precio1_name, _Param.Precio1_name)
            Save(I1, pg_Precio2_name, _Param.Precio2_name)
            Save(I1, pg_Precio3_name, _Param.Precio3_name)
            Save(I1, pg_Precio4_name, _Param.Precio4_name)
            Save(I1, pg_Precio5_name, _Param.Precio5_name)
            Save(I1, pg_Precio6_name, _Param.Precio6_name)
            Save(I1, pg_Tiempo_Despacho, _Param.Tiempo_Despacho)
            Save(I1, pg_Tiempo_EnRuta, _Param.Tiempo_EnRuta)
            Save(I1, pg_Tiempo_Factura, _Param.Tiempo_Factura)
            Save(I1, pg_Tiempo_Refrescar_Monitoreo_CC, _Param.Tiempo_Refrescar_Monitoreo_CC)
            Save(I1, pg_Tiempo_Refrescar_Monitoreo_Suc, _Param.Tiempo_Refrescar_Monitoreo_Suc)

            ' Esta correcion del if es para que compare los dos, y no evalue 2 condiciones 
            ' independientes si no como una condicion, los cuales el usuario en ambos casos esta 
            ' enviando vacio los campos de usr y passw
            Save(I1, pg_MailServerAddress, _Param.MailServerAddress)
            Save(I1, pg_MailDomain, _Param.MailDomain)
            Save(I1, pg_MailUsername, _Param.MailUsername)
            Save(I1, pg_MailTo, _Param.MailTo)

            ' Keeps the stored password only when the incoming one is empty and a stored one
            ' exists. For example, Param holds "" and the table held a value: the old value is
            ' written back. Param holds "" and the table held "": "" is written. Param holds any
            ' non-empty text: that text replaces the stored one.
            If Param.MailPassword.ToString = "" And Not mailPassword = "" Then
                Save(I1, pg_MailPassword, mailPassword)
            Else
                Save(I1, pg_MailPassword, _Param.MailPassword)
            End If

            Save(I1, pg_Intervalo_Sinc_LocalToServer, _Param.Intervalo_Sinc_LocalToServer)
            Save(I1, pg_Dias_Bitacora_Ingreso_Validacion, _Param.Dias_Bitacora_Ingreso_Validacion)
            Save(I1, pg_Pasar_Fact_Automaticamente, _Param.Pasar_Fact_Automaticamente)
            Save(I1, pg_ws_Timeout_max, _Param.WS_Timeout_max)
            Save(I1, pg_ws_Timeout_med, _Param.WS_Timeout_med)
            Save(I1, pg_ws_Timeout_min, _Param.WS_Timeout_min)
            Save(I1, pg_Consulta_Art, _Param.Tiempo_Consulta_Art)
            Save(I1, pg_Paso_Imagenes, _Param.Tiempo_Paso_Imagenes)
            Save(I1, pg_Paso_Noticias, _Param.Tiempo_Paso_Noticias)
            ' IIf maps the Boolean onto SI or NO, the only texts the private Load understands for
            ' this key. Every other IIf call in this list does the same.
            Save(I1, pg_MailRequiereSSL, IIf(_Param.MailRequiereSSL, Valor_Boolean_True, Valor_Boolean_False))
            Save(I1, pg_MailPort, _Param.MailPort)
            Save(I1, pg_Servidor_Catalogo, _Param.Servidor_Catalogo)
            Save(I1, pg_BD_Catalogo, _Param.BD_Catalogo)

            Save(I1, pg_Servidor_Contabilidad, _Param.Servidor_Contabilidad)
            Save(I1, pg_BD_Contabilidad, _Param.BD_Contabilidad)

            Save(I1, pg_Servidor_CXC, _Param.Servidor_CXC)
            Save(I1, pg_BD_CXC, _Param.BD_CXC)

            Save(I1, pg_Servidor_CXP, _Param.Servidor_CXP)
            Save(I1, pg_BD_CXP, _Param.BD_CXP)

            Save(I1, pg_Mantenimientos_Base_FAS, IIf(_Param.Mantenimientos_Basicos_FAS, Valor_Boolean_True, Valor_Boolean_False))
            Save(I1, pg_Mantenimientos_Base_FAS_CXP, IIf(_Param.Mantenimientos_Basicos_FAS_CXP, Valor_Boolean_True, Valor_Boolean_False))
            Save(I1, pg_Maximo_Decimales_Articulo_Cantidad, _Param.Maximo_Decimales_Articulo_Cantidad)
            Save(I1, pg_Prefijo_Codigo_Precio, _Param.Prefijo_Codigo_Precio)
            Save(I1, pg_Cantidad_Decimal_Precio, _Param.Cantidad_Decimal_Precio)
            Save(I1, pg_Etiqueta_Inicio_Codigo, _Param.Etiqueta_Inicio_Codigo)
            Save(I1, pg_Etiqueta_Largo_Codigo, _Param.Etiqueta_Largo_Codigo)
            Save(I1, pg_Etiqueta_Inicio_Precio, _Param.Etiqueta_Inicio_Precio)
            Save(I1, pg_Etiqueta_Largo_Precio, _Param.Etiqueta_Largo_Precio)
            Save(I1, pg_Mostrar_Saldos_Recibos, IIf(_Param.Mostrar_Saldo_Recibo, Valor_Boolean_True, Valor_Boolean_False))
            Save(I1, pg_Aplicar_Documentos_Automaticamente, IIf(_Param.Aplicar_Documentos_Automaticamente, Valor_Boolean_True, Valor_Boolean_False))
            Save(I1, pg_Afectar_Costo_Prov_Agencia, IIf(_Param.Afectar_Costo_Prov_Agencia, Valor_Boolean_True, Valor_Boolean_False))
            Save(I1, pg_Etiqueta_Deposito, Param.Etiqueta_Deposito)
            Save(I1, pg_Etiqueta_Descuento, Param.Etiqueta_Descuento)
            Save(I1, pg_CompletarCodigoCliente, IIf(Param.Completar_Cliente, Valor_Boolean_True, Valor_Boolean_False))
            Save(I1, pg_CompletarCodigoVendedor, IIf(Param.Completar_Vendedor, Valor_Boolean_True, Valor_Boolean_False))
            Save(I1, pg_CompletarCodigoProveedor, IIf(Param.Completar_Proveedor, Valor_Boolean_True, Valor_Boolean_False))
            Save(I1, pg_LongitudMinimaComentarios, Param.LongitudMinimaComentarios)
            Save(I1, pg_UtilizaInterfazDeposito, IIf(Param.Utiliza_InterfazDepositos, Valor_Boolean_True, Valor_Boolean_False))
            Save(I1, pg_InformacionJuridicaSucursal, IIf(Param.InformacionJuridicaSucursal, Valor_Boolean_True, Valor_Boolean_False))
            Save(I1, pg_Latitud_Defecto, Param.Latitud_Defecto)
            Save(I1, pg_Longitud_Defecto, Param.Longitud_Defecto)
            Save(I1, pg_Tiempo_Consultar_Agente_Web, _Param.Tiempo_Consultar_Agente_Web)
            Save(I1, pg_Tiempo_Aplicar_Agente_Web, _Param.Tiempo_Aplicar_Agente_Web)
            Save(I1, pg_LlenarCampoIdentificacion, IIf(Param.Llenar_Campo_Identificacion, Valor_Boolean_True, Valor_Boolean_False))
            ' Stores the enum member name, for example "SAP_DI", which the private Load turns back
            ' into the member by name.
            Save(I1, pg_Interfaz_Financiera, Param.Interfaz_Financiera.ToString)
            Save(I1, pg_AsientosDepositoSAPNeteados, IIf(Param.DepositosNeteadosSAP, Valor_Boolean_True, Valor_Boolean_False))
            Save(I1, pg_URL_SITE_DASHBOARD, _Param.URL_SITE_DASHBOARD)
            Save(I1, pg_Identificacion_Tributaria, _Param.Identificacion_Tributaria)
            Save(I1, pg_Transmitir_CXC_Auto, IIf(Param.Transmitir_CXC_Auto, Valor_Boolean_True, Valor_Boolean_False))
            Save(I1, pg_Transmitir_CXP_Auto, IIf(Param.Transmitir_CXP_Auto, Valor_Boolean_True, Valor_Boolean_False))
            Save(I1, pg_Transmitir_Bancos_Auto, IIf(Param.Transmitir_Bancos_Auto, Valor_Boolean_True, Valor_Boolean_False))
            Save(I1, pg_Transmitir_Conta_Auto, IIf(Param.Transmitir_Conta_Auto, Valor_Boolean_True, Valor_Boolean_False))
            Save(I1, pg_SubNiveles_Categoria, Param.SubNivelesCategoria)
            Save(I1, pg_Activar_Bitacora_OnLine, IIf(Param.Activar_Bitacora_OnLine, Valor_Boolean_True, Valor_Boolean_False))
            Save(I1, pg_Utiliza_Marcas_Comerciales, IIf(Param.Utiliza_Marcas_Comerciales, Valor_Boolean_True, Valor_Boolean_False))
            Save(I1, pg_Ws_Timeout_Desconexion, Param.WS_Timeout_Desconexion)
            Save(I1, pg_Ws_Timeout_ImpulsoPV, Param.WS_Timeout_ImpulsoPV)
            Save(I1, pg_Visualiza_Dashboard, Param.VisualizaDashboard)
            Save(I1, pg_HealthCheck_Activo, IIf(Param.HealthCheck_Activo, Valor_Boolean_True, Valor_Boolean_False))
            Save(I1, pg_HealthCheck_URL_API, Param.HealthCheck_URL_API)
            Save(I1, pg_HealthCheck_Consulta_API, Param.HealthCheck_Consulta_API)
            Save(I1, pg_Intervalo_Sinc_ServertoLocal_Prioridad_A, _Param.Intervalo_Sinc_ServertoLocal_Prioridad_A)
            Save(I1, pg_Intervalo_Sinc_ServertoLocal_Prioridad_B, _Param.Intervalo_Sinc_ServertoLocal_Prioridad_B)
            Save(I1, pg_Intervalo_Sinc_ServertoLocal_Prioridad_C, _Param.Intervalo_Sinc_ServertoLocal_Prioridad_C)
            Save(I1, pg_Url_Api_Padron, _Param.Url_Api_Padron)
            Save(I1, pg_Cliente_Padron, _Param.Cliente_Padron)

            Save(I1, pg_Etq_FP_Otra, _Param.Etq_FP_Otra)

            ' Compares member names as text. For example, stored "Ninguna" and a new SAP_DI
            ' differ, so the procedure runs; saving with an unchanged interface skips it.
            If interfazDb <> Param.Interfaz_Financiera.ToString Then
                cambiarInterfaz.Clear()
                cambiarInterfaz.ResultData = False
                ' Runs inside the same transaction after all inserts, so it sees the new settings.
                ' If it fails, the Catch rolls back the settings too.
                cambiarInterfaz.SpName = "PROCESO_Definicion_Datos"
                If Not cambiarInterfaz.Execute Then
                    Throw New Exception(cambiarInterfaz.MSG_Error)
                End If
            End If

            ' Reached only when every step above succeeded; any earlier exception jumps to the
            ' Catch instead.
            _Transaccion.Commit()
            Save = True
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            ' Rolls back the delete and every insert done so far.
            _Transaccion.RollBack()
            Save = False
        End Try

    End Function
    ''' <summary>
    ''' Returns the rows whose Parametro_Nombre falls in the set built from the argument. Nothing
    ''' means the query failed or threw, with the reason in MSG_Error, so callers must test for
    ''' Nothing before using the result.
    ''' </summary>
    Public Function Lista_Parametro_Nombre(ByVal pParametro_Nombre As String) As DataTable
        Try
            Dim Q1 As New TQuery(_Transaccion.Conexion)

            Q1.Selected(New TField("A", "Parametro_Nombre"))
            Q1.Selected(New TField("A", "Parametro_Valor"))
            Q1.From(New TFrom("Parametro_Generales", "A", True))
            ' The filter uses the En (SQL in) operator with a TConjunto built from the argument.
            Q1.Where(New TField("A", "Parametro_Nombre"), OperadoresFiltros.En, New TConjunto(pParametro_Nombre))

            ' The table is returned as raw text, with no default values and no SI or NO
            ' conversion.
            If Q1.Open Then
                Lista_Parametro_Nombre = Q1.Data
            Else
                MENSAJES.Metodos.Save_Msg(Me, Q1.MSG_Error, "Lista_Parametro_Nombre")
                _MsgError = Q1.MSG_Error
                ' Unlike Load, this method does not clear _MsgError first, so a successful call
                ' leaves any earlier message in place.
                Lista_Parametro_Nombre = Nothing
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Lista_Parametro_Nombre = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reuses one TInsert for every setting. Clear drops the previous table and column values
    ''' before this row is built. The thrown message starts with the key name, for example "MailPort
    ''' " followed by the insert's error, so the failing setting can be seen in the log.
    ''' </summary>
    Private Sub Save(ByVal pInsert As TInsert, ByVal pCampo As String, ByVal pValor As String)

        ' Without Clear, the columns of the previous setting would still be set on the insert.
        pInsert.Clear()
        pInsert.Table = "Parametro_Generales"
        pInsert.Into("Parametro_Nombre", New TValue(pCampo))
        pInsert.Into("Parametro_Valor", New TValue(pValor))
        If Not pInsert.Execute Then
            Throw New Exception(pCampo & " " & pInsert.MSG_Error)
        End If
    End Sub
    ''' <summary>
    ''' Applies the query result to _Param in two passes: every property first gets a default, then
    ''' each row with a known name overwrites its property. A missing row keeps the default. A
    ''' duplicated name keeps the value of the later row, and a name that matches no Case is
    ''' ignored. An exception, such as a value that cannot be converted to its property's type,
    ''' stops the loop and is reported only through _MsgError.
    ''' </summary>
    Private Sub Load(ByVal pData As DataTable)
        Try

            ' With and explicit _Param refer to the same object, so both forms below write the
            ' same instance.
            With _Param
                ' The position defaults are the key texts themselves, for example "PosicionX", not
                ' values taken from the table.
                .PosicionX = pg_PosicionX
                .PosicionY = pg_PosicionY
                .PosicionZ = pg_PosicionZ
                ' These default labels are used only when the table lacks the matching row.
                .Nivel1_Name = "Provincia"
                .Nivel2_Name = "Canton"
                .Nivel3_Name = "Distrito"
                .Nivel4_Name = "Barrio"
                .Factura_Tipo1 = "Ticket de contado"
                .Factura_Tipo2 = "Ticket de apartado"
                .Factura_Tipo3 = "Ticket de devolución"
                .Factura_Tipo4 = "Ticket de crédito"
                .Factura_Tipo5 = "Nota Credito FCA"

                .Precio1_name = "Precio 1"
                .Precio2_name = "Precio 2"
                .Precio3_name = "Precio 3"
                .Precio4_name = "Precio 4"
                .Precio5_name = "Precio 5"
                .Precio6_name = "Precio 6"
                .Tiempo_Despacho = 10
                .Tiempo_EnRuta = 30
                .Tiempo_Factura = 15
                .Tiempo_Refrescar_Monitoreo_CC = 300
                .Tiempo_Refrescar_Monitoreo_Suc = 300
                .Tiempo_Paso_Imagenes = 1
                .Tiempo_Paso_Noticias = 5
                .Tiempo_Consulta_Art = 30
                .MailDomain = ""
                .MailPassword = ""
                .MailServerAddress = ""
                .MailUsername = ""
                .MailTo = ""
                .MailRequiereSSL = False
                .MailPort = 0
                .Intervalo_Sinc_LocalToServer = 5
                .Intervalo_Sinc_ServerToLocal = 10
                .Dias_Bitacora_Ingreso_Validacion = 30
                ' These are only the fallbacks used when the table has no row for the key. They
                ' are overwritten as soon as a row with the key is found.
                .WS_Timeout_max = 300000
                .WS_Timeout_med = 60000
                .WS_Timeout_min = 10000
                .Servidor_Catalogo = ""
                .BD_Catalogo = ""
                .Servidor_Contabilidad = ""
                .BD_Contabilidad = ""
                .Servidor_CXC = ""
                .BD_CXC = ""
                .Servidor_CXP = ""
                .BD_CXP = ""
                .Mantenimientos_Basicos_FAS = False
                .Mantenimientos_Basicos_FAS_CXP = False
                .Maximo_Decimales_Articulo_Cantidad = 3
                .Prefijo_Codigo_Precio = ""
                .Cantidad_Decimal_Precio = 0
                .Etiqueta_Inicio_Codigo = 0
                .Etiqueta_Largo_Codigo = 0
                .Etiqueta_Inicio_Precio = 0
                .Etiqueta_Largo_Precio = 0
                .Mostrar_Saldo_Recibo = True
                .Aplicar_Documentos_Automaticamente = False
                .Afectar_Costo_Prov_Agencia = False
                .Etiqueta_Deposito = "Deposito"
                .Etiqueta_Descuento = "Descuento"
                .Completar_Cliente = False
                .Completar_Vendedor = False
                .Completar_Proveedor = False
                .LongitudMinimaComentarios = 0
                .Utiliza_InterfazDepositos = False
                .InformacionJuridicaSucursal = False
                .Latitud_Defecto = 0
                .Longitud_Defecto = 0
                .Llenar_Campo_Identificacion = False
                ' A table without the interface row gives Ninguna, and the next Save then stores
                ' "Ninguna".
                .Interfaz_Financiera = TTipoInterfaz.Ninguna

                .DepositosNeteadosSAP = False
                .URL_SITE_DASHBOARD = ""
                .Identificacion_Tributaria = "Cédula Jurídica"

                .Transmitir_CXC_Auto = False
                .Transmitir_CXP_Auto = False
                .Transmitir_Conta_Auto = False
                .Transmitir_Bancos_Auto = False
                .SubNivelesCategoria = 2
                .Activar_Bitacora_OnLine = False
                .WS_Timeout_ImpulsoPV = 1
                .HealthCheck_Activo = False
                .HealthCheck_URL_API = ""
                .HealthCheck_Consulta_API = 0

                .Intervalo_Sinc_ServertoLocal_Prioridad_A = 2
                .Intervalo_Sinc_ServertoLocal_Prioridad_B = 4
                .Intervalo_Sinc_ServertoLocal_Prioridad_C = 8

                .Url_Api_Padron = ""
                .Cliente_Padron = ""

                .Etq_FP_Otra = "Otra"

                ' With zero rows the loop is skipped and _Param keeps only the defaults above, and
                ' Load still returns True.
                If pData.Rows.Count > 0 Then
                    Dim R As DataRow
                    For Each R In pData.Rows
                        ' Matches the row's Parametro_Nombre against the key texts, not the
                        ' constant names.
                        Select Case R("Parametro_Nombre")
                            Case pg_PosicionX
                                ' Values are assigned without explicit conversion, so the
                                ' property's type decides how the text is read.
                                _Param.PosicionX = R("Parametro_Valor")
                            Case pg_PosicionY
                                _Param.PosicionY = R("Parametro_Valor")
                            Case pg_PosicionZ
                                _Param.PosicionZ = R("Parametro_Valor")
                            Case pg_Nivel1_Name
                                _Param.Nivel1_Name = R("Parametro_Valor")
                            Case pg_Nivel2_Name
                                _Param.Nivel2_Name = R("Parametro_Valor")
                            Case pg_Nivel3_Name
                                _Param.Nivel3_Name = R("Parametro_Valor")
                            Case pg_Nivel4_Name
                                _Param.Nivel4_Name = R("Parametro_Valor")
                            Case pg_Factura_Tipo1
                                _Param.Factura_Tipo1 = R("Parametro_Valor")
                            Case pg_Factura_Tipo2
                                _Param.Factura_Tipo2 = R("Parametro_Valor")
                            Case pg_Factura_Tipo3
                                _Param.Factura_Tipo3 = R("Parametro_Valor")
                            Case pg_Factura_Tipo4
                                _Param.Factura_Tipo4 = R("Parametro_Valor")
                            Case pg_Factura_Tipo5
                                _Param.Factura_Tipo5 = R("Parametro_Valor")
                            Case pg_Precio1_name
                                _Param.Precio1_name = R("Parametro_Valor")
                            Case pg_Precio2_name
                                _Param.Precio2_name = R("Parametro_Valor")
                            Case pg_Precio3_name
                                _Param.Precio3_name = R("Parametro_Valor")
                            Case pg_Precio4_name
                                _Param.Precio4_name = R("Parametro_Valor")
                            Case pg_Precio5_name
                                _Param.Precio5_name = R("Parametro_Valor")
                            Case pg_Precio6_name
                                _Param.Precio6_name = R("Parametro_Valor")
                            Case pg_Tiempo_Despacho
                                _Param.Tiempo_Despacho = R("Parametro_Valor")
                            Case pg_Tiempo_EnRuta
                                _Param.Tiempo_EnRuta = R("Parametro_Valor")
                            Case pg_Tiempo_Factura
                                _Param.Tiempo_Factura = R("Parametro_Valor")
                            Case pg_Tiempo_Refrescar_Monitoreo_CC
                                _Param.Tiempo_Refrescar_Monitoreo_CC = R("Parametro_Valor")
                            Case pg_Tiempo_Refrescar_Monitoreo_Suc
                                _Param.Tiempo_Refrescar_Monitoreo_Suc = R("Parametro_Valor")
                            Case pg_MailServerAddress
                                _Param.MailServerAddress = R("Parametro_Valor")
                            Case pg_MailUsername
                                _Param.MailUsername = R("Parametro_Valor")
                            Case pg_MailTo
                                _Param.MailTo = R("Parametro_Valor")
                            Case pg_MailPassword
                                _Param.MailPassword = R("Parametro_Valor")
                            Case pg_MailDomain
                                _Param.MailDomain = R("Parametro_Valor")
                            Case pg_Intervalo_Sinc_LocalToServer
                                _Param.Intervalo_Sinc_LocalToServer = R("Parametro_Valor")
                            Case pg_Dias_Bitacora_Ingreso_Validacion
                                _Param.Dias_Bitacora_Ingreso_Validacion = R("Parametro_Valor")
                            Case pg_Pasar_Fact_Automaticamente
                                _Param.Pasar_Fact_Automaticamente = R("Parametro_Valor")
                            Case pg_ws_Timeout_max
                                _Param.WS_Timeout_max = R("Parametro_Valor")
                            Case pg_ws_Timeout_med
                                _Param.WS_Timeout_med = R("Parametro_Valor")
                            Case pg_ws_Timeout_min
                                _Param.WS_Timeout_min = R("Parametro_Valor")
                            Case pg_Consulta_Art
                                _Param.Tiempo_Consulta_Art = R("Parametro_Valor")
                            Case pg_Paso_Imagenes
                                _Param.Tiempo_Paso_Imagenes = R("Parametro_Valor")
                            Case pg_Paso_Noticias
                                _Param.Tiempo_Paso_Noticias = R("Parametro_Valor")
                            Case pg_MailRequiereSSL
                                ' Only exact "SI" becomes True, matching the SI or NO text that
                                ' Save writes for this key.
                                _Param.MailRequiereSSL = IIf(R("Parametro_Valor") = Valor_Boolean_True, True, False)
                            Case pg_MailPort
                                _Param.MailPort = R("Parametro_Valor")
                            Case pg_Servidor_Catalogo
                                _Param.Servidor_Catalogo = R("Parametro_Valor")
                            Case pg_BD_Catalogo
                                _Param.BD_Catalogo = R("Parametro_Valor")
                            Case pg_Servidor_Contabilidad
                                _Param.Servidor_Contabilidad = R("Parametro_Valor")
                            Case pg_BD_Contabilidad
                                _Param.BD_Contabilidad = R("Parametro_Valor")
                            Case pg_Servidor_CXC
                                _Param.Servidor_CXC = R("Parametro_Valor")
                            Case pg_BD_CXC
                                _Param.BD_CXC = R("Parametro_Valor")
                            Case pg_Servidor_CXP
                                _Param.Servidor_CXP = R("Parametro_Valor")
                            Case pg_BD_CXP
                                _Param.BD_CXP = R("Parametro_Valor")
                            Case pg_Prefijo_Codigo_Precio
                                _Param.Prefijo_Codigo_Precio = R("Parametro_Valor")
                            Case pg_Cantidad_Decimal_Precio
                                _Param.Cantidad_Decimal_Precio = R("Parametro_Valor")
                            Case pg_Mantenimientos_Base_FAS
                                _Param.Mantenimientos_Basicos_FAS = IIf(R("Parametro_Valor") = Valor_Boolean_True, True, False)
                            Case pg_Mantenimientos_Base_FAS_CXP
                                _Param.Mantenimientos_Basicos_FAS_CXP = IIf(R("Parametro_Valor") = Valor_Boolean_True, True, False)
                            Case pg_Maximo_Decimales_Articulo_Cantidad
                                _Param.Maximo_Decimales_Articulo_Cantidad = R("Parametro_Valor")
                            Case pg_Etiqueta_Inicio_Codigo
                                _Param.Etiqueta_Inicio_Codigo = R("Parametro_Valor")
                            Case pg_Etiqueta_Largo_Codigo
                                _Param.Etiqueta_Largo_Codigo = R("Parametro_Valor")
                            Case pg_Etiqueta_Inicio_Precio
                                _Param.Etiqueta_Inicio_Precio = R("Parametro_Valor")
                            Case pg_Etiqueta_Largo_Precio
                                _Param.Etiqueta_Largo_Precio = R("Parametro_Valor")
                            Case pg_Mostrar_Saldos_Recibos
                                _Param.Mostrar_Saldo_Recibo = IIf(R("Parametro_Valor") = Valor_Boolean_True, True, False)
                            Case pg_Aplicar_Documentos_Automaticamente
                                _Param.Aplicar_Documentos_Automaticamente = IIf(R("Parametro_Valor") = Valor_Boolean_True, True, False)
                            Case pg_Afectar_Costo_Prov_Agencia
                                _Param.Afectar_Costo_Prov_Agencia = IIf(R("Parametro_Valor") = Valor_Boolean_True, True, False)
                            Case pg_Etiqueta_Deposito
                                _Param.Etiqueta_Deposito = R("Parametro_Valor")
                            Case pg_Etiqueta_Descuento
                                _Param.Etiqueta_Descuento = R("Parametro_Valor")
                            Case pg_CompletarCodigoCliente
                                _Param.Completar_Cliente = IIf(R("Parametro_Valor") = Valor_Boolean_True, True, False)
                            Case pg_CompletarCodigoVendedor
                                _Param.Completar_Vendedor = IIf(R("Parametro_Valor") = Valor_Boolean_True, True, False)
                            Case pg_CompletarCodigoProveedor
                                _Param.Completar_Proveedor = IIf(R("Parametro_Valor") = Valor_Boolean_True, True, False)
                            Case pg_LlenarCampoIdentificacion
                                _Param.Llenar_Campo_Identificacion = IIf(R("Parametro_Valor") = Valor_Boolean_True, True, False)
                            Case pg_UtilizaInterfazDeposito
                                _Param.Utiliza_InterfazDepositos = IIf(R("Parametro_Valor") = Valor_Boolean_True, True, False)
                            Case pg_LongitudMinimaComentarios
                                _Param.LongitudMinimaComentarios = R("Parametro_Valor")
                            Case pg_InformacionJuridicaSucursal
                                _Param.InformacionJuridicaSucursal = IIf(R("Parametro_Valor") = Valor_Boolean_True, True, False)
                            Case pg_Latitud_Defecto
                                _Param.Latitud_Defecto = R("Parametro_Valor")
                            Case pg_Longitud_Defecto
                                _Param.Longitud_Defecto = R("Parametro_Valor")
                            Case pg_Tiempo_Consultar_Agente_Web
                                _Param.Tiempo_Consultar_Agente_Web = R("Parametro_Valor")
                            Case pg_Tiempo_Aplicar_Agente_Web
                                _Param.Tiempo_Aplicar_Agente_Web = R("Parametro_Valor")
                            Case pg_Interfaz_Financiera
                                ' Tests the four common names directly and leaves every other text
                                ' to the Case Else below.
                                Select Case R("Parametro_Valor")
                                    Case TTipoInterfaz.Ninguna.ToString : _Param.Interfaz_Financiera = TTipoInterfaz.Ninguna
                                    Case TTipoInterfaz.SAP_Interfaz.ToString : _Param.Interfaz_Financiera = TTipoInterfaz.SAP_Interfaz
                                    Case TTipoInterfaz.SAP_DI.ToString : _Param.Interfaz_Financiera = TTipoInterfaz.SAP_DI
                                    Case TTipoInterfaz.Saint.ToString : _Param.Interfaz_Financiera = TTipoInterfaz.Saint
                                    ' Any other member name (Automatica, ASIENTOS_ALEGRA,
                                    ' SAP_BUSINESS_ONE, ...) reads as that member. Text that is no
                                    ' member name reads as Ninguna instead of raising an error, so
                                    ' Load still succeeds.
                                    Case Else
                                        Dim Interfaz As TTipoInterfaz
                                        ' TryParse alone would also accept numeric text such as
                                        ' "2", but IsDefined with a string checks only member
                                        ' names. So "2" fails that check and reads as Ninguna.
                                        _Param.Interfaz_Financiera = If([Enum].TryParse(CStr(R("Parametro_Valor")), Interfaz) AndAlso [Enum].IsDefined(GetType(TTipoInterfaz), CStr(R("Parametro_Valor"))), Interfaz, TTipoInterfaz.Ninguna)
                                End Select
                            Case pg_AsientosDepositoSAPNeteados
                                _Param.DepositosNeteadosSAP = IIf(R("Parametro_Valor") = Valor_Boolean_True, True, False)
                            Case pg_URL_SITE_DASHBOARD
                                _Param.URL_SITE_DASHBOARD = R("Parametro_Valor")
                            Case pg_Identificacion_Tributaria
                                _Param.Identificacion_Tributaria = R("Parametro_Valor")
                            Case pg_Transmitir_CXC_Auto
                                _Param.Transmitir_CXC_Auto = IIf(R("Parametro_Valor") = Valor_Boolean_True, True, False)
                            Case pg_Transmitir_CXP_Auto
                                _Param.Transmitir_CXP_Auto = IIf(R("Parametro_Valor") = Valor_Boolean_True, True, False)
                            Case pg_Transmitir_Conta_Auto
                                _Param.Transmitir_Conta_Auto = IIf(R("Parametro_Valor") = Valor_Boolean_True, True, False)
                            Case pg_Transmitir_Bancos_Auto
                                _Param.Transmitir_Bancos_Auto = IIf(R("Parametro_Valor") = Valor_Boolean_True, True, False)
                            Case pg_SubNiveles_Categoria
                                ' A null value falls back to 2, the same as the default set above.
                                ' Other keys have no such null check.
                                _Param.SubNivelesCategoria = IIf(IsDBNull(R("Parametro_Valor")), 2, R("Parametro_Valor"))
                            Case pg_Activar_Bitacora_OnLine
                                _Param.Activar_Bitacora_OnLine = IIf(R("Parametro_Valor") = Valor_Boolean_True, True, False)
                            Case pg_Ws_Timeout_ImpulsoPV
                                _Param.WS_Timeout_ImpulsoPV = R("Parametro_Valor")
                            Case pg_Ws_Timeout_Desconexion
                                _Param.WS_Timeout_Desconexion = R("Parametro_Valor")
                            Case pg_Visualiza_Dashboard
                                _Param.VisualizaDashboard = R("Parametro_Valor")
                            Case pg_HealthCheck_Activo
                                _Param.HealthCheck_Activo = IIf(R("Parametro_Valor") = Valor_Boolean_True, True, False)
                            Case pg_HealthCheck_URL_API
                                _Param.HealthCheck_URL_API = R("Parametro_Valor")
                            Case pg_HealthCheck_Consulta_API
                                _Param.HealthCheck_Consulta_API = R("Parametro_Valor")
                            Case pg_Intervalo_Sinc_ServertoLocal_Prioridad_A
                                _Param.Intervalo_Sinc_ServertoLocal_Prioridad_A = R("Parametro_Valor")
                            Case pg_Intervalo_Sinc_ServertoLocal_Prioridad_B
                                _Param.Intervalo_Sinc_ServertoLocal_Prioridad_B = R("Parametro_Valor")
                            Case pg_Intervalo_Sinc_ServertoLocal_Prioridad_C
                                _Param.Intervalo_Sinc_ServertoLocal_Prioridad_C = R("Parametro_Valor")
                            Case pg_Url_Api_Padron
                                _Param.Url_Api_Padron = R("Parametro_Valor")
                            Case pg_Cliente_Padron
                                _Param.Cliente_Padron = R("Parametro_Valor")

                            Case pg_Etq_FP_Otra
                                _Param.Etq_FP_Otra = R("Parametro_Valor")
                            Case pg_Utiliza_Marcas_Comerciales
                                _Param.Utiliza_Marcas_Comerciales = IIf(R("Parametro_Valor") = Valor_Boolean_True, True, False)

                        End Select
                    Next
                End If
            End With
        Catch e As Exception
            ' Only the message is kept. Properties set before the failing row keep their new
            ' values, and the rows after it are not applied.
            _MsgError = e.Message
        End Try
    End Sub
    ''' <summary>
    ''' The stored text of one setting of Parametro_Generales, "" when it has no row. A failed read
    ''' also gives "" and leaves the reason in MSG_Error.
    ''' </summary>
    Public Function ParametroValor(ByVal pNombre As String) As String
        ' Starts as "" so that a missing row and a failed query both return "".
        Dim ParamValor As String = ""
        ' Reads the table on every call, unlike Param, which holds the values from the last Load.
        ' Booleans come back as the stored SI or NO text.
        Dim Q1 As New TQuery(_Transaccion.Conexion)

        Q1.Selected(New TField("Parametro_Valor"))
        Q1.From(New TFrom("Parametro_Generales", True))
        Q1.Where(New TField("Parametro_Nombre"), OperadoresFiltros.Igual, New TValue(pNombre))

        ' This method has no Try, so an exception thrown while building or opening the query goes
        ' to the caller instead of MSG_Error.
        If Q1.Open Then
            If Q1.RowCount > 0 Then
                ' With several rows of the same name, only the first is used.
                ParamValor = Q1.Data.Rows(0)("Parametro_Valor")
            End If
        Else
            MENSAJES.Metodos.Save_Msg(Me, Q1.MSG_Error, "ParametroValor")
            _MsgError = Q1.MSG_Error
        End If

        Return ParamValor
    End Function
End Class
