#Region "Import "
Imports WELVAVEX.AccesoDatos
#End Region


Namespace WELVAVEX.AccesoTablas
''' <summary>
''' Clase que contiene la estructura del Registro del Encabezado de una Compra SAP,corresponde con la tabla Sincronizar_SAP_Compras
''' </summary>
Public Class TRegSAPCompraEncabezado

    ''' <remarks>parte de la llave primaria, Siempre debe de ser el Asiento_Tipo='Entrada', y el campo Factura_Devuelta=0 </remarks>
    Public Property Emp_Id As Integer
    ''' <remarks>parte de la llave primaria</remarks>
    Public Property Cadena_id As Integer
    ''' <remarks>parte de la llave primaria</remarks>
    Public Property Suc_Id As Integer
    ''' <remarks>parte de la llave primaria, Siempre sera 'Entrada '</remarks>
    Public Property Asiento_Tipo As String
    ''' <remarks>parte de la llave primaria</remarks>
    Public Property Asiento_Id As Integer
    ''' <remarks>parte de la llave primaria, en SincronizarSAP sera igual al 'Asiento_id'</remarks>
    Public Property Documento As String
    ''' <remarks>Codificado a nivel de Interfas de SAP, relacionado con la tabla TiposDocumento</remarks>
    Public Property TipoDoc_id As Integer
    ''' <remarks>Codificado a nivel de Interfas de SAP,relacionado con la tabla Proveedores</remarks>
    Public Property Proveedor_id As Integer
    ''' <remarks>en la tabla Proveedores es el campo  'Codigo_Cliente_Interfaz'</remarks>
    Public Property Proveedor_Codigo_Interfaz As String
    ''' <summary>
    ''' An unset Date holds the default Date value, not an absent one, so a date that was never
    ''' assigned still reads as a valid Date. Both dates here need real values.
    ''' </summary>
    Public Property Entrada_Fecha As Date
    Public Property Entrada_Vencimiento As Date
    ''' <remarks>Codificado a nivel de Interfas de SAP,relacionado con la tabla Monedas</remarks>
    Public Property Moneda_id As Integer
    ''' <remarks>en la tabla Monedas es el campo  'Codigo_Interfaz'</remarks>
    Public Property Moneda_Codigo_Interfaz As String
    ''' <remarks>Codificado a nivel de Interfas de SAP,relacionado con la tabla Vendedores</remarks>
    Public Property Vendedor_Id As Integer
    ''' <remarks>en la tabla Vendedores es el campo  'Codigo_Interfaz'</remarks>
    Public Property Vendedor_Codigo_Interfaz As String
    ''' <remarks> programado por SAP, no tiene ni una relacion con Asientos o SincronizarSAP</remarks>
    Public Property Numero_Compra_SAP As Integer
    ''' <remarks>Tiene la fecha con la que se carga la compra a SAP</remarks>
    Public Property Entrada_Fecha_Aplica As Date
    Public Property Boleta_Proveedor As String

    ''' <remarks>Detalle de la TRegSAPCompraDetalle </remarks>
    Public Property Detalle As List(Of TRegSAPCompraDetalle)

    ''' <summary>
    ''' This flag is an Integer, not a Boolean. The remark on Emp_Id requires it to be 0 for these
    ''' purchase records, so any nonzero value puts the record outside that rule.
    ''' </summary>
    Public Property Factura_Devuelta As Integer
    ''' <summary>
    ''' This text is separate from the Factura_Devuelta flag and stays Nothing until it is assigned.
    ''' </summary>
    Public Property Numero_Factura_Devuelta As String

    Public Property Codigo_Clase As String
    ''' <summary>
    ''' The rate is held once per purchase header. Payment lines in TRegSAPDepositoDetalleFormaPago
    ''' have their own Tipo_Cambio, and nothing in these classes links the two.
    ''' </summary>
    Public Property Tipo_Cambio As Double



End Class
''' <summary>
''' Clase que contiene la estructura del Registro del Detalle de una Compra SAP,corresponde con la tabla Sincronizar_SAP_Compras_Detalle
''' </summary>
Public Class TRegSAPCompraDetalle

    ''' <remarks>parte de la llave primaria y Relacionada con la Tabla SincronizarSAP</remarks>
    Public Property Emp_Id As Integer
    ''' <remarks>parte de la llave primaria y Relacionada con la Tabla SincronizarSAP</remarks>
    Public Property Cadena_id As Integer
    ''' <remarks>parte de la llave primaria y Relacionada con la Tabla SincronizarSAP</remarks>
    Public Property Suc_Id As Integer
    ''' <remarks>parte de la llave primaria, Siempre sera 'Entrada '</remarks>
    Public Property Asiento_Tipo As String
    ''' <remarks>parte de la llave primaria y Relacionada con la Tabla Asientos y SincronizarSAP</remarks>
    Public Property Asiento_Id As Integer
    ''' <remarks>parte de la llave primaria, en SincronizarSAP sera igual al 'Asiento_id'</remarks>
    Public Property Documento As String
    ''' <remarks>parte de la llave primaria, es el numero de Asientos_Detalle, en Compra siempre es uno</remarks>
    Public Property NumLinea As Integer

    Public Property Cuenta_Conta As String

    ''' <summary>
    ''' These are five independent cost-centre slots. Unused ones stay Nothing unless set, so code
    ''' building output has to handle both Nothing and empty text.
    ''' </summary>
    Public Property Centro_Costo As String

    Public Property Centro_Costo2 As String


    Public Property Centro_Costo3 As String

    Public Property Centro_Costo4 As String


    Public Property Centro_Costo5 As String

    ''' <summary>
    ''' Amounts are Double, so cent values are binary approximations; 0.1 + 0.2 is not exactly 0.3.
    ''' Round to the currency's decimals before comparing a sum of lines with a total.
    ''' </summary>
    Public Property Monto As Double

    ''' <summary>
    ''' This defaults to False when never assigned, so a line whose side is left unset reads as
    ''' False.
    ''' </summary>
    Public Property Credito As Boolean
    Public Property Descripcion As String
    Public Property Requiere_Impuesto As Boolean
    Public Property Impuesto_Exento As String

    Public Property Orden As Integer
    Public Property Tipo_Cuenta As Integer


End Class
''' <summary>
''' Clase que contiene la estructura del Registro del Encabezado de una aplicación de Pago a Facturas de Compras SAP,corresponde directamente con la tabla Sincronizar_SAP_Depositos; Los Pagos Aplicados se llegan a interpretar por medio de los Depositos recibidos
''' </summary>
Public Class TRegSAPDeposito


    ''' <remarks>Siempre debe de ser igual a la Empresa1, rango 1-1, no puede cambiar</remarks>
    Public Property Emp_id As Integer
    ''' <remarks>parte de la llave primaria, esta relacionada con la tabla Cadenas</remarks>
    Public Property Cadena_id As Integer
    ''' <remarks>parte de la llave primaria, esta relacionada con la tabla Cadenas</remarks>
    Public Property Suc_id As Integer
    ''' <remarks>parte de la llave primaria (Pago_NumeroCompleto, se trae directamente de SAP, al momento de obtener los pagos, para identificarlo y almacenarlo) </remarks>
    Public Property Deposito_id As String
    ''' <summary>
    ''' The bank is an Integer id here, but payment lines carry Banco as text; this class does not
    ''' relate the two.
    ''' </summary>
    Public Property Banco_id As Integer
    Public Property Documento_Numero As String
    ''' <remarks>Siempre debe de ser 'Recibo', solo los recibo se mandan a SAP, los Vales Internos y las Remesas se ignoran</remarks>
    Public Property Tipo As EReciboTipo
    ''' <summary>
    ''' As with the purchase dates, an unassigned Deposito_Fecha holds the default Date value.
    ''' </summary>
    Public Property Deposito_Fecha As Date
    Public Property Moneda_id As Integer
    ''' <remarks>en la tabla Monedas es el campo  'Codigo_Interfaz'</remarks>
    Public Property Moneda_Codigo_Interfaz As String

    ''' <summary>
    ''' This auto-property has no initializer, so a new deposit holds Nothing here rather than an
    ''' empty list. Create the list before adding payment lines, and check for Nothing before
    ''' looping over it.
    ''' </summary>
    Public Property DetalleFormaPago As List(Of TRegSAPDepositoDetalleFormaPago)

    ''' <summary>
    ''' SAP se manda como respuesta el numero de Interface del Pago Aplicado generado en SAP
    ''' </summary>
    Public Property Num_PagoAplicado_SAP As Integer
    ''' <summary>
    ''' SAP se manda como respuesta el numero de Interface de la Cuenta del Deposito de Cash 
    ''' </summary>
    Public Property Num_Deposito_Cash_SAP As Integer
    ''' <summary>
    ''' SAP se manda como respuesta el numero de Interface de la Cuenta del Deposito de Cheques 
    ''' </summary>
    Public Property Num_Deposito_Cheques_SAP As Integer
    ''' <summary>
    ''' SAP se manda como respuesta el numero de Interface de la Cuenta del Deposito de Tarjetas 
    ''' </summary>
    Public Property Num_Deposito_Tarjetas_SAP As Integer

    Public Property CuentaBancariaDeposito As String
    Public Property EncargadoDeposito As String
    Public Property Comentario As String

End Class
''' <summary>
''' Clase que contiene la estructura del Registro del Detalle de una aplicación de Pago a Facturas de Compras SAP,corresponde directamente con la tabla Sincronizar_SAP_Depositos_Detalle Forma_Pago
''' </summary>
Public Class TRegSAPDepositoDetalleFormaPago
    'sin llaves primarias

    ''' <remarks>directamente del campo en Recibos_Detalle_Forma_Pago, donde se toma en cuenta solo: .Efectivo, .Cheque,.Deposito(Transferencia en SAP)y.Tarjeta</remarks>
    Public Property TipoPago As EReciboFormaPago
    ''' <remarks>SOLO SE MANDA LA CUENTA DE EFECTIVO, UNA VEZ APLICADO EL PAGO, NO SE VUELVE A INTERESAR EN LAS CUENTAS ORIGINALES DE SAP</remarks>
    Public Property Cuenta As String
    ''' <summary>
    ''' These five cost-centre slots are named CentroCosto, while the purchase detail uses
    ''' Centro_Costo. Any copy between the two classes has to map them field by field.
    ''' </summary>
    Public Property CentroCosto As String
    Public Property CentroCosto2 As String
    Public Property CentroCosto3 As String
    Public Property CentroCosto4 As String
    Public Property CentroCosto5 As String
    Public Property MontoLinea As Double
    Public Property Moneda As String
    Public Property FechaFormaPago As Date
    Public Property Banco As String
    Public Property CuentaBancaria As String
    Public Property NumeroCheque As String
    Public Property TransferenciaDescripcion As String
    Public Property TarjetaCodigo As String
    Public Property TarjetaNumero As String
    Public Property TarjetaVoucher As String
    Public Property TarjetaNombre As String
    Public Property TarjetaID As Integer
    Public Property TarjetaNombreTarjeta As String
    ''' <summary>
    ''' This is a Double like MontoLinea, so the same rounding care applies.
    ''' </summary>
    Public Property TarjetaComision As Double
    Public Property TarjetaRetension As Double
    Public Property CuentaME As String
    ''' <summary>
    ''' This rate belongs to this payment line alone, so each line's rate is set on its own.
    ''' </summary>
    Public Property Tipo_Cambio As Double


End Class
End Namespace
