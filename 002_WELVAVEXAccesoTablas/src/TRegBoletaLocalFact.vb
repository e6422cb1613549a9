' Carries one local invoice record as mutable state: fifteen private fields behind pass-through
' properties, and an Initialize that resets fourteen of them. Callers populate it through the
' setters; nothing is validated or derived, so the discount dates, percentage and amounts keep
' whatever was stored. The implicit constructor does not call Initialize, so a fresh instance
' holds language defaults until a caller runs it.
Namespace WELVAVEX.AccesoTablas
Public Class TRegBoletaLocalFact
    Private _Emp_Id As Integer
    Private _Suc_Id As Integer
    Private _Bodega_Id As Integer
    Private _Boleta_Id As Integer
    ''' <summary>
    ''' _Factura_Id is a String, unlike the other ids, so the stored text is kept as given, leading
    ''' zeros included. Initialize sets it to "" rather than 0.
    ''' </summary>
    Private _Factura_Id As String
    Private _Prov_Id As Integer
    Private _Fecha As Date
    Private _Fecha_Desc_Financiero As Date
    Private _Porc_Desc_Financiero As Double
    Private _Fecha_Vencimiento As Date
    Private _Subtotal As Double
    Private _Descuento As Double
    Private _Impuesto As Double
    Private _Total As Double
    ''' <summary>
    ''' _Suc_Nombre is declared last but exposed first, and Initialize does not touch it. A reused
    ''' instance therefore keeps the previous name after a reset, and a new one reads Nothing.
    ''' </summary>
    Private _Suc_Nombre As String

    Public Property Suc_Nombre As String
        Get
            Return _Suc_Nombre
        End Get
        Set(ByVal value As String)
            _Suc_Nombre = value
        End Set
    End Property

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

    Public Property Bodega_Id As Integer
        Get
            Return _Bodega_Id
        End Get
        Set(ByVal value As Integer)
            _Bodega_Id = value
        End Set
    End Property


    Public Property Boleta_Id As Integer
        Get
            Return _Boleta_Id
        End Get
        Set(ByVal value As Integer)
            _Boleta_Id = value
        End Set
    End Property

    Public Property Factura_Id As String
        Get
            Return _Factura_Id
        End Get
        Set(ByVal value As String)
            _Factura_Id = value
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

    Public Property Fecha As Date
        Get
            Return _Fecha
        End Get
        Set(ByVal value As Date)
            _Fecha = value
        End Set
    End Property

    Public Property Fecha_Desc_Financiero As Date
        Get
            Return _Fecha_Desc_Financiero
        End Get
        Set(ByVal value As Date)
            _Fecha_Desc_Financiero = value
        End Set
    End Property

    ''' <summary>
    ''' Any Double is accepted. Nothing here fixes whether 5 means five percent or 0.05, and nothing
    ''' applies the value to Subtotal or Total.
    ''' </summary>
    Public Property Porc_Desc_Financiero As Double
        Get
            Return _Porc_Desc_Financiero
        End Get
        Set(ByVal value As Double)
            _Porc_Desc_Financiero = value
        End Set
    End Property

    Public Property Fecha_Vencimiento As Date
        Get
            Return _Fecha_Vencimiento
        End Get
        Set(ByVal value As Date)
            _Fecha_Vencimiento = value
        End Set
    End Property

    Public Property Subtotal As Double
        Get
            Return _Subtotal
        End Get
        Set(ByVal value As Double)
            _Subtotal = value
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

    Public Property Impuesto As Double
        Get
            Return _Impuesto
        End Get
        Set(ByVal value As Double)
            _Impuesto = value
        End Set
    End Property

    Public Property Total As Double
        Get
            Return _Total
        End Get
        Set(ByVal value As Double)
            _Total = value
        End Set
    End Property

    ''' <summary>
    ''' Having no access modifier, this Sub is Public. It sets the numbers to 0, _Factura_Id to ""
    ''' and the three dates to 1900-01-01 through implicit string-to-Date conversion, which needs
    ''' Option Strict Off.
    ''' </summary>
    Sub Initialize()
        _Emp_Id = 0
        _Suc_Id = 0
        _Bodega_Id = 0
        _Boleta_Id = 0
        _Factura_Id = ""
        _Prov_Id = 0
        _Fecha = "1900/01/01"
        ' Fecha_Desc_Financiero and Fecha_Vencimiento share the 1900 value with Fecha, so after a
        ' reset all three compare equal. A caller ordering or comparing these dates sees them as
        ' the same day.
        _Fecha_Desc_Financiero = "1900/01/01"
        _Porc_Desc_Financiero = 0
        _Fecha_Vencimiento = "1900/01/01"
        _Subtotal = 0
        _Descuento = 0
        _Impuesto = 0
        _Total = 0
    End Sub

End Class
End Namespace
