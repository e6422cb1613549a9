' Holds the header of an import cost calculation as a plain record. It keeps keys, exchange rates,
' percentage rates, cost amounts, document strings and three user/date pairs. Each property only
' stores and returns its backing field, so no amount is computed from others, and FOB, CIF,
' freight and Costo_Total all keep exactly what the caller assigns. Initialize writes a neutral
' value into each field. A caller reusing an instance must call it before loading new values, or
' any field not overwritten keeps its value from the previous calculation. A new instance that has
' not been initialized has Nothing strings and Date.MinValue dates.
Namespace WELVAVEX.AccesoTablas
''' <summary>
''' Record for the header of an import cost calculation. Its amount fields share names with
''' TRegCalculoDetalle. Nothing in this class keeps the header amounts equal to the sum of its
''' lines.
''' </summary>
Public Class TRegCalculo
    ''' <summary>
    ''' The Integer keys start at 0 on a new instance and after Initialize, so 0 doubles as the
    ''' unset value.
    ''' </summary>
    Private _Emp_Id As Integer
    Private _Suc_Id As Integer
    Private _Calculo_Id As Integer
    Private _Orden_Id As Integer
    Private _Bodega_Id As Integer
    ''' <summary>
    ''' Prov_Id, like the other keys, is stored without any check on assignment.
    ''' </summary>
    Private _Prov_Id As Integer
    Private _Tipo As String
    ''' <summary>
    ''' These rates are 0 after Initialize. Multiplying by one gives 0, and dividing by one gives
    ''' Infinity or NaN with Double rather than an exception, e.g. 1000 / 0 = Infinity.
    ''' </summary>
    Private _TC_Actual As Double
    ''' <summary>
    ''' TC_Actual and TC_Proyectado are held side by side, and no amount in this class is converted
    ''' with either; FOB = 1000 stays 1000 whatever the rates are.
    ''' </summary>
    Private _TC_Proyectado As Double
    ''' <summary>
    ''' The Por_ rates start at 0 after Initialize, so a rate applied before the record is loaded
    ''' contributes nothing to any amount.
    ''' </summary>
    Private _Por_Financiamiento As Double
    Private _Por_Descuento As Double
    ''' <summary>
    ''' The Por_ rates are stored apart from the amounts: setting Por_Seguro = 2 leaves Seguro
    ''' unchanged, and setting Seguro leaves Por_Seguro unchanged.
    ''' </summary>
    Private _Por_Seguro As Double
    ''' <summary>
    ''' All amounts are Double and carry binary rounding. For example, 0.1 + 0.2 gives
    ''' 0.30000000000000004, so comparing a header amount with summed line amounts using = can fail
    ''' even when both agree to the cent.
    ''' </summary>
    Private _FOB As Double
    ''' <summary>
    ''' CIF is not recalculated when FOB, Seguro or Flete_Exterior change; each is an independent
    ''' value.
    ''' </summary>
    Private _CIF As Double
    Private _Flete_Exterior As Double
    Private _Flete_Nacional As Double
    Private _Comision As Double
    Private _Gastos_Aduana As Double
    Private _Financiamiento As Double
    Private _Descuento As Double
    ''' <summary>
    ''' Descuento_Act is a second discount amount kept beside Descuento. Initialize clears both, and
    ''' nothing else here links them.
    ''' </summary>
    Private _Descuento_Act As Double
    Private _Seguro As Double
    ''' <summary>
    ''' Advalorem through Otros_Nauca are stored amounts only; none is derived from CIF or from any
    ''' rate in this class.
    ''' </summary>
    Private _Advalorem As Double
    Private _Selectivo As Double
    Private _Ley6966 As Double
    Private _Sobretasa As Double
    Private _Ventas As Double
    Private _Otros_Nauca As Double
    ''' <summary>
    ''' Costo_Total is not the sum of the fields above. After Advalorem is set to 50, Costo_Total
    ''' still holds its earlier value until the caller assigns it.
    ''' </summary>
    Private _Costo_Total As Double
    ''' <summary>
    ''' Carta_Credito, Factura, Poliza, Estado and Tipo are Nothing on a new instance and "" after
    ''' Initialize. VB's = treats them alike; String methods do not.
    ''' </summary>
    Private _Carta_Credito As String
    Private _Factura As String
    Private _Poliza As String
    Private _Estado As String
    ''' <summary>
    ''' Por_MargenSobreCosto and TC_Proy_SobreCosto are independent of the rates above; changing
    ''' TC_Proyectado does not touch TC_Proy_SobreCosto.
    ''' </summary>
    Private _Por_MargenSobreCosto As Double
    Private _TC_Proy_SobreCosto As Double
    ''' <summary>
    ''' Each Usuario_ field pairs with the Fecha_ field after it: Crea, Autoriza and Aplica.
    ''' Initialize resets both halves of each pair together, to 0 and 1900-01-01.
    ''' </summary>
    Private _Usuario_Crea As Integer
    Private _Fecha_Crea As Date
    Private _Usuario_Autoriza As Integer
    Private _Fecha_Autoriza As Date
    Private _Usuario_Aplica As Integer
    Private _Fecha_Aplica As Date

    Public Property Emp_Id As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property

    Public Property Suc_Id As Integer
        Get
            Return _Suc_Id
        End Get
        Set(ByVal value As Integer)
            _Suc_Id = value
        End Set
    End Property

    Public Property Calculo_Id As Integer
        Get
            Return _Calculo_Id
        End Get
        Set(ByVal value As Integer)
            _Calculo_Id = value
        End Set
    End Property

    Public Property Orden_Id As Integer
        Get
            Return _Orden_Id
        End Get
        Set(ByVal value As Integer)
            _Orden_Id = value
        End Set
    End Property

    Public Property Bodega_Id As Integer
        Get
            Return _Bodega_Id
        End Get
        Set(ByVal value As Integer)
            _Bodega_Id = value
        End Set
    End Property

    Public Property Prov_Id As Integer
        Get
            Return _Prov_Id
        End Get
        Set(ByVal value As Integer)
            _Prov_Id = value
        End Set
    End Property

    Public Property Tipo As String
        Get
            Return _Tipo
        End Get
        Set(ByVal value As String)
            _Tipo = value
        End Set
    End Property

    ''' <summary>
    ''' The rate setters accept 0, negative, NaN and Infinity without checking.
    ''' </summary>
    Public Property TC_Actual As Double
        Get
            Return _TC_Actual
        End Get
        Set(ByVal value As Double)
            _TC_Actual = value
        End Set
    End Property

    Public Property TC_Proyectado As Double
        Get
            Return _TC_Proyectado
        End Get
        Set(ByVal value As Double)
            _TC_Proyectado = value
        End Set
    End Property

    Public Property Por_Financiamiento As Double
        Get
            Return _Por_Financiamiento
        End Get
        Set(ByVal value As Double)
            _Por_Financiamiento = value
        End Set
    End Property

    Public Property Por_Descuento As Double
        Get
            Return _Por_Descuento
        End Get
        Set(ByVal value As Double)
            _Por_Descuento = value
        End Set
    End Property

    Public Property Por_Seguro As Double
        Get
            Return _Por_Seguro
        End Get
        Set(ByVal value As Double)
            _Por_Seguro = value
        End Set
    End Property

    Public Property FOB As Double
        Get
            Return _FOB
        End Get
        Set(ByVal value As Double)
            _FOB = value
        End Set
    End Property

    Public Property CIF As Double
        Get
            Return _CIF
        End Get
        Set(ByVal value As Double)
            _CIF = value
        End Set
    End Property

    Public Property Flete_Exterior As Double
        Get
            Return _Flete_Exterior
        End Get
        Set(ByVal value As Double)
            _Flete_Exterior = value
        End Set
    End Property

    Public Property Flete_Nacional As Double
        Get
            Return _Flete_Nacional
        End Get
        Set(ByVal value As Double)
            _Flete_Nacional = value
        End Set
    End Property

    Public Property Comision As Double
        Get
            Return _Comision
        End Get
        Set(ByVal value As Double)
            _Comision = value
        End Set
    End Property

    Public Property Gastos_Aduana As Double
        Get
            Return _Gastos_Aduana
        End Get
        Set(ByVal value As Double)
            _Gastos_Aduana = value
        End Set
    End Property

    Public Property Financiamiento As Double
        Get
            Return _Financiamiento
        End Get
        Set(ByVal value As Double)
            _Financiamiento = value
        End Set
    End Property

    Public Property Descuento As Double
        Get
            Return _Descuento
        End Get
        Set(ByVal value As Double)
            _Descuento = value
        End Set
    End Property

    Public Property Descuento_Act As Double
        Get
            Return _Descuento_Act
        End Get
        Set(ByVal value As Double)
            _Descuento_Act = value
        End Set
    End Property

    Public Property Seguro As Double
        Get
            Return _Seguro
        End Get
        Set(ByVal value As Double)
            _Seguro = value
        End Set
    End Property

    Public Property Advalorem As Double
        Get
            Return _Advalorem
        End Get
        Set(ByVal value As Double)
            _Advalorem = value
        End Set
    End Property

    Public Property Selectivo As Double
        Get
            Return _Selectivo
        End Get
        Set(ByVal value As Double)
            _Selectivo = value
        End Set
    End Property

    Public Property Ley6966 As Double
        Get
            Return _Ley6966
        End Get
        Set(ByVal value As Double)
            _Ley6966 = value
        End Set
    End Property

    Public Property Sobretasa As Double
        Get
            Return _Sobretasa
        End Get
        Set(ByVal value As Double)
            _Sobretasa = value
        End Set
    End Property

    Public Property Ventas As Double
        Get
            Return _Ventas
        End Get
        Set(ByVal value As Double)
            _Ventas = value
        End Set
    End Property

    Public Property Otros_Nauca As Double
        Get
            Return _Otros_Nauca
        End Get
        Set(ByVal value As Double)
            _Otros_Nauca = value
        End Set
    End Property

    ''' <summary>
    ''' Reading Costo_Total returns the stored value; it does not add up the cost fields at read
    ''' time.
    ''' </summary>
    Public Property Costo_Total As Double
        Get
            Return _Costo_Total
        End Get
        Set(ByVal value As Double)
            _Costo_Total = value
        End Set
    End Property

    Public Property Carta_Credito As String
        Get
            Return _Carta_Credito
        End Get
        Set(ByVal value As String)
            _Carta_Credito = value
        End Set
    End Property

    Public Property Factura As String
        Get
            Return _Factura
        End Get
        Set(ByVal value As String)
            _Factura = value
        End Set
    End Property

    Public Property Poliza As String
        Get
            Return _Poliza
        End Get
        Set(ByVal value As String)
            _Poliza = value
        End Set
    End Property

    ''' <summary>
    ''' Estado takes any string; no list of allowed values is checked here.
    ''' </summary>
    Public Property Estado As String
        Get
            Return _Estado
        End Get
        Set(ByVal value As String)
            _Estado = value
        End Set
    End Property

    Public Property Por_MargenSobreCosto As Double
        Get
            Return _Por_MargenSobreCosto
        End Get
        Set(ByVal value As Double)
            _Por_MargenSobreCosto = value
        End Set
    End Property

    Public Property TC_Proy_SobreCosto As Double
        Get
            Return _TC_Proy_SobreCosto
        End Get
        Set(ByVal value As Double)
            _TC_Proy_SobreCosto = value
        End Set
    End Property

    Public Property Usuario_Crea As Integer
        Get
            Return _Usuario_Crea
        End Get
        Set(ByVal value As Integer)
            _Usuario_Crea = value
        End Set
    End Property

    ''' <summary>
    ''' Before Initialize runs, Fecha_Crea and the other Fecha_ fields hold Date.MinValue
    ''' (0001-01-01).
    ''' </summary>
    Public Property Fecha_Crea As Date
        Get
            Return _Fecha_Crea
        End Get
        Set(ByVal value As Date)
            _Fecha_Crea = value
        End Set
    End Property
    Public Property Usuario_Autoriza As Integer
        Get
            Return _Usuario_Autoriza
        End Get
        Set(ByVal value As Integer)
            _Usuario_Autoriza = value
        End Set
    End Property
    Public Property Fecha_Autoriza As Date
        Get
            Return _Fecha_Autoriza
        End Get
        Set(ByVal value As Date)
            _Fecha_Autoriza = value
        End Set
    End Property
    Public Property Usuario_Aplica As Integer
        Get
            Return _Usuario_Aplica
        End Get
        Set(ByVal value As Integer)
            _Usuario_Aplica = value
        End Set
    End Property
    Public Property Fecha_Aplica As Date
        Get
            Return _Fecha_Aplica
        End Get
        Set(ByVal value As Date)
            _Fecha_Aplica = value
        End Set
    End Property

    ''' <summary>
    ''' Resets every field declared above, so one instance can be reused for another calculation
    ''' without keeping stale values.
    ''' </summary>
    Public Sub Initialize()
        ' The reset starts with the keys, so a reused instance no longer refers to the earlier
        ' calculation's keys until new ones are set.
        _Emp_Id = 0
        _Suc_Id = 0
        _Calculo_Id = 0
        _Orden_Id = 0
        _Bodega_Id = 0
        _Prov_Id = 0
        _Tipo = ""
        ' The exchange rates and Por_ rates all become 0, the same value a real zero rate would
        ' have.
        _TC_Actual = 0
        _TC_Proyectado = 0
        _Por_Financiamiento = 0
        _Por_Descuento = 0
        _Por_Seguro = 0
        ' Every cost amount returns to 0, so reading FOB, CIF or Costo_Total right after
        ' Initialize gives 0 for each.
        _FOB = 0
        _CIF = 0
        _Flete_Exterior = 0
        _Flete_Nacional = 0
        _Comision = 0
        _Gastos_Aduana = 0
        _Financiamiento = 0
        _Descuento = 0
        _Descuento_Act = 0
        _Seguro = 0
        _Advalorem = 0
        _Selectivo = 0
        _Ley6966 = 0
        _Sobretasa = 0
        _Ventas = 0
        _Otros_Nauca = 0
        _Costo_Total = 0
        ' Strings go to "" so String methods work on them immediately after the reset.
        _Carta_Credito = ""
        _Factura = ""
        _Poliza = ""
        _Estado = ""
        _Por_MargenSobreCosto = 0
        _TC_Proy_SobreCosto = 0
        _Usuario_Crea = 0
        ' The literal converts to a Date only at run time, which needs Option Strict Off. Tests
        ' for an unset date must compare against 1900-01-01, not Date.MinValue, once Initialize
        ' has run.
        _Fecha_Crea = "1900/01/01"
        _Usuario_Autoriza = 0
        ' Each date literal is converted separately, so the three dates end up equal but are not
        ' linked; setting one later leaves the others unchanged.
        _Fecha_Autoriza = "1900/01/01"
        _Usuario_Aplica = 0
        _Fecha_Aplica = "1900/01/01"
    End Sub

End Class
End Namespace
