' Holds one receipt as independent get/set properties: header and party ids, amounts and balances,
' a per-form payment breakdown, cancellation data, two attached DataSets and display names.
' Callers set the properties they need and read them back. Initialize is the only member that
' clears the record, setting every field to its reset value and dropping the DataSet references.
' No property validates its value or updates another one, so totals, names and related ids stay
' consistent only if the caller sets them together.
Namespace WELVAVEX.AccesoTablas
''' <summary>
''' Record for one payment receipt row. It carries header values, a per-form payment breakdown,
''' cancellation data and display names. It has no constructor, so until Initialize runs, strings
''' are Nothing, dates are 0001-01-01 and TipoPago is 0 rather than its reset value of 2.
''' </summary>
Public Class TRegRecibo
    Private _Empresa As Long
    Private _Tipo As Long
    ''' <summary>
    ''' Numero is text, like the invoice number, so leading zeros are kept as assigned.
    ''' </summary>
    Private _Numero As String
    Private _Cliente As Long
    Private _Cobrador As Long
    Private _Sucursal As Long
    ''' <summary>
    ''' Tramite is a plain Long here, and this record has no Tramitar flag or TramiteCad field,
    ''' unlike the invoice.
    ''' </summary>
    Private _Tramite As Long
    ''' <summary>
    ''' A new instance holds 0 here and a reset one holds 2. As long as no caller has assigned it,
    ''' this field alone shows whether Initialize has run since construction.
    ''' </summary>
    Private _TipoPago As Long
    Private _Fecha As Date
    ''' <summary>
    ''' Monto and Saldo are independent, so Monto 100 with Saldo 250 is stored as given.
    ''' </summary>
    Private _Monto As Double
    Private _Saldo As Double
    ''' <summary>
    ''' Cambiario and TipoCambio are separate Double fields, and both reset to 0. Dividing by a zero
    ''' rate does not throw with Doubles: 100 / 0.0 gives Infinity and 0 / 0.0 gives NaN. Check a
    ''' rate is non-zero before using it as a divisor.
    ''' </summary>
    Private _Cambiario As Double
    Private _Concepto As String
    ''' <summary>
    ''' Estado is a Long here but an Integer in the invoice record, so copying a large receipt
    ''' Estado into an invoice Estado can overflow.
    ''' </summary>
    Private _Estado As Long
    ''' <summary>
    ''' Moneda is a Long code stored as given, and it does not select TipoCambio or Cambiario by
    ''' itself.
    ''' </summary>
    Private _Moneda As Long
    Private _CuentaContable As Long
    Private _dif As Boolean
    Private _CreacionLocal As Boolean
    Private _State As Long
    ''' <summary>
    ''' Like every date here, FechaCierre is 0001-01-01 on a new instance and 1900-01-01 after
    ''' Initialize. A not-set check must therefore know which of the two states the record is in.
    ''' </summary>
    Private _FechaCierre As Date
    Private _Descuento As Double
    ''' <summary>
    ''' No member here increments it, so it changes only when a caller assigns a new value.
    ''' </summary>
    Private _impresiones As Long
    ''' <summary>
    ''' Capital is a Double amount here but a Boolean in the invoice record. Assigning that Boolean
    ''' converts True to -1 and False to 0.
    ''' </summary>
    Private _Capital As Double
    ''' <summary>
    ''' aplicacion is stored apart from Fecha and FechaTransaccion, and none of them is filled from
    ''' another.
    ''' </summary>
    Private _aplicacion As Date
    Private _adicional As String
    Private _tipodoc As Long
    Private _Cad As Long
    ''' <summary>
    ''' A Date includes a time of day, so the reset marker is midnight, 1900-01-01 00:00:00.
    ''' </summary>
    Private _FechaTransaccion As Date
    ''' <summary>
    ''' CierrePV, Cierre_Id and CierreAnula are three separate fields, and setting one never updates
    ''' the others.
    ''' </summary>
    Private _CierrePV As Long
    Private _Caja_ID As Integer
    ''' <summary>
    ''' Nothing in this class sets Actualizacion to the current time. It changes only through its
    ''' property or Initialize.
    ''' </summary>
    Private _Actualizacion As Date
    Private _BAAN As Boolean

    ''' <summary>
    ''' Detalle and Pago hold DataSets supplied by the caller. The setters store the reference, so
    ''' changes made through the record and through the caller's variable affect the same object.
    ''' </summary>
    Private _Detalle As DataSet
    ''' <summary>
    ''' Pago, like Detalle, is Nothing until a caller assigns a DataSet, so reading its Tables needs
    ''' a Nothing check first.
    ''' </summary>
    Private _Pago As DataSet
    Private _Cierre_Id As Long
    Private _Operacion_id As Long
    Private _Emp_Id As Long
    ''' <summary>
    ''' Asiento_Id is an Integer, unlike the Long Cierre_Id and Operacion_id beside it, so assigning
    ''' a Long above 2,147,483,647 to it throws.
    ''' </summary>
    Private _Asiento_Id As Integer
    ''' <summary>
    ''' Guias is a single string, and any list it holds is not parsed or split here.
    ''' </summary>
    Private _Guias As String
    Private _ReciboClase As String
    ''' <summary>
    ''' Usuario and Usuario_Anula are separate, so the user stored here need not match the one
    ''' stored with the cancellation data.
    ''' </summary>
    Private _Usuario As Integer
    Private _Usuario_Anula As Integer
    ''' <summary>
    ''' One amount is kept per payment form. This class does not sum them, and it does not check
    ''' them against Monto.
    ''' </summary>
    Private _FP_Efectivo As Double
    Private _FP_Tarjeta As Double
    Private _FP_Cheque As Double
    Private _FP_Monedero As Double
    Private _FP_NotaCredito As Double
    Private _FP_Cupon As Double
    ''' <summary>
    ''' Redondeo and CambioEfectivo are kept apart from the FP_ amounts. With FP_Efectivo 100 on a
    ''' receipt of 95.50, the 4.50 change is stored only if a caller sets CambioEfectivo.
    ''' </summary>
    Private _Redondeo As Double
    Private _CambioEfectivo As Double
    ''' <summary>
    ''' SucursalAnula, CajaAnula, CierreAnula and Usuario_Anula all reset to 0. Zero in all of them
    ''' is what a receipt with no cancellation data looks like after Initialize.
    ''' </summary>
    Private _SucursalAnula As Integer
    ''' <summary>
    ''' CajaAnula and CierreAnula are Integers while CierrePV and Cierre_Id are Long, so values
    ''' copied between them can overflow above 2,147,483,647.
    ''' </summary>
    Private _CajaAnula As Integer
    Private _CierreAnula As Integer
    Private _ServicioExterno As Double
    Private _TipoCambio As Double
    ''' <summary>
    ''' Autorizador is an Integer id with no matching name field here.
    ''' </summary>
    Private _Autorizador As Integer

    ''' <summary>
    ''' Cliente_id (Integer), Cliente (Long) and Cliente_Id_LDCOM (Long) are three separate fields.
    ''' Setting one never updates the others.
    ''' </summary>
    Private _Cliente_id As Integer
    Private _Cliente_Nombre As String

    ''' <summary>
    ''' Recibo_Mora, Saldo_Anterior and Saldo_Mora_anterior are stored as given. Nothing here
    ''' derives them from Saldo or Monto.
    ''' </summary>
    Private _Recibo_Mora As Double
    ''' <summary>
    ''' Saldo_Anterior is a separate number from Saldo. With Saldo_Anterior 500 and Monto 200, Saldo
    ''' is not set to 300 here.
    ''' </summary>
    Private _Saldo_Anterior As Double
    Private _Saldo_Mora_anterior As Double

    ''' <summary>
    ''' Usuario_id and Usuario are likewise independent fields, each reset to 0 on its own.
    ''' </summary>
    Private _Usuario_id As Integer
    Private _Usuario_Nombre As String

    ''' <summary>
    ''' Names are stored next to their ids but are never looked up from them. If only the id is set,
    ''' the name stays empty.
    ''' </summary>
    Private _Cobrador_Nombre As String

    ''' <summary>
    ''' Cliente_Id_LDCOM is a Long like Cliente, while Cliente_id is an Integer, so the three cannot
    ''' all hold the same value above the Integer range.
    ''' </summary>
    Private _Cliente_Id_LDCOM As Long

    Public Property Empresa() As Long
        Get
            Return _Empresa
        End Get
        Set(value As Long)
            _Empresa = value
        End Set
    End Property

    Public Property Tipo() As Long
        Get
            Return _Tipo
        End Get
        Set(value As Long)
            _Tipo = value
        End Set
    End Property

    Public Property Numero() As String
        Get
            Return _Numero
        End Get
        Set(value As String)
            _Numero = value
        End Set
    End Property

    Public Property Cliente() As Long
        Get
            Return _Cliente
        End Get
        Set(value As Long)
            _Cliente = value
        End Set
    End Property

    Public Property Cobrador() As Long
        Get
            Return _Cobrador
        End Get
        Set(value As Long)
            _Cobrador = value
        End Set
    End Property

    Public Property Sucursal() As Long
        Get
            Return _Sucursal
        End Get
        Set(value As Long)
            _Sucursal = value
        End Set
    End Property

    Public Property Tramite() As Long
        Get
            Return _Tramite
        End Get
        Set(value As Long)
            _Tramite = value
        End Set
    End Property

    ''' <summary>
    ''' The setter accepts any Long and neither enforces nor restores the reset value 2.
    ''' </summary>
    Public Property TipoPago() As Long
        Get
            Return _TipoPago
        End Get
        Set(value As Long)
            _TipoPago = value
        End Set
    End Property


    Public Property Fecha() As Date
        Get
            Return _Fecha
        End Get
        Set(value As Date)
            _Fecha = value
        End Set
    End Property

    Public Property Monto() As Double
        Get
            Return _Monto
        End Get
        Set(value As Double)
            _Monto = value
        End Set
    End Property

    Public Property Saldo() As Double
        Get
            Return _Saldo
        End Get
        Set(value As Double)
            _Saldo = value
        End Set
    End Property

    Public Property Cambiario() As Double
        Get
            Return _Cambiario
        End Get
        Set(value As Double)
            _Cambiario = value
        End Set
    End Property

    Public Property Concepto() As String
        Get
            Return _Concepto
        End Get
        Set(value As String)
            _Concepto = value
        End Set
    End Property

    Public Property Estado() As Long
        Get
            Return _Estado
        End Get
        Set(value As Long)
            _Estado = value
        End Set
    End Property

    Public Property Moneda() As Long
        Get
            Return _Moneda
        End Get
        Set(value As Long)
            _Moneda = value
        End Set
    End Property

    Public Property CuentaContable() As Long
        Get
            Return _CuentaContable
        End Get
        Set(value As Long)
            ' Any Long is stored, and the account is not checked here.
            _CuentaContable = value
        End Set
    End Property

    Public Property dif() As Boolean
        Get
            Return _dif
        End Get
        Set(value As Boolean)
            _dif = value
        End Set
    End Property

    Public Property CreacionLocal() As Boolean
        Get
            Return _CreacionLocal
        End Get
        Set(value As Boolean)
            _CreacionLocal = value
        End Set
    End Property

    Public Property State() As Long
        Get
            Return _State
        End Get
        Set(value As Long)
            _State = value
        End Set
    End Property

    Public Property FechaCierre() As Date
        Get
            Return _FechaCierre
        End Get
        Set(value As Date)
            _FechaCierre = value
        End Set
    End Property

    Public Property Descuento() As Double
        Get
            Return _Descuento
        End Get
        Set(value As Double)
            _Descuento = value
        End Set
    End Property

    Public Property impresiones() As Long
        Get
            Return _impresiones
        End Get
        Set(value As Long)
            _impresiones = value
        End Set
    End Property

    Public Property Capital() As Double
        Get
            Return _Capital
        End Get
        Set(value As Double)
            _Capital = value
        End Set
    End Property

    Public Property aplicacion() As Date
        Get
            Return _aplicacion
        End Get
        Set(value As Date)
            _aplicacion = value
        End Set
    End Property

    Public Property adicional() As String
        Get
            Return _adicional
        End Get
        Set(value As String)
            _adicional = value
        End Set
    End Property

    Public Property tipodoc() As Long
        Get
            Return _tipodoc
        End Get
        Set(value As Long)
            _tipodoc = value
        End Set
    End Property

    Public Property Cad() As Long
        Get
            Return _Cad
        End Get
        Set(value As Long)
            _Cad = value
        End Set
    End Property

    Public Property FechaTransaccion() As Date
        Get
            Return _FechaTransaccion
        End Get
        Set(value As Date)
            _FechaTransaccion = value
        End Set
    End Property

    Public Property CierrePV() As Long
        Get
            Return _CierrePV
        End Get
        Set(value As Long)
            _CierrePV = value
        End Set
    End Property

    Public Property Caja_ID() As Integer
        Get
            Return _Caja_ID
        End Get
        Set(value As Integer)
            _Caja_ID = value
        End Set
    End Property

    Public Property Actualizacion() As Date
        Get
            Return _Actualizacion
        End Get
        Set(value As Date)
            _Actualizacion = value
        End Set
    End Property
    Public Property BAAN() As Boolean
        Get
            Return _BAAN
        End Get
        Set(value As Boolean)
            _BAAN = value
        End Set
    End Property
    Public Property Detalle() As DataSet
        Get
            ' Returns the stored reference itself, not a copy. On a new or reset record it is
            ' Nothing.
            Return _Detalle
        End Get
        Set(value As DataSet)
            ' Assigning Nothing is accepted, and the DataSet held before is not disposed.
            _Detalle = value
        End Set
    End Property
    Public Property Pago() As DataSet
        Get
            Return _Pago
        End Get
        Set(value As DataSet)
            _Pago = value
        End Set
    End Property
    Public Property Cierre_Id() As Long
        Get
            Return _Cierre_Id
        End Get
        Set(value As Long)
            _Cierre_Id = value
        End Set
    End Property
    Public Property Operacion_Id() As Long
        Get
            Return _Operacion_id
        End Get
        Set(value As Long)
            _Operacion_id = value
        End Set
    End Property
    Public Property Emp_Id() As Long
        Get
            Return _Emp_Id
        End Get
        Set(value As Long)
            _Emp_Id = value
        End Set
    End Property
    Public Property Asiento_Id() As Integer
        Get
            Return _Asiento_Id
        End Get
        Set(value As Integer)
            _Asiento_Id = value
        End Set
    End Property
    Public Property Guias() As String
        Get
            Return _Guias
        End Get
        Set(value As String)
            _Guias = value
        End Set
    End Property
    Public Property ReciboClase() As Integer
        Get
            Return _ReciboClase
        End Get
        Set(value As Integer)
            _ReciboClase = value
        End Set
    End Property
    Public Property Usuario() As Integer
        Get
            Return _Usuario
        End Get
        Set(value As Integer)
            _Usuario = value
        End Set
    End Property
    Public Property Usuario_Anula() As Integer
        Get
            Return _Usuario_Anula
        End Get
        Set(value As Integer)
            _Usuario_Anula = value
        End Set
    End Property

    Public Property FP_Efectivo() As Double
        Get
            Return _FP_Efectivo
        End Get
        Set(value As Double)
            ' Each FP_ setter stores one form's amount only. Changing FP_Efectivo leaves Monto and
            ' the other forms unchanged.
            _FP_Efectivo = value
        End Set
    End Property
    Public Property FP_Tarjeta() As Double
        Get
            Return _FP_Tarjeta
        End Get
        Set(value As Double)
            _FP_Tarjeta = value
        End Set
    End Property
    Public Property FP_Cheque() As Double
        Get
            Return _FP_Cheque
        End Get
        Set(value As Double)
            _FP_Cheque = value
        End Set
    End Property
    Public Property FP_Monedero() As Double
        Get
            Return _FP_Monedero
        End Get
        Set(value As Double)
            _FP_Monedero = value
        End Set
    End Property
    Public Property FP_NotaCredito() As Double
        Get
            Return _FP_NotaCredito
        End Get
        Set(value As Double)
            _FP_NotaCredito = value
        End Set
    End Property
    Public Property FP_Cupon() As Double
        Get
            Return _FP_Cupon
        End Get
        Set(value As Double)
            _FP_Cupon = value
        End Set
    End Property
    Public Property Redondeo() As Double
        Get
            Return _Redondeo
        End Get
        Set(value As Double)
            _Redondeo = value
        End Set
    End Property
    Public Property CambioEfectivo() As Double
        Get
            Return _CambioEfectivo
        End Get
        Set(value As Double)
            _CambioEfectivo = value
        End Set
    End Property
    Public Property SucursalAnula() As Integer
        Get
            Return _SucursalAnula
        End Get
        Set(value As Integer)
            _SucursalAnula = value
        End Set
    End Property
    Public Property CajaAnula() As Integer
        Get
            Return _CajaAnula
        End Get
        Set(value As Integer)
            _CajaAnula = value
        End Set
    End Property
    Public Property CierreAnula() As Integer
        Get
            Return _CierreAnula
        End Get
        Set(value As Integer)
            _CierreAnula = value
        End Set
    End Property
    Public Property ServicioExterno() As Integer
        Get
            Return _ServicioExterno
        End Get
        Set(value As Integer)
            _ServicioExterno = value
        End Set
    End Property
    Public Property TipoCambio() As Double
        Get
            Return _TipoCambio

        End Get
        Set(value As Double)
            ' Zero and negative rates are accepted as given.
            _TipoCambio = value
        End Set
    End Property

    Public Property Cliente_id() As Integer
        Get
            Return _Cliente_id
        End Get
        Set(value As Integer)
            _Cliente_id = value
        End Set
    End Property

    Public Property Cliente_Nombre() As String

        Get
            Return _Cliente_Nombre
        End Get
        Set(value As String)
            ' Nothing is accepted here, so the name can become Nothing again after Initialize has
            ' set it to empty text.
            _Cliente_Nombre = value
        End Set
    End Property

    Public Property Recibo_Mora() As Double
        Get
            Return _Recibo_Mora
        End Get
        Set(value As Double)
            _Recibo_Mora = value
        End Set
    End Property
    Public Property Saldo_Anterior() As Double
        Get
            Return _Saldo_Anterior

        End Get
        Set(value As Double)
            _Saldo_Anterior = value
        End Set
    End Property
    Public Property Saldo_Mora_anterior() As Double
        Get
            Return _Saldo_Mora_anterior
        End Get
        Set(value As Double)
            _Saldo_Mora_anterior = value
        End Set
    End Property

    Public Property Usuario_id() As Integer
        Get
            Return _Usuario_id
        End Get
        Set(value As Integer)
            _Usuario_id = value
        End Set
    End Property

    Public Property Usuario_Nombre() As String
        Get
            Return _Usuario_Nombre
        End Get
        Set(value As String)
            _Usuario_Nombre = value
        End Set
    End Property

    Public Property Cobrador_Nombre() As String
        Get
            Return _Cobrador_Nombre
        End Get
        Set(value As String)
            _Cobrador_Nombre = value
        End Set
    End Property
    Public Property Autorizador() As Integer
        Get
            Return _Autorizador
        End Get
        Set(value As Integer)
            _Autorizador = value
        End Set
    End Property
    Public Property Cliente_Id_LDCOM() As Long
        Get
            Return _Cliente_Id_LDCOM
        End Get
        Set(value As Long)
            ' Stored as given, and it is not copied to or from Cliente or Cliente_id.
            _Cliente_Id_LDCOM = value
        End Set
    End Property
    ''' <summary>
    ''' Resets every field. Strings become String.Empty, numbers 0, flags False, and dates
    ''' 1900-01-01 as the not-set marker.
    ''' </summary>
    Public Sub Initialize()
        ' Each field must have a line in this method. With no other reset path, a field left out
        ' keeps its value from the record's previous use.
        _Empresa = 0
        _Tipo = 0
        ' String.Empty is the same empty text as the "" used by the invoice and customer records,
        ' so the two compare equal.
        _Numero = String.Empty
        _Cliente = 0
        _Cobrador = 0
        _Sucursal = 0
        _Tramite = 0
        ' TipoPago is the one numeric field that resets to a non-zero value. Code that treats 0 as
        ' "not set" will therefore not see a freshly reset receipt as unset in this field.
        _TipoPago = 2
        ' The text is turned into a Date by an implicit conversion at run time, which needs Option
        ' Strict Off.
        _Fecha = "1900/01/01"
        _Monto = 0
        _Saldo = 0
        ' With both rates at 0, multiplying an amount by a rate gives 0 instead of an error, so a
        ' conversion run before a rate is set quietly yields 0.
        _Cambiario = 0
        _Concepto = String.Empty
        _Estado = 0
        _Moneda = 0
        _CuentaContable = 0
        _dif = False
        _CreacionLocal = False
        _State = 0
        _FechaCierre = "1900/01/01"
        _Descuento = 0
        _impresiones = 0
        _Capital = 0
        ' aplicacion and FechaTransaccion get the same 1900-01-01 marker as Fecha, so one
        ' comparison value finds every unset date.
        _aplicacion = "1900/01/01"
        _adicional = String.Empty
        _tipodoc = 0
        _Cad = 0
        _FechaTransaccion = "1900/01/01"
        _CierrePV = 0
        ' Caja_ID and CierrePV reset to 0 along with the other ids, so 0 is what an unassigned
        ' Caja_ID or CierrePV looks like.
        _Caja_ID = 0
        _Actualizacion = "1900/01/01"
        _BAAN = False

        ' Only the references are dropped. The DataSets themselves are not cleared or disposed, so
        ' another holder keeps their rows.
        _Detalle = Nothing
        _Pago = Nothing

        _Cierre_Id = 0
        _Operacion_id = 0

        _Emp_Id = 0
        _Asiento_Id = 0
        _Guias = String.Empty
        _ReciboClase = 0
        _Usuario = 0
        _Usuario_Anula = 0
        ' Every payment-form amount returns to 0, so their sum after reset is 0 whatever the
        ' record held before.
        _FP_Efectivo = 0
        _FP_Tarjeta = 0
        _FP_Cheque = 0
        _FP_Monedero = 0
        _FP_NotaCredito = 0
        _FP_Cupon = 0
        ' Redondeo and CambioEfectivo are cleared with the payment forms, so no change amount from
        ' a previous receipt carries over.
        _Redondeo = 0
        _CambioEfectivo = 0
        _ServicioExterno = 0
        _SucursalAnula = 0
        _CajaAnula = 0
        _CierreAnula = 0
        _TipoCambio = 0
        ' Cliente_id and Cliente_Nombre are cleared here, Cliente above and Cliente_Id_LDCOM last,
        ' so no customer reference survives a reset.
        _Cliente_id = 0
        _Cliente_Nombre = String.Empty
        ' The mora and previous-balance amounts reset to 0, which a reader cannot tell apart from
        ' a real zero balance.
        _Recibo_Mora = 0
        _Saldo_Anterior = 0
        _Saldo_Mora_anterior = 0
        _Usuario_id = 0
        _Usuario_Nombre = String.Empty
        ' Names become empty text, not Nothing, so they can be shown or concatenated without a
        ' check even when no name was set.
        _Cobrador_Nombre = String.Empty
        _Autorizador = 0
        ' This is the last field reset, so a field added after Cliente_Id_LDCOM needs its own line
        ' here.
        _Cliente_Id_LDCOM = 0
    End Sub
End Class
End Namespace
