' Maps a company's settings between one TRegParamEmpresa record and a name/value table named
' Parametro, where each setting is one row keyed by company id and parameter name. Load reads all
' of the company's rows joined to its Empresa row. It resets every field of the record to a
' default, then overwrites each field whose name constant matches a row, turning "SI"/"NO" text
' into booleans and decoding the three encoded passwords. Save rewrites the whole set in one
' transaction: it deletes the company's rows except the RptSistemaFactCedi key, inserts one row
' per setting through a reused insert command, and rolls back on the first failure. ParametroValor
' reads one raw value without touching the record.
Imports Datos = WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

''' <summary>
''' Holds one company's parameter record plus the transaction and error text that Load, Save and
''' ParametroValor share. A caller normally calls Load first, because Save writes rows for whatever
''' Emp_id the record holds, and Load is what sets it from its argument.
''' </summary>
Public Class TParametrosEmpresa
    ''' <summary>
    ''' Created once in the constructor. Its connection feeds every query, delete and insert here,
    ''' and Save runs its begin/commit/rollback through it, so all rows of one save share a single
    ''' transaction.
    ''' </summary>
    Private _Transaccion As Datos.TTransaction
    ''' <summary>
    ''' The record that Load fills and Save reads. Load changes this same instance in place instead
    ''' of creating a new one, so a reference a caller got from Param earlier also sees the loaded
    ''' values.
    ''' </summary>
    Private _Param As TRegParamEmpresa
    ''' <summary>
    ''' Text of the most recent failure from Load, Save or ParametroValor. Successful calls leave it
    ''' unchanged, so it is only meaningful right after a call that reported failure.
    ''' </summary>
    Private _MsgError As String

#Region " Definicion Nombre de Parametros "
    ''' <summary>
    ''' Each constant is the exact text stored in Parametro_Nombre, and it appears in Save as the
    ''' key written and in the private Load as the Case matched. Renaming a string leaves rows
    ''' already stored under the old name unmatched, so Load falls back to the default for that
    ''' field. Save then deletes those old rows on its next run.
    ''' </summary>
    Const pg_ABC_Sucursal As String = "ABC_X_SUCURSAL"
    Const pg_Porcentaje_A As String = "ABC_Clasificacion_A"
    Const pg_Porcentaje_B As String = "ABC_Clasificacion_B"
    Const pg_Porcentaje_C As String = "ABC_Clasificacion_C"
    Const pg_ABC_Meses As String = "ABC_Meses"
    Const pg_ABC_Tipo As String = "ABC_Tipo"
    Const pg_ABC_Padre_Hereda_Hijo As String = "ABC_Padre_Hereda_Hijo"
    Const pg_ABC_Calcular_Hijo As String = "ABC_Calcular_Hijo"
    ''' <summary>
    ''' Save writes this setting as the integer value of the TipoCosteo enum in text form. Load
    ''' converts the text straight back to TipoCosteo, so the stored number must stay a valid member
    ''' of that enum.
    ''' </summary>
    Const pg_Forma_Costeo As String = "Forma_Costeo"
    Const pg_Codigo_Interno As String = "Manejo_CodigoInterno"
    Const pg_Costo_Sucursal As String = "Costo_X_Sucursal"
    Const pg_MensajeTiempoActualizacion As String = "Msg_TiempoActualizacion"
    Const pg_MensajeTiempoScroll As String = "Msg_TiempoScroll"
    Const pg_MesInicioPresupuesto As String = "Mes_Inicio_Presupuesto"
    Const pg_Hora_inicio_operacion As String = "Inicio_operacion"
    Const pg_Hora_Final_operacion As String = "Final_operacion"
    Const pg_Tipo_Formula As String = "Tipo_Formula"
    Const pg_Dias_PVD As String = "Dias_PVD"
    Const pg_Campo_PVD As String = "Campo_PVD"
    Const pg_Recalcular_PVD As String = "Recalcular_PVD"
    Const pg_VentaPerdida As String = "VentaPerdida"
    Const pg_VentaBajoCosto As String = "VentaBajoCosto"
    Const pg_CantidadMaximaXLinea As String = "Cantidad_Maxima_Linea"
    Const pg_MontoMaximoXLinea As String = "Monto_Maximo_Linea"
    Const pg_Bonificacion_Afecta_Costo As String = "Bonificacion_Afecta_Costo"
    Const pg_Movimiento_Entrada As String = "Movimiento_Entrada"
    Const pg_Movimiento_Salida As String = "Movimiento_Salida"
    Const pg_Precios_Sucursal As String = "Precios_X_Sucursal"
    Const pg_Tiene_Express As String = "Tiene_Express"
    Const pg_Porcentaje_Completar_Empaque As String = "Porcentaje_Completar_Empaque"
    Const pg_Corte_Picking_List As String = "Corte_Picking_List"
    ''' <summary>
    ''' Booleans are stored as these two words. On load, only a value equal to Valor_Boolean_True
    ''' gives True; "NO", an empty value or any other text gives False.
    ''' </summary>
    Const Valor_Boolean_True As String = "SI"
    Const Valor_Boolean_False As String = "NO"
    Const pg_Ticket1_Pie As String = "Ticket1_Pie"
    Const pg_Ticket2_Pie As String = "Ticket2_Pie"
    Const pg_Ticket3_Pie As String = "Ticket3_Pie"
    Const pg_Ticket4_Pie As String = "Ticket4_Pie"
    Const pg_Ticket5_Pie As String = "Ticket5_Pie"
    Const pg_TicketRegalo_Pie As String = "TicketRegalo_Pie"
    Const pg_TicketRecibo_Pie As String = "TicketRecibo_Pie"
    Const pg_Ticket1_Copias As String = "Ticket1_Copias"
    Const pg_Ticket2_Copias As String = "Ticket2_Copias"
    Const pg_Ticket3_Copias As String = "Ticket3_Copias"
    Const pg_Ticket4_Copias As String = "Ticket4_Copias"
    Const pg_Ticket5_Copias As String = "Ticket5_Copias"
    Const pg_Retiro_Copias As String = "Retiro_Copias"
    Const pg_Dias_Inicio_PVD As String = "Dias_Inicio_PVD"
    Const pg_Plazo_Proforma As String = "Plazo_Proforma"
    Const pg_Dias_PVD_1 As String = "Dias_PVD_1"
    Const pg_Dias_PVD_2 As String = "Dias_PVD_2"
    Const pg_Dias_PVD_3 As String = "Dias_PVD_3"
    Const pg_Moneda_Local As String = "Moneda_Local"
    Const pg_Moneda_Dolar As String = "Moneda_Dolar"
    Const pg_Porc_Margen_Gasto As String = "Porc_Margen_Gasto"
    Const pg_Cant_Lineas_Fact As String = "Cant_Lineas_Fact"
    Const pg_Tipo_Mov_Distribucion As String = "Tipo_Mov_Distribucion"
    ''' <summary>
    ''' The constant name, the stored key and the record property differ here. The key is
    ''' "Tiempo_Alistar_Desp" and the property it fills is Tiempo_Alistar_Despacho.
    ''' </summary>
    Const pg_Status_Tiempo As String = "Tiempo_Alistar_Desp"
    Const pg_DescuentoMaximo_Venta As String = "DescuentoMaximo_Venta"
    Const pg_CargarPedidoCompleto As String = "CargarPedidoCompleto"
    Const pg_GuardarSeriePV As String = "GuardarSeriePV"
    Const pg_CargarGarantiasVencidas As String = "CargarGarantiasVencidas"
    Const pg_MostrarDescuentoProfomaPrefac As String = "MostrarDescuentoProfomaPrefac"
    Const pg_Sucursal_Principal As String = "Sucursal_Principal"
    Const pg_TicketRecibo_Copias As String = "TicketRecibo_Copias"
    Const pg_TicketAnulacion_Apartado_Pie As String = "TicketAnulacion_Apartado_Pie"
    Const pg_TicketAnulacion_Apartado_Copias As String = "TicketAnulacion_Apartado_Copias"
    Const pg_CEDI_Corte_Fact As String = "CEDI_Corte_Fact"
    Const pg_Interface_Moneda_Extranjera As String = "Interface_Moneda_Extranjera"
    Const pg_Usa_Validacion_Codigo_Barra As String = "Usa_Validacion_Codigo_Barra"
    Const pg_Validacion_Codigo_Barra_Obligada As String = "Validacion_Codigo_Barra_Obligada"
    Const pg_Tipo_Codigo_Barra_Default As String = "Tipo_Codigo_Barra_Default"
    Const pg_GS1_Codigo_Pais As String = "GS1_Codigo_Pais"
    Const pg_GS1_Codigo_Empresa As String = "GS1_Codigo_Empresa"
    Const pg_Gasto_Entrada As String = "Gasto_Entrada"
    Const pg_Gasto_Salida As String = "Gasto_Salida"
    Const pg_Se_Cobran_Faltantes_Caja As String = "Se_Cobran_Faltantes_Caja"
    Const pg_Monto_Maximo_Tolerado_Faltante_Caja As String = "Monto_Maximo_Tolerado_Faltante_Caja"
    Const pg_Verifica_Existencia_CEDI_Web As String = "Verifica_Existencia_CEDI_Web"
    Const pg_Verifica_Existencia_CEDI_Pedido As String = "Verifica_Existencia_CEDI_Pedido"
    Const pg_Verifica_Maximo_CEDI_Pedido As String = "Verifica_Maximo_CEDI_Pedido"
    Const pg_Forma_Precio_Ult_Costo As String = "Forma_Precio_Ult_Costo"
    Const pg_Dias_Maximo_NC_Forma_Pago As String = "Dias_Maximo_NC_Forma_Pago"
    Const pg_MostrarUbicaciones As String = "Mostrar_Ubicaciones"
    Const pg_MostrarExistencias As String = "Mostrar_Existencias"
    Const pg_Manejo_Costo_Devoluciones As String = "Manejo_Costo_Devoluciones"
    Const pg_Vale_Movimiento_Traslado As String = "Vale_Movimiento_Traslado"
    Const pg_Recepcion_Vale_Diferente_Sucural As String = "Recepcion_Vale_Diferente_Sucural"
    ''' <summary>
    ''' The only key Save's delete keeps and the only one Save never inserts. Its stored row
    ''' therefore survives every save untouched, and Load still reads it into RptSistemaFactCedi.
    ''' </summary>
    Const pg_RptSistemaFactCedi As String = "RptSistemaFactCedi"
    Const pg_Ajuste_Menudeo_Entrada As String = "Ajuste_Menudeo_Entrada"
    Const pg_Ajuste_Menudeo_Salida As String = "Ajuste_Menudeo_Salida"
    Const pg_Comprometer_Existencia_Express_Preventa As String = "Comprometer_Existencia_Express_Preventa"
    Const pg_Parametrizado As String = "Parametrizado"
    Const pg_Recibo_CXC_Copias As String = "Recibo_CXC_Copias"
    Const pg_Factor_Venta_Requerido As String = "Factor_Venta_Requerido"
    Const pg_Valida_Facturas_Duplicadas_Proveedor As String = "Valida_Facturas_Duplicadas_Proveedor"
    Const pg_Aplicar_Recibos_Sin_Asociar_Facturas As String = "Aplicar_Recibos_Sin_Asociar_Facturas"
    ''' <summary>
    ''' The stored key reads "Utiliza_Tipo_Precio_Sucursal", while the property it fills is
    ''' Tipo_Precio_Sucursal.
    ''' </summary>
    Const pg_Tipo_Precio_Sucursal As String = "Utiliza_Tipo_Precio_Sucursal"
    Const pg_Actualizador_Ruta As String = "Actualizador_Ruta"
    Const pg_Actualizador_UtilizaFTP As String = "Actualizador_UtilizaFTP"
    Const pg_Actualizador_Usuario As String = "Actualizador_Usuario"
    ''' <summary>
    ''' Save writes this value and Load reads it as plain text. Only the three keys for the FE
    ''' service password, the CEDI interface password and the proxy password go through Encriptar
    ''' and Desencriptar.
    ''' </summary>
    Const pg_Actualizador_Password As String = "Actualizador_Password"
    Const pg_Dias_Mostrar_Web_HH_Orden As String = "Dias_Mostrar_Web_HH_Orden"
    Const pg_Dias_Mostrar_Web_HH_Boleta As String = "Dias_Mostrar_Web_HH_Boleta"
    Const pg_Compra_Dirigida_Auditar As String = "Compra_Dirigida_Auditar"
    Const pg_Compra_Dirigida_Crea_Orden_Local As String = "Compra_Dirigida_Crea_Orden_Local"
    Const pg_Maestro_Compra_Dirigida As String = "Maestro_Compra_Dirigida"
    Const pg_Validar_Totales_Factura_Proveedor As String = "Validar_Totales_Factura_Proveedor"
    Const pg_Estado_Prefactura_Movil As String = "Estado_Prefactura_Movil"
    Const pg_Num_Resolucion_Sistema As String = "Num_Resolucion_Sistema"
    Const pg_Fecha_Resolucion_Sistema As String = "Fecha_Resolucion_Sistema"
    Const pg_Porc_Alerta_PV As String = "Porc_Alerta_PV"
    Const pg_Porc_Alerta_Rep As String = "Porc_Alerta_Rep"
    Const pg_Genera_NC_Facturacion As String = "Genera_NC_Facturacion"
    Const pg_Imprimir_IVA_DL As String = "Imprimir_IVA_DL"
    Const pg_Imprimir_Numero_Registro As String = "Imprimir_Numero_Registro"
    Const pg_Imprimir_Giro As String = "Imprimir_Giro"
    Const pg_Imprimir_Resolucion_Sistema As String = "Imprimir_Resolucion_Sistema"
    Const pg_Imprimir_Serie_Resolucion_Caja As String = "Imprimir_Serie_Resolucion_Caja"
    Const pg_Imprimir_Resolucion_Caja_Encabezado As String = "Imprimir_Resolucion_Caja_Encabezado"
    Const pg_ImprimirComprobante_TranDia As String = "ImprimirComprobante_TranDia"
    Const pg_ImprimirDUI_POS As String = "ImprimirDUI_POS"
    Const pg_ImprimirNIT_POS As String = "ImprimirNIT_POS"
    Const pg_Imprimir_NombreCorto As String = "Imprimir_NombreCorto"
    Const pg_Imprimir_NombreCorto_Proforma As String = "Imprimir_NombreCorto_Proforma"
    Const pg_MontoMAX_ImprimeNIT As String = "MontoMAX_ImprimeNIT"
    Const pg_Dias_Journal_Elec As String = "Dias_Journal_Elec"
    Const pg_Cantidad_Meses_Devolucion As String = "Cantidad_Meses_Devolucion"
    Const pg_Formato_Pais As String = "Formato_Pais"
    Const pg_Movimiento_Traslado_Exceso As String = "Movimiento_Traslado_Exceso"
    Const pg_Utiliza_Factura_Electronica As String = "Utiliza_Factura_Electronica"
    ''' <summary>
    ''' The word order in the stored key ("Servicio_FE_Url") is the reverse of the constant and
    ''' property name Url_Servicio_FE.
    ''' </summary>
    Const pg_Url_Servicio_FE As String = "Servicio_FE_Url"
    Const pg_Usuario_Servicio_FE As String = "Servicio_FE_Usuario"
    ''' <summary>
    ''' Save stores this value passed through Encriptar, and Load passes it through Desencriptar.
    ''' Writing it into Parametro by any other route must use the same encoding, or Load returns
    ''' garbled text.
    ''' </summary>
    Const pg_Password_Servicio_FE As String = "Servicio_FE_Password"
    Const pg_Cedi_PVD_Base_Sucursal As String = "Cedi_PVD_Base_Sucursal"
    Const pg_InterfazCedi_Direccion As String = "InterfazCedi_Direccion"
    Const pg_InterfazCedi_Usuario As String = "InterfazCedi_Usuario"
    Const pg_InterfazCedi_Password As String = "InterfazCedi_Password"
    Const pg_InterfazCedi_UsaProxy As String = "InterfazCedi_UsaProxy"
    Const pg_InterfazCedi_NombreProxy As String = "InterfazCedi_NombreProxy"
    Const pg_InterfazCedi_Dominio As String = "InterfazCedi_Dominio"
    Const pg_InterfazCedi_UsuarioProxy As String = "InterfazCedi_UsuarioProxy"
    Const pg_InterfazCedi_PasswordProxy As String = "InterfazCedi_PasswordProxy"
    Const pg_Boletaje_CantidadXDia As String = "Boletaje_CantidadXDia"
    Const pg_Boletaje_DiasAContar As String = "Boletaje_DiasAContar"
    Const pg_Boletaje_ConteoVeces As String = "Boletaje_ConteoVeces"
    Const pg_Boletaje_Activo As String = "Boletaje_Activo"
    Const pg_Boletaje_Fecha_Inicio As String = "Boletaje_Fecha_Inicio"
    Const pg_Boletaje_Tipo As String = "Boletaje_Tipo"
    Const pg_Boletaje_Frecuencia As String = "Boletaje_Frecuencia"
    Const pg_Permite_Multiples_Impuestos As String = "Permite_Multiples_Impuestos"
    Const pg_ToleranciaRedondeo As String = "Tolerancia_Redondeo"
    Const pg_Ajuste_Costo_Nota_Credito As String = "Ajuste_Costo_Nota_Credito"
    Const pg_Url_Consulta_Articulo As String = "Url_Consulta_Articulo"
    Const pg_ImpresoraFiscal_Num_Reintentos As String = "ImpresoraFiscal_Num_Reintentos"
    Const pg_ImpresoraFiscal_Intervalo_Reintentos As String = "ImpresoraFiscal_Intervalo_Reintentos"
    Const pg_ImpresoraFiscal_Maximo_Tiempo_Espera As String = "ImpresoraFiscal_Maximo_Tiempo_Espera"
    Const pg_ImpresoraFiscal_Notas_Encabezado1 As String = "ImpresoraFiscal_Notas_Encabezado1"
    Const pg_ImpresoraFiscal_Notas_Encabezado2 As String = "ImpresoraFiscal_Notas_Encabezado2"
    Const pg_ImpresoraFiscal_Notas_Pie1 As String = "ImpresoraFiscal_Notas_Pie1"
    Const pg_ImpresoraFiscal_Notas_Pie2 As String = "ImpresoraFiscal_Notas_Pie2"
    Const pg_URL_WA As String = "URL_WA"
    Const pg_Token_WA As String = "Token_WA"
    Const pg_WV_Server_WA As String = "WV_Server_WA"
    Const pg_Tipo_Campana_WA As String = "Tipo_Campana_WA"
    Const pg_Id_Campana_WA As String = "Id_Campana_WA"
#End Region

    ''' <summary>
    ''' Builds the transaction wrapper over the supplied connection and starts with an empty record.
    ''' No database access happens until Load, Save or ParametroValor is called.
    ''' </summary>
    Sub New(ByVal pConexion As Datos.Acceso_Generico)
        _Transaccion = New Datos.TTransaction(pConexion)
        _Param = New TRegParamEmpresa
    End Sub

    ''' <summary>
    ''' Replacing the record through the setter swaps the instance that the next Save writes,
    ''' including its Emp_id. A later Load then resets that new instance's fields.
    ''' </summary>
    Public Property Param() As TRegParamEmpresa
        Get
            Return _Param
        End Get
        Set(ByVal Value As TRegParamEmpresa)
            _Param = Value
        End Set
    End Property

    ''' <summary>
    ''' Read-only view of _MsgError, meant to be read after Load or Save returns False.
    ''' </summary>
    Public ReadOnly Property MSG_Error() As String
        Get
            Return _MsgError
        End Get
    End Property

    ''' <summary>
    ''' Returns True when the query opened, even if the company has no parameter rows. In that case
    ''' every field keeps its default and Emp_Nombre is not set. Returns False when the query fails
    ''' or when a stored value cannot be converted to its field's type. In that failure case the
    ''' record may be half filled: defaults applied, and fields matched before the bad row already
    ''' overwritten.
    ''' </summary>
    Public Function Load(ByVal pEmp_id As Integer) As Boolean

        Try
            ' The query is built on the shared transaction's connection, but this method never
            ' begins a transaction.
            Dim Q1 As New Datos.TQuery(_Transaccion.Conexion)

            ' The name and value columns drive the private Load's Select Case. The company name
            ' from table B is copied once into Emp_Nombre.
            Q1.Selected(New Datos.TField("A", "Parametro_Nombre"))
            Q1.Selected(New Datos.TField("A", "Parametro_Valor"))
            Q1.Selected(New Datos.TField("B", "Emp_Nombre"))

            ' Parametro and Empresa are listed as two sources. The second Where condition below
            ' links them, forming an inner join on Emp_Id.
            Q1.From(New Datos.TFrom("Parametro", "A", True))
            Q1.From(New Datos.TFrom("Empresa", "B", True))

            ' Restricts the rows to the requested company. Together with the next condition, each
            ' row carries that company's single Emp_Nombre.
            Q1.Where(New Datos.TField("A", "Emp_Id"), Datos.OperadoresFiltros.Igual, New Datos.TValue(pEmp_id))
            ' Join condition between Parametro (A) and Empresa (B). If the company id has no
            ' Empresa row, no parameter rows come back either, and the record keeps only defaults.
            Q1.Where(New Datos.TField("A", "Emp_Id"), Datos.OperadoresFiltros.Igual, New Datos.TField("B", "Emp_Id"))

            ' Open reports failure by returning False with its own MSG_Error instead of throwing.
            ' This branch handles that case, and the Catch below handles thrown exceptions.
            If Q1.Open Then
                ' Emp_id is set before the rows are applied, so even a company with no stored rows
                ' gets the id that Save and the insert helper later write.
                _Param.Emp_id = pEmp_id
                ' Calls the private overload that takes the DataTable. Assigning to the function
                ' name on the next line then sets the return value without leaving the Try.
                Load(Q1.Data)
                Load = True
            Else
                ' The failure is logged through the shared message module and also kept in
                ' _MsgError for the caller.
                MENSAJES.Metodos.Save_Msg(Me, Q1.MSG_Error, "Load")
                _MsgError = Q1.MSG_Error
                Return False
            End If

        Catch ex As Exception
            ' Catches conversion errors raised while applying rows as well as query errors.
            ' ex.Source is passed where the other branch passes the method name.
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Replaces the company's entire parameter set with the current record. First it deletes every
    ''' stored row except RptSistemaFactCedi, then it inserts one row per setting listed below, all
    ''' in one transaction. A stored key that is not in this list is lost by the delete. Any failed
    ''' insert throws, and the Catch rolls back, which restores the deleted rows too.
    ''' </summary>
    Public Function Save() As Boolean

        Try
            ' The transaction begins before the delete, so the delete and all inserts commit or
            ' roll back together. Without it, a failed insert would leave the company with a
            ' partial or empty set.
            _Transaccion.BeginTransaction()

            ' A single insert object is reused for every parameter. The helper clears it before
            ' filling each row.
            Dim Q1 As New Datos.TInsert(_Transaccion.Conexion)

            Dim Q2 As New Datos.TDelete(_Transaccion.Conexion)

            ' Delete rows where Emp_Id matches and Parametro_Nombre differs from the report key.
            ' For example, for company 3 every row of company 3 is removed except the one named
            ' "RptSistemaFactCedi".
            Q2.Table = "Parametro"
            Q2.Where(New Datos.TField("Emp_Id"), Datos.OperadoresFiltros.Igual, New Datos.TValue(_Param.Emp_id))
            ' Excluding this key is what preserves the one setting that Save never writes back.
            Q2.Where(New Datos.TField("Parametro_Nombre"), Datos.OperadoresFiltros.Diferente, New Datos.TValue(pg_RptSistemaFactCedi))

            ' The delete reports failure through its return value. The throw turns that into the
            ' shared Catch path, so the rollback runs.
            If Q2.Execute = False Then
                Throw New Exception(Q2.MSG_Error)
            End If

            ' From here on, each line writes one key. Every insert goes through the helper, which
            ' throws on failure and stops the remaining inserts.
            Save(Q1, pg_Formato_Pais, CStr(_Param.Formato_Pais))

            ' Boolean pattern used throughout: True becomes "SI" and False becomes "NO". Load's
            ' comparison with Valor_Boolean_True reverses it.
            Save(Q1, pg_ABC_Sucursal, CStr(IIf(_Param.ABC_Sucursal = True, Valor_Boolean_True, Valor_Boolean_False)))
            ' Numbers are turned into text with CStr under the current culture. Load converts them
            ' back under the current culture too, so a decimal such as 0.5 reads back correctly as
            ' long as the culture does not change between save and load.
            Save(Q1, pg_Porcentaje_A, CStr(_Param.Porcentaje_A))
            Save(Q1, pg_Porcentaje_B, CStr(_Param.Porcentaje_B))
            Save(Q1, pg_Porcentaje_C, CStr(_Param.Porcentaje_C))
            Save(Q1, pg_ABC_Meses, CStr(_Param.ABC_Meses))
            Save(Q1, pg_ABC_Tipo, CStr(_Param.ABC_Tipo))
            Save(Q1, pg_ABC_Padre_Hereda_Hijo, CStr(IIf(_Param.ABC_Padre_Hereda_Hijo = True, Valor_Boolean_True, Valor_Boolean_False)))
            Save(Q1, pg_ABC_Calcular_Hijo, CStr(IIf(_Param.ABC_Calcular_Hijo = True, Valor_Boolean_True, Valor_Boolean_False)))

            ' The enum is cast to its integer first, so the stored text is a number, such as "1",
            ' and not the member's name.
            Save(Q1, pg_Forma_Costeo, CStr(CInt(_Param.Tipo_Costeo)))
            Save(Q1, pg_Codigo_Interno, CStr(IIf(_Param.Codigo_Interno = True, Valor_Boolean_True, Valor_Boolean_False)))
            Save(Q1, pg_Costo_Sucursal, CStr(IIf(_Param.Costo_X_Sucursal = True, Valor_Boolean_True, Valor_Boolean_False)))

            Save(Q1, pg_Dias_PVD, CStr(_Param.Dias_PVD))
            Save(Q1, pg_Recalcular_PVD, CStr(IIf(_Param.Recalcular_PVD = True, Valor_Boolean_True, Valor_Boolean_False)))
            Save(Q1, pg_VentaBajoCosto, CStr(IIf(_Param.VentaBajoCosto = True, Valor_Boolean_True, Valor_Boolean_False)))
            Save(Q1, pg_CantidadMaximaXLinea, CStr(_Param.CantidadMaximaXLinea))
            Save(Q1, pg_MontoMaximoXLinea, CStr(_Param.MontoMaximoXLinea))

            Save(Q1, pg_Bonificacion_Afecta_Costo, CStr(IIf(_Param.Bonificacion_Afecta_Costo = True, Valor_Boolean_True, Valor_Boolean_False)))

            Save(Q1, pg_Precios_Sucursal, CStr(IIf(_Param.Precios_X_Sucursal = True, Valor_Boolean_True, Valor_Boolean_False)))

            Save(Q1, pg_Tiene_Express, CStr(IIf(_Param.Tiene_Express = True, Valor_Boolean_True, Valor_Boolean_False)))

            Save(Q1, pg_Porcentaje_Completar_Empaque, CStr(_Param.Porcentaje_Completar_Empaque))
            Save(Q1, pg_Movimiento_Entrada, CStr(_Param.Movimiento_Entrada))
            Save(Q1, pg_Movimiento_Salida, CStr(_Param.Movimiento_Salida))

            ' Already text, so it is passed without conversion. The same goes for the other string
            ' settings below.
            Save(Q1, pg_Corte_Picking_List, _Param.Corte_Picking_List)

            Save(Q1, pg_Ticket1_Pie, _Param.Ticket1_Pie)
            Save(Q1, pg_Ticket2_Pie, _Param.Ticket2_Pie)
            Save(Q1, pg_Ticket3_Pie, _Param.Ticket3_Pie)
            Save(Q1, pg_Ticket4_Pie, _Param.Ticket4_Pie)
            Save(Q1, pg_Ticket5_Pie, _Param.Ticket5_Pie)
            Save(Q1, pg_TicketRegalo_Pie, _Param.TicketRegalo_Pie)
            Save(Q1, pg_TicketRecibo_Pie, _Param.TicketRecibo_Pie)
            Save(Q1, pg_Ticket1_Copias, CStr(_Param.Ticket1_Copias))
            Save(Q1, pg_Ticket2_Copias, CStr(_Param.Ticket2_Copias))
            Save(Q1, pg_Ticket3_Copias, CStr(_Param.Ticket3_Copias))
            Save(Q1, pg_Ticket4_Copias, CStr(_Param.Ticket4_Copias))
            Save(Q1, pg_Ticket5_Copias, CStr(_Param.Ticket5_Copias))
            Save(Q1, pg_Retiro_Copias, CStr(_Param.Retiro_Copias))

            Save(Q1, pg_Dias_Inicio_PVD, CStr(_Param.Dias_Inicio_PVD))

            Save(Q1, pg_Plazo_Proforma, CStr(_Param.Plazo_Proforma))
            Save(Q1, pg_Dias_PVD_1, CStr(_Param.Dias_PVD_1))
            Save(Q1, pg_Dias_PVD_2, CStr(_Param.Dias_PVD_2))
            Save(Q1, pg_Dias_PVD_3, CStr(_Param.Dias_PVD_3))

            Save(Q1, pg_Moneda_Local, CStr(_Param.Moneda_Local))
            Save(Q1, pg_Moneda_Dolar, CStr(_Param.Moneda_Dolar))

            Save(Q1, pg_Porc_Margen_Gasto, CStr(_Param.Porc_Margen_Gasto))
            Save(Q1, pg_Cant_Lineas_Fact, CStr(_Param.Cant_Lineas_Fact))
            Save(Q1, pg_Tipo_Mov_Distribucion, CStr(_Param.Tipo_Mov_Distribucion))
            Save(Q1, pg_Status_Tiempo, CStr(_Param.Tiempo_Alistar_Despacho))

            Save(Q1, pg_DescuentoMaximo_Venta, CStr(IIf(_Param.DescuentoMaximo_Venta = True, Valor_Boolean_True, Valor_Boolean_False)))
            Save(Q1, pg_CargarPedidoCompleto, CStr(IIf(_Param.CargarPedidoCompleto = True, Valor_Boolean_True, Valor_Boolean_False)))

            Save(Q1, pg_GuardarSeriePV, CStr(IIf(_Param.GuardarSeriePV = True, Valor_Boolean_True, Valor_Boolean_False)))

            Save(Q1, pg_CargarGarantiasVencidas, CStr(IIf(_Param.CargarGarantiasVencidas = True, Valor_Boolean_True, Valor_Boolean_False)))

            Save(Q1, pg_MostrarDescuentoProfomaPrefac, CStr(IIf(_Param.MostrarDescuentoProformaPrefac = True, Valor_Boolean_True, Valor_Boolean_False)))

            Save(Q1, pg_Boletaje_CantidadXDia, CStr(_Param.Boletaje_CantidadXDia))
            Save(Q1, pg_Boletaje_ConteoVeces, CStr(_Param.Boletaje_ConteoVeces))
            ' Saved as plain text. Load reads it back without any parsing.
            Save(Q1, pg_Boletaje_DiasAContar, _Param.Boletaje_DiasAContar)
            Save(Q1, pg_Boletaje_Activo, CStr(IIf(_Param.Boletaje_Activo = True, Valor_Boolean_True, Valor_Boolean_False)))

            ' Written as year/month/day. In Format, "/" stands for the current culture's date
            ' separator. Load reads this key with CDate under the current culture, not with an
            ' exact pattern.
            Save(Q1, pg_Boletaje_Fecha_Inicio, Format(_Param.Boletaje_Fecha_Inicio, "yyyy/MM/dd"))

            Save(Q1, pg_Boletaje_Frecuencia, CStr(_Param.Boletaje_Frecuencia))
            Save(Q1, pg_Boletaje_Tipo, _Param.Boletaje_Tipo)

            Save(Q1, pg_Sucursal_Principal, CStr(_Param.Sucursal_Principal))

            Save(Q1, pg_TicketRecibo_Copias, CStr(_Param.Ticket_Recibo_Copias))
            Save(Q1, pg_TicketAnulacion_Apartado_Pie, _Param.Ticket_Anulacion_Apartado_Pie)
            Save(Q1, pg_TicketAnulacion_Apartado_Copias, CStr(_Param.Ticket_Anulacion_Apartado_Copias))

            Save(Q1, pg_CEDI_Corte_Fact, CStr(IIf(_Param.CEDI_Corte_Fact = True, Valor_Boolean_True, Valor_Boolean_False)))
            Save(Q1, pg_Usa_Validacion_Codigo_Barra, CStr(IIf(_Param.Usa_Validacion_Codigo_Barra = True, Valor_Boolean_True, Valor_Boolean_False)))
            Save(Q1, pg_Validacion_Codigo_Barra_Obligada, CStr(IIf(_Param.Validacion_Codigo_Barra_Obligada = True, Valor_Boolean_True, Valor_Boolean_False)))
            Save(Q1, pg_Tipo_Codigo_Barra_Default, _Param.Tipo_Codigo_Barra_Default)
            Save(Q1, pg_Interface_Moneda_Extranjera, CStr(IIf(_Param.Interface_Moneda_Extranjera = True, Valor_Boolean_True, Valor_Boolean_False)))

            Save(Q1, pg_GS1_Codigo_Pais, _Param.GS1_Codigo_Pais)
            Save(Q1, pg_GS1_Codigo_Empresa, _Param.GS1_Codigo_Empresa)

            Save(Q1, pg_Gasto_Entrada, CStr(_Param.Gasto_Entrada))
            Save(Q1, pg_Gasto_Salida, CStr(_Param.Gasto_Salida))

            Save(Q1, pg_Se_Cobran_Faltantes_Caja, CStr(IIf(_Param.Se_Cobran_Faltantes_Caja = True, Valor_Boolean_True, Valor_Boolean_False)))
            Save(Q1, pg_Monto_Maximo_Tolerado_Faltante_Caja, CStr(_Param.Monto_Maximo_Tolerado_Faltante_Caja))

            Save(Q1, pg_Verifica_Existencia_CEDI_Web, CStr(IIf(_Param.Verifica_Existencia_CEDI_Web = True, Valor_Boolean_True, Valor_Boolean_False)))
            Save(Q1, pg_Verifica_Existencia_CEDI_Pedido, CStr(IIf(_Param.Verifica_Existencia_CEDI_Pedido = True, Valor_Boolean_True, Valor_Boolean_False)))
            Save(Q1, pg_Verifica_Maximo_CEDI_Pedido, CStr(IIf(_Param.Verifica_Maximo_CEDI_Pedido = True, Valor_Boolean_True, Valor_Boolean_False)))
            Save(Q1, pg_Forma_Precio_Ult_Costo, CStr(IIf(_Param.Forma_Precio_Ult_Costo = True, Valor_Boolean_True, Valor_Boolean_False)))
            Save(Q1, pg_MostrarUbicaciones, CStr(IIf(_Param.MostrarUbicaciones = True, Valor_Boolean_True, Valor_Boolean_False)))
            Save(Q1, pg_MostrarExistencias, CStr(IIf(_Param.MostrarExistencias = True, Valor_Boolean_True, Valor_Boolean_False)))

            Save(Q1, pg_Dias_Maximo_NC_Forma_Pago, CStr(_Param.Dias_Maximo_NC_Forma_Pago))
            Save(Q1, pg_Manejo_Costo_Devoluciones, _Param.Manejo_Costo_Devoluciones)
            Save(Q1, pg_Vale_Movimiento_Traslado, _Param.Vale_Movimiento_Traslado)

            Save(Q1, pg_Recepcion_Vale_Diferente_Sucural, CStr(IIf(_Param.Recepcion_Vale_Diferente_Sucural = True, Valor_Boolean_True, Valor_Boolean_False)))

            Save(Q1, pg_Ajuste_Menudeo_Entrada, _Param.Ajuste_Menudeo_Entrada)
            Save(Q1, pg_Ajuste_Menudeo_Salida, _Param.Ajuste_Menudeo_Salida)

            Save(Q1, pg_Comprometer_Existencia_Express_Preventa, CStr(IIf(_Param.Comprometer_Existencia_Express_Preventa = True, Valor_Boolean_True, Valor_Boolean_False)))
            Save(Q1, pg_Parametrizado, CStr(IIf(_Param.Parametrizado = True, Valor_Boolean_True, Valor_Boolean_False)))

            Save(Q1, pg_Recibo_CXC_Copias, CStr(_Param.Recibo_CXC_Copias))

            Save(Q1, pg_Factor_Venta_Requerido, CStr(IIf(_Param.Factor_Venta_Requerido = True, Valor_Boolean_True, Valor_Boolean_False)))

            Save(Q1, pg_Valida_Facturas_Duplicadas_Proveedor, CStr(IIf(_Param.Valida_Facturas_Duplicadas_Proveedor = True, Valor_Boolean_True, Valor_Boolean_False)))

            Save(Q1, pg_Aplicar_Recibos_Sin_Asociar_Facturas, CStr(IIf(_Param.Aplicar_Recibos_Sin_Asociar_Facturas = True, Valor_Boolean_True, Valor_Boolean_False)))
            Save(Q1, pg_Tipo_Precio_Sucursal, CStr(IIf(_Param.Tipo_Precio_Sucursal = True, Valor_Boolean_True, Valor_Boolean_False)))

            Save(Q1, pg_Actualizador_Ruta, _Param.Actualizador_Ruta)
            Save(Q1, pg_Actualizador_UtilizaFTP, CStr(IIf(_Param.Actualizador_UtilizaFTP = True, Valor_Boolean_True, Valor_Boolean_False)))
            Save(Q1, pg_Actualizador_Usuario, _Param.Actualizador_Usuario)
            Save(Q1, pg_Actualizador_Password, _Param.Actualizador_Password)

            Save(Q1, pg_Dias_Mostrar_Web_HH_Orden, CStr(_Param.Dias_Mostrar_Web_HH_Orden))
            Save(Q1, pg_Dias_Mostrar_Web_HH_Boleta, CStr(_Param.Dias_Mostrar_Web_HH_Boleta))

            Save(Q1, pg_Validar_Totales_Factura_Proveedor, CStr(IIf(_Param.Validar_Totales_Factura_Proveedor = True, Valor_Boolean_True, Valor_Boolean_False)))

            Save(Q1, pg_Compra_Dirigida_Auditar, CStr(IIf(_Param.Compra_Dirigida_Auditar = True, Valor_Boolean_True, Valor_Boolean_False)))
            Save(Q1, pg_Compra_Dirigida_Crea_Orden_Local, CStr(IIf(_Param.Compra_Dirigida_Crea_Orden_Local = True, Valor_Boolean_True, Valor_Boolean_False)))
            Save(Q1, pg_Maestro_Compra_Dirigida, CStr(IIf(_Param.Maestro_Compra_Dirigida = True, Valor_Boolean_True, Valor_Boolean_False)))

            Save(Q1, pg_Estado_Prefactura_Movil, _Param.Estado_Prefactura_Movil)

            Save(Q1, pg_Num_Resolucion_Sistema, _Param.Num_Resolucion_Sistema)
            ' Written as day/month/year. Load reads this key with ParseExact using the same
            ' "dd/MM/yyyy" pattern and the current culture, so the two patterns must be changed
            ' together. With the same culture, a date of 5 March gives "05/03/yyyy" and parses
            ' back to the same day.
            Save(Q1, pg_Fecha_Resolucion_Sistema, Format(_Param.Fecha_Resolucion_Sistema, "dd/MM/yyyy"))

            Save(Q1, pg_Porc_Alerta_PV, CStr(_Param.Porc_Alerta_PV))
            Save(Q1, pg_Porc_Alerta_Rep, CStr(_Param.Porc_Alerta_Rep))

            ' Reads through the Param property instead of the field. Both refer to the same record
            ' instance.
            Save(Q1, pg_Genera_NC_Facturacion, CStr(IIf(Param.Genera_NC_Facturacion = True, Valor_Boolean_True, Valor_Boolean_False)))

            Save(Q1, pg_Imprimir_IVA_DL, CStr(IIf(_Param.Imprimir_IVA_DL = True, Valor_Boolean_True, Valor_Boolean_False)))

            Save(Q1, pg_Imprimir_Numero_Registro, CStr(IIf(_Param.Imprimir_Numero_Registro = True, Valor_Boolean_True, Valor_Boolean_False)))

            Save(Q1, pg_Imprimir_Giro, CStr(IIf(_Param.Imprimir_Giro = True, Valor_Boolean_True, Valor_Boolean_False)))

            Save(Q1, pg_Imprimir_Resolucion_Sistema, CStr(IIf(_Param.Imprimir_Resolucion_Sistema = True, Valor_Boolean_True, Valor_Boolean_False)))
            Save(Q1, pg_Imprimir_Serie_Resolucion_Caja, CStr(IIf(_Param.Imprimir_Serie_Resolucion_Caja = True, Valor_Boolean_True, Valor_Boolean_False)))
            Save(Q1, pg_Imprimir_Resolucion_Caja_Encabezado, CStr(IIf(_Param.Imprimir_Resolucion_Caja_Encabezado = True, Valor_Boolean_True, Valor_Boolean_False)))
            Save(Q1, pg_ImprimirComprobante_TranDia, CStr(IIf(_Param.ImprimirComprobante_TranDia = True, Valor_Boolean_True, Valor_Boolean_False)))

            Save(Q1, pg_ImprimirDUI_POS, CStr(IIf(_Param.ImprimirDUI_POS = True, Valor_Boolean_True, Valor_Boolean_False)))

            Save(Q1, pg_ImprimirNIT_POS, CStr(IIf(_Param.ImprimirNIT_POS = True, Valor_Boolean_True, Valor_Boolean_False)))

            Save(Q1, pg_Imprimir_NombreCorto, CStr(IIf(_Param.Imprimir_NombreCorto = True, Valor_Boolean_True, Valor_Boolean_False)))
            Save(Q1, pg_Imprimir_NombreCorto_Proforma, CStr(IIf(_Param.Imprimir_NombreCortoProforma = True, Valor_Boolean_True, Valor_Boolean_False)))

            Save(Q1, pg_MontoMAX_ImprimeNIT, CStr(_Param.MontoMAX_ImprimeNIT))

            Save(Q1, pg_Dias_Journal_Elec, CStr(_Param.Dias_Journal_Elec))

            Save(Q1, pg_Cantidad_Meses_Devolucion, CStr(_Param.Cantidad_Meses_Devolucion))

            Save(Q1, pg_Movimiento_Traslado_Exceso, CStr(_Param.Movimiento_Traslado_Exceso))

            Save(Q1, pg_Cedi_PVD_Base_Sucursal, CStr(IIf(_Param.Cedi_PVD_Base_Sucursal = True, Valor_Boolean_True, Valor_Boolean_False)))

            Save(Q1, pg_Utiliza_Factura_Electronica, CStr(IIf(Param.Utiliza_Factura_Electronica = True, Valor_Boolean_True, Valor_Boolean_False)))
            Save(Q1, pg_Url_Servicio_FE, _Param.Url_Servicio_FE)
            Save(Q1, pg_Usuario_Servicio_FE, _Param.Usuario_Servicio_FE)
            ' Encoded with Encriptar before storing. Load's Case for this key applies Desencriptar
            ' to restore the text.
            Save(Q1, pg_Password_Servicio_FE, Encriptar(_Param.Password_Servicios_FE))

            Save(Q1, pg_InterfazCedi_Direccion, _Param.InterfazCedi_Direccion)
            Save(Q1, pg_InterfazCedi_Usuario, _Param.InterfazCedi_Usuario)
            ' Same encoding as the FE password. For example, "AB" is stored as "466465" (see
            ' Encriptar).
            Save(Q1, pg_InterfazCedi_Password, Encriptar(_Param.InterfazCedi_Password))
            Save(Q1, pg_InterfazCedi_UsaProxy, CStr(IIf(_Param.InterfazCedi_UsaProxy = True, Valor_Boolean_True, Valor_Boolean_False)))
            Save(Q1, pg_InterfazCedi_NombreProxy, _Param.InterfazCedi_NombreProxy)
            Save(Q1, pg_InterfazCedi_Dominio, _Param.InterfazCedi_Dominio)
            Save(Q1, pg_InterfazCedi_UsuarioProxy, _Param.InterfazCedi_UsuarioProxy)
            ' Third and last encoded key. The matching Case in Load decodes it.
            Save(Q1, pg_InterfazCedi_PasswordProxy, Encriptar(_Param.InterfazCedi_PasswordProxy))

            Save(Q1, pg_Permite_Multiples_Impuestos, CStr(IIf(Param.Permite_Multiples_Impuestos = True, Valor_Boolean_True, Valor_Boolean_False)))
            Save(Q1, pg_ToleranciaRedondeo, CStr(_Param.ToleranciaRedondeo))
            Save(Q1, pg_Ajuste_Costo_Nota_Credito, CStr(_Param.Ajuste_Costo_Nota_Credito))
            Save(Q1, pg_Url_Consulta_Articulo, _Param.Url_Consulta_Articulo)

            Save(Q1, pg_ImpresoraFiscal_Num_Reintentos, CStr(_Param.ImpresoraFiscal_Num_Reintentos))
            Save(Q1, pg_ImpresoraFiscal_Intervalo_Reintentos, CStr(_Param.ImpresoraFiscal_Intervalo_Reintentos))
            Save(Q1, pg_ImpresoraFiscal_Maximo_Tiempo_Espera, CStr(_Param.ImpresoraFiscal_Maximo_Tiempo_Espera))
            Save(Q1, pg_ImpresoraFiscal_Notas_Encabezado1, _Param.ImpresoraFiscal_Notas_Encabezado1)
            Save(Q1, pg_ImpresoraFiscal_Notas_Encabezado2, _Param.ImpresoraFiscal_Notas_Encabezado2)
            Save(Q1, pg_ImpresoraFiscal_Notas_Pie1, _Param.ImpresoraFiscal_Notas_Pie1)
            Save(Q1, pg_ImpresoraFiscal_Notas_Pie2, _Param.ImpresoraFiscal_Notas_Pie2)
            Save(Q1, pg_URL_WA, _Param.URL_WA)
            Save(Q1, pg_Token_WA, _Param.Token_WA)
            Save(Q1, pg_WV_Server_WA, _Param.WV_Server_WA)
            Save(Q1, pg_Tipo_Campana_WA, _Param.Tipo_Campana_WA)
            Save(Q1, pg_Id_Campana_WA, _Param.Id_Campana_WA)

            ' Committed only after every insert succeeded. Assigning to the function name
            ' afterwards sets the True result.
            _Transaccion.Commit()

            Save = True

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            ' Undoes the delete and any inserts already made, so the company keeps the parameter
            ' set it had before this call.
            _Transaccion.RollBack()
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns the stored text for one key of one company without using or changing the record.
    ''' Nothing is converted or decoded, so a boolean comes back as "SI" or "NO", and an encoded
    ''' password comes back in its stored digit form.
    ''' </summary>
    Public Function ParametroValor(ByVal pEmp_id As Integer, ByVal pNombre As String) As String
        ' Starting value, returned when the key has no row or the query fails. An empty result
        ' therefore cannot tell a missing key, a failed query and a value stored as empty apart.
        Dim ParamValor As String = ""

        Dim q1 As New Datos.TQuery(_Transaccion.Conexion)

        q1.Selected(New Datos.TField("Parametro_Valor"))
        q1.From(New Datos.TFrom("Parametro", True))

        q1.Where(New Datos.TField("Emp_Id"), Datos.OperadoresFiltros.Igual, New Datos.TValue(pEmp_id))
        q1.Where(New Datos.TField("Parametro_Nombre"), Datos.OperadoresFiltros.Igual, New Datos.TValue(pNombre))

        ' A failed Open is reported through _MsgError and the log, not by raising. An exception
        ' thrown inside Open is not caught here and reaches the caller.
        If q1.Open Then
            ' With no matching row, ParamValor stays empty. With more than one row, only the first
            ' is used.
            If q1.RowCount > 0 Then
                ParamValor = q1.Data.Rows(0)("Parametro_Valor")
            End If
        Else
            ' The method name is passed as the source for the logged message.
            MENSAJES.Metodos.Save_Msg(Me, q1.MSG_Error, "ParametroValor")
            _MsgError = q1.MSG_Error
        End If

        Return ParamValor
    End Function

    ''' <summary>
    ''' Inserts one Parametro row for the record's current Emp_id. It throws with the key prepended
    ''' to the insert's error text, so Save's Catch and MSG_Error name the parameter that failed,
    ''' for example "Dias_PVD " followed by the database message.
    ''' </summary>
    Private Sub Save(ByVal pInsert As Datos.TInsert, ByVal pCampo As String, ByVal pValor As String)

        ' Removes the table and values left from the previous call. Without this, the reused
        ' insert would carry the fields of the last row into the next one.
        pInsert.Clear()

        pInsert.Table = "Parametro"
        pInsert.Into("Emp_Id", New Datos.TValue(_Param.Emp_id))
        pInsert.Into("Parametro_Nombre", New Datos.TValue(pCampo))
        ' The value is wrapped in TConjuntoString, while the id, name and timestamp use TValue.
        pInsert.Into("Parametro_Valor", New Datos.TConjuntoString(pValor))
        ' Each row takes its own Now at insert time, so timestamps within one Save can differ
        ' slightly.
        pInsert.Into("Parametro_Fec_Actualizacion", New Datos.TValue(Now))

        ' Failure is reported by the return value. Throwing here is what lets Save's single Catch
        ' roll back the whole transaction.
        If pInsert.Execute() = False Then
            Throw New Exception(pCampo & " " & pInsert.MSG_Error)
        End If

    End Sub

    ''' <summary>
    ''' Applies the query rows to the record in two passes. First it assigns a default to every
    ''' listed field, so values from an earlier Load never carry over. Then it overwrites a field
    ''' for each row whose Parametro_Nombre equals one of the constants. Rows with names that match
    ''' no Case are ignored. Values are assigned through implicit conversion from the column's
    ''' object, so text that does not fit the field's type throws to the public Load.
    ''' </summary>
    Private Sub Load(ByVal pData As Data.DataTable)

        ' Defaults start here. Each one applies when the company has no row for that key.
        _Param.ABC_Sucursal = False
        ' Default ABC split of 80, 15 and 5, which sums to 100. A stored row for any of the three
        ' keys replaces only that one value.
        _Param.Porcentaje_A = 80
        _Param.Porcentaje_B = 15
        _Param.Porcentaje_C = 5
        _Param.ABC_Meses = 0
        _Param.ABC_Tipo = 1

        ' Default costing method when no Forma_Costeo row exists.
        _Param.Tipo_Costeo = TipoCosteo.CostoPromedio
        _Param.Codigo_Interno = False
        _Param.Costo_X_Sucursal = False

        _Param.Dias_PVD = 30
        _Param.Recalcular_PVD = False
        _Param.VentaBajoCosto = False
        _Param.CantidadMaximaXLinea = "100"
        _Param.MontoMaximoXLinea = "10000"
        _Param.Bonificacion_Afecta_Costo = False

        _Param.Precios_X_Sucursal = False
        _Param.Tiene_Express = False

        _Param.Porcentaje_Completar_Empaque = 0
        _Param.Movimiento_Entrada = 0
        _Param.Movimiento_Salida = 0

        ' Default text for the picking-list cut, used when nothing is stored.
        _Param.Corte_Picking_List = "A1"

        _Param.Ticket1_Pie = ""
        _Param.Ticket2_Pie = ""
        _Param.Ticket3_Pie = ""
        _Param.Ticket4_Pie = ""
        _Param.Ticket5_Pie = ""
        _Param.TicketRegalo_Pie = ""
        _Param.TicketRecibo_Pie = ""
        _Param.Ticket1_Copias = 0
        _Param.Ticket2_Copias = 0
        _Param.Ticket3_Copias = 0
        _Param.Ticket4_Copias = 0
        _Param.Ticket5_Copias = 0
        _Param.Retiro_Copias = 0
        _Param.Dias_Inicio_PVD = 0

        _Param.Plazo_Proforma = 0

        _Param.Dias_PVD_1 = 0
        _Param.Dias_PVD_2 = 0
        _Param.Dias_PVD_3 = 0

        _Param.Moneda_Local = 0
        _Param.Moneda_Dolar = 0

        _Param.Porc_Margen_Gasto = 40
        _Param.Cant_Lineas_Fact = 10
        _Param.Tipo_Mov_Distribucion = 0

        _Param.Tiempo_Alistar_Despacho = 0

        _Param.DescuentoMaximo_Venta = False
        _Param.CargarPedidoCompleto = False

        _Param.GuardarSeriePV = False
        _Param.CargarGarantiasVencidas = False

        _Param.Boletaje_CantidadXDia = 100
        _Param.Boletaje_ConteoVeces = 1
        _Param.Boletaje_DiasAContar = ""
        _Param.Boletaje_Activo = False
        ' Defaults to the moment of loading. If the key was never stored, the next Save writes
        ' that day's date.
        _Param.Boletaje_Fecha_Inicio = DateTime.Now
        _Param.Boletaje_Frecuencia = 1
        _Param.Boletaje_Tipo = "mes"

        _Param.Sucursal_Principal = 1

        _Param.Ticket_Recibo_Copias = 0

        '----------TICKET PARA ANULACION DE APARTADO COPIAS Y PIE----------
        _Param.Ticket_Anulacion_Apartado_Pie = ""
        _Param.Ticket_Anulacion_Apartado_Copias = 0

        ' This boolean defaults to True and not False. An absent row therefore enables it, while a
        ' stored "NO" disables it.
        _Param.CEDI_Corte_Fact = True
        _Param.Usa_Validacion_Codigo_Barra = False
        _Param.Validacion_Codigo_Barra_Obligada = False
        _Param.Tipo_Codigo_Barra_Default = "UPC"

        _Param.Interface_Moneda_Extranjera = False

        _Param.GS1_Codigo_Pais = ""
        _Param.GS1_Codigo_Empresa = ""

        _Param.Gasto_Entrada = 0
        _Param.Gasto_Salida = 0

        '----------PARAMETROS DE CAJA----------
        _Param.Se_Cobran_Faltantes_Caja = False
        _Param.Monto_Maximo_Tolerado_Faltante_Caja = 0

        _Param.Verifica_Existencia_CEDI_Web = False
        _Param.Verifica_Existencia_CEDI_Pedido = False
        _Param.Verifica_Maximo_CEDI_Pedido = False

        '----------PREDETERMINADO CONTROL COSTO < PRECIO----------
        _Param.Forma_Precio_Ult_Costo = True

        _Param.MostrarUbicaciones = False
        _Param.MostrarExistencias = False

        ' Both ABC parent/child flags default to True when no rows exist for them.
        _Param.ABC_Padre_Hereda_Hijo = True
        _Param.ABC_Calcular_Hijo = True

        _Param.Dias_Maximo_NC_Forma_Pago = 60
        ' This field was already defaulted above. Assigning it again gives the same result.
        _Param.Usa_Validacion_Codigo_Barra = False
        _Param.Manejo_Costo_Devoluciones = "CFact"
        _Param.Vale_Movimiento_Traslado = ""

        _Param.Recepcion_Vale_Diferente_Sucural = False

        ' Default for the report key that Save never writes. A company with no stored row for it
        ' always loads "LD001".
        _Param.RptSistemaFactCedi = "LD001"

        _Param.Ajuste_Menudeo_Entrada = ""
        _Param.Ajuste_Menudeo_Salida = ""

        '----------ESTA MARCA DETERMINA SI UNA EMPRESA HABILITA O NO OPCIONES EN EL SISTEMA---------
        _Param.Comprometer_Existencia_Express_Preventa = False
        _Param.Parametrizado = False

        _Param.Recibo_CXC_Copias = 0
        _Param.Valida_Facturas_Duplicadas_Proveedor = False
        _Param.Aplicar_Recibos_Sin_Asociar_Facturas = False
        _Param.Tipo_Precio_Sucursal = False
        _Param.Factor_Venta_Requerido = False
        _Param.MostrarDescuentoProformaPrefac = False

        _Param.Actualizador_Ruta = ""
        _Param.Actualizador_UtilizaFTP = False
        _Param.Actualizador_Usuario = ""
        _Param.Actualizador_Password = ""

        _Param.Dias_Mostrar_Web_HH_Orden = 0
        _Param.Dias_Mostrar_Web_HH_Boleta = 0
        _Param.Validar_Totales_Factura_Proveedor = False
        _Param.Compra_Dirigida_Auditar = False
        _Param.Compra_Dirigida_Crea_Orden_Local = False

        _Param.Imprimir_IVA_DL = False
        _Param.Imprimir_Numero_Registro = False
        _Param.Imprimir_Giro = False
        _Param.Imprimir_Resolucion_Sistema = False
        _Param.Imprimir_Serie_Resolucion_Caja = False
        _Param.Imprimir_Resolucion_Caja_Encabezado = False
        _Param.ImprimirComprobante_TranDia = False
        _Param.ImprimirDUI_POS = False
        _Param.ImprimirNIT_POS = False
        _Param.Imprimir_NombreCorto = False
        _Param.Imprimir_NombreCortoProforma = False
        _Param.MontoMAX_ImprimeNIT = 0
        _Param.Dias_Journal_Elec = 0

        _Param.Estado_Prefactura_Movil = ""

        _Param.Num_Resolucion_Sistema = ""
        ' Defaults to the time of loading, like Boletaje_Fecha_Inicio. Without a stored row, a
        ' Save writes today's date in "dd/MM/yyyy" form.
        _Param.Fecha_Resolucion_Sistema = DateTime.Now
        _Param.Porc_Alerta_PV = 10
        _Param.Porc_Alerta_Rep = 25
        _Param.Cantidad_Meses_Devolucion = 1

        _Param.Formato_Pais = 0

        _Param.Cedi_PVD_Base_Sucursal = False
        _Param.Utiliza_Factura_Electronica = False

        ' Defaults to a local-host service address when no URL row exists for the company.
        _Param.Url_Servicio_FE = "http://localhost/WCF_FE/FacturaElectronica.svc"
        _Param.Usuario_Servicio_FE = ""
        _Param.Password_Servicios_FE = ""

        _Param.Movimiento_Traslado_Exceso = 0

        _Param.InterfazCedi_Direccion = ""
        _Param.InterfazCedi_Usuario = ""
        _Param.InterfazCedi_Password = ""
        _Param.InterfazCedi_UsaProxy = False
        _Param.InterfazCedi_NombreProxy = ""
        _Param.InterfazCedi_Dominio = ""
        _Param.InterfazCedi_UsuarioProxy = ""
        _Param.InterfazCedi_PasswordProxy = ""
        _Param.Permite_Multiples_Impuestos = False
        ' Defaults to True, so an absent row enables it.
        _Param.Genera_NC_Facturacion = True
        _Param.ToleranciaRedondeo = 0
        _Param.Ajuste_Costo_Nota_Credito = 0
        _Param.Url_Consulta_Articulo = ""

        ' Fiscal printer defaults: 1 retry, an interval of 1 and a maximum wait of 5, in whatever
        ' units the printer code applies.
        _Param.ImpresoraFiscal_Num_Reintentos = 1
        _Param.ImpresoraFiscal_Intervalo_Reintentos = 1
        _Param.ImpresoraFiscal_Maximo_Tiempo_Espera = 5
        _Param.ImpresoraFiscal_Notas_Encabezado1 = ""
        _Param.ImpresoraFiscal_Notas_Encabezado2 = ""
        _Param.ImpresoraFiscal_Notas_Pie1 = ""
        _Param.ImpresoraFiscal_Notas_Pie2 = ""

        ' With no rows, only the defaults apply and Emp_Nombre keeps its earlier value. The public
        ' Load still reports success.
        If pData.Rows.Count > 0 Then
            ' Every joined row carries the same company name, so the first row is enough.
            _Param.Emp_Nombre = pData.Rows(0)("Emp_Nombre")
            ' Rows arrive in whatever order the query returns them. If two rows had the same name,
            ' the later one would overwrite the earlier one.
            For Each row As DataRow In pData.Rows
                ' Matches the name column against the constants. The first Case whose constant
                ' equals the name wins, and names that match no Case leave the field at its
                ' default.
                Select Case row("Parametro_Nombre")
                    Case pg_ABC_Sucursal
                        ' Only a value equal to "SI" gives True. IIf evaluates both branches and
                        ' returns an Object, which is converted back into the boolean property.
                        _Param.ABC_Sucursal = IIf(row("Parametro_Valor") = Valor_Boolean_True, True, False)
                    Case pg_Porcentaje_A
                        ' The stored text is converted to the property's type on assignment. For
                        ' example, "80" becomes 80, while "abc" throws and makes the public Load
                        ' return False.
                        _Param.Porcentaje_A = row("Parametro_Valor")
                    Case pg_Porcentaje_B
                        _Param.Porcentaje_B = row("Parametro_Valor")
                    Case pg_Porcentaje_C
                        _Param.Porcentaje_C = row("Parametro_Valor")
                    Case pg_ABC_Meses
                        _Param.ABC_Meses = row("Parametro_Valor")
                    Case pg_ABC_Tipo
                        _Param.ABC_Tipo = row("Parametro_Valor")
                    Case pg_ABC_Padre_Hereda_Hijo
                        _Param.ABC_Padre_Hereda_Hijo = IIf(row("Parametro_Valor") = Valor_Boolean_True, True, False)
                    Case pg_ABC_Calcular_Hijo
                        _Param.ABC_Calcular_Hijo = IIf(row("Parametro_Valor") = Valor_Boolean_True, True, False)
                    Case pg_Forma_Costeo
                        ' The stored integer text is converted to the TipoCosteo enum. A number
                        ' that no member declares still converts, as a value outside the declared
                        ' members.
                        _Param.Tipo_Costeo = CType(row("Parametro_Valor"), TipoCosteo)
                    Case pg_Codigo_Interno
                        _Param.Codigo_Interno = IIf(row("Parametro_Valor") = Valor_Boolean_True, True, False)
                    Case pg_Costo_Sucursal
                        _Param.Costo_X_Sucursal = IIf(row("Parametro_Valor") = Valor_Boolean_True, True, False)
                    Case pg_Dias_PVD
                        _Param.Dias_PVD = row("Parametro_Valor")
                    Case pg_Recalcular_PVD
                        _Param.Recalcular_PVD = IIf(row("Parametro_Valor") = Valor_Boolean_True, True, False)
                    Case pg_VentaBajoCosto
                        _Param.VentaBajoCosto = IIf(row("Parametro_Valor") = Valor_Boolean_True, True, False)
                    Case pg_CantidadMaximaXLinea
                        _Param.CantidadMaximaXLinea = row("Parametro_Valor")
                    Case pg_MontoMaximoXLinea
                        _Param.MontoMaximoXLinea = row("Parametro_Valor")
                    Case pg_Bonificacion_Afecta_Costo
                        _Param.Bonificacion_Afecta_Costo = IIf(row("Parametro_Valor") = Valor_Boolean_True, True, False)
                    Case pg_Precios_Sucursal
                        _Param.Precios_X_Sucursal = IIf(row("Parametro_Valor") = Valor_Boolean_True, True, False)
                    Case pg_Tiene_Express
                        _Param.Tiene_Express = IIf(row("Parametro_Valor") = Valor_Boolean_True, True, False)
                    Case pg_Porcentaje_Completar_Empaque
                        _Param.Porcentaje_Completar_Empaque = row("Parametro_Valor")
                    Case pg_Movimiento_Entrada
                        _Param.Movimiento_Entrada = row("Parametro_Valor")
                    Case pg_Movimiento_Salida
                        _Param.Movimiento_Salida = row("Parametro_Valor")

                    Case pg_Corte_Picking_List
                        _Param.Corte_Picking_List = row("Parametro_Valor")

                    Case pg_Ticket1_Pie
                        _Param.Ticket1_Pie = row("Parametro_Valor")
                    Case pg_Ticket2_Pie
                        _Param.Ticket2_Pie = row("Parametro_Valor")
                    Case pg_Ticket3_Pie
                        _Param.Ticket3_Pie = row("Parametro_Valor")
                    Case pg_Ticket4_Pie
                        _Param.Ticket4_Pie = row("Parametro_Valor")
                    Case pg_Ticket5_Pie
                        _Param.Ticket5_Pie = row("Parametro_Valor")
                    Case pg_TicketRegalo_Pie
                        _Param.TicketRegalo_Pie = row("Parametro_Valor")
                    Case pg_TicketRecibo_Pie
                        _Param.TicketRecibo_Pie = row("Parametro_Valor")
                    Case pg_Ticket1_Copias
                        _Param.Ticket1_Copias = row("Parametro_Valor")
                    Case pg_Ticket2_Copias
                        _Param.Ticket2_Copias = row("Parametro_Valor")
                    Case pg_Ticket3_Copias
                        _Param.Ticket3_Copias = row("Parametro_Valor")
                    Case pg_Ticket4_Copias
                        _Param.Ticket4_Copias = row("Parametro_Valor")
                    Case pg_Ticket5_Copias
                        _Param.Ticket5_Copias = row("Parametro_Valor")
                    Case pg_Retiro_Copias
                        _Param.Retiro_Copias = row("Parametro_Valor")

                    Case pg_Num_Resolucion_Sistema
                        _Param.Num_Resolucion_Sistema = row("Parametro_Valor")
                    Case pg_Fecha_Resolucion_Sistema
                        Dim ci As System.Globalization.CultureInfo = Globalization.CultureInfo.CurrentCulture
                        ' The pattern must match the "dd/MM/yyyy" used in Save. A value in any
                        ' other layout throws, and the public Load reports failure.
                        Dim DateTimeResolucion As DateTime = DateTime.ParseExact(row("Parametro_Valor").ToString, "dd/MM/yyyy", ci)
                        ' A successfully parsed date replaces the default set at the top of this
                        ' method.
                        _Param.Fecha_Resolucion_Sistema = DateTimeResolucion

                    Case pg_Dias_Inicio_PVD
                        _Param.Dias_Inicio_PVD = row("Parametro_Valor")

                    Case pg_Plazo_Proforma
                        _Param.Plazo_Proforma = row("Parametro_Valor")

                    Case pg_Dias_PVD_1
                        _Param.Dias_PVD_1 = row("Parametro_Valor")
                    Case pg_Dias_PVD_2
                        _Param.Dias_PVD_2 = row("Parametro_Valor")
                    Case pg_Dias_PVD_3
                        _Param.Dias_PVD_3 = row("Parametro_Valor")

                    Case pg_Moneda_Local
                        _Param.Moneda_Local = row("Parametro_Valor")
                    Case pg_Moneda_Dolar
                        _Param.Moneda_Dolar = row("Parametro_Valor")

                    Case pg_Porc_Margen_Gasto
                        _Param.Porc_Margen_Gasto = row("Parametro_Valor")
                    Case pg_Cant_Lineas_Fact
                        _Param.Cant_Lineas_Fact = row("Parametro_Valor")
                    Case pg_Tipo_Mov_Distribucion
                        _Param.Tipo_Mov_Distribucion = row("Parametro_Valor")
                    Case pg_Status_Tiempo
                        _Param.Tiempo_Alistar_Despacho = row("Parametro_Valor")

                    Case pg_DescuentoMaximo_Venta
                        _Param.DescuentoMaximo_Venta = IIf(row("Parametro_Valor") = Valor_Boolean_True, True, False)
                    Case pg_CargarPedidoCompleto
                        _Param.CargarPedidoCompleto = IIf(row("Parametro_Valor") = Valor_Boolean_True, True, False)

                    Case pg_GuardarSeriePV
                        _Param.GuardarSeriePV = IIf(row("Parametro_Valor") = Valor_Boolean_True, True, False)
                    Case pg_CargarGarantiasVencidas
                        _Param.CargarGarantiasVencidas = IIf(row("Parametro_Valor") = Valor_Boolean_True, True, False)

                    Case pg_MostrarDescuentoProfomaPrefac
                        _Param.MostrarDescuentoProformaPrefac = IIf(row("Parametro_Valor") = Valor_Boolean_True, True, False)

                    Case pg_Boletaje_CantidadXDia
                        _Param.Boletaje_CantidadXDia = row("Parametro_Valor")
                    Case pg_Boletaje_ConteoVeces
                        _Param.Boletaje_ConteoVeces = row("Parametro_Valor")
                    Case pg_Boletaje_DiasAContar
                        _Param.Boletaje_DiasAContar = row("Parametro_Valor")
                    Case pg_Boletaje_Activo
                        _Param.Boletaje_Activo = IIf(row("Parametro_Valor") = Valor_Boolean_True, True, False)
                    Case pg_Boletaje_Fecha_Inicio
                        ' CDate parses the "yyyy/MM/dd" text written by Save under the current
                        ' culture. It does not use an exact pattern.
                        _Param.Boletaje_Fecha_Inicio = CDate(row("Parametro_Valor"))
                    Case pg_Boletaje_Frecuencia
                        _Param.Boletaje_Frecuencia = row("Parametro_Valor")
                    Case pg_Boletaje_Tipo
                        _Param.Boletaje_Tipo = row("Parametro_Valor")

                    Case pg_Sucursal_Principal
                        _Param.Sucursal_Principal = row("Parametro_Valor")

                    Case pg_TicketRecibo_Copias
                        _Param.Ticket_Recibo_Copias = row("Parametro_Valor")

                    '----------TICKET PARA ANULACION DE APARTADO COPIAS Y PIE----------
                    Case pg_TicketAnulacion_Apartado_Pie
                        _Param.Ticket_Anulacion_Apartado_Pie = row("Parametro_Valor")
                    Case pg_TicketAnulacion_Apartado_Copias
                        _Param.Ticket_Anulacion_Apartado_Copias = row("Parametro_Valor")

                    Case pg_CEDI_Corte_Fact
                        _Param.CEDI_Corte_Fact = IIf(row("Parametro_Valor") = Valor_Boolean_True, True, False)
                    Case pg_Usa_Validacion_Codigo_Barra
                        _Param.Usa_Validacion_Codigo_Barra = IIf(row("Parametro_Valor") = Valor_Boolean_True, True, False)
                    Case pg_Validacion_Codigo_Barra_Obligada
                        _Param.Validacion_Codigo_Barra_Obligada = IIf(row("Parametro_Valor") = Valor_Boolean_True, True, False)
                    Case pg_Tipo_Codigo_Barra_Default
                        _Param.Tipo_Codigo_Barra_Default = row("Parametro_Valor")
                    Case pg_Interface_Moneda_Extranjera
                        _Param.Interface_Moneda_Extranjera = IIf(row("Parametro_Valor") = Valor_Boolean_True, True, False)

                    Case pg_GS1_Codigo_Pais
                        _Param.GS1_Codigo_Pais = row("Parametro_Valor")
                    Case pg_GS1_Codigo_Empresa
                        _Param.GS1_Codigo_Empresa = row("Parametro_Valor")

                    Case pg_Gasto_Entrada
                        _Param.Gasto_Entrada = row("Parametro_Valor")
                    Case pg_Gasto_Salida
                        _Param.Gasto_Salida = row("Parametro_Valor")

                    '----------PARAMETROS DE CAJA----------
                    Case pg_Se_Cobran_Faltantes_Caja
                        _Param.Se_Cobran_Faltantes_Caja = IIf(row("Parametro_Valor") = Valor_Boolean_True, True, False)
                    Case pg_Monto_Maximo_Tolerado_Faltante_Caja
                        _Param.Monto_Maximo_Tolerado_Faltante_Caja = row("Parametro_Valor")

                    Case pg_Verifica_Existencia_CEDI_Web
                        _Param.Verifica_Existencia_CEDI_Web = IIf(row("Parametro_Valor") = Valor_Boolean_True, True, False)
                    Case pg_Verifica_Existencia_CEDI_Pedido
                        _Param.Verifica_Existencia_CEDI_Pedido = IIf(row("Parametro_Valor") = Valor_Boolean_True, True, False)
                    Case pg_Verifica_Maximo_CEDI_Pedido
                        _Param.Verifica_Maximo_CEDI_Pedido = IIf(row("Parametro_Valor") = Valor_Boolean_True, True, False)
                    Case pg_Forma_Precio_Ult_Costo
                        _Param.Forma_Precio_Ult_Costo = IIf(row("Parametro_Valor") = Valor_Boolean_True, True, False)

                    Case pg_Dias_Maximo_NC_Forma_Pago
                        _Param.Dias_Maximo_NC_Forma_Pago = row("Parametro_Valor")
                    Case pg_MostrarUbicaciones
                        _Param.MostrarUbicaciones = IIf(row("Parametro_Valor") = Valor_Boolean_True, True, False)
                    Case pg_MostrarExistencias
                        _Param.MostrarExistencias = IIf(row("Parametro_Valor") = Valor_Boolean_True, True, False)
                    Case pg_Manejo_Costo_Devoluciones
                        _Param.Manejo_Costo_Devoluciones = row("Parametro_Valor")
                    Case pg_Vale_Movimiento_Traslado
                        _Param.Vale_Movimiento_Traslado = row("Parametro_Valor")
                    Case pg_Recepcion_Vale_Diferente_Sucural
                        _Param.Recepcion_Vale_Diferente_Sucural = IIf(row("Parametro_Valor") = Valor_Boolean_True, True, False)

                    Case pg_RptSistemaFactCedi
                        _Param.RptSistemaFactCedi = row("Parametro_Valor")
                    Case pg_Ajuste_Menudeo_Entrada
                        _Param.Ajuste_Menudeo_Entrada = row("Parametro_Valor")
                    Case pg_Ajuste_Menudeo_Salida
                        _Param.Ajuste_Menudeo_Salida = row("Parametro_Valor")

                    Case pg_Comprometer_Existencia_Express_Preventa
                        _Param.Comprometer_Existencia_Express_Preventa = IIf(row("Parametro_Valor") = Valor_Boolean_True, True, False)

                    Case pg_Parametrizado
                        _Param.Parametrizado = IIf(row("Parametro_Valor") = Valor_Boolean_True, True, False)

                    Case pg_Recibo_CXC_Copias
                        _Param.Recibo_CXC_Copias = row("Parametro_Valor")

                    Case pg_Factor_Venta_Requerido
                        _Param.Factor_Venta_Requerido = IIf(row("Parametro_Valor") = Valor_Boolean_True, True, False)
                    Case pg_Valida_Facturas_Duplicadas_Proveedor
                        _Param.Valida_Facturas_Duplicadas_Proveedor = IIf(row("Parametro_Valor") = Valor_Boolean_True, True, False)
                    Case pg_Aplicar_Recibos_Sin_Asociar_Facturas
                        _Param.Aplicar_Recibos_Sin_Asociar_Facturas = IIf(row("Parametro_Valor") = Valor_Boolean_True, True, False)
                    Case pg_Tipo_Precio_Sucursal
                        _Param.Tipo_Precio_Sucursal = IIf(row("Parametro_Valor") = Valor_Boolean_True, True, False)

                    Case pg_Actualizador_Ruta
                        _Param.Actualizador_Ruta = row("Parametro_Valor")
                    Case pg_Actualizador_UtilizaFTP
                        _Param.Actualizador_UtilizaFTP = IIf(row("Parametro_Valor") = Valor_Boolean_True, True, False)
                    Case pg_Actualizador_Usuario
                        _Param.Actualizador_Usuario = row("Parametro_Valor")
                    Case pg_Actualizador_Password
                        _Param.Actualizador_Password = row("Parametro_Valor")

                    Case pg_Dias_Mostrar_Web_HH_Orden
                        _Param.Dias_Mostrar_Web_HH_Orden = row("Parametro_Valor")
                    Case pg_Dias_Mostrar_Web_HH_Boleta
                        _Param.Dias_Mostrar_Web_HH_Boleta = row("Parametro_Valor")
                    Case pg_Validar_Totales_Factura_Proveedor
                        _Param.Validar_Totales_Factura_Proveedor = IIf(row("Parametro_Valor") = Valor_Boolean_True, True, False)
                    Case pg_Compra_Dirigida_Auditar
                        _Param.Compra_Dirigida_Auditar = IIf(row("Parametro_Valor") = Valor_Boolean_True, True, False)
                    Case pg_Compra_Dirigida_Crea_Orden_Local
                        _Param.Compra_Dirigida_Crea_Orden_Local = IIf(row("Parametro_Valor") = Valor_Boolean_True, True, False)
                    Case pg_Maestro_Compra_Dirigida
                        _Param.Maestro_Compra_Dirigida = IIf(row("Parametro_Valor") = Valor_Boolean_True, True, False)

                    Case pg_Estado_Prefactura_Movil
                        _Param.Estado_Prefactura_Movil = row("Parametro_Valor")

                    Case pg_Imprimir_IVA_DL
                        _Param.Imprimir_IVA_DL = IIf(row("Parametro_Valor") = Valor_Boolean_True, True, False)

                    Case pg_Imprimir_Numero_Registro
                        _Param.Imprimir_Numero_Registro = IIf(row("Parametro_Valor") = Valor_Boolean_True, True, False)

                    Case pg_Imprimir_Giro
                        _Param.Imprimir_Giro = IIf(row("Parametro_Valor") = Valor_Boolean_True, True, False)

                    Case pg_Imprimir_Resolucion_Sistema
                        _Param.Imprimir_Resolucion_Sistema = IIf(row("Parametro_Valor") = Valor_Boolean_True, True, False)
                    Case pg_Imprimir_Serie_Resolucion_Caja
                        _Param.Imprimir_Serie_Resolucion_Caja = IIf(row("Parametro_Valor") = Valor_Boolean_True, True, False)
                    Case pg_Imprimir_Resolucion_Caja_Encabezado
                        _Param.Imprimir_Resolucion_Caja_Encabezado = IIf(row("Parametro_Valor") = Valor_Boolean_True, True, False)
                    Case pg_ImprimirComprobante_TranDia
                        _Param.ImprimirComprobante_TranDia = IIf(row("Parametro_Valor") = Valor_Boolean_True, True, False)

                    Case pg_ImprimirDUI_POS
                        _Param.ImprimirDUI_POS = IIf(row("Parametro_Valor") = Valor_Boolean_True, True, False)
                    Case pg_ImprimirNIT_POS
                        _Param.ImprimirNIT_POS = IIf(row("Parametro_Valor") = Valor_Boolean_True, True, False)

                    Case pg_Imprimir_NombreCorto
                        _Param.Imprimir_NombreCorto = IIf(row("Parametro_Valor") = Valor_Boolean_True, True, False)
                    Case pg_Imprimir_NombreCorto_Proforma
                        _Param.Imprimir_NombreCortoProforma = IIf(row("Parametro_Valor") = Valor_Boolean_True, True, False)

                    Case pg_MontoMAX_ImprimeNIT
                        _Param.MontoMAX_ImprimeNIT = row("Parametro_Valor")

                    Case pg_Dias_Journal_Elec
                        _Param.Dias_Journal_Elec = row("Parametro_Valor")

                    Case pg_Porc_Alerta_PV
                        _Param.Porc_Alerta_PV = row("Parametro_Valor")

                    Case pg_Porc_Alerta_Rep
                        _Param.Porc_Alerta_Rep = row("Parametro_Valor")

                    Case pg_Cantidad_Meses_Devolucion
                        _Param.Cantidad_Meses_Devolucion = row("Parametro_Valor")

                    Case pg_Cant_Lineas_Fact
                        _Param.Cant_Lineas_Fact = row("Parametro_Valor")

                    Case pg_Formato_Pais
                        _Param.Formato_Pais = row("Parametro_Valor")

                    Case pg_Cedi_PVD_Base_Sucursal
                        _Param.Cedi_PVD_Base_Sucursal = IIf(row("Parametro_Valor") = Valor_Boolean_True, True, False)

                    Case pg_Movimiento_Traslado_Exceso
                        _Param.Movimiento_Traslado_Exceso = row("Parametro_Valor")

                    Case pg_Utiliza_Factura_Electronica
                        _Param.Utiliza_Factura_Electronica = IIf(row("Parametro_Valor") = Valor_Boolean_True, True, False)
                    Case pg_Url_Servicio_FE
                        _Param.Url_Servicio_FE = row("Parametro_Valor")
                    Case pg_Usuario_Servicio_FE
                        _Param.Usuario_Servicio_FE = row("Parametro_Valor")
                    Case pg_Password_Servicio_FE
                        ' Stored digits are decoded back to the original text. An empty or blank
                        ' stored value decodes to empty.
                        _Param.Password_Servicios_FE = Desencriptar(row("Parametro_Valor"))

                    Case pg_InterfazCedi_Direccion
                        _Param.InterfazCedi_Direccion = row("Parametro_Valor")
                    Case pg_InterfazCedi_Usuario
                        _Param.InterfazCedi_Usuario = row("Parametro_Valor")
                    Case pg_InterfazCedi_Password
                        ' Same decoding as the FE password. For example, "466465" becomes "AB".
                        _Param.InterfazCedi_Password = Desencriptar(row("Parametro_Valor"))
                    Case pg_InterfazCedi_UsaProxy
                        _Param.InterfazCedi_UsaProxy = IIf(row("Parametro_Valor") = Valor_Boolean_True, True, False)
                    Case pg_InterfazCedi_NombreProxy
                        _Param.InterfazCedi_NombreProxy = row("Parametro_Valor")
                    Case pg_InterfazCedi_Dominio
                        _Param.InterfazCedi_Dominio = row("Parametro_Valor")
                    Case pg_InterfazCedi_UsuarioProxy
                        _Param.InterfazCedi_UsuarioProxy = row("Parametro_Valor")
                    Case pg_InterfazCedi_PasswordProxy
                        ' Last of the three decoded keys. Its Save line encodes it.
                        _Param.InterfazCedi_PasswordProxy = Desencriptar(row("Parametro_Valor"))
                    Case pg_Permite_Multiples_Impuestos
                        _Param.Permite_Multiples_Impuestos = IIf(row("Parametro_Valor") = Valor_Boolean_True, True, False)
                    Case pg_Genera_NC_Facturacion
                        _Param.Genera_NC_Facturacion = IIf(row("Parametro_Valor") = Valor_Boolean_True, True, False)
                    Case pg_ToleranciaRedondeo
                        ' Converted from the stored text under the current culture. This matches
                        ' how Save wrote it with CStr.
                        _Param.ToleranciaRedondeo = row("Parametro_Valor")

                    Case pg_Ajuste_Costo_Nota_Credito
                        _Param.Ajuste_Costo_Nota_Credito = row("Parametro_Valor")

                    Case pg_Url_Consulta_Articulo
                        _Param.Url_Consulta_Articulo = row("Parametro_Valor")


                    Case pg_ImpresoraFiscal_Num_Reintentos
                        _Param.ImpresoraFiscal_Num_Reintentos = row("Parametro_Valor")
                    Case pg_ImpresoraFiscal_Intervalo_Reintentos
                        _Param.ImpresoraFiscal_Intervalo_Reintentos = row("Parametro_Valor")
                    Case pg_ImpresoraFiscal_Maximo_Tiempo_Espera
                        _Param.ImpresoraFiscal_Maximo_Tiempo_Espera = row("Parametro_Valor")
                    Case pg_ImpresoraFiscal_Notas_Encabezado1
                        _Param.ImpresoraFiscal_Notas_Encabezado1 = row("Parametro_Valor")
                    Case pg_ImpresoraFiscal_Notas_Encabezado2
                        _Param.ImpresoraFiscal_Notas_Encabezado2 = row("Parametro_Valor")
                    Case pg_ImpresoraFiscal_Notas_Pie1
                        _Param.ImpresoraFiscal_Notas_Pie1 = row("Parametro_Valor")
                    Case pg_ImpresoraFiscal_Notas_Pie2
                        _Param.ImpresoraFiscal_Notas_Pie2 = row("Parametro_Valor")
                    Case pg_URL_WA
                        _Param.URL_WA = row("Parametro_Valor")
                    Case pg_Token_WA
                        _Param.Token_WA = row("Parametro_Valor")
                    Case pg_WV_Server_WA
                        _Param.WV_Server_WA = row("Parametro_Valor")
                    Case pg_Tipo_Campana_WA
                        _Param.Tipo_Campana_WA = row("Parametro_Valor")
                    Case pg_Id_Campana_WA
                        ' This final Case fills Id_Campana_WA. None of the WA fields gets a
                        ' default at the top of the method, so they keep their previous values
                        ' when no row exists.
                        _Param.Id_Campana_WA = row("Parametro_Valor")

                End Select
            Next
        End If

    End Sub

    ''' <summary>
    ''' Encodes text as decimal digits. For each character, in order, it builds a piece: twice the
    ''' digit count of the character's code, then the code itself, and puts each new piece in front
    ''' of what has been built. For "AB", A has code 65 (2 digits), giving "465", and B gives "466",
    ''' so the result is "466465". The output holds only digits and lists the characters in reverse
    ''' order. Desencriptar reverses it.
    ''' </summary>
    Private Function Encriptar(ByVal Clave As String) As String
        Dim xReturn As String = ""
        ' An empty or all-blank input skips the loop and returns an empty string.
        For XLetra As Integer = 1 To Len(Trim(Clave))
            ' The length prefix is a single digit (2 for one-digit codes, 4 for two, 6 for three).
            ' Desencriptar relies on this when it reads exactly one digit and halves it.
            xReturn = Trim(Str(Len(Trim(Str(Asc(Mid(Clave, XLetra, 1))))) * 2)) + Trim(Str(Asc(Mid(Clave, XLetra, 1)))) + xReturn
        Next
        ' Assigning to the function name sets the return value, which is the accumulated digit
        ' string.
        Encriptar = xReturn
    End Function

    ''' <summary>
    ''' Reverses Encriptar by reading pieces from the front of the string. Each piece is one length
    ''' digit, then half that many code digits, and each decoded character goes in front of the
    ''' output. Since Encriptar stored the characters in reverse order, prepending restores the
    ''' original order.
    ''' </summary>
    Private Shared Function Desencriptar(ByVal Clave As String) As String
        ' Blank input returns empty right away. This covers keys saved from empty passwords, whose
        ' encoded form is empty.
        If Clave.Trim() = "" Then Return ""
        Dim In_Out As String = ""
        Dim xClave As String = Clave
        Dim nClave As String = xClave
        ' Each pass consumes one piece. The loop ends when nothing but blanks remains.
        While Trim(xClave) <> ""
            ' The first digit divided by 2 gives how many code digits follow, and Chr turns those
            ' digits into a character. For "466465", the first digit 4 means two digits, "66",
            ' which gives "B".
            In_Out = Chr(Mid(xClave, 2, Mid(xClave, 1, 1) / 2)) + In_Out
            ' Skips past the piece just read: the length digit plus half its value. For "466465",
            ' it continues from position 4, leaving "465", which decodes to "A", so the output
            ' becomes "AB".
            xClave = Mid(xClave, Val(Mid(xClave, 1, 1)) / 2 + 2)
        End While
        ' nClave is the whole input, so replacing it with In_Out returns the decoded text.
        Return Clave.Replace(nClave, In_Out)
    End Function


End Class
