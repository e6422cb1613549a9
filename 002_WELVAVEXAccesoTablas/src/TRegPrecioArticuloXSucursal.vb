' Holds one branch-level price record for an article in a company. It has six numbered prices, six
' numbered policy values and six numbered status strings, and each price and policy value has an
' _Actual twin. It also holds net cost, gross cost and maximum price with their own twins, a
' calculation date, an overall status and an error message. The properties are plain public
' get/set pairs, so any component that reads the record sees exactly what was last stored.
' Initialize sets a known baseline: numbers at 0, numbered statuses at "A", text fields empty and
' the date at 1 January 1900.
Imports System.Data.SqlClient

Namespace WELVAVEX.AccesoTablas
Public Class TRegPrecioArticuloXSucursal

#Region "Variables Locales"

    ''' <summary>
    ''' Together with Suc_Id and Articulo_Id, this identifies which branch and article the figures
    ''' describe. None of the three is checked here.
    ''' </summary>
    Private _Emp_Id As Integer
    Private _Suc_Id As Integer
    Private _Articulo_Id As String
    ''' <summary>
    ''' The six price slots are separate fields, not an array, so code that walks the slots must
    ''' name each one. Slot n matches PAxS_Precion_Actual, PAxS_Politica_Precion and
    ''' PAxS_Precion_Estado by its number.
    ''' </summary>
    Private _PAxS_Precio1 As Decimal
    Private _PAxS_Precio2 As Decimal
    Private _PAxS_Precio3 As Decimal
    Private _PAxS_Precio4 As Decimal
    Private _PAxS_Precio5 As Decimal
    Private _PAxS_Precio6 As Decimal
    ''' <summary>
    ''' The _Actual fields mirror the six prices one for one. The record keeps both values side by
    ''' side and leaves any comparison between them to its callers.
    ''' </summary>
    Private _PAxS_Precio1_Actual As Decimal
    Private _PAxS_Precio2_Actual As Decimal
    Private _PAxS_Precio3_Actual As Decimal
    Private _PAxS_Precio4_Actual As Decimal
    Private _PAxS_Precio5_Actual As Decimal
    Private _PAxS_Precio6_Actual As Decimal
    ''' <summary>
    ''' Record-level status, separate from the six per-slot statuses below. Initialize leaves this
    ''' one empty, while the slot statuses start at "A".
    ''' </summary>
    Private _PAxS_Estado As String
    ''' <summary>
    ''' Cost and maximum-price figures, each with an _Actual twin further down. All are Decimal, so
    ''' sums over them stay in base-ten arithmetic without binary rounding.
    ''' </summary>
    Private _PAxS_CostoNeto As Decimal
    Private _Costo_Bruto As Decimal
    Private _PAxS_CostoBruto As Decimal
    Private _PAxS_PrecioMaximo As Decimal
    Private _PAxS_CostoNeto_Actual As Decimal
    Private _PAxS_CostoBruto_Actual As Decimal
    Private _PAxS_PrecioMaximo_Actual As Decimal
    ''' <summary>
    ''' A Date can never be Nothing. The field has no initializer, so before Initialize runs it
    ''' holds the Date default, 1 January of year 1; Initialize moves it to 1 January 1900.
    ''' </summary>
    Private _PAxS_Fecha_Calculo As Date
    ''' <summary>
    ''' Six numbered policy values, matching the price slots by number, each with an _Actual twin.
    ''' They are Decimal like the prices, so assigning one to a price needs no conversion.
    ''' </summary>
    Private _PAxS_Politica_Precio1 As Decimal
    Private _PAxS_Politica_Precio2 As Decimal
    Private _PAxS_Politica_Precio3 As Decimal
    Private _PAxS_Politica_Precio4 As Decimal
    Private _PAxS_Politica_Precio5 As Decimal
    Private _PAxS_Politica_Precio6 As Decimal
    Private _PAxS_Politica_Precio1_Actual As Decimal
    Private _PAxS_Politica_Precio2_Actual As Decimal
    Private _PAxS_Politica_Precio3_Actual As Decimal
    Private _PAxS_Politica_Precio4_Actual As Decimal
    Private _PAxS_Politica_Precio5_Actual As Decimal
    Private _PAxS_Politica_Precio6_Actual As Decimal
    ''' <summary>
    ''' One status string per price slot. Because they are strings, any text can be stored; nothing
    ''' here limits them to the "A" that Initialize uses.
    ''' </summary>
    Private _PAxS_Precio1_Estado As String
    Private _PAxS_Precio2_Estado As String
    Private _PAxS_Precio3_Estado As String
    Private _PAxS_Precio4_Estado As String
    Private _PAxS_Precio5_Estado As String
    Private _PAxS_Precio6_Estado As String
    ''' <summary>
    ''' Free-text error message carried on the record. Initialize clears it to an empty string, so
    ''' an empty value after a reset means no message has been set since.
    ''' </summary>
    Private _PAxS_MensajeError As String
#End Region

#Region "Propiedades"
    ''' <summary>
    ''' Properties carry no access modifier, so VB makes them Public. None validates, so negative
    ''' prices, an empty article id or a branch id of 0 are stored as given.
    ''' </summary>
    Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property

    Property Suc_Id() As Integer
        Get
            Return _Suc_Id
        End Get
        Set(ByVal value As Integer)
            _Suc_Id = value
        End Set
    End Property

    Property Articulo_Id() As String
        Get
            Return _Articulo_Id
        End Get
        Set(ByVal value As String)
            _Articulo_Id = value
        End Set
    End Property

    ''' <summary>
    ''' Price slot 1. The same pattern repeats through slot 6, with each getter returning only its
    ''' own field and never falling back to another slot or to the _Actual value.
    ''' </summary>
    Property PAxS_Precio1() As Decimal
        Get
            Return _PAxS_Precio1
        End Get
        Set(ByVal value As Decimal)
            _PAxS_Precio1 = value
        End Set
    End Property

    Property PAxS_Precio2() As Decimal
        Get
            Return _PAxS_Precio2
        End Get
        Set(ByVal value As Decimal)
            _PAxS_Precio2 = value
        End Set
    End Property

    Property PAxS_Precio3() As Decimal
        Get
            Return _PAxS_Precio3
        End Get
        Set(ByVal value As Decimal)
            _PAxS_Precio3 = value
        End Set
    End Property

    Property PAxS_Precio4() As Decimal
        Get
            Return _PAxS_Precio4
        End Get
        Set(ByVal value As Decimal)
            _PAxS_Precio4 = value
        End Set
    End Property

    Property PAxS_Precio5() As Decimal
        Get
            Return _PAxS_Precio5
        End Get
        Set(ByVal value As Decimal)
            _PAxS_Precio5 = value
        End Set
    End Property

    Property PAxS_Precio6() As Decimal
        Get
            Return _PAxS_Precio6
        End Get
        Set(ByVal value As Decimal)
            _PAxS_Precio6 = value
        End Set
    End Property

    ''' <summary>
    ''' The _Actual getters are independent of the plain prices. Setting PAxS_Precio1 to 15.50
    ''' leaves PAxS_Precio1_Actual at whatever it held before, for example 0 after Initialize.
    ''' </summary>
    Property PAxS_Precio1_Actual() As Decimal
        Get
            Return _PAxS_Precio1_Actual
        End Get
        Set(ByVal value As Decimal)
            _PAxS_Precio1_Actual = value
        End Set
    End Property

    Property PAxS_Precio2_Actual() As Decimal
        Get
            Return _PAxS_Precio2_Actual
        End Get
        Set(ByVal value As Decimal)
            _PAxS_Precio2_Actual = value
        End Set
    End Property

    Property PAxS_Precio3_Actual() As Decimal
        Get
            Return _PAxS_Precio3_Actual
        End Get
        Set(ByVal value As Decimal)
            _PAxS_Precio3_Actual = value
        End Set
    End Property

    Property PAxS_Precio4_Actual() As Decimal
        Get
            Return _PAxS_Precio4_Actual
        End Get
        Set(ByVal value As Decimal)
            _PAxS_Precio4_Actual = value
        End Set
    End Property

    Property PAxS_Precio5_Actual() As Decimal
        Get
            Return _PAxS_Precio5_Actual
        End Get
        Set(ByVal value As Decimal)
            _PAxS_Precio5_Actual = value
        End Set
    End Property

    Property PAxS_Precio6_Actual() As Decimal
        Get
            Return _PAxS_Precio6_Actual
        End Get
        Set(ByVal value As Decimal)
            _PAxS_Precio6_Actual = value
        End Set
    End Property

    ''' <summary>
    ''' Exposes the record-level status, which is a different field from PAxS_Precio1_Estado through
    ''' PAxS_Precio6_Estado.
    ''' </summary>
    Property PAxS_Estado() As String
        Get
            Return _PAxS_Estado
        End Get
        Set(ByVal value As String)
            _PAxS_Estado = value
        End Set
    End Property

    Property PAxS_CostoNeto() As Decimal
        Get
            Return _PAxS_CostoNeto
        End Get
        Set(ByVal value As Decimal)
            _PAxS_CostoNeto = value
        End Set
    End Property

    Property PAxS_CostoBruto() As Decimal
        Get
            Return _PAxS_CostoBruto
        End Get
        Set(ByVal value As Decimal)
            _PAxS_CostoBruto = value
        End Set
    End Property

    ''' <summary>
    ''' The maximum price is stored as given. Nothing here checks it against the six prices or the
    ''' costs, so a price above it is accepted.
    ''' </summary>
    Property PAxS_PrecioMaximo() As Decimal
        Get
            Return _PAxS_PrecioMaximo
        End Get
        Set(ByVal value As Decimal)
            _PAxS_PrecioMaximo = value
        End Set
    End Property

    Property PAxS_CostoNeto_Actual() As Decimal
        Get
            Return _PAxS_CostoNeto_Actual
        End Get
        Set(ByVal value As Decimal)
            _PAxS_CostoNeto_Actual = value
        End Set
    End Property

    Property PAxS_CostoBruto_Actual() As Decimal
        Get
            Return _PAxS_CostoBruto_Actual
        End Get
        Set(ByVal value As Decimal)
            _PAxS_CostoBruto_Actual = value
        End Set
    End Property

    Property PAxS_PrecioMaximo_Actual() As Decimal
        Get
            Return _PAxS_PrecioMaximo_Actual
        End Get
        Set(ByVal value As Decimal)
            _PAxS_PrecioMaximo_Actual = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the calculation date as stored. After Initialize it reads 1 January 1900, not the
    ''' current date.
    ''' </summary>
    Property PAxS_Fecha_Calculo() As Date
        Get
            Return _PAxS_Fecha_Calculo
        End Get
        Set(ByVal value As Date)
            _PAxS_Fecha_Calculo = value
        End Set
    End Property

    ''' <summary>
    ''' Policy value for slot 1. The pattern repeats for slots 2 to 6 and for the six _Actual twins.
    ''' </summary>
    Property PAxS_Politica_Precio1() As Decimal
        Get
            Return _PAxS_Politica_Precio1
        End Get
        Set(ByVal value As Decimal)
            _PAxS_Politica_Precio1 = value
        End Set
    End Property

    Property PAxS_Politica_Precio2() As Decimal
        Get
            Return _PAxS_Politica_Precio2
        End Get
        Set(ByVal value As Decimal)
            _PAxS_Politica_Precio2 = value
        End Set
    End Property

    Property PAxS_Politica_Precio3() As Decimal
        Get
            Return _PAxS_Politica_Precio3
        End Get
        Set(ByVal value As Decimal)
            _PAxS_Politica_Precio3 = value
        End Set
    End Property

    Property PAxS_Politica_Precio4() As Decimal
        Get
            Return _PAxS_Politica_Precio4
        End Get
        Set(ByVal value As Decimal)
            _PAxS_Politica_Precio4 = value
        End Set
    End Property

    Property PAxS_Politica_Precio5() As Decimal
        Get
            Return _PAxS_Politica_Precio5
        End Get
        Set(ByVal value As Decimal)
            _PAxS_Politica_Precio5 = value
        End Set
    End Property

    Property PAxS_Politica_Precio6() As Decimal
        Get
            Return _PAxS_Politica_Precio6
        End Get
        Set(ByVal value As Decimal)
            _PAxS_Politica_Precio6 = value
        End Set
    End Property

    Property PAxS_Politica_Precio1_Actual() As Decimal
        Get
            Return _PAxS_Politica_Precio1_Actual
        End Get
        Set(ByVal value As Decimal)
            _PAxS_Politica_Precio1_Actual = value
        End Set
    End Property

    Property PAxS_Politica_Precio2_Actual() As Decimal
        Get
            Return _PAxS_Politica_Precio2_Actual
        End Get
        Set(ByVal value As Decimal)
            _PAxS_Politica_Precio2_Actual = value
        End Set
    End Property

    Property PAxS_Politica_Precio3_Actual() As Decimal
        Get
            Return _PAxS_Politica_Precio3_Actual
        End Get
        Set(ByVal value As Decimal)
            _PAxS_Politica_Precio3_Actual = value
        End Set
    End Property

    Property PAxS_Politica_Precio4_Actual() As Decimal
        Get
            Return _PAxS_Politica_Precio4_Actual
        End Get
        Set(ByVal value As Decimal)
            _PAxS_Politica_Precio4_Actual = value
        End Set
    End Property

    Property PAxS_Politica_Precio5_Actual() As Decimal
        Get
            Return _PAxS_Politica_Precio5_Actual
        End Get
        Set(ByVal value As Decimal)
            _PAxS_Politica_Precio5_Actual = value
        End Set
    End Property

    Property PAxS_Politica_Precio6_Actual() As Decimal
        Get
            Return _PAxS_Politica_Precio6_Actual
        End Get
        Set(ByVal value As Decimal)
            _PAxS_Politica_Precio6_Actual = value
        End Set
    End Property

    ''' <summary>
    ''' The error text uses the same get/set pair as every other field. Whoever sets it must also
    ''' clear it, because only Initialize resets it.
    ''' </summary>
    Property PAxS_MensajeError() As String
        Get
            Return _PAxS_MensajeError
        End Get
        Set(ByVal value As String)
            _PAxS_MensajeError = value
        End Set
    End Property

    ''' <summary>
    ''' Status for price slot 1. Slots 2 to 6 follow with their own fields, so changing one slot's
    ''' status never touches another's.
    ''' </summary>
    Property PAxS_Precio1_Estado() As String
        Get
            Return _PAxS_Precio1_Estado
        End Get
        Set(ByVal value As String)
            _PAxS_Precio1_Estado = value
        End Set
    End Property

    Property PAxS_Precio2_Estado() As String
        Get
            Return _PAxS_Precio2_Estado
        End Get
        Set(ByVal value As String)
            _PAxS_Precio2_Estado = value
        End Set
    End Property

    Property PAxS_Precio3_Estado() As String
        Get
            Return _PAxS_Precio3_Estado
        End Get
        Set(ByVal value As String)
            _PAxS_Precio3_Estado = value
        End Set
    End Property

    Property PAxS_Precio4_Estado() As String
        Get
            Return _PAxS_Precio4_Estado
        End Get
        Set(ByVal value As String)
            _PAxS_Precio4_Estado = value
        End Set
    End Property

    Property PAxS_Precio5_Estado() As String
        Get
            Return _PAxS_Precio5_Estado
        End Get
        Set(ByVal value As String)
            _PAxS_Precio5_Estado = value
        End Set
    End Property

    Property PAxS_Precio6_Estado() As String
        Get
            Return _PAxS_Precio6_Estado
        End Get
        Set(ByVal value As String)
            _PAxS_Precio6_Estado = value
        End Set
    End Property


#End Region

    ''' <summary>
    ''' Every line assigns a constant to one field, so the order of the lines does not matter. Call
    ''' this before reusing an instance so no figure from a previous article or branch survives.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _Suc_Id = 0
        _Articulo_Id = ""
        ' Prices, their _Actual twins and all cost figures go to 0, so a reset record reads as
        ' zero-priced rather than missing.
        _PAxS_Precio1 = 0
        _PAxS_Precio2 = 0
        _PAxS_Precio3 = 0
        _PAxS_Precio4 = 0
        _PAxS_Precio5 = 0
        _PAxS_Precio6 = 0
        _PAxS_Precio1_Actual = 0
        _PAxS_Precio2_Actual = 0
        _PAxS_Precio3_Actual = 0
        _PAxS_Precio4_Actual = 0
        _PAxS_Precio5_Actual = 0
        _PAxS_Precio6_Actual = 0
        ' Each slot status starts at "A". The record-level status and the error message start
        ' empty instead.
        _PAxS_Precio1_Estado = "A"
        _PAxS_Precio2_Estado = "A"
        _PAxS_Precio3_Estado = "A"
        _PAxS_Precio4_Estado = "A"
        _PAxS_Precio5_Estado = "A"
        _PAxS_Precio6_Estado = "A"
        _PAxS_Estado = ""
        _PAxS_CostoNeto = 0
        _Costo_Bruto = 0
        _PAxS_CostoBruto = 0
        _PAxS_PrecioMaximo = 0
        _PAxS_CostoNeto_Actual = 0
        _PAxS_CostoBruto_Actual = 0
        _PAxS_PrecioMaximo_Actual = 0
        ' The string is converted to a Date at run time through VB's implicit conversion, giving 1
        ' January 1900. This assignment only compiles with Option Strict Off.
        _PAxS_Fecha_Calculo = "1900-01-01"
        ' Policy values and their twins also reset to 0, matching the prices slot by slot.
        _PAxS_Politica_Precio1 = 0
        _PAxS_Politica_Precio2 = 0
        _PAxS_Politica_Precio3 = 0
        _PAxS_Politica_Precio4 = 0
        _PAxS_Politica_Precio5 = 0
        _PAxS_Politica_Precio6 = 0
        _PAxS_Politica_Precio1_Actual = 0
        _PAxS_Politica_Precio2_Actual = 0
        _PAxS_Politica_Precio3_Actual = 0
        _PAxS_Politica_Precio4_Actual = 0
        _PAxS_Politica_Precio5_Actual = 0
        _PAxS_Politica_Precio6_Actual = 0
        ' Cleared to an empty string rather than Nothing, so code that reads its Length after a
        ' reset does not fail.
        _PAxS_MensajeError = ""
    End Sub

End Class
End Namespace
