' Maps the per-branch settings stored as name and value rows in Parametro_Sucursal to the members
' of the TRegParamSucursal held in Param. Load queries the rows, and the private Load applies
' defaults and then overrides each member whose constant matches a row's name. Save deletes every
' row of the branch, inserts one row per setting and repoints the branch's cajas, all in one
' transaction. Flags are stored as SI or NO, and the interface password goes through Encriptar and
' Desencriptar. Errors are logged and left in MSG_Error, which ObtieneParametroSucursal also uses
' to return the value it reads.
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES
Imports Oracle.DataAccess.Client

''' <summary>
''' Every public method works on one company and branch pair at a time. The pair comes either from
''' the method's arguments or from Param.Empresa and Param.Sucursal, and which of the two is used
''' differs from method to method.
''' </summary>
Public Class TParametrosSucursal
    ''' <summary>
    ''' Every query and command in the class is built on this object's Conexion. Save and
    ''' GuardarDashboardEstado begin, commit and roll back on it, and Modifica_Default_Doc_Caja runs
    ''' its update on the same connection that Save's transaction was begun on.
    ''' </summary>
    Private _Transaccion As TTransaction
    ''' <summary>
    ''' The single settings record that Load fills and that Save and GuardarDashboardEstado read.
    ''' Replacing it through Param changes what the next save writes, including the Empresa and
    ''' Sucursal values used as row keys.
    ''' </summary>
    Private _Param As TRegParamSucursal
    ''' <summary>
    ''' Holds the last error text. It is cleared only just before the private Load runs.
    ''' ObtieneParametroSucursal also stores the parameter value it reads here, or "0" on failure,
    ''' so what this field means depends on the last call made.
    ''' </summary>
    Private _MsgError As String

    'Claves Nombres de los parametros 
    Const ps_Documento_Default As String = "Tipo_Documento_Default"
    ''' <summary>
    ''' Each constant holds the exact text kept in Parametro_Nombre. Load matches rows against these
    ''' in its Select Case and Save writes them back, so changing a value here leaves rows already
    ''' stored under the old text unread by Load.
    ''' </summary>
    Const ps_Cliente_Default As String = "Cliente_Default"
    Const ps_Vendedor_Default As String = "Vendedor_Default"
    Const ps_Facturacion_Pago As String = "Facturacion_Pago"
    Const ps_Apartado_Pago As String = "Apartado_Pago"

    ''' <summary>
    ''' The stored name is Apartado_Existencia, worded differently from the constant. Its value is
    ''' the ManejoExistenciaApartado member written as an integer string by Save and converted back
    ''' with CInt by Load.
    ''' </summary>
    Const ps_Existencia_Apartado As String = "Apartado_Existencia"
    Const ps_Apartado_Fecha As String = "Apartado_Fecha"
    Const ps_Apartado_Dias As String = "Apartado_Dias"
    ''' <summary>
    ''' Whole-day count read with CInt. Both default paths of Load set it to 0.
    ''' </summary>
    Const ps_Apartado_Plazo_Dias_Extencion_Apto As String = "Apartado_Plazo_Dias_Extra"

    Const ps_Facturacion_Negativa As String = "Facturacion_Negativa"
    Const ps_Marcar_Facturacion_Negativa As String = "Marcar_Facturacion_Negativa"

    Const ps_Devolucion_Otras As String = "Devolucion_Otras"
    Const ps_Devolucion_Reembolso As String = "Devolucion_Reembolso"
    Const ps_Devolucion_Verificar As String = "Devolucion_Verificar"

    Const ps_NotaCredito_Otras As String = "NotaCredito_Otras"

    Const ps_Porcentaje_AbonoInicial As String = "Porcentaje_AbonoInicial"
    Const ps_Monto_AbonoInicial As String = "Monto_AbonoInicial"

    Const ps_Bodega_Facturacion As String = "Bodega_Facturacion"
    Const ps_Bodega_RecepcionMercadera As String = "Bodega_RecepcionMercaderia"
    ''' <summary>
    ''' Declared without As. A Const takes the type of its literal, so this constant and the
    ''' ABC_Clasificacion constants below are Strings like the rest.
    ''' </summary>
    Const ps_Bodega_Danado = "Bodega_Danado"
    Const ps_Libreria_Redondeo As String = "Libreria_Redondeo"

    ''' <summary>
    ''' The stored name starts with XYZ_ and does not follow the constant's name. Its value is plain
    ''' text and defaults to Y in Load.
    ''' </summary>
    Const ps_PosicionDetalle As String = "XYZ_Detalle_Nombre"
    Const ps_CorteDetalle As String = "XYZ_CorteDetalle"

    Const ps_ABC_Meses As String = "ABC_Meses"
    Const ps_ABC_Tipo As String = "ABC_Tipo"
    Const ps_ABC_Padre_Hereda_Hijo As String = "ABC_Padre_Hereda_Hijo"
    Const ps_ABC_Calcular_Hijo As String = "ABC_Calcular_Hijo"

    ''' <summary>
    ''' Class percentages read with CDbl. Load defaults them to 80, 15 and 5, which add up to 100,
    ''' but nothing in this class checks that sum on saved values.
    ''' </summary>
    Const ps_Porcentaje_A = "ABC_Clasificacion_A"
    Const ps_Porcentaje_B = "ABC_Clasificacion_B"
    Const ps_Porcentaje_C = "ABC_Clasificacion_C"

    Const ps_Aduana_Compra_Ext As String = "Aduana_Compra_Ext"
    Const ps_VentaBajoCosto As String = "VentaBajoCosto"
    Const ps_Monto_Maximo_Facturado As String = "Monto_Maximo_Facturado"

    Const ps_CantidadMaximaXLinea As String = "Cantidad_Maxima_Linea"
    Const ps_MontoMaximoCambioMoneda As String = "Monto_Maximo_Cambio_Moneda"
    Const ps_MontoMaximoXLinea As String = "Monto_Maximo_Linea"

    Const ps_DescuentoCaja As String = "Descuento_Caja"


    Const ps_Manejo_Cortes_PV As String = "Manejo_Cortes_PV"
    ''' <summary>
    ''' This stored name contains a space instead of an underscore, so any lookup by text must match
    ''' it character for character.
    ''' </summary>
    Const ps_Mostrar_Sugerido As String = "Mostrar Sugerido"
    Const PS_Cambiar_Vend_Iniciar_Doc As String = "Cambiar_Vend_Iniciar_Doc"

    ''' <summary>
    ''' Flags are stored as these two words. Load treats only an exact SI as True for most flags,
    ''' but Picking_Hand_Held_Editar_Cantidad is True for anything except NO. An empty or unexpected
    ''' value therefore lands on opposite sides for the two kinds of flag.
    ''' CrearStrConexionInterfazCedi also returns NO as its result when the interface is off.
    ''' </summary>
    Const Valor_Boolean_True As String = "SI"
    Const Valor_Boolean_False As String = "NO"

    ''' <summary>
    ''' Footer texts per ticket type. Ticket5_Pie and Ticket5_Copias get no default in either
    ''' default path of Load, so without a stored row they keep whatever Param already held.
    ''' </summary>
    Const ps_Ticket1_Pie As String = "Ticket1_Pie"
    Const ps_Ticket2_Pie As String = "Ticket2_Pie"
    Const ps_Ticket3_Pie As String = "Ticket3_Pie"
    Const ps_Ticket4_Pie As String = "Ticket4_Pie"
    Const ps_Ticket5_Pie As String = "Ticket5_Pie"
    Const ps_TicketRegalo_Pie As String = "TicketRegalo_Pie"
    Const ps_TicketRecibo_Pie As String = "TicketRecibo_Pie"

    Const ps_Ticket1_Copias As String = "Ticket1_Copias"
    Const ps_Ticket2_Copias As String = "Ticket2_Copias"
    Const ps_Ticket3_Copias As String = "Ticket3_Copias"
    Const ps_Ticket4_Copias As String = "Ticket4_Copias"
    Const ps_Ticket5_Copias As String = "Ticket5_Copias"

    Const ps_Retiro_Copias As String = "Retiro_Copias"

    Const ps_Porcentaje_Maximo_Descuento As String = "Porcentaje_Maximo_Descuento"
    Const ps_Tipo_Venta_Permitida As String = "Tipo_Venta_Permitida"

    Const ps_AplicarDescuentosApartados As String = "AplicarDescuentosApartados"

    Const ps_Imprimir_Totales_Factura_Otra_Moneda As String = "Imprimir_Totales_Factura_Otra_Moneda"
    Const ps_Moneda_Imprimir_Totales As String = "Moneda_Imprimir_Totales"

    Const ps_TicketRecibo_Copias As String = "TicketRecibo_Copias"

    Const ps_TicketAnulacion_Apartado_Pie As String = "TicketAnulacion_Apartado_Pie"
    Const ps_TicketAnulacion_Apartado_Copias As String = "TicketAnulacion_Apartado_Copias"
    Const ps_Email_Encargado_Facturacion As String = "Email_Encargado_Facturacion"

    Const ps_Format_Ticket As String = "Format_Ticket"

    ''' <summary>
    ''' Inventory movement ids read with CInt. Neither default path of Load assigns these two, so a
    ''' branch without rows for them keeps the values Param had before the load.
    ''' </summary>
    Const ps_Mov_Inventario_Default_Salida As String = "Mov_Invent_Default_Salida"
    Const ps_Mov_Inventario_Default_Devolucion As String = "Mov_Invent_Default_Devolucion"
    Const ps_Factor_Redondeo As String = "Factor_Redondeo"

    Const ps_Display_Mostrar_Precio_Maximo As String = "Display_Mostrar_Precio_Maximo"
    Const ps_Display_Precio_Venta As String = "Display_Precio_Venta"
    Const ps_Display_Precio_Adicional As String = "Display_Precio_Adicional"

    Const ps_Parametrizado As String = "Parametrizado"

    Const ps_Tiempo_Monitoreo_Express As String = "Tiempo_Monitoreo_Express"

    Const ps_Punto_Venta_PickingList As String = "Punto_Venta_PickingList"
    Const ps_Preventa_PickingList As String = "Preventa_PickingList"
    Const ps_Solicita_Cantidad_Articulo_Fact_Prev As String = "Solicita_Cant_Art_Fact_Prev"

    Const ps_Ver_Articulos_Sustitutos_Busqueda As String = "Ver_Articulos_Sustitutos_Busqueda"
    Const ps_Ver_Articulos_Sugeridos_Busqueda As String = "Ver_Articulos_Sugeridos_Busqueda"
    Const ps_Ver_Incentivos_Busqueda As String = "Ver_Incentivos_Busqueda"
    Const ps_Activar_Busqueda_Lectura_Codigo As String = "Activar_Busqueda_Lectura_Codigo"

    Const ps_Recibo_CXC_Copias As String = "Recibo_CXC_Copias"

    Const ps_Tipo_Precio_Sucursal As String = "Tipo_Precio_Sucursal"

    Const ps_Permite_Otorgar_Regalias As String = "Permite_Otorgar_Regalias"
    Const ps_Mov_Inv_Regalia As String = "Mov_Inv_Regalia"

    Const ps_Regalia_Sucursal_Destino As String = "Regalia_Sucursal_Destino"
    Const ps_Regalia_Bodega_Destino As String = "Regalia_Bodega_Destino"
    Const ps_No_Aplica_Vendedor_Defecto As String = "No_Aplica_Vendedor_Defecto"
    ''' <summary>
    ''' Latitud and Longitud are kept as text. Load turns an empty stored value into "0.000", while
    ''' its no-rows path assigns 0.
    ''' </summary>
    Const ps_Latitud As String = "Latitud"
    Const ps_Longitud As String = "Longitud"
    ''' <summary>
    ''' Stored under Monto_Maximo_Acumulado and loaded into Maximo_Monto_Acumulado with CStr. Only
    ''' the no-rows path of Load gives it a default.
    ''' </summary>
    Const ps_Monto_Maximo_Acumulado As String = "Monto_Maximo_Acumulado"
    Const ps_Solicita_Tipo_Impresion As String = "Solicita_Tipo_Impresion"

    Const ps_Ver_Codigo_Interno_Busqueda As String = "Ver_Codigo_Interno_Busqueda"
    Const ps_Ajuste_Produccion_Post_Venta As String = "Ajuste_Produccion_Post_Venta"
    Const ps_Solicita_TipoDocumento As String = "Solicita_TipoDocumento"
    Const ps_Bonificacion_Cobra_Impuestos As String = "Bonificacion_Cobra_Impuestos"
    Const ps_Devolucion_Autom_Entradas_Locales As String = "Devolucion_Autom_Entradas_Locales"

    Const ps_Monto_Optimo_Inventario As String = "Monto_Optimo_Inventario"
    Const ps_Consulta_Existencia_Relacion As String = "Consulta_Existencia_Relacion"
    Const ps_Consulta_Existencia_Ubicacion As String = "Consulta_Existencia_Ubicacion"
    Const ps_Cantidad_MaximaABC As String = "Cantidad_MaximaABC"
    Const ps_Inventario_Seguridad As String = "Inventario_Seguridad"
    Const ps_Dias_Reabastecimiento As String = "Dias_Reabastecimiento"
    Const ps_Sucursal_Factura_Electronica As String = "Sucursal_Factura_Electronica"
    Const ps_Solicita_Tipo_Descuento_Inicia_Trans As String = "Solicita_Tipo_Descuento_Inicia_Transaccion"
    Const ps_Genera_CAI As String = "Genera_CAI"
    Const ps_Tipo_Lector_Huella As String = "Tipo_Lector_Huella"
    Const ps_Picking_Audita As String = "Picking_Audita"
    Const ps_Picking_Hand_Held As String = "Picking_Hand_Held"
    Const ps_Picking_Hand_Held_Editar_Cantidad As String = "Picking_Hand_Held_Editar_Cantidad"
    Const ps_Picking_Hand_Held_Controlar_Ceros As String = "Picking_Hand_Held_Controlar_Ceros"
    Const ps_Visualizar_Monitor_PreVenta As String = "Visualizar_Monitor_PreVenta"
    Const ps_Solicitar_Numeracion_Manual_PreVenta As String = "Solicitar_Numeracion_Manual_PreVenta"
    ''' <summary>
    ''' Besides being saved like the other flags, this value decides which subdocument
    ''' Modifica_Default_Doc_Caja assigns to the branch's cajas at the end of Save.
    ''' </summary>
    Const ps_Sucursal_Genera_FE As String = "Sucursal_Genera_FE"


    'Para el Boletaje->Conciliador (Conteo de codigos de barras)
    Const pg_Boletaje_CantidadXDia As String = "Boletaje_CantidadXDia"
    ''' <summary>
    ''' Boletaje group. Counts and frequency are read with CInt, while the day list and the type are
    ''' text. The start date is written as yyyy/MM/dd and read back with CDate without a fallback,
    ''' so an unparseable stored date stops the rest of Load's loop.
    ''' </summary>
    Const pg_Boletaje_DiasAContar As String = "Boletaje_DiasAContar"
    Const pg_Boletaje_ConteoVeces As String = "Boletaje_ConteoVeces"
    Const pg_Boletaje_Activo As String = "Boletaje_Activo"
    Const pg_Boletaje_Fecha_Inicio As String = "Boletaje_Fecha_Inicio"
    Const pg_Boletaje_Tipo As String = "Boletaje_Tipo"
    Const pg_Boletaje_Frecuencia As String = "Boletaje_Frecuencia"

    'Para la interfaz con el cedi
    Const ps_Interfaz_Tercero As String = "Interfaz_Tercero"
    ''' <summary>
    ''' Connection pieces for the third-party SQL Server interface. CrearStrConexionInterfazCedi
    ''' joins them, in this order, into Server, Database, uid and password segments.
    ''' ValidarConexionInterfazCedi later splits those segments by position.
    ''' </summary>
    Const ps_Interfaz_Tercero_Servidor As String = "Interfaz_Tercero_Servidor"
    Const ps_Interfaz_Tercero_Base_Datos As String = "Interfaz_Tercero_Base_Datos"
    Const ps_Interfaz_Tercero_Usuario As String = "Interfaz_Tercero_Usuario"
    ''' <summary>
    ''' Stored only in the encoded form produced by Encriptar. Load keeps both the decoded text and
    ''' the raw stored text.
    ''' </summary>
    Const ps_Interfaz_Tercero_Contrasena As String = "Interfaz_Tercero_Contrasena"
    ''' <summary>
    ''' Saved as an empty string when the member is Nothing or "0".
    ''' </summary>
    Const ps_Interfaz_Cedi_Tipo As String = "Interfaz_Cedi_Tipo"

    'Nueva Interfaz con la BD Oracle 9
    Const ps_Interfaz_URL As String = "Interfaz_URL"

    ''' <summary>
    ''' These seven time settings are the only ones GuardarDashboardEstado rewrites. All of them
    ''' except Minutos_Aviso_Alerta are stored as formatted dates, read with CDate, and fall back to
    ''' Now when parsing fails.
    ''' </summary>
    Const ps_Hora_Apertura_Sucursal As String = "Hora_Apertura_Sucursal"
    Const ps_Hora_Cierre_Sucursal As String = "Hora_Cierre_Sucursal"
    Const ps_Minutos_Aviso_Alerta As String = "Minutos_Aviso_Alerta"
    Const ps_Hora_Maxima_Calculo_Precio As String = "Hora_Maxima_Calculo_Precio"
    Const ps_Hora_Maxima_Sincronizacion As String = "Hora_Maxima_Sincronizacion"
    Const ps_Hora_Boletaje As String = "Hora_Boletaje"
    Const ps_Hora_Entrada_Local As String = "Hora_Entrada_Local"

    'Lotes. Cuando se marca se muestra una opcion en la factura para el manejo
    Const ps_Aplica_Lotes As String = "Aplica_Lotes"

    Const ps_Permite_Proforma_Saldos_Negativos As String = "Proforma_Permite_Saldos_Negativos"
    ''' <summary>
    ''' Two parallel groups, suffixed RT and ED, handled identically by Load and Save. Hours and
    ''' counts are integers, and the days value is text. Picking_Obtener_Intervalo_Recoger_Tienda
    ''' reads ECO_Horas_Intervalo_RT only when ECO_Activar_Calendario_RT is SI.
    ''' </summary>
    Const ps_ECO_Activar_Calendario_RT As String = "ECO_Activar_Calendario_RT"
    Const ps_ECO_Limite_Ordenes_Intervalo_RT As String = "ECO_Limite_Ordenes_Intervalo_RT"
    Const ps_ECO_Min_Reservar_Tiempo_Intervalo_RT As String = "ECO_Min_Reservar_Tiempo_Intervalo_RT"
    Const ps_ECO_Cant_Encargados_Servicio_Pickup_RT As String = "ECO_Cant_Encargados_Servicio_Pickup_RT"
    Const ps_ECO_Dias_Semanas_Atencion_RT As String = "ECO_Dias_Semanas_Atencion_RT"
    Const ps_ECO_Hora_Ini_Semana_RT As String = "ECO_Hora_Ini_Semana_RT"
    Const ps_ECO_Hora_Fin_Semana_RT As String = "ECO_Hora_Fin_Semana_RT"
    Const ps_ECO_Hora_Ini_Sabado_RT As String = "ECO_Hora_Ini_Sabado_RT"
    Const ps_ECO_Hora_Fin_Sabado_RT As String = "ECO_Hora_Fin_Sabado_RT"
    Const ps_ECO_Hora_Ini_Domingo_RT As String = "ECO_Hora_Ini_Domingo_RT"
    Const ps_ECO_Hora_Fin_Domingo_RT As String = "ECO_Hora_Fin_Domingo_RT"
    Const ps_ECO_Horas_Intervalo_RT As String = "ECO_Horas_Intervalo_RT"

    Const ps_ECO_Activar_Calendario_ED As String = "ECO_Activar_Calendario_ED"
    Const ps_ECO_Limite_Ordenes_Intervalo_ED As String = "ECO_Limite_Ordenes_Intervalo_ED"
    Const ps_ECO_Min_Reservar_Tiempo_Intervalo_ED As String = "ECO_Min_Reservar_Tiempo_Intervalo_ED"
    Const ps_ECO_Cant_Encargados_Servicio_Pickup_ED As String = "ECO_Cant_Encargados_Servicio_Pickup_ED"
    Const ps_ECO_Dias_Semanas_Atencion_ED As String = "ECO_Dias_Semanas_Atencion_ED"
    Const ps_ECO_Hora_Ini_Semana_ED As String = "ECO_Hora_Ini_Semana_ED"
    Const ps_ECO_Hora_Fin_Semana_ED As String = "ECO_Hora_Fin_Semana_ED"
    Const ps_ECO_Hora_Ini_Sabado_ED As String = "ECO_Hora_Ini_Sabado_ED"
    Const ps_ECO_Hora_Fin_Sabado_ED As String = "ECO_Hora_Fin_Sabado_ED"
    Const ps_ECO_Hora_Ini_Domingo_ED As String = "ECO_Hora_Ini_Domingo_ED"
    Const ps_ECO_Hora_Fin_Domingo_ED As String = "ECO_Hora_Fin_Domingo_ED"
    Const ps_ECO_Horas_Intervalo_ED As String = "ECO_Horas_Intervalo_ED"

    ''' <summary>
    ''' Wraps the given connection in a TTransaction and starts with an empty settings record.
    ''' Param.Empresa and Param.Sucursal must be set before Save, GuardarDashboardEstado or
    ''' Modifica_Default_Doc_Caja run. Load only uses its arguments to query and never copies them
    ''' into Param.
    ''' </summary>
    Public Sub New(pConexion As Acceso_Generico)
        Me._Transaccion = New TTransaction(pConexion)
        Me._Param = New TRegParamSucursal

    End Sub

    ''' <summary>
    ''' Load, and CrearStrConexionInterfazCedi through it, overwrite members of this record. Edits
    ''' made to it are lost if either runs before Save.
    ''' </summary>
    Public Property Param() As TRegParamSucursal
        Get
            Return Me._Param
        End Get
        Set(ByVal value As TRegParamSucursal)
            Me._Param = value
        End Set
    End Property

    ''' <summary>
    ''' Either the last error text or, after ObtieneParametroSucursal, the value it read. Callers
    ''' must know which call ran last to interpret it.
    ''' </summary>
    Public ReadOnly Property MSG_Error() As String
        Get
            Return Me._MsgError
        End Get
    End Property

    ''' <summary>
    ''' Returns True when the query opens and every row was applied without error. Otherwise it
    ''' returns False with the reason in MSG_Error. The query inner-joins Empresa, Sucursal and
    ''' Parametro_Sucursal, so each row carries the same company and branch names beside one
    ''' parameter. A branch with no stored parameters yields no rows, and the private Load then
    ''' applies its no-rows defaults.
    ''' </summary>
    Public Function Load(pEmp_id As Integer, pSuc_id As Integer) As Boolean
        Try
            Dim oData As New TQuery(Me._Transaccion.Conexion)
            ' One parameter name and value per row, plus the company and branch names that the
            ' private Load copies from the first row.
            oData.Selected(New TField("A", "Parametro_Nombre"))
            oData.Selected(New TField("A", "Parametro_Valor"))
            oData.Selected(New TField("E", "Emp_Nombre"))
            oData.Selected(New TField("S", "Suc_Nombre"))
            oData.From(New TFrom("Empresa", "E", True))
            oData.From(New TFrom("Sucursal", "S", True))
            oData.From(New TFrom("Parametro_Sucursal", "A", True))
            ' Company id filter. The conditions after it chain Sucursal and Parametro_Sucursal to
            ' this company, so only rows of the given pair are returned.
            oData.Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
            oData.Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            oData.Where(New TField("S", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_id))
            oData.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
            oData.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))

            ' Open reports failure through its return value. The reason is then read from
            ' MSG_Error on the TSql view of the query.
            If oData.Open Then
                ' Cleared before the private Load runs, so that only an error raised during this
                ' load, and not a stale one, turns into the exception below.
                Me._MsgError = ""
                ' The cast to TSql exposes Data, which relies on TQuery being a TSql.
                Me.Load(CType(oData, TSql).Data)
                If Me._MsgError <> "" Then
                    ' The private Load catches its own exceptions and only leaves the text in
                    ' _MsgError. The error is raised again here so it reaches the catch below and
                    ' the method returns False.
                    Throw New Exception(Me._MsgError)
                End If
                Return True
            Else
                Metodos.Save_Msg(Me, CType(oData, TSql).MSG_Error, "Load")
                Me._MsgError = CType(oData, TSql).MSG_Error
                Return False
            End If

        Catch ex As Exception
            ' Any exception, including the one raised above, is logged and becomes the False
            ' return, with its message left in MSG_Error.
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rewrites the whole parameter set of the branch in one transaction: it deletes all the
    ''' branch's rows, inserts one row per setting, then updates the branch's cajas. Any failing
    ''' step throws, and the catch rolls back the delete together with the inserts already made.
    ''' Because the delete removes every row of the branch, a parameter name not written back below
    ''' disappears from the table on each save.
    ''' </summary>
    Public Function Save() As Boolean
        Try
            ' Begun before the delete, so the delete, the inserts and the Caja update are
            ' committed or rolled back together.
            Me._Transaccion.BeginTransaction()

            ' One TInsert is reused for every parameter. The private Save clears it before each
            ' use.
            Dim oData As New TInsert(Me._Transaccion.Conexion)
            Dim oDel As New TDelete(Me._Transaccion.Conexion)
            oDel.Table = "Parametro_Sucursal"
            oDel.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Param.Empresa))
            oDel.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(Me._Param.Sucursal))
            If Not oDel.Execute Then
                ' Throwing here jumps to the catch, which rolls back the transaction that was just
                ' begun.
                Throw New Exception(oDel.MSG_Error)
            End If
            'Parametros del dashboard
            Save(oData, ps_Hora_Apertura_Sucursal, Format(Me._Param.Hora_Apertura_Sucursal, "yyyy-MM-dd HH:mm:ss"))
            Save(oData, ps_Hora_Cierre_Sucursal, Format(Me._Param.Hora_Cierre_Sucursal, "yyyy-MM-dd  HH:mm:ss"))
            ' Non-string values passed to the String parameter of the private Save are converted
            ' implicitly to their text form. For example, 15 is stored as "15".
            Save(oData, ps_Minutos_Aviso_Alerta, Me._Param.Minutos_Aviso_Alerta)
            Save(oData, ps_Hora_Boletaje, Format(Me._Param.Hora_Boletaje, "yyyy-MM-dd HH:mm:ss"))
            Save(oData, ps_Hora_Entrada_Local, Format(Me._Param.Hora_Entrada_Local, "yyyy-MM-dd HH:mm:ss"))
            Save(oData, ps_Hora_Maxima_Sincronizacion, Format(Me._Param.Hora_Maxima_Sincronizacion, "yyyy-MM-dd HH:mm:ss"))
            Save(oData, ps_Hora_Maxima_Calculo_Precio, Format(Me._Param.Hora_Maxima_Calculo_Precio, "yyyy-MM-dd HH:mm:ss"))
            ' Both day counts are read back with CInt. A non-numeric stored value makes the next
            ' Load stop at that row.
            Save(oData, ps_Apartado_Dias, Me._Param.Dias_Vencimiento_Apartado)
            Save(oData, ps_Apartado_Plazo_Dias_Extencion_Apto, Me._Param.Plazo_Dias_Extension_Apto)
            ' The enum is stored as its integer value, so a member whose value is 2 is stored as
            ' "2". Load reads it back with CInt.
            Save(oData, ps_Existencia_Apartado, CStr(CInt(Me._Param.Politica_Existencia_Apartado)))
            ' Stored with slashes as yyyy/MM/dd, unlike the dashboard times, so the time part is
            ' dropped.
            Save(oData, ps_Apartado_Fecha, Format(Me._Param.Fecha_Vencimiento_Apartado, "yyyy/MM/dd"))
            Save(oData, ps_Apartado_Pago, Me._Param.Pagos_Apartados)
            ' The three bodega ids are stored as text and read back with CInt. Load defaults all
            ' three to 1.
            Save(oData, ps_Bodega_Facturacion, Me._Param.Bodega_Facturacion)
            Save(oData, ps_Bodega_RecepcionMercadera, Me._Param.Bodega_Recepcion_Mercaderia)
            Save(oData, ps_Bodega_Danado, Me._Param.Bodega_Danado)
            Save(oData, ps_CantidadMaximaXLinea, Me._Param.CantidadMaximaXLinea)
            ' Read back with CDbl. Load defaults it to 99999999.
            Save(oData, ps_MontoMaximoCambioMoneda, Me._Param.MontoMaximoCambioMoneda)
            Save(oData, ps_Cliente_Default, Me._Param.Cliente_Default)
            Save(oData, ps_DescuentoCaja, Me._Param.Descuento_Caja)
            ' Flags are written as SI or NO through IIf. IIf returns Object, which is converted to
            ' String for the call.
            Save(oData, ps_Devolucion_Otras, IIf(Me._Param.DevolucionesDeOtrasSucursales, Valor_Boolean_True, Valor_Boolean_False))
            Save(oData, ps_Devolucion_Reembolso, IIf(Me._Param.RembolsoEnDevoluciones, Valor_Boolean_True, Valor_Boolean_False))
            Save(oData, ps_Devolucion_Verificar, IIf(Me._Param.VerificarDevolucionContraFactura, Valor_Boolean_True, Valor_Boolean_False))
            Save(oData, ps_Facturacion_Negativa, IIf(Me._Param.Facturacion_Negativa, Valor_Boolean_True, Valor_Boolean_False))
            Save(oData, ps_Marcar_Facturacion_Negativa, IIf(Me._Param.Marcar_Facturacion_Negativa, Valor_Boolean_True, Valor_Boolean_False))
            ' Stored as plain text and read back unchanged. Load defaults both payment lists to
            ' 123.
            Save(oData, ps_Facturacion_Pago, Me._Param.Pagos_Facturacion)
            Save(oData, ps_Manejo_Cortes_PV, IIf(Me._Param.Manejo_Cortes_En_PV, Valor_Boolean_True, Valor_Boolean_False))
            ' Read back with CDbl, with a default of 25. EsPorcentaje_AbonoInicial is stored
            ' separately a few lines below, with a default of True.
            Save(oData, ps_Monto_AbonoInicial, Me._Param.Monto_AbonoInicial)
            Save(oData, ps_Monto_Maximo_Facturado, Me._Param.Monto_Maximo_Facturado)
            Save(oData, ps_MontoMaximoXLinea, Me._Param.MontoMaximoXLinea)
            Save(oData, ps_Mostrar_Sugerido, IIf(Me._Param.Mostrar_Sugerido, Valor_Boolean_True, Valor_Boolean_False))
            Save(oData, ps_Mov_Inventario_Default_Salida, Me._Param.Mov_Inv_Default_Salida)
            Save(oData, ps_Mov_Inventario_Default_Devolucion, Me._Param.Mov_Inv_Default_Devolucion)
            Save(oData, ps_NotaCredito_Otras, IIf(Me._Param.NotasCreditoDeOtrasSucursales, Valor_Boolean_True, Valor_Boolean_False))
            Save(oData, ps_Porcentaje_AbonoInicial, IIf(Me._Param.EsPorcentaje_AbonoInicial, Valor_Boolean_True, Valor_Boolean_False))
            ' The default document type is stored as its integer value. Modifica_Default_Doc_Caja
            ' at the end of Save does not read it.
            Save(oData, ps_Documento_Default, CStr(CInt(Me._Param.Documento_Default)))
            Save(oData, ps_Vendedor_Default, Me._Param.Vendedor_Default)
            Save(oData, ps_VentaBajoCosto, IIf(Me._Param.VentaBajoCosto, Valor_Boolean_True, Valor_Boolean_False))
            ' The picking cut and the detail order are plain text, with defaults A1 and Y in Load.
            Save(oData, ps_CorteDetalle, Me._Param.Corte_Picking_Detalle)
            Save(oData, ps_PosicionDetalle, Me._Param.Orden_Bodega_Detalle.ToString)
            Save(oData, PS_Cambiar_Vend_Iniciar_Doc, IIf(Me._Param.Cambiar_Vend_Iniciar_Doc, Valor_Boolean_True, Valor_Boolean_False))

            'Configuraion de descuentos e impresión de tickets
            Save(oData, ps_Ticket1_Pie, Me._Param.Ticket1_Pie)
            Save(oData, ps_Ticket2_Pie, Me._Param.Ticket2_Pie)
            Save(oData, ps_Ticket3_Pie, Me._Param.Ticket3_Pie)
            Save(oData, ps_Ticket4_Pie, Me._Param.Ticket4_Pie)
            Save(oData, ps_Ticket5_Pie, Me._Param.Ticket5_Pie)
            Save(oData, ps_TicketRegalo_Pie, Me._Param.TicketRegalo_Pie)
            Save(oData, ps_TicketRecibo_Pie, Me._Param.TicketRecibo_Pie)

            ' Copy counts read back with CInt. Load defaults them to 0, except Ticket5_Copias,
            ' which gets no default.
            Save(oData, ps_Ticket1_Copias, Me._Param.Ticket1_Copias)
            Save(oData, ps_Ticket2_Copias, Me._Param.Ticket2_Copias)
            Save(oData, ps_Ticket3_Copias, Me._Param.Ticket3_Copias)
            Save(oData, ps_Ticket4_Copias, Me._Param.Ticket4_Copias)
            Save(oData, ps_Ticket5_Copias, Me._Param.Ticket5_Copias)

            Save(oData, ps_Retiro_Copias, Me._Param.Retiro_Copias)

            ' Read back with CDbl, while Tipo_Venta_Permitida on the next line is read with CInt.
            ' Both default to 0.
            Save(oData, ps_Porcentaje_Maximo_Descuento, Me._Param.Porcentaje_Maximo_Descuento)
            Save(oData, ps_Tipo_Venta_Permitida, Me._Param.Tipo_Venta_Permitida)
            Save(oData, ps_AplicarDescuentosApartados, IIf(Me._Param.AplicarDescuentosApartados, Valor_Boolean_True, Valor_Boolean_False))

            Save(oData, ps_Imprimir_Totales_Factura_Otra_Moneda, IIf(Me._Param.Imprimir_Totales_Factura_Otra_Moneda, Valor_Boolean_True, Valor_Boolean_False))
            ' Currency id read back with CInt, with a default of 0.
            Save(oData, ps_Moneda_Imprimir_Totales, Me._Param.Moneda_Imprimir_Totales)

            Save(oData, ps_TicketRecibo_Copias, Me._Param.Ticket_Recibo_Copias)

            Save(oData, ps_TicketAnulacion_Apartado_Pie, Me._Param.Ticket_Anulacion_Apartado_Pie)
            Save(oData, ps_TicketAnulacion_Apartado_Copias, Me._Param.Ticket_Anulacion_Apartado_Copias)
            Save(oData, ps_Email_Encargado_Facturacion, Me._Param.Email_Encargado_Facturacion)

            ' Read back with CDbl, so fractional text is accepted on load.
            Save(oData, ps_Format_Ticket, Me._Param.Format_Ticket)

            Save(oData, ps_Porcentaje_A, Me._Param.Porcentaje_A)
            Save(oData, ps_Porcentaje_B, Me._Param.Porcentaje_B)
            Save(oData, ps_Porcentaje_C, Me._Param.Porcentaje_C)

            Save(oData, ps_ABC_Meses, Me._Param.ABC_Meses)
            Save(oData, ps_ABC_Tipo, Me._Param.ABC_Tipo)
            Save(oData, ps_ABC_Padre_Hereda_Hijo, IIf(Me._Param.ABC_Padre_Hereda_Hijo, Valor_Boolean_True, Valor_Boolean_False))
            Save(oData, ps_ABC_Calcular_Hijo, IIf(Me._Param.ABC_Calcular_Hijo, Valor_Boolean_True, Valor_Boolean_False))

            ' Read back with CDbl, with a default of 0.
            Save(oData, ps_Factor_Redondeo, Me._Param.Factor_Redondeo)

            'Parametros para el precio en el Display
            Save(oData, ps_Display_Mostrar_Precio_Maximo, IIf(Me._Param.Display_Mostrar_Precio_Maximo, Valor_Boolean_True, Valor_Boolean_False))
            ' Display_Precio_Venta is read back with CInt, while Display_Precio_Adicional is kept
            ' as plain text.
            Save(oData, ps_Display_Precio_Venta, Me._Param.Display_Precio_Venta)
            Save(oData, ps_Display_Precio_Adicional, Me._Param.Display_Precio_Adicional)


            ' Read back with CInt, with a default of 0.
            Save(oData, ps_Tiempo_Monitoreo_Express, Me._Param.Tiempo_Monitoreo_Express)
            Save(oData, ps_Parametrizado, IIf(Me._Param.Parametrizado, Valor_Boolean_True, Valor_Boolean_False))

            Save(oData, ps_Preventa_PickingList, IIf(Me._Param.Preventa_PickingList, Valor_Boolean_True, Valor_Boolean_False))
            Save(oData, ps_Punto_Venta_PickingList, IIf(Me._Param.Punto_Venta_PickingList, Valor_Boolean_True, Valor_Boolean_False))
            Save(oData, ps_Solicita_Cantidad_Articulo_Fact_Prev, IIf(Me._Param.Solicita_Cant_Art_Fact_Prev, Valor_Boolean_True, Valor_Boolean_False))

            Save(oData, ps_Ver_Articulos_Sustitutos_Busqueda, IIf(Me._Param.Ver_Articulos_Sustitutos_Busqueda, Valor_Boolean_True, Valor_Boolean_False))
            Save(oData, ps_Ver_Articulos_Sugeridos_Busqueda, IIf(Me._Param.Ver_Articulos_Sugeridos_Busqueda, Valor_Boolean_True, Valor_Boolean_False))
            Save(oData, ps_Ver_Incentivos_Busqueda, IIf(Me._Param.Ver_Incentivos_Busqueda, Valor_Boolean_True, Valor_Boolean_False))
            Save(oData, ps_Activar_Busqueda_Lectura_Codigo, IIf(Me._Param.Activar_Busqueda_Lectura_Codigo, Valor_Boolean_True, Valor_Boolean_False))

            Save(oData, ps_Recibo_CXC_Copias, Me._Param.Recibo_CXC_Copias)

            ' Read back with CInt. Load defaults it to 1, unlike most numeric settings, which
            ' default to 0.
            Save(oData, ps_Tipo_Precio_Sucursal, Me._Param.Tipo_Precio_Sucursal)

            Save(oData, ps_Permite_Otorgar_Regalias, IIf(Me._Param.Permite_Otorgar_Regalias, Valor_Boolean_True, Valor_Boolean_False))
            Save(oData, ps_Mov_Inv_Regalia, Me._Param.Mov_Inv_Regalia)

            Save(oData, ps_Regalia_Sucursal_Destino, Me._Param.Regalia_Sucursal_Destino)
            Save(oData, ps_Regalia_Bodega_Destino, Me._Param.Regalia_Bodega_Destino)

            Save(oData, ps_No_Aplica_Vendedor_Defecto, IIf(Me._Param.No_Aplica_Vendedor_Defecto, Valor_Boolean_True, Valor_Boolean_False))
            ' Passed through as text. An empty value is later loaded as "0.000".
            Save(oData, ps_Latitud, Me._Param.Latitud)
            Save(oData, ps_Longitud, Me._Param.Longitud)
            Save(oData, ps_Monto_Maximo_Acumulado, Me._Param.Maximo_Monto_Acumulado)
            Save(oData, ps_Solicita_Tipo_Impresion, IIf(Me._Param.Solicita_Tipo_Impresion, Valor_Boolean_True, Valor_Boolean_False))

            Save(oData, ps_Ver_Codigo_Interno_Busqueda, IIf(Me._Param.Ver_Codigo_Interno_Busqueda, Valor_Boolean_True, Valor_Boolean_False))
            Save(oData, ps_Ajuste_Produccion_Post_Venta, IIf(Me._Param.Ajuste_Produccion_Post_Venta, Valor_Boolean_True, Valor_Boolean_False))
            Save(oData, ps_Solicita_TipoDocumento, IIf(Me._Param.Solicita_TipoDocumento, Valor_Boolean_True, Valor_Boolean_False))
            Save(oData, ps_Bonificacion_Cobra_Impuestos, IIf(Me._Param.Bonificacion_Cobra_Impuestos, Valor_Boolean_True, Valor_Boolean_False))
            Save(oData, ps_Devolucion_Autom_Entradas_Locales, IIf(Me._Param.Devolucion_Autom_Entradas, Valor_Boolean_True, Valor_Boolean_False))

            Save(oData, ps_Monto_Optimo_Inventario, Me._Param.Monto_Optimo_Inventario)
            ' Both existence-query settings are plain text with the default GENERAL.
            Save(oData, ps_Consulta_Existencia_Relacion, Me._Param.Consulta_Existencia_Relacion)
            Save(oData, ps_Consulta_Existencia_Ubicacion, Me._Param.Consulta_Existencia_Ubicacion)
            ' These three are read back with CDbl, so decimal text is accepted on load.
            Save(oData, ps_Cantidad_MaximaABC, Me._Param.Cantidad_MaximaABC)
            Save(oData, ps_Inventario_Seguridad, Me._Param.Inventario_Seguridad)
            Save(oData, ps_Dias_Reabastecimiento, Me._Param.Dias_Reabastecimiento)
            Save(oData, ps_Sucursal_Factura_Electronica, Me._Param.Sucursal_Factura_Electronica)

            'Parametro para solicitar el tipo de descuento cuando iniciar¿ la transacción a la hora de la confección del producto
            Save(oData, ps_Solicita_Tipo_Descuento_Inicia_Trans, IIf(Me._Param.Solicita_Tipo_Descuento_Inicia_Trans, Valor_Boolean_True, Valor_Boolean_False))
            Save(oData, ps_Genera_CAI, IIf(Me._Param.Genera_CAI, Valor_Boolean_True, Valor_Boolean_False))
            ' Read back with CInt, with a default of 0.
            Save(oData, ps_Tipo_Lector_Huella, Me._Param.Tipo_Lector_Huella)
            'Picking audita si la cantidad físico es el último del listado
            Save(oData, ps_Picking_Audita, IIf(Me._Param.Picking_Audita, Valor_Boolean_True, Valor_Boolean_False))
            Save(oData, ps_Picking_Hand_Held, IIf(Me._Param.Picking_Hand_Held, Valor_Boolean_True, Valor_Boolean_False))
            Save(oData, ps_Picking_Hand_Held_Editar_Cantidad, IIf(Me._Param.Picking_Hand_Held_Editar_Cantidad, Valor_Boolean_True, Valor_Boolean_False))
            Save(oData, ps_Picking_Hand_Held_Controlar_Ceros, IIf(Me._Param.Picking_Hand_Held_Controlar_Ceros, Valor_Boolean_True, Valor_Boolean_False))

            'Precargar en el display el total de monto de preventa
            Save(oData, ps_Visualizar_Monitor_PreVenta, IIf(Me._Param.Visualizar_Monitor_PreVenta, Valor_Boolean_True, Valor_Boolean_False))
            Save(oData, ps_Solicitar_Numeracion_Manual_PreVenta, IIf(Me._Param.Solicitar_Numeracion_Manual_PreVenta, Valor_Boolean_True, Valor_Boolean_False))
            Save(oData, ps_Sucursal_Genera_FE, IIf(Me._Param.Sucursal_Genera_FE, Valor_Boolean_True, Valor_Boolean_False))

            ' The counts and frequency are read back with CInt. The day list and the type are
            ' plain text, with defaults of empty and mes.
            Save(oData, pg_Boletaje_CantidadXDia, Me._Param.Boletaje_CantidadXDia)
            Save(oData, pg_Boletaje_ConteoVeces, Me._Param.Boletaje_ConteoVeces)
            Save(oData, pg_Boletaje_DiasAContar, Me._Param.Boletaje_DiasAContar)
            Save(oData, pg_Boletaje_Activo, IIf(Me._Param.Boletaje_Activo, Valor_Boolean_True, Valor_Boolean_False))
            ' Same yyyy/MM/dd format as Apartado_Fecha. It is read back with CDate and has no
            ' fallback.
            Save(oData, pg_Boletaje_Fecha_Inicio, Format(Me._Param.Boletaje_Fecha_Inicio, "yyyy/MM/dd"))
            Save(oData, pg_Boletaje_Frecuencia, Me._Param.Boletaje_Frecuencia)
            Save(oData, pg_Boletaje_Tipo, Me._Param.Boletaje_Tipo)

            Save(oData, ps_Interfaz_Tercero, IIf(Me._Param.Interfaz_Tercero, Valor_Boolean_True, Valor_Boolean_False))
            ' Server, database and user are stored as entered. Only the password below is encoded.
            Save(oData, ps_Interfaz_Tercero_Servidor, Me._Param.Interfaz_Tercero_Servidor)
            Save(oData, ps_Interfaz_Tercero_Base_Datos, Me._Param.Interfaz_Tercero_Base_Datos)
            Save(oData, ps_Interfaz_Tercero_Usuario, Me._Param.Interfaz_Tercero_Usuario)
            ' Only the encoded form goes to the table. Load decodes it and also keeps the stored
            ' text, which is the form CrearStrConexionInterfazCedi places in the connection
            ' string.
            Save(oData, ps_Interfaz_Tercero_Contrasena, Encriptar(Me._Param.Interfaz_Tercero_Contrasena))

            'Lotes
            Save(oData, ps_Aplica_Lotes, IIf(Me._Param.Aplica_Lotes, Valor_Boolean_True, Valor_Boolean_False))
            Save(oData, ps_Permite_Proforma_Saldos_Negativos, IIf(Me._Param.Permite_Proforma_Saldos_Negativos, Valor_Boolean_True, Valor_Boolean_False))

            Save(oData, ps_ECO_Activar_Calendario_RT, IIf(Me._Param.ECO_Activar_Calendario_RT, Valor_Boolean_True, Valor_Boolean_False))
            ' CStr makes the integer conversion explicit. The stored text is read back with CInt,
            ' so these values must stay whole numbers.
            Save(oData, ps_ECO_Limite_Ordenes_Intervalo_RT, CStr(Me._Param.ECO_Limite_Ordenes_Intervalo_RT))
            Save(oData, ps_ECO_Min_Reservar_Tiempo_Intervalo_RT, CStr(Me._Param.ECO_Min_Reservar_Tiempo_Intervalo_RT))
            Save(oData, ps_ECO_Cant_Encargados_Servicio_Pickup_RT, CStr(Me._Param.ECO_Cant_Encargados_Servicio_Pickup_RT))
            ' Text kept as is. The LKMJVSD default exists only on the rows-present path of Load.
            Save(oData, ps_ECO_Dias_Semanas_Atencion_RT, Me._Param.ECO_Dias_Semanas_Atencion_RT)
            Save(oData, ps_ECO_Hora_Ini_Semana_RT, CStr(Me._Param.ECO_Hora_Ini_Semana_RT))
            Save(oData, ps_ECO_Hora_Fin_Semana_RT, CStr(Me._Param.ECO_Hora_Fin_Semana_RT))
            Save(oData, ps_ECO_Hora_Ini_Sabado_RT, CStr(Me._Param.ECO_Hora_Ini_Sabado_RT))
            Save(oData, ps_ECO_Hora_Fin_Sabado_RT, CStr(Me._Param.ECO_Hora_Fin_Sabado_RT))
            Save(oData, ps_ECO_Hora_Ini_Domingo_RT, CStr(Me._Param.ECO_Hora_Ini_Domingo_RT))
            Save(oData, ps_ECO_Hora_Fin_Domingo_RT, CStr(Me._Param.ECO_Hora_Fin_Domingo_RT))
            Save(oData, ps_ECO_Horas_Intervalo_RT, CStr(Me._Param.ECO_Horas_Intervalo_RT))

            ' The ED group is written exactly like the RT group above, with the same conversions
            ' on load.
            Save(oData, ps_ECO_Activar_Calendario_ED, IIf(Me._Param.ECO_Activar_Calendario_ED, Valor_Boolean_True, Valor_Boolean_False))
            Save(oData, ps_ECO_Limite_Ordenes_Intervalo_ED, CStr(Me._Param.ECO_Limite_Ordenes_Intervalo_ED))
            Save(oData, ps_ECO_Min_Reservar_Tiempo_Intervalo_ED, CStr(Me._Param.ECO_Min_Reservar_Tiempo_Intervalo_ED))
            Save(oData, ps_ECO_Cant_Encargados_Servicio_Pickup_ED, CStr(Me._Param.ECO_Cant_Encargados_Servicio_Pickup_ED))
            Save(oData, ps_ECO_Dias_Semanas_Atencion_ED, Me._Param.ECO_Dias_Semanas_Atencion_ED)
            Save(oData, ps_ECO_Hora_Ini_Semana_ED, CStr(Me._Param.ECO_Hora_Ini_Semana_ED))
            Save(oData, ps_ECO_Hora_Fin_Semana_ED, CStr(Me._Param.ECO_Hora_Fin_Semana_ED))
            Save(oData, ps_ECO_Hora_Ini_Sabado_ED, CStr(Me._Param.ECO_Hora_Ini_Sabado_ED))
            Save(oData, ps_ECO_Hora_Fin_Sabado_ED, CStr(Me._Param.ECO_Hora_Fin_Sabado_ED))
            Save(oData, ps_ECO_Hora_Ini_Domingo_ED, CStr(Me._Param.ECO_Hora_Ini_Domingo_ED))
            Save(oData, ps_ECO_Hora_Fin_Domingo_ED, CStr(Me._Param.ECO_Hora_Fin_Domingo_ED))
            Save(oData, ps_ECO_Horas_Intervalo_ED, CStr(Me._Param.ECO_Horas_Intervalo_ED))

            ' Or evaluates both sides. VB compares Nothing as an empty string, so a Nothing member
            ' gives False on the second test instead of an error. Both Nothing and "0" end up
            ' stored as empty.
            If IsNothing(Me._Param.Interfaz_Cedi_Tipo) Or Me._Param.Interfaz_Cedi_Tipo = "0" Then
                Save(oData, ps_Interfaz_Cedi_Tipo, "")
            Else
                Save(oData, ps_Interfaz_Cedi_Tipo, Me._Param.Interfaz_Cedi_Tipo)
            End If

            ' Null and empty both store an empty string, which Load reads back as an empty URL.
            If Not String.IsNullOrEmpty(Me._Param.Interfaz_URL) Then
                Save(oData, ps_Interfaz_URL, Me._Param.Interfaz_URL)
            Else
                Save(oData, ps_Interfaz_URL, "")
            End If

            'Cuando cambia el documento por defecto de la sucursal, se actualiza las cajas.
            If Not Me.Modifica_Default_Doc_Caja Then
                Throw New Exception("No se ha podido actualizar los documentos por defecto de las cajas de la sucursal. Verifique.")
            End If

            Me._Transaccion.Commit()
            Return True
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            ' Runs after logging and covers the delete and every insert done before the failure.
            Me._Transaccion.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Updates only the seven time settings, each by deleting its row and inserting it again.
    ''' Unlike Save, it leaves the branch's other parameters and its cajas untouched. It is declared
    ''' without a return type, so the True or False comes back boxed as Object.
    ''' </summary>
    Public Function GuardarDashboardEstado()
        Try
            Me._Transaccion.BeginTransaction()

            Dim oData As New TInsert(Me._Transaccion.Conexion)
            ' Reused for every name. Eliminar clears it and sets its filters again each time.
            Dim oDel As New TDelete(Me._Transaccion.Conexion)

            'Eliminando Lo parametros antes de insertar
            Eliminar(oDel, ps_Hora_Apertura_Sucursal)
            Save(oData, ps_Hora_Apertura_Sucursal, Format(Me._Param.Hora_Apertura_Sucursal, "yyyy-MM-dd HH:mm:ss"))
            Eliminar(oDel, ps_Hora_Cierre_Sucursal)
            Save(oData, ps_Hora_Cierre_Sucursal, Format(Me._Param.Hora_Cierre_Sucursal, "yyyy-MM-dd  HH:mm:ss"))
            Eliminar(oDel, ps_Minutos_Aviso_Alerta)
            Save(oData, ps_Minutos_Aviso_Alerta, Me._Param.Minutos_Aviso_Alerta)
            Eliminar(oDel, ps_Hora_Boletaje)
            Save(oData, ps_Hora_Boletaje, Format(Me._Param.Hora_Boletaje, "yyyy-MM-dd HH:mm:ss"))
            Eliminar(oDel, ps_Hora_Entrada_Local)
            Save(oData, ps_Hora_Entrada_Local, Format(Me._Param.Hora_Entrada_Local, "yyyy-MM-dd HH:mm:ss"))
            Eliminar(oDel, ps_Hora_Maxima_Sincronizacion)
            Save(oData, ps_Hora_Maxima_Sincronizacion, Format(Me._Param.Hora_Maxima_Sincronizacion, "yyyy-MM-dd HH:mm:ss"))
            Eliminar(oDel, ps_Hora_Maxima_Calculo_Precio)
            Save(oData, ps_Hora_Maxima_Calculo_Precio, Format(Me._Param.Hora_Maxima_Calculo_Precio, "yyyy-MM-dd HH:mm:ss"))

            ' Commits the seven delete and insert pairs together. Any failure before this point
            ' rolls all of them back.
            Me._Transaccion.Commit()
            Return True 'cuando todo ha salido bien
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Me._Transaccion.RollBack()
            Return False
        End Try
    End Function

    'Eliminar con Tdelete
    Private Sub Eliminar(ByVal pDelete As TDelete, ByVal pValor As String)
        ' Clear drops the table and filters of the previous call, so each delete targets only the
        ' one name passed in.
        pDelete.Clear()
        pDelete.Table = "Parametro_Sucursal"
        pDelete.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Param.Empresa))
        pDelete.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(Me._Param.Sucursal))
        ' The name filter limits the delete to one parameter of the branch, unlike the branch-wide
        ' delete in Save.
        pDelete.Where(New TField("Parametro_Nombre"), OperadoresFiltros.Igual, New TValue(pValor))
        ' Throws so the caller's catch rolls back the transaction.
        If Not pDelete.Execute() Then
            Throw New Exception(pDelete.MSG_Error)
        End If
    End Sub

    'Cuando hay cambiamos el document default de la ventana de parametros de la sucursal, es
    'necesario actualizar el document default de las cajas de la sucursal
    Private Function Modifica_Default_Doc_Caja() As Boolean
        Try
            ' Finds one subdocument of document id 1 for the company whose electronic-invoice
            ' settings match Sucursal_Genera_FE. It then writes that id into every Caja of the
            ' branch. Documento_Default is not consulted.
            Dim oDataUpd As New TUpdate(Me._Transaccion.Conexion)
            Dim oData As New TQuery(Me._Transaccion.Conexion)
            ' The raw field text puts Top(1) into the select list and aliases the column as Id,
            ' which is the name read back below.
            oData.Selected(New TField(" Top(1) SubDoc_Id as Id "))
            oData.From(New TFrom("SubDocumento", "A", True))
            oData.From(New TFrom("SubDocumento_Tipo_Consecutivo", "B", True))
            oData.Where(New TField("A", "SubDoc_Tipo_Consecutivo"), OperadoresFiltros.Igual, New TField("B", "SubDoc_Tipo_Consecutivo"))
            oData.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Param.Empresa))
            oData.Where(New TField("A", "Doc_Id"), OperadoresFiltros.Igual, New TValue(1))
            ' With FE on, the subdocument must be an electronic invoice with consecutive type TQ,
            ' and its consecutive type must be marked as a branch FE type. With FE off, the three
            ' conditions become 0, NA and 0.
            If Me._Param.Sucursal_Genera_FE Then
                oData.Where(New TField("A", "SubDoc_EsFacturaElectronica"), OperadoresFiltros.Igual, New TValue(1))
                oData.Where(New TField("A", "SubDoc_Tipo_Consecutivo"), OperadoresFiltros.Igual, New TValue("TQ"))
                oData.Where(New TField("B", "SubDoc_Tipo_Es_Sucursal_FE"), OperadoresFiltros.Igual, New TValue(1))

            Else
                oData.Where(New TField("A", "SubDoc_EsFacturaElectronica"), OperadoresFiltros.Igual, New TValue(0))
                oData.Where(New TField("A", "SubDoc_Tipo_Consecutivo"), OperadoresFiltros.Igual, New TValue("NA"))
                oData.Where(New TField("B", "SubDoc_Tipo_Es_Sucursal_FE"), OperadoresFiltros.Igual, New TValue(0))

            End If

            If oData.Open Then
                ' Finding no matching subdocument is not an error: the cajas stay as they are and
                ' the method still returns True.
                If oData.RowCount > 0 Then
                    oDataUpd.Table = "Caja"
                    ' Tipo_Id is set to 1 together with the new subdocument and the update time.
                    oDataUpd.SetValue("Tipo_Id", New TValue(1))
                    oDataUpd.SetValue("Caja_Fec_Actualizacion", New TValue(Now))
                    ' Id is the alias given in the select text above.
                    oDataUpd.SetValue("SubDoc_Id", New TValue(oData.Data.Rows(0).Item("Id")))
                    ' Every caja of the branch is updated, whatever subdocument it had before.
                    oDataUpd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Param.Empresa))
                    oDataUpd.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(Me._Param.Sucursal))
                    If oDataUpd.Execute Then
                        Return True
                    Else
                        Return False
                    End If
                End If
                Return True
            Else
                ' A failed query returns False, which Save turns into an exception and a rollback.
                Return False
            End If

        Catch ex As Exception
            ' Rethrows the exception unchanged, so Save's catch logs it and rolls back.
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Looks up one parameter's raw text and hands it back through MSG_Error instead of the return
    ''' value. True means the text there is the value. If the query opens but finds no row, Rows(0)
    ''' throws and the catch leaves "0" with False, the same as a failed query. Only the return flag
    ''' separates a stored "0" from a failure.
    ''' </summary>
    Public Function ObtieneParametroSucursal(ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pParametro_Nombre As String) As Boolean
        Try
            Dim oData As New TQuery(Me._Transaccion.Conexion)
            oData.Selected(New TField("A", "Parametro_Valor"))
            oData.From(New TFrom("Parametro_Sucursal", "A", True))

            oData.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
            oData.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_id))
            ' Name filter. The text must match the stored name exactly, for example Mostrar
            ' Sugerido with its space.
            oData.Where(New TField("A", "Parametro_Nombre"), OperadoresFiltros.Igual, New TValue(pParametro_Nombre))

            If oData.Open Then
                ' The value is delivered through _MsgError. Callers read it with MSG_Error after a
                ' True return.
                Me._MsgError = CStr(CType(oData, TSql).Data.Rows(0).Item("Parametro_Valor"))
                Return True
            Else
                ' Assigning the number 0 to the String field stores "0".
                Me._MsgError = 0
                Return False
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = 0
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserts one parameter row for Param's Empresa and Sucursal, with the current time as its
    ''' update date. The TInsert is cleared first because callers reuse one instance. A failed
    ''' insert throws with the parameter name in front of the database message, for example Latitud
    ''' followed by the error, so the log shows which setting stopped the save.
    ''' </summary>
    Private Sub Save(pInsert As TInsert, pCampo As String, pValor As String)
        pInsert.Clear()
        pInsert.Table = "Parametro_Sucursal"
        pInsert.Into("Emp_Id", New TValue(Me._Param.Empresa))
        pInsert.Into("Suc_Id", New TValue(Me._Param.Sucursal))
        pInsert.Into("Parametro_Nombre", New TValue(pCampo))
        pInsert.Into("Parametro_Valor", New TConjuntoString(pValor))
        pInsert.Into("Parametro_Fec_Actualizacion", New TValue(Now))
        If Not pInsert.Execute() Then
            Throw New Exception(pCampo & " " & pInsert.MSG_Error)
        End If
    End Sub

    ''' <summary>
    ''' Fills Param from the rows of the public Load in two stages. It first assigns defaults, then
    ''' walks every row and overwrites the member whose constant matches Parametro_Nombre, ignoring
    ''' names with no matching Case. A conversion error outside the guarded date cases ends the loop
    ''' early, leaves later rows unapplied and puts the message in _MsgError for the caller to
    ''' raise. With no rows, a separate set of defaults is applied instead.
    ''' </summary>
    Private Sub Load(pData As DataTable)
        Try
            If pData.Rows.Count > 0 Then
                ' The names are taken from the first row, since the join repeats them on every
                ' row. The no-rows path does not assign them.
                Me._Param.Empresa_Nombre = CStr(pData.Rows(0).Item("Emp_Nombre"))
                Me._Param.Sucursal_Nombre = CStr(pData.Rows(0).Item("Suc_Nombre"))

                ' Defaults applied before the loop. A setting without a row keeps the value given
                ' here; for example, with no Apartado_Dias row, Dias_Vencimiento_Apartado stays
                ' 60.
                Me._Param.Dias_Vencimiento_Apartado = 60
                Me._Param.Plazo_Dias_Extension_Apto = 0
                Me._Param.Politica_Existencia_Apartado = ManejoExistenciaApartado.Ninguno
                Me._Param.Fecha_Vencimiento_Apartado = Now
                Me._Param.Pagos_Apartados = "123"
                Me._Param.Bodega_Facturacion = 1
                Me._Param.Bodega_Recepcion_Mercaderia = 1
                Me._Param.Bodega_Danado = 1
                Me._Param.CantidadMaximaXLinea = 999
                Me._Param.MontoMaximoCambioMoneda = 99999999
                Me._Param.Cliente_Default = 1
                Me._Param.Descuento_Caja = 0
                Me._Param.DevolucionesDeOtrasSucursales = True
                Me._Param.RembolsoEnDevoluciones = False
                Me._Param.VerificarDevolucionContraFactura = True
                Me._Param.Facturacion_Negativa = True
                Me._Param.Marcar_Facturacion_Negativa = True
                Me._Param.Pagos_Facturacion = "123"
                Me._Param.Manejo_Cortes_En_PV = True
                Me._Param.Monto_AbonoInicial = 25
                Me._Param.Monto_Maximo_Facturado = 100000
                Me._Param.MontoMaximoXLinea = 100000
                Me._Param.Mostrar_Sugerido = True
                Me._Param.NotasCreditoDeOtrasSucursales = False
                Me._Param.EsPorcentaje_AbonoInicial = True
                ' The enum default is stored later by Save as its integer value.
                Me._Param.Documento_Default = TTipoDoc.Factura_Contado
                Me._Param.Vendedor_Default = 1
                Me._Param.VentaBajoCosto = False
                Me._Param.Corte_Picking_Detalle = "A1"
                Me._Param.Orden_Bodega_Detalle = "Y"
                Me._Param.Cambiar_Vend_Iniciar_Doc = False
                Me._Param.Ticket1_Pie = ""
                Me._Param.Ticket2_Pie = ""
                Me._Param.Ticket3_Pie = ""
                Me._Param.Ticket4_Pie = ""
                Me._Param.TicketRegalo_Pie = ""
                Me._Param.TicketRecibo_Pie = ""
                Me._Param.Ticket1_Copias = 0
                Me._Param.Ticket2_Copias = 0
                Me._Param.Ticket3_Copias = 0
                Me._Param.Ticket4_Copias = 0
                Me._Param.Retiro_Copias = 0
                Me._Param.Porcentaje_Maximo_Descuento = 0
                Me._Param.Tipo_Venta_Permitida = 0
                Me._Param.AplicarDescuentosApartados = False
                Me._Param.Imprimir_Totales_Factura_Otra_Moneda = False
                Me._Param.Moneda_Imprimir_Totales = 0
                Me._Param.Ticket_Recibo_Copias = 0
                Me._Param.Ticket_Anulacion_Apartado_Pie = ""
                Me._Param.Ticket_Anulacion_Apartado_Copias = 0
                Me._Param.Email_Encargado_Facturacion = ""
                Me._Param.Format_Ticket = 0
                Me._Param.Porcentaje_A = 80
                Me._Param.Porcentaje_B = 15
                Me._Param.Porcentaje_C = 5
                Me._Param.ABC_Meses = 0
                Me._Param.ABC_Tipo = 0
                Me._Param.ABC_Padre_Hereda_Hijo = True
                Me._Param.ABC_Calcular_Hijo = True
                Me._Param.Factor_Redondeo = 0
                Me._Param.Display_Mostrar_Precio_Maximo = False
                Me._Param.Display_Precio_Venta = 0
                Me._Param.Display_Precio_Adicional = ""
                Me._Param.Parametrizado = False
                Me._Param.Tiempo_Monitoreo_Express = 0
                Me._Param.Preventa_PickingList = False
                Me._Param.Punto_Venta_PickingList = False
                Me._Param.Solicita_Cant_Art_Fact_Prev = False
                Me._Param.Ver_Articulos_Sustitutos_Busqueda = False
                Me._Param.Ver_Articulos_Sugeridos_Busqueda = False
                Me._Param.Ver_Incentivos_Busqueda = False
                Me._Param.Activar_Busqueda_Lectura_Codigo = False
                Me._Param.Recibo_CXC_Copias = 0
                Me._Param.Tipo_Precio_Sucursal = 1
                Me._Param.Permite_Otorgar_Regalias = False
                Me._Param.Mov_Inv_Regalia = 0
                Me._Param.Regalia_Sucursal_Destino = 0
                Me._Param.Regalia_Bodega_Destino = 0
                Me._Param.No_Aplica_Vendedor_Defecto = False
                Me._Param.Ver_Codigo_Interno_Busqueda = False
                Me._Param.Ajuste_Produccion_Post_Venta = False
                Me._Param.Solicita_TipoDocumento = False
                ' No row name maps to these two members and Save never writes them, so after Load
                ' they are False.
                Me._Param.Siempre_Local = False
                Me._Param.Escaneo_Preventa_Local_Articulos = False
                Me._Param.Bonificacion_Cobra_Impuestos = False
                Me._Param.Devolucion_Autom_Entradas = False
                Me._Param.Monto_Optimo_Inventario = 0
                Me._Param.Consulta_Existencia_Relacion = "GENERAL"
                Me._Param.Consulta_Existencia_Ubicacion = "GENERAL"
                Me._Param.Cantidad_MaximaABC = 0
                Me._Param.Inventario_Seguridad = 0
                Me._Param.Dias_Reabastecimiento = 0
                Me._Param.Solicita_Tipo_Descuento_Inicia_Trans = False
                Me._Param.Sucursal_Factura_Electronica = 0
                Me._Param.Genera_CAI = False
                Me._Param.Tipo_Lector_Huella = 0
                Me._Param.Picking_Hand_Held = False
                Me._Param.Picking_Audita = False
                Me._Param.Picking_Hand_Held_Editar_Cantidad = True
                Me._Param.Picking_Hand_Held_Controlar_Ceros = False
                Me._Param.Visualizar_Monitor_PreVenta = False
                Me._Param.Solicitar_Numeracion_Manual_PreVenta = False
                Me._Param.Sucursal_Genera_FE = False


                ' Boletaje, interface, Aplica_Lotes and ECO defaults set here apply only on the
                ' rows-present path. The ECO values here (10 orders, 60 minutes, 1 for
                ' Cant_Encargados, hours 0 to 23, LKMJVSD) differ from the zeros and empty strings
                ' the no-rows path uses.
                Me._Param.Boletaje_CantidadXDia = 100
                Me._Param.Boletaje_ConteoVeces = 1
                Me._Param.Boletaje_DiasAContar = ""
                Me._Param.Boletaje_Activo = False
                Me._Param.Boletaje_Fecha_Inicio = DateTime.Now
                Me._Param.Boletaje_Frecuencia = 1
                Me._Param.Boletaje_Tipo = "mes"

                ' From here on, the record is reached through the Param property instead of the
                ' field. Both refer to the same _Param.
                Param.Interfaz_Tercero = False
                Param.Interfaz_Tercero_Base_Datos = ""
                Param.Interfaz_Tercero_Contrasena = ""
                Param.Interfaz_Tercero_Servidor = ""
                Param.Interfaz_Tercero_Usuario = ""
                Param.Interfaz_Cedi_Tipo = ""
                Param.Interfaz_URL = ""

                Param.Aplica_Lotes = False
                Param.Permite_Proforma_Saldos_Negativos = False

                Param.ECO_Activar_Calendario_RT = False
                Param.ECO_Limite_Ordenes_Intervalo_RT = 10
                Param.ECO_Min_Reservar_Tiempo_Intervalo_RT = 60
                Param.ECO_Cant_Encargados_Servicio_Pickup_RT = 1
                Param.ECO_Dias_Semanas_Atencion_RT = "LKMJVSD"
                Param.ECO_Hora_Ini_Semana_RT = 0
                Param.ECO_Hora_Fin_Semana_RT = 23
                Param.ECO_Hora_Ini_Sabado_RT = 0
                Param.ECO_Hora_Fin_Sabado_RT = 23
                Param.ECO_Hora_Ini_Domingo_RT = 0
                Param.ECO_Hora_Fin_Domingo_RT = 23
                Param.ECO_Horas_Intervalo_RT = 1

                Param.ECO_Activar_Calendario_ED = False
                Param.ECO_Limite_Ordenes_Intervalo_ED = 10
                Param.ECO_Min_Reservar_Tiempo_Intervalo_ED = 60
                Param.ECO_Cant_Encargados_Servicio_Pickup_ED = 1
                Param.ECO_Dias_Semanas_Atencion_ED = "LKMJVSD"
                Param.ECO_Hora_Ini_Semana_ED = 0
                Param.ECO_Hora_Fin_Semana_ED = 23
                Param.ECO_Hora_Ini_Sabado_ED = 0
                Param.ECO_Hora_Fin_Sabado_ED = 23
                Param.ECO_Hora_Ini_Domingo_ED = 0
                Param.ECO_Hora_Fin_Domingo_ED = 23
                Param.ECO_Horas_Intervalo_ED = 1

                ' Each row overwrites the member for its name. If two rows share a name, the one
                ' read later wins.
                For Each oRow As DataRow In pData.Rows
                    ' Compares the Object value with the String constants. Each name appears in
                    ' one Case only, and a row with an unknown name falls through without effect.
                    Select Case oRow.Item("Parametro_Nombre")
                        Case ps_Apartado_Dias
                            Me._Param.Dias_Vencimiento_Apartado = CInt(oRow.Item("Parametro_Valor"))
                        Case ps_Apartado_Plazo_Dias_Extencion_Apto
                            Me._Param.Plazo_Dias_Extension_Apto = CInt(oRow.Item("Parametro_Valor"))
                        Case ps_Existencia_Apartado
                            ' The CInt result is assigned to the enum member through implicit
                            ' conversion, so a number with no matching enum member is still
                            ' accepted.
                            Me._Param.Politica_Existencia_Apartado = CInt(oRow.Item("Parametro_Valor"))
                        Case ps_Apartado_Fecha
                            ' Only the date settings have their own Try, so a bad date falls back
                            ' to Now instead of stopping the loop. For example, stored text abc
                            ' gives the time of the load.
                            Try
                                Me._Param.Fecha_Vencimiento_Apartado = CDate(oRow.Item("Parametro_Valor"))
                            Catch ex As Exception
                                Me._Param.Fecha_Vencimiento_Apartado = Now
                            End Try
                        Case ps_Apartado_Pago
                            Me._Param.Pagos_Apartados = CStr(oRow.Item("Parametro_Valor"))
                        Case ps_Bodega_Facturacion
                            Me._Param.Bodega_Facturacion = CInt(oRow.Item("Parametro_Valor"))
                        Case ps_Bodega_RecepcionMercadera
                            Me._Param.Bodega_Recepcion_Mercaderia = CInt(oRow.Item("Parametro_Valor"))
                        Case ps_Bodega_Danado
                            Me._Param.Bodega_Danado = CInt(oRow.Item("Parametro_Valor"))
                        Case ps_CantidadMaximaXLinea
                            Me._Param.CantidadMaximaXLinea = CInt(oRow.Item("Parametro_Valor"))
                        Case ps_MontoMaximoCambioMoneda
                            Me._Param.MontoMaximoCambioMoneda = CDbl(oRow.Item("Parametro_Valor"))
                        Case ps_Cliente_Default
                            Me._Param.Cliente_Default = CInt(oRow.Item("Parametro_Valor"))
                        Case ps_DescuentoCaja
                            Me._Param.Descuento_Caja = CDbl(oRow.Item("Parametro_Valor"))
                        Case ps_Devolucion_Otras
                            ' An exact match with SI yields True, while NO, an empty value or any
                            ' other text yields False. The IIf around the comparison does not
                            ' change that result.
                            Me._Param.DevolucionesDeOtrasSucursales = IIf(CBool(oRow.Item("Parametro_Valor") = Valor_Boolean_True), True, False)
                        Case ps_Devolucion_Reembolso
                            Me._Param.RembolsoEnDevoluciones = IIf(CBool(oRow.Item("Parametro_Valor") = Valor_Boolean_True), True, False)
                        Case ps_Devolucion_Verificar
                            Me._Param.VerificarDevolucionContraFactura = IIf(CBool(oRow.Item("Parametro_Valor") = Valor_Boolean_True), True, False)
                        Case ps_Facturacion_Negativa
                            Me._Param.Facturacion_Negativa = IIf(CBool(oRow.Item("Parametro_Valor") = Valor_Boolean_True), True, False)
                        Case ps_Marcar_Facturacion_Negativa
                            Me._Param.Marcar_Facturacion_Negativa = IIf(CBool(oRow.Item("Parametro_Valor") = Valor_Boolean_True), True, False)
                        Case ps_Facturacion_Pago
                            Me._Param.Pagos_Facturacion = CStr(oRow.Item("Parametro_Valor"))
                        Case ps_Manejo_Cortes_PV
                            Me._Param.Manejo_Cortes_En_PV = IIf(CBool(oRow.Item("Parametro_Valor") = Valor_Boolean_True), True, False)
                        Case ps_Monto_AbonoInicial
                            Me._Param.Monto_AbonoInicial = CDbl(oRow.Item("Parametro_Valor"))
                        Case ps_Monto_Maximo_Facturado
                            Me._Param.Monto_Maximo_Facturado = CDbl(oRow.Item("Parametro_Valor"))
                        Case ps_MontoMaximoXLinea
                            Me._Param.MontoMaximoXLinea = CDbl(oRow.Item("Parametro_Valor"))
                        Case ps_Mostrar_Sugerido
                            Me._Param.Mostrar_Sugerido = IIf(CBool(oRow.Item("Parametro_Valor") = Valor_Boolean_True), True, False)
                        Case ps_Mov_Inventario_Default_Salida
                            Me._Param.Mov_Inv_Default_Salida = CInt(oRow.Item("Parametro_Valor"))
                        Case ps_Mov_Inventario_Default_Devolucion
                            Me._Param.Mov_Inv_Default_Devolucion = CInt(oRow.Item("Parametro_Valor"))
                        Case ps_NotaCredito_Otras
                            Me._Param.NotasCreditoDeOtrasSucursales = IIf(CBool(oRow.Item("Parametro_Valor") = Valor_Boolean_True), True, False)
                        Case ps_Porcentaje_AbonoInicial
                            Me._Param.EsPorcentaje_AbonoInicial = IIf(CBool(oRow.Item("Parametro_Valor") = Valor_Boolean_True), True, False)
                        Case ps_Documento_Default
                            ' The integer is assigned to the TTipoDoc member through implicit
                            ' conversion, mirroring Save's CInt of the enum.
                            Me._Param.Documento_Default = CInt(oRow.Item("Parametro_Valor"))
                        Case ps_Vendedor_Default
                            Me._Param.Vendedor_Default = CInt(oRow.Item("Parametro_Valor"))
                        Case ps_VentaBajoCosto
                            Me._Param.VentaBajoCosto = IIf(CBool(oRow.Item("Parametro_Valor") = Valor_Boolean_True), True, False)
                        Case ps_CorteDetalle
                            Me._Param.Corte_Picking_Detalle = CStr(oRow.Item("Parametro_Valor"))
                        Case ps_PosicionDetalle
                            Me._Param.Orden_Bodega_Detalle = CStr(oRow.Item("Parametro_Valor"))
                        Case PS_Cambiar_Vend_Iniciar_Doc
                            Me._Param.Cambiar_Vend_Iniciar_Doc = IIf(CBool(oRow.Item("Parametro_Valor") = Valor_Boolean_True), True, False)
                        Case ps_Ticket1_Pie
                            Me._Param.Ticket1_Pie = CStr(oRow.Item("Parametro_Valor"))
                        Case ps_Ticket2_Pie
                            Me._Param.Ticket2_Pie = CStr(oRow.Item("Parametro_Valor"))
                        Case ps_Ticket3_Pie
                            Me._Param.Ticket3_Pie = CStr(oRow.Item("Parametro_Valor"))
                        Case ps_Ticket4_Pie
                            Me._Param.Ticket4_Pie = CStr(oRow.Item("Parametro_Valor"))
                        Case ps_Ticket5_Pie
                            Me._Param.Ticket5_Pie = CStr(oRow.Item("Parametro_Valor"))
                        Case ps_TicketRegalo_Pie
                            Me._Param.TicketRegalo_Pie = CStr(oRow.Item("Parametro_Valor"))
                        Case ps_TicketRecibo_Pie
                            Me._Param.TicketRecibo_Pie = CStr(oRow.Item("Parametro_Valor"))
                        Case ps_Ticket1_Copias
                            Me._Param.Ticket1_Copias = CInt(oRow.Item("Parametro_Valor"))
                        Case ps_Ticket2_Copias
                            Me._Param.Ticket2_Copias = CInt(oRow.Item("Parametro_Valor"))
                        Case ps_Ticket3_Copias
                            Me._Param.Ticket3_Copias = CInt(oRow.Item("Parametro_Valor"))
                        Case ps_Ticket4_Copias
                            Me._Param.Ticket4_Copias = CInt(oRow.Item("Parametro_Valor"))
                        Case ps_Ticket5_Copias
                            Me._Param.Ticket5_Copias = CInt(oRow.Item("Parametro_Valor"))
                        Case ps_Retiro_Copias
                            Me._Param.Retiro_Copias = CInt(oRow.Item("Parametro_Valor"))
                        Case ps_Porcentaje_Maximo_Descuento
                            Me._Param.Porcentaje_Maximo_Descuento = CDbl(oRow.Item("Parametro_Valor"))
                        Case ps_Tipo_Venta_Permitida
                            Me._Param.Tipo_Venta_Permitida = CInt(oRow.Item("Parametro_Valor"))
                        Case ps_AplicarDescuentosApartados
                            Me._Param.AplicarDescuentosApartados = IIf(CBool(oRow.Item("Parametro_Valor") = Valor_Boolean_True), True, False)
                        Case ps_Imprimir_Totales_Factura_Otra_Moneda
                            Me._Param.Imprimir_Totales_Factura_Otra_Moneda = IIf(CBool(oRow.Item("Parametro_Valor") = Valor_Boolean_True), True, False)
                        Case ps_Moneda_Imprimir_Totales
                            Me._Param.Moneda_Imprimir_Totales = CInt(oRow.Item("Parametro_Valor"))
                        Case ps_TicketRecibo_Copias
                            Me._Param.Ticket_Recibo_Copias = CInt(oRow.Item("Parametro_Valor"))
                        Case ps_TicketAnulacion_Apartado_Pie
                            Me._Param.Ticket_Anulacion_Apartado_Pie = CStr(oRow.Item("Parametro_Valor"))
                        Case ps_TicketAnulacion_Apartado_Copias
                            Me._Param.Ticket_Anulacion_Apartado_Copias = CInt(oRow.Item("Parametro_Valor"))
                        Case ps_Email_Encargado_Facturacion
                            Me._Param.Email_Encargado_Facturacion = CStr(oRow.Item("Parametro_Valor"))
                        Case ps_Format_Ticket
                            Me._Param.Format_Ticket = CDbl(oRow.Item("Parametro_Valor"))
                        Case ps_Porcentaje_A
                            Me._Param.Porcentaje_A = CDbl(oRow.Item("Parametro_Valor"))
                        Case ps_Porcentaje_B
                            Me._Param.Porcentaje_B = CDbl(oRow.Item("Parametro_Valor"))
                        Case ps_Porcentaje_C
                            Me._Param.Porcentaje_C = CDbl(oRow.Item("Parametro_Valor"))
                        Case ps_ABC_Meses
                            Me._Param.ABC_Meses = CInt(oRow.Item("Parametro_Valor"))
                        Case ps_ABC_Tipo
                            Me._Param.ABC_Tipo = CInt(oRow.Item("Parametro_Valor"))
                        Case ps_ABC_Padre_Hereda_Hijo
                            Me._Param.ABC_Padre_Hereda_Hijo = IIf(CBool(oRow.Item("Parametro_Valor") = Valor_Boolean_True), True, False)
                        Case ps_ABC_Calcular_Hijo
                            Me._Param.ABC_Calcular_Hijo = IIf(CBool(oRow.Item("Parametro_Valor") = Valor_Boolean_True), True, False)

                        Case ps_Factor_Redondeo
                            Me._Param.Factor_Redondeo = CDbl(oRow.Item("Parametro_Valor"))

                        Case ps_Display_Mostrar_Precio_Maximo
                            Me._Param.Display_Mostrar_Precio_Maximo = IIf(CBool(oRow.Item("Parametro_Valor") = Valor_Boolean_True), True, False)
                        Case ps_Display_Precio_Venta
                            Me._Param.Display_Precio_Venta = CInt(oRow.Item("Parametro_Valor"))
                        Case ps_Display_Precio_Adicional
                            Me._Param.Display_Precio_Adicional = CStr(oRow.Item("Parametro_Valor"))

                        Case ps_Parametrizado
                            Me._Param.Parametrizado = IIf(CBool(oRow.Item("Parametro_Valor") = Valor_Boolean_True), True, False)
                        Case ps_Tiempo_Monitoreo_Express
                            Me._Param.Tiempo_Monitoreo_Express = CInt(oRow.Item("Parametro_Valor"))
                        Case ps_Preventa_PickingList
                            Me._Param.Preventa_PickingList = IIf(CBool(oRow.Item("Parametro_Valor") = Valor_Boolean_True), True, False)
                        Case ps_Punto_Venta_PickingList
                            Me._Param.Punto_Venta_PickingList = IIf(CBool(oRow.Item("Parametro_Valor") = Valor_Boolean_True), True, False)
                        Case ps_Solicita_Cantidad_Articulo_Fact_Prev
                            Me._Param.Solicita_Cant_Art_Fact_Prev = IIf(CBool(oRow.Item("Parametro_Valor") = Valor_Boolean_True), True, False)

                        Case ps_Ver_Articulos_Sustitutos_Busqueda
                            Me._Param.Ver_Articulos_Sustitutos_Busqueda = IIf(CBool(oRow.Item("Parametro_Valor") = Valor_Boolean_True), True, False)
                        Case ps_Ver_Articulos_Sugeridos_Busqueda
                            Me._Param.Ver_Articulos_Sugeridos_Busqueda = IIf(CBool(oRow.Item("Parametro_Valor") = Valor_Boolean_True), True, False)
                        Case ps_Ver_Incentivos_Busqueda
                            Me._Param.Ver_Incentivos_Busqueda = IIf(CBool(oRow.Item("Parametro_Valor") = Valor_Boolean_True), True, False)
                        Case ps_Activar_Busqueda_Lectura_Codigo
                            Me._Param.Activar_Busqueda_Lectura_Codigo = IIf(CBool(oRow.Item("Parametro_Valor") = Valor_Boolean_True), True, False)

                        Case ps_Recibo_CXC_Copias
                            Me._Param.Recibo_CXC_Copias = CInt(oRow.Item("Parametro_Valor"))
                        Case ps_Tipo_Precio_Sucursal
                            Me._Param.Tipo_Precio_Sucursal = CInt(oRow.Item("Parametro_Valor"))

                        Case ps_Permite_Otorgar_Regalias
                            Me._Param.Permite_Otorgar_Regalias = IIf(CBool(oRow.Item("Parametro_Valor") = Valor_Boolean_True), True, False)
                        Case ps_Mov_Inv_Regalia
                            Me._Param.Mov_Inv_Regalia = CInt(oRow.Item("Parametro_Valor"))

                        Case ps_Regalia_Sucursal_Destino
                            Me._Param.Regalia_Sucursal_Destino = CInt(oRow.Item("Parametro_Valor"))
                        Case ps_Regalia_Bodega_Destino
                            Me._Param.Regalia_Bodega_Destino = CInt(oRow.Item("Parametro_Valor"))
                        Case ps_No_Aplica_Vendedor_Defecto
                            Me._Param.No_Aplica_Vendedor_Defecto = IIf(CBool(oRow.Item("Parametro_Valor") = Valor_Boolean_True), True, False)
                        Case ps_Latitud
                            ' An empty stored value becomes "0.000", and a non-empty one is kept
                            ' as text. Length is looked up late-bound on the Object.
                            Me._Param.Latitud = CStr(IIf(oRow.Item("Parametro_Valor").length = 0, "0.000", oRow.Item("Parametro_Valor")))
                        Case ps_Longitud
                            Me._Param.Longitud = CStr(IIf(oRow.Item("Parametro_Valor").length = 0, "0.000", oRow.Item("Parametro_Valor")))
                        Case ps_Monto_Maximo_Acumulado
                            Me._Param.Maximo_Monto_Acumulado = CStr(oRow.Item("Parametro_Valor"))
                        Case ps_Solicita_Tipo_Impresion
                            Me._Param.Solicita_Tipo_Impresion = IIf(CBool(oRow.Item("Parametro_Valor") = Valor_Boolean_True), True, False)

                        Case ps_Ver_Codigo_Interno_Busqueda
                            Me._Param.Ver_Codigo_Interno_Busqueda = IIf(CBool(oRow.Item("Parametro_Valor") = Valor_Boolean_True), True, False)
                        Case ps_Ajuste_Produccion_Post_Venta
                            Me._Param.Ajuste_Produccion_Post_Venta = IIf(CBool(oRow.Item("Parametro_Valor") = Valor_Boolean_True), True, False)
                        Case ps_Solicita_TipoDocumento
                            Me._Param.Solicita_TipoDocumento = IIf(CBool(oRow.Item("Parametro_Valor") = Valor_Boolean_True), True, False)
                        Case ps_Bonificacion_Cobra_Impuestos
                            Me._Param.Bonificacion_Cobra_Impuestos = IIf(CBool(oRow.Item("Parametro_Valor") = Valor_Boolean_True), True, False)
                        Case ps_Devolucion_Autom_Entradas_Locales
                            Me._Param.Devolucion_Autom_Entradas = IIf(CBool(oRow.Item("Parametro_Valor") = Valor_Boolean_True), True, False)

                        Case ps_Monto_Optimo_Inventario
                            Me._Param.Monto_Optimo_Inventario = CDbl(oRow.Item("Parametro_Valor"))
                        Case ps_Consulta_Existencia_Relacion
                            Me._Param.Consulta_Existencia_Relacion = CStr(oRow.Item("Parametro_Valor"))
                        Case ps_Consulta_Existencia_Ubicacion
                            Me._Param.Consulta_Existencia_Ubicacion = CStr(oRow.Item("Parametro_Valor"))

                        Case ps_Cantidad_MaximaABC
                            ' Cantidad_MaximaABC, Inventario_Seguridad and Dias_Reabastecimiento
                            ' are all read with CDbl, so decimal text is accepted.
                            Me._Param.Cantidad_MaximaABC = CDbl(oRow.Item("Parametro_Valor"))
                        Case ps_Inventario_Seguridad
                            Me._Param.Inventario_Seguridad = CDbl(oRow.Item("Parametro_Valor"))
                        Case ps_Dias_Reabastecimiento
                            Me._Param.Dias_Reabastecimiento = CDbl(oRow.Item("Parametro_Valor"))
                        Case ps_Sucursal_Factura_Electronica
                            Me._Param.Sucursal_Factura_Electronica = CStr(oRow.Item("Parametro_Valor"))
                        Case ps_Solicita_Tipo_Descuento_Inicia_Trans
                            Me._Param.Solicita_Tipo_Descuento_Inicia_Trans = IIf(CBool(oRow.Item("Parametro_Valor") = Valor_Boolean_True), True, False)

                        Case ps_Genera_CAI
                            Me._Param.Genera_CAI = IIf(CBool(oRow.Item("Parametro_Valor") = Valor_Boolean_True), True, False)
                        Case ps_Tipo_Lector_Huella
                            Me._Param.Tipo_Lector_Huella = CInt(oRow.Item("Parametro_Valor"))
                        Case ps_Picking_Hand_Held
                            Me._Param.Picking_Hand_Held = IIf(CBool(oRow.Item("Parametro_Valor") = Valor_Boolean_True), True, False)
                        Case ps_Picking_Audita
                            Me._Param.Picking_Audita = IIf(CBool(oRow.Item("Parametro_Valor") = Valor_Boolean_True), True, False)
                        Case ps_Picking_Hand_Held_Editar_Cantidad
                            ' An inverse test: only an exact NO gives False, so an empty or
                            ' unexpected stored value yields True. That matches this flag's True
                            ' default.
                            Me._Param.Picking_Hand_Held_Editar_Cantidad = CBool(oRow.Item("Parametro_Valor") <> Valor_Boolean_False)
                        Case ps_Picking_Hand_Held_Controlar_Ceros
                            ' A plain comparison without IIf, with the same outcome as the other
                            ' flags: True only for SI.
                            Me._Param.Picking_Hand_Held_Controlar_Ceros = CBool(oRow.Item("Parametro_Valor") = Valor_Boolean_True)

                        Case ps_Visualizar_Monitor_PreVenta
                            Me._Param.Visualizar_Monitor_PreVenta = IIf(CBool(oRow.Item("Parametro_Valor") = Valor_Boolean_True), True, False)
                        Case ps_Solicitar_Numeracion_Manual_PreVenta
                            Me._Param.Solicitar_Numeracion_Manual_PreVenta = IIf(CBool(oRow.Item("Parametro_Valor") = Valor_Boolean_True), True, False)
                        Case ps_Sucursal_Genera_FE
                            Me._Param.Sucursal_Genera_FE = IIf(CBool(oRow.Item("Parametro_Valor") = Valor_Boolean_True), True, False)

                        Case pg_Boletaje_CantidadXDia
                            Me._Param.Boletaje_CantidadXDia = CInt(oRow.Item("Parametro_Valor"))
                        Case pg_Boletaje_ConteoVeces
                            Me._Param.Boletaje_ConteoVeces = CInt(oRow.Item("Parametro_Valor"))
                        Case pg_Boletaje_DiasAContar
                            Me._Param.Boletaje_DiasAContar = CStr(oRow.Item("Parametro_Valor"))
                        Case pg_Boletaje_Activo
                            Me._Param.Boletaje_Activo = IIf(CBool(oRow.Item("Parametro_Valor") = Valor_Boolean_True), True, False)
                        Case pg_Boletaje_Fecha_Inicio
                            ' No local Try here, unlike the dashboard times. An unparseable date
                            ' raises into the outer catch and stops the loop.
                            Me._Param.Boletaje_Fecha_Inicio = CDate(oRow.Item("Parametro_Valor"))
                        Case pg_Boletaje_Frecuencia
                            Me._Param.Boletaje_Frecuencia = CInt(oRow.Item("Parametro_Valor"))
                        Case pg_Boletaje_Tipo
                            Me._Param.Boletaje_Tipo = CStr(oRow.Item("Parametro_Valor"))


                        Case ps_Interfaz_Tercero
                            Me._Param.Interfaz_Tercero = IIf(CBool(oRow.Item("Parametro_Valor") = Valor_Boolean_True), True, False)
                        Case ps_Interfaz_Tercero_Servidor
                            Me._Param.Interfaz_Tercero_Servidor = CStr(oRow.Item("Parametro_Valor"))
                        Case ps_Interfaz_Tercero_Base_Datos
                            Me._Param.Interfaz_Tercero_Base_Datos = CStr(oRow.Item("Parametro_Valor"))
                        Case ps_Interfaz_Tercero_Usuario
                            Me._Param.Interfaz_Tercero_Usuario = CStr(oRow.Item("Parametro_Valor"))
                        Case ps_Interfaz_Tercero_Contrasena
                            ' Keeps both forms: the decoded text for editing, and the stored
                            ' encoded text that CrearStrConexionInterfazCedi puts into the
                            ' connection string.
                            Me._Param.Interfaz_Tercero_Contrasena = Desencriptar(CStr(oRow.Item("Parametro_Valor")))
                            Me._Param.Interfaz_Tercero_Contrasena_Encriptada = CStr(oRow.Item("Parametro_Valor"))
                        Case ps_Interfaz_Cedi_Tipo
                            Me._Param.Interfaz_Cedi_Tipo = CStr(oRow.Item("Parametro_Valor"))
                        Case ps_Interfaz_URL
                            Me._Param.Interfaz_URL = CStr(oRow.Item("Parametro_Valor"))

                        ' Dashboard times share the same pattern: parse with CDate, and fall back
                        ' to Now on failure so the loop continues.
                        Case ps_Hora_Cierre_Sucursal
                            Try
                                Me._Param.Hora_Cierre_Sucursal = CDate(oRow.Item("Parametro_Valor"))
                            Catch ex As Exception
                                Me._Param.Hora_Cierre_Sucursal = Now
                            End Try
                        Case ps_Hora_Apertura_Sucursal
                            Try
                                Me._Param.Hora_Apertura_Sucursal = CDate(oRow.Item("Parametro_Valor"))
                            Catch ex As Exception
                                Me._Param.Hora_Apertura_Sucursal = Now
                            End Try
                        Case ps_Minutos_Aviso_Alerta
                            ' The one dashboard setting read with CInt, and it has no local
                            ' fallback.
                            Me._Param.Minutos_Aviso_Alerta = CInt(oRow.Item("Parametro_Valor"))
                        Case ps_Hora_Entrada_Local

                            Try
                                Me._Param.Hora_Entrada_Local = CDate(oRow.Item("Parametro_Valor"))
                            Catch ex As Exception
                                Me._Param.Hora_Entrada_Local = Now
                            End Try
                        Case ps_Hora_Maxima_Sincronizacion
                            Try
                                Me._Param.Hora_Maxima_Sincronizacion = CDate(oRow.Item("Parametro_Valor"))
                            Catch ex As Exception
                                Me._Param.Hora_Maxima_Sincronizacion = Now
                            End Try
                        Case ps_Hora_Boletaje
                            Try
                                Me._Param.Hora_Boletaje = CDate(oRow.Item("Parametro_Valor"))
                            Catch ex As Exception
                                Me._Param.Hora_Boletaje = Now
                            End Try
                        Case ps_Hora_Maxima_Calculo_Precio
                            Try
                                Me._Param.Hora_Maxima_Calculo_Precio = CDate(oRow.Item("Parametro_Valor"))
                            Catch ex As Exception
                                Me._Param.Hora_Maxima_Calculo_Precio = Now
                            End Try

                        Case ps_Aplica_Lotes
                            Me._Param.Aplica_Lotes = IIf(CBool(oRow.Item("Parametro_Valor") = Valor_Boolean_True), True, False)
                        Case ps_Permite_Proforma_Saldos_Negativos
                            Me._Param.Permite_Proforma_Saldos_Negativos = IIf(CBool(oRow.Item("Parametro_Valor") = Valor_Boolean_True), True, False)

                        Case ps_ECO_Activar_Calendario_RT
                            Me._Param.ECO_Activar_Calendario_RT = IIf(CBool(oRow.Item("Parametro_Valor") = Valor_Boolean_True), True, False)
                        Case ps_ECO_Limite_Ordenes_Intervalo_RT
                            ' ECO counts and hours use CInt. A non-numeric value stops the loop
                            ' like any other numeric setting.
                            Me._Param.ECO_Limite_Ordenes_Intervalo_RT = CInt(oRow.Item("Parametro_Valor"))
                        Case ps_ECO_Min_Reservar_Tiempo_Intervalo_RT
                            Me._Param.ECO_Min_Reservar_Tiempo_Intervalo_RT = CInt(oRow.Item("Parametro_Valor"))
                        Case ps_ECO_Cant_Encargados_Servicio_Pickup_RT
                            Me._Param.ECO_Cant_Encargados_Servicio_Pickup_RT = CInt(oRow.Item("Parametro_Valor"))
                        Case ps_ECO_Dias_Semanas_Atencion_RT
                            Me._Param.ECO_Dias_Semanas_Atencion_RT = CStr(oRow.Item("Parametro_Valor"))
                        Case ps_ECO_Hora_Ini_Semana_RT
                            Me._Param.ECO_Hora_Ini_Semana_RT = CInt(oRow.Item("Parametro_Valor"))
                        Case ps_ECO_Hora_Fin_Semana_RT
                            Me._Param.ECO_Hora_Fin_Semana_RT = CInt(oRow.Item("Parametro_Valor"))
                        Case ps_ECO_Hora_Ini_Sabado_RT
                            Me._Param.ECO_Hora_Ini_Sabado_RT = CInt(oRow.Item("Parametro_Valor"))
                        Case ps_ECO_Hora_Fin_Sabado_RT
                            Me._Param.ECO_Hora_Fin_Sabado_RT = CInt(oRow.Item("Parametro_Valor"))
                        Case ps_ECO_Hora_Ini_Domingo_RT
                            Me._Param.ECO_Hora_Ini_Domingo_RT = CInt(oRow.Item("Parametro_Valor"))
                        Case ps_ECO_Hora_Fin_Domingo_RT
                            Me._Param.ECO_Hora_Fin_Domingo_RT = CInt(oRow.Item("Parametro_Valor"))
                        Case ps_ECO_Horas_Intervalo_RT
                            Me._Param.ECO_Horas_Intervalo_RT = CInt(oRow.Item("Parametro_Valor"))

                        Case ps_ECO_Activar_Calendario_ED
                            Me._Param.ECO_Activar_Calendario_ED = IIf(CBool(oRow.Item("Parametro_Valor") = Valor_Boolean_True), True, False)
                        Case ps_ECO_Limite_Ordenes_Intervalo_ED
                            Me._Param.ECO_Limite_Ordenes_Intervalo_ED = CInt(oRow.Item("Parametro_Valor"))
                        Case ps_ECO_Min_Reservar_Tiempo_Intervalo_ED
                            Me._Param.ECO_Min_Reservar_Tiempo_Intervalo_ED = CInt(oRow.Item("Parametro_Valor"))
                        Case ps_ECO_Cant_Encargados_Servicio_Pickup_ED
                            Me._Param.ECO_Cant_Encargados_Servicio_Pickup_ED = CInt(oRow.Item("Parametro_Valor"))
                        Case ps_ECO_Dias_Semanas_Atencion_ED
                            Me._Param.ECO_Dias_Semanas_Atencion_ED = CStr(oRow.Item("Parametro_Valor"))
                        Case ps_ECO_Hora_Ini_Semana_ED
                            Me._Param.ECO_Hora_Ini_Semana_ED = CInt(oRow.Item("Parametro_Valor"))
                        Case ps_ECO_Hora_Fin_Semana_ED
                            Me._Param.ECO_Hora_Fin_Semana_ED = CInt(oRow.Item("Parametro_Valor"))
                        Case ps_ECO_Hora_Ini_Sabado_ED
                            Me._Param.ECO_Hora_Ini_Sabado_ED = CInt(oRow.Item("Parametro_Valor"))
                        Case ps_ECO_Hora_Fin_Sabado_ED
                            Me._Param.ECO_Hora_Fin_Sabado_ED = CInt(oRow.Item("Parametro_Valor"))
                        Case ps_ECO_Hora_Ini_Domingo_ED
                            Me._Param.ECO_Hora_Ini_Domingo_ED = CInt(oRow.Item("Parametro_Valor"))
                        Case ps_ECO_Hora_Fin_Domingo_ED
                            Me._Param.ECO_Hora_Fin_Domingo_ED = CInt(oRow.Item("Parametro_Valor"))
                        Case ps_ECO_Horas_Intervalo_ED
                            Me._Param.ECO_Horas_Intervalo_ED = CInt(oRow.Item("Parametro_Valor"))

                    End Select
                Next
            Else
                ' No-rows defaults. Most values match the branch above, but Latitud, Longitud,
                ' Maximo_Monto_Acumulado and Interfaz_Tercero_Contrasena_Encriptada are set only
                ' here. The ECO values are zeros and empty strings. Boletaje and Aplica_Lotes are
                ' left as they were on Param.
                Me._Param.Dias_Vencimiento_Apartado = 60
                Me._Param.Plazo_Dias_Extension_Apto = 0
                Me._Param.Politica_Existencia_Apartado = ManejoExistenciaApartado.Ninguno
                Me._Param.Fecha_Vencimiento_Apartado = Now
                Me._Param.Pagos_Apartados = "123"
                Me._Param.Bodega_Facturacion = 1
                Me._Param.Bodega_Recepcion_Mercaderia = 1
                Me._Param.Bodega_Danado = 1
                Me._Param.CantidadMaximaXLinea = 999
                Me._Param.MontoMaximoCambioMoneda = 99999999
                Me._Param.Cliente_Default = 1
                Me._Param.Descuento_Caja = 0
                Me._Param.DevolucionesDeOtrasSucursales = True
                Me._Param.RembolsoEnDevoluciones = False
                Me._Param.VerificarDevolucionContraFactura = True
                Me._Param.Facturacion_Negativa = True
                Me._Param.Marcar_Facturacion_Negativa = True
                Me._Param.Pagos_Facturacion = "123"
                Me._Param.Manejo_Cortes_En_PV = True
                Me._Param.Monto_AbonoInicial = 25
                Me._Param.Monto_Maximo_Facturado = 100000
                Me._Param.MontoMaximoXLinea = 100000
                Me._Param.Mostrar_Sugerido = True
                Me._Param.NotasCreditoDeOtrasSucursales = False
                Me._Param.EsPorcentaje_AbonoInicial = True
                Me._Param.Documento_Default = TTipoDoc.Factura_Contado
                Me._Param.Vendedor_Default = 1
                Me._Param.VentaBajoCosto = False
                Me._Param.Corte_Picking_Detalle = "A1"
                Me._Param.Orden_Bodega_Detalle = "Y"
                Me._Param.Cambiar_Vend_Iniciar_Doc = False
                Me._Param.Ticket1_Pie = ""
                Me._Param.Ticket2_Pie = ""
                Me._Param.Ticket3_Pie = ""
                Me._Param.Ticket4_Pie = ""
                Me._Param.TicketRegalo_Pie = ""
                Me._Param.TicketRecibo_Pie = ""
                Me._Param.Ticket1_Copias = 0
                Me._Param.Ticket2_Copias = 0
                Me._Param.Ticket3_Copias = 0
                Me._Param.Ticket4_Copias = 0
                Me._Param.Retiro_Copias = 0
                Me._Param.Porcentaje_Maximo_Descuento = 0
                Me._Param.Tipo_Venta_Permitida = 0
                Me._Param.AplicarDescuentosApartados = False
                Me._Param.Imprimir_Totales_Factura_Otra_Moneda = False
                Me._Param.Moneda_Imprimir_Totales = 0
                Me._Param.Ticket_Recibo_Copias = 0
                Me._Param.Ticket_Anulacion_Apartado_Pie = ""
                Me._Param.Ticket_Anulacion_Apartado_Copias = 0
                Me._Param.Email_Encargado_Facturacion = ""
                Me._Param.Format_Ticket = 0
                Me._Param.Porcentaje_A = 80
                Me._Param.Porcentaje_B = 15
                Me._Param.Porcentaje_C = 5
                Me._Param.ABC_Meses = 0
                Me._Param.ABC_Tipo = 0
                Me._Param.ABC_Padre_Hereda_Hijo = True
                Me._Param.ABC_Calcular_Hijo = True
                Me._Param.Factor_Redondeo = 0
                Me._Param.Display_Mostrar_Precio_Maximo = False
                Me._Param.Display_Precio_Venta = 0
                Me._Param.Display_Precio_Adicional = ""
                Me._Param.Parametrizado = False
                Me._Param.Tiempo_Monitoreo_Express = 0
                Me._Param.Preventa_PickingList = False
                Me._Param.Punto_Venta_PickingList = False
                Me._Param.Solicita_Cant_Art_Fact_Prev = False
                Me._Param.Ver_Articulos_Sustitutos_Busqueda = False
                Me._Param.Ver_Articulos_Sugeridos_Busqueda = False
                Me._Param.Ver_Incentivos_Busqueda = False
                Me._Param.Activar_Busqueda_Lectura_Codigo = False
                Me._Param.Recibo_CXC_Copias = 0
                Me._Param.Tipo_Precio_Sucursal = 1
                Me._Param.Permite_Otorgar_Regalias = False
                Me._Param.Mov_Inv_Regalia = 0
                Me._Param.Regalia_Sucursal_Destino = 0
                Me._Param.Regalia_Bodega_Destino = 0
                Me._Param.No_Aplica_Vendedor_Defecto = False
                Me._Param.Latitud = 0
                Me._Param.Longitud = 0
                Me._Param.Maximo_Monto_Acumulado = 0
                Me._Param.Solicita_Tipo_Impresion = False

                Me._Param.Ver_Codigo_Interno_Busqueda = False
                Me._Param.Ajuste_Produccion_Post_Venta = False
                Me._Param.Solicita_TipoDocumento = False
                Me._Param.Siempre_Local = False
                Me._Param.Escaneo_Preventa_Local_Articulos = False
                Me._Param.Bonificacion_Cobra_Impuestos = False
                Me._Param.Devolucion_Autom_Entradas = False
                Me._Param.Monto_Optimo_Inventario = 0
                Me._Param.Consulta_Existencia_Relacion = "GENERAL"
                Me._Param.Consulta_Existencia_Ubicacion = "GENERAL"
                Me._Param.Cantidad_MaximaABC = 0
                Me._Param.Inventario_Seguridad = 0
                Me._Param.Dias_Reabastecimiento = 0
                Me._Param.Sucursal_Factura_Electronica = 0
                Me._Param.Solicita_Tipo_Descuento_Inicia_Trans = False
                Me._Param.Genera_CAI = False
                Me._Param.Tipo_Lector_Huella = 0
                Me._Param.Picking_Hand_Held = False
                Me._Param.Picking_Audita = False
                Me._Param.Picking_Hand_Held_Editar_Cantidad = True
                Me._Param.Picking_Hand_Held_Controlar_Ceros = False
                Me._Param.Visualizar_Monitor_PreVenta = False
                Me._Param.Solicitar_Numeracion_Manual_PreVenta = False
                Me._Param.Sucursal_Genera_FE = False

                Me._Param.Interfaz_Tercero = False
                Me._Param.Interfaz_Tercero_Servidor = ""
                Me._Param.Interfaz_Tercero_Base_Datos = ""
                Me._Param.Interfaz_Tercero_Usuario = ""
                Me._Param.Interfaz_Tercero_Contrasena = ""
                Me._Param.Interfaz_Tercero_Contrasena_Encriptada = ""
                Me._Param.Interfaz_Cedi_Tipo = ""
                Me._Param.Interfaz_URL = ""

                Param.Permite_Proforma_Saldos_Negativos = False

                ''ECO-1
                Param.ECO_Activar_Calendario_RT = False
                ' ECO defaults on this path are zero or empty, not the 10, 60, 1 and 0 to 23
                ' values used when rows exist.
                Param.ECO_Limite_Ordenes_Intervalo_RT = 0
                Param.ECO_Min_Reservar_Tiempo_Intervalo_RT = 0
                Param.ECO_Cant_Encargados_Servicio_Pickup_RT = 0
                Param.ECO_Dias_Semanas_Atencion_RT = ""
                Param.ECO_Hora_Ini_Semana_RT = 0
                Param.ECO_Hora_Fin_Semana_RT = 0
                Param.ECO_Hora_Ini_Sabado_RT = 0
                Param.ECO_Hora_Fin_Sabado_RT = 0
                Param.ECO_Hora_Ini_Domingo_RT = 0
                Param.ECO_Hora_Fin_Domingo_RT = 0
                Param.ECO_Horas_Intervalo_RT = 0

                Param.ECO_Activar_Calendario_ED = False
                Param.ECO_Limite_Ordenes_Intervalo_ED = 0
                Param.ECO_Min_Reservar_Tiempo_Intervalo_ED = 0
                Param.ECO_Cant_Encargados_Servicio_Pickup_ED = 0
                Param.ECO_Dias_Semanas_Atencion_ED = ""
                Param.ECO_Hora_Ini_Semana_ED = 0
                Param.ECO_Hora_Fin_Semana_ED = 0
                Param.ECO_Hora_Ini_Sabado_ED = 0
                Param.ECO_Hora_Fin_Sabado_ED = 0
                Param.ECO_Hora_Ini_Domingo_ED = 0
                Param.ECO_Hora_Fin_Domingo_ED = 0
                Param.ECO_Horas_Intervalo_ED = 0

            End If
        Catch ex As Exception
            ' The error is only recorded, not raised again. The public Load checks _MsgError to
            ' report failure, and members assigned before the failing row keep their new values.
            Me._MsgError = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Reloads Param from the database for the given pair. When Interfaz_Tercero is on, it builds a
    ''' SQL Server connection string whose password segment is the stored encoded text, for example
    ''' Server=S;Database=D;uid=U;password=the encoded text;timeout=30. It returns NO, with a
    ''' message, when the interface is off, and an empty string when Load fails. The segment order
    ''' must match what ValidarConexionInterfazCedi reads by index.
    ''' </summary>
    Public Function CrearStrConexionInterfazCedi(pEmp_id As Integer, pSuc_id As Integer) As String
        Dim cadena_conexion As String = ""
        Try
            ' A failed Load leaves cadena_conexion empty and its error in MSG_Error.
            If Me.Load(pEmp_id, pSuc_id) Then
                If Me._Param.Interfaz_Tercero Then
                    cadena_conexion = "Server=" & Me._Param.Interfaz_Tercero_Servidor _
                        & ";Database=" & Me._Param.Interfaz_Tercero_Base_Datos & ";uid=" & Me._Param.Interfaz_Tercero_Usuario _
                        & ";password=" & Me._Param.Interfaz_Tercero_Contrasena_Encriptada & ";timeout=30"
                Else
                    ' NO doubles as the interface-off result, so callers must test for it before
                    ' passing the result on to ValidarConexionInterfazCedi.
                    cadena_conexion = Valor_Boolean_False
                    Me._MsgError = "Conexion= " & "No se ha podido crear la cadena de conexión para la interfaz."
                End If
            End If
        Catch ex As Exception
            ' Logs _MsgError, which holds the last recorded error rather than the message of this
            ' exception.
            Metodos.Save_Msg(Me, Me._MsgError, ex.Source)
        End Try
        Return cadena_conexion
    End Function


    'Nueva Interfaz con la BD oracle 9 
    Public Function CrearStrConexionInterfazCedi_Oracle(pUser As String, pPassword As String, pServer As String, pTimeOut As Integer) As String
        ' Builds the Oracle string with Data Source, User Id, password and Connection Timeout in
        ' that order, ending in a semicolon. Server S, user U, password P and timeout 30 give Data
        ' Source=S;User Id=U;password=P;Connection Timeout=30;. The password is inserted exactly
        ' as passed. ValidarConexionInterfazCedi_Oracle decodes that segment, so the password must
        ' already be in Encriptar's form.
        Dim cadena_conexion = ""
        Try
            cadena_conexion = "Data Source=" & pServer & ";User Id=" & pUser & ";password=" & pPassword & ";Connection Timeout=" & pTimeOut.ToString + ";"
        Catch ex As Exception
            ' Falls back to NO, the same value CrearStrConexionInterfazCedi returns when the
            ' interface is off.
            cadena_conexion = Valor_Boolean_False
            Metodos.Save_Msg(Me, Me._MsgError, ex.Source)
        End Try
        Return (cadena_conexion)
    End Function

    ''' <summary>
    ''' Expects the string produced by CrearStrConexionInterfazCedi. It splits the string on
    ''' semicolons, decodes the password from the fourth segment, and rebuilds the string with the
    ''' plain password and a fixed timeout of 30. Parsing happens before the Try, so input with
    ''' fewer than four segments, such as NO, raises IndexOutOfRangeException to the caller. Each
    ''' segment keeps only the text between its first and second equals sign.
    ''' </summary>
    Public Function ValidarConexionInterfazCedi(pConexion As String) As Boolean
        Dim estado As Boolean = False

        'Extrayendo los datos recibidos como arreglo
        Dim data() As String = pConexion.Trim.Split(";")

        'Extrayendo la contraseña encriptada
        Dim pass As String = Desencriptar(data(3).Split("=")(1))

        'Creando nuevamente la cadena de conexion. 
        pConexion = "Server=" + data(0).Split("=")(1) & ";Database=" + data(1).Split("=")(1) & ";uid=" + data(2).Split("=")(1) & ";password=" & pass & ";timeout=30"

        Try
            ' Using closes and disposes the connection right after opening. Only whether Open
            ' succeeds is checked.
            Using oConexion As New SqlConnection(pConexion)
                oConexion.Open()
                estado = True
            End Using
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            ' The detailed error goes only to the log. Callers see a fixed message.
            Me._MsgError = "Conexion= " & "no disponible"
        End Try
        Return estado
    End Function

    ''' <summary>
    ''' Same scheme for the string from CrearStrConexionInterfazCedi_Oracle. Segment 2 holds the
    ''' encoded password and segment 3 the timeout, which is kept as given. The rebuilt string has
    ''' no trailing semicolon. Parsing runs outside the Try, so malformed input raises to the
    ''' caller.
    ''' </summary>
    Public Function ValidarConexionInterfazCedi_Oracle(pConexion As String) As Boolean
        Dim estado As Boolean = False

        'Extrayendo los datos recibidos como arreglo
        Dim data() As String = pConexion.Trim.Split(";")

        'Extrayendo la contraseña encriptada
        Dim pass As String = Desencriptar(data(2).Split("=")(1))

        'Creando nuevamente la cadena de conexion. 
        pConexion = "Data Source=" + data(0).Split("=")(1) & ";User Id=" + data(1).Split("=")(1) & ";password=" & pass + ";Connection Timeout=" & data(3).Split("=")(1)

        Try
            Using oConexion As New OracleConnection(pConexion)
                oConexion.Open()
                estado = True
            End Using
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            ' On failure, MSG_Error gets the exception message followed by a dash and any inner
            ' exception message.
            Me._MsgError = ex.Message & " - " & If(ex.InnerException IsNot Nothing, ex.InnerException.Message, "")
        End Try
        Return estado
    End Function


#Region "Encriptar Desencriptar Contraseña"

    ''' <summary>
    ''' Encodes each character as its decimal character code, preceded by one digit equal to twice
    ''' the number of digits in that code. Each piece is prepended, so the pieces come out in
    ''' reverse order. For AB, A is 65 with two digits, giving 465, and B gives 466, so the result
    ''' is 466465. Desencriptar reverses this.
    ''' </summary>
    Private Function Encriptar(ByVal Clave As String) As String
        Dim Cadena, Cadena1 As String
        Dim mil As Integer
        Cadena = ""
        ' Str adds a leading space to positive numbers. The Trim calls remove it before digits are
        ' counted and pieces are joined.
        For mil = 1 To Len(Trim(Clave))
            Cadena = Trim(Str(Len(Trim(Str(Asc(Mid(Clave, mil, 1))))) * 2)) & Trim(Str(Asc(Mid(Clave, mil, 1)))) & Cadena
        Next
        Cadena1 = Cadena
        Return (Cadena1)
    End Function

    ''' <summary>
    ''' Reverses Encriptar: it reads the first digit, halves it to get the code's length, turns that
    ''' many following digits into a character with Chr, prepends the character and skips past the
    ''' piece. Tracing 466465, the 4 gives two digits, 66 is B, and the remaining 465 gives A
    ''' prepended, so the result is AB. An empty input returns empty, and text in another format can
    ''' throw on CInt or Chr.
    ''' </summary>
    Private Shared Function Desencriptar(ByVal Clave As String) As String
        Dim Cadena, Temporal, Cadena1 As String
        If Clave = "" Then
            Desencriptar = ""
        Else
            Cadena1 = ""
            Cadena = Clave : Temporal = Cadena
            Do While Trim(Cadena) <> ""
                ' Mid(Cadena,1,1)/2 divides the digit character as a number. For example, 4 gives
                ' 2 characters to read, starting at position 2.
                Cadena1 = Chr(CInt(Mid(Cadena, 2, CInt(Mid(Cadena, 1, 1) / 2)))) + Cadena1
                ' The next piece starts at position digit/2 + 2. For 466465 that is position 4,
                ' which leaves 465.
                Cadena = Mid(Cadena, CInt(Val(Mid(Cadena, 1, 1)) / 2 + 2))
            Loop
            ' Temporal is the whole input, so the Replace swaps it for the decoded text, and the
            ' function returns Cadena1.
            Desencriptar = Clave.Replace(Temporal, Cadena1)
        End If
    End Function
#End Region

    ''' <summary>
    ''' Returns a dictionary whose value entry holds the stored ECO_Horas_Intervalo_RT text for the
    ''' branch and whose message entry holds an error text or is empty. The value is set only when
    ''' ECO_Activar_Calendario_RT is stored as SI. When the calendar is off or the row is missing,
    ''' value stays Nothing and message stays empty, the same as a successful search that found
    ''' nothing.
    ''' </summary>
    Public Function Picking_Obtener_Intervalo_Recoger_Tienda(empresaId As Integer, sucursalId As Integer) As Dictionary(Of String, Object)
        Dim result As New Dictionary(Of String, Object)

        ' Both keys exist from the start, so callers can read them without checking.
        result.Add("value", Nothing)
        result.Add("message", "")

        Try
            Dim oData As New TQuery(Me._Transaccion.Conexion)
            ' The third TField argument names the result column after the parameter constant,
            ' which is the column name read in the loop below.
            oData.Selected(New TField("", "Parametro_Valor", ps_ECO_Horas_Intervalo_RT))
            oData.From(New TFrom("Parametro_Sucursal", True))
            oData.Where(New TField("", "Emp_Id"), OperadoresFiltros.Igual, New TValue(empresaId))
            oData.Where(New TField("", "Suc_Id"), OperadoresFiltros.Igual, New TValue(sucursalId))
            oData.Where(New TField("", "Parametro_Nombre"), OperadoresFiltros.Igual, New TValue(ps_ECO_Horas_Intervalo_RT))
            ' The ids are Integers concatenated into the subquery text, while the outer filters
            ' pass them as TValue. The comparison with SI makes the whole query return no row
            ' unless the calendar flag is stored as SI.
            oData.Where(New TField("(SELECT Parametro_Valor FROM Parametro_Sucursal WHERE Emp_Id = " & empresaId & " AND Suc_Id = " & sucursalId & " AND Parametro_Nombre = 'ECO_Activar_Calendario_RT')"), OperadoresFiltros.Igual, New TValue(Valor_Boolean_True))

            If oData.Open Then
                If oData.RowCount > 0 Then
                    ' If several rows match, the last one read wins.
                    For Each oRow As DataRow In oData.Data.Rows
                        result("value") = oRow.Item(ps_ECO_Horas_Intervalo_RT)
                    Next
                End If
            Else
                ' A failed query is logged under this method's name, and its message goes both to
                ' MSG_Error and to the message entry.
                Metodos.Save_Msg(Me, oData.MSG_Error, "Picking_Obtener_Intervalo_Recoger_Tienda")
                Me._MsgError = oData.MSG_Error
                result("message") = oData.MSG_Error
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, "Picking_Obtener_Intervalo_Recoger_Tienda")
            Me._MsgError = ex.Message
            result("message") = ex.Message
        End Try

        ' The dictionary is always returned. Exceptions never reach the caller, only the message
        ' entry.
        Return result
    End Function

End Class
