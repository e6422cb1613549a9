' Holds one header record as plain mutable state: eighteen private fields, each exposed through a
' property whose getter and setter only read and write that field, plus Initialize to reset them.
' Callers fill an instance through the setters and read it back through the getters. No member
' validates, computes or links values, so amounts, user ids and dates hold exactly what was last
' stored. The class has only the implicit default constructor, so Initialize must be called
' explicitly to get its reset values instead of the language defaults.
Namespace WELVAVEX.AccesoTablas
Public Class TRegBoletaExteriorEncabezado
    ''' <summary>
    ''' Until Initialize runs, these fields carry the Visual Basic defaults: 0 for the numbers,
    ''' Nothing for _Estado and #1/1/0001# (Date.MinValue) for the three dates.
    ''' </summary>
    Private _Emp_Id As Integer
    Private _Suc_Id As Integer
    Private _Bodega_Id As Integer
    Private _Boleta_Id As Integer
    Private _Calculo_Id As Integer
    Private _Usuario_Id As Integer
    Private _Fecha As Date
    ''' <summary>
    ''' The four amounts are independent Doubles, and the setters accept any value, including
    ''' negatives. Any relation the caller wants among subtotal, discount, tax and total must be
    ''' computed and stored by the caller.
    ''' </summary>
    Private _Subtotal As Double
    Private _Descuento As Double
    Private _Impuesto As Double
    Private _Total As Double
    ''' <summary>
    ''' _Estado is the only String field. It reads Nothing on a fresh instance and "" after
    ''' Initialize, so code testing it should allow for both.
    ''' </summary>
    Private _Estado As String
    Private _Fecha_Aplica As Date
    Private _Usuario_Aplica As Integer
    Private _Fecha_Anula As Date
    Private _Usuario_Anula As Integer
    Private _Subtotal_Dolar As Double
    Private _Usuario_Autoriza As Integer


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

    Public Property Calculo_Id As Integer
        Get
            Return _Calculo_Id
        End Get
        Set(ByVal value As Integer)
            _Calculo_Id = value
        End Set
    End Property

    Public Property Usuario_Id As Integer
        Get
            Return _Usuario_Id
        End Get
        Set(ByVal value As Integer)
            _Usuario_Id = value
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

    Public Property Estado As String
        Get
            Return _Estado
        End Get
        Set(ByVal value As String)
            _Estado = value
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

    Public Property Usuario_Aplica As Integer
        Get
            Return _Usuario_Aplica
        End Get
        Set(ByVal value As Integer)
            _Usuario_Aplica = value
        End Set
    End Property
    Public Property Fecha_Anula As Date
        Get
            Return _Fecha_Anula
        End Get
        Set(ByVal value As Date)
            _Fecha_Anula = value
        End Set
    End Property

    Public Property Usuario_Anula As Integer
        Get
            Return _Usuario_Anula
        End Get
        Set(ByVal value As Integer)
            _Usuario_Anula = value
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

    ''' <summary>
    ''' Subtotal_Dolar is stored apart from Subtotal, and no exchange rate is applied here, so each
    ''' must be set on its own.
    ''' </summary>
    Public Property Subtotal_Dolar As Double
        Get
            Return _Subtotal_Dolar
        End Get
        Set(ByVal value As Double)
            _Subtotal_Dolar = value
        End Set
    End Property


    ''' <summary>
    ''' Resets every one of the eighteen fields to 0, "" or the 1900-01-01 date. Calling it again on
    ''' a used instance clears it for reuse.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _Suc_Id = 0
        _Bodega_Id = 0
        _Boleta_Id = 0
        _Calculo_Id = 0
        _Usuario_Id = 0
        ' Visual Basic's implicit conversion turns this string literal into a Date at run time,
        ' which compiles only with Option Strict Off. The year-first text parses as 1 January
        ' 1900, so after Initialize an unset date compares equal to #1/1/1900# and not to
        ' Date.MinValue.
        _Fecha = "1900/01/01"
        _Subtotal = 0
        _Descuento = 0
        _Impuesto = 0
        _Total = 0
        _Estado = ""
        ' Fecha_Aplica and Fecha_Anula get the same 1900 value. A header that was reset shows
        ' 1/1/1900 for both, while one never reset shows 1/1/0001, and a caller checking whether
        ' these were ever set must know which case applies.
        _Fecha_Aplica = "1900/01/01"
        _Usuario_Aplica = 0
        _Fecha_Anula = "1900/01/01"
        _Usuario_Anula = 0
        _Usuario_Autoriza = 0
        _Subtotal_Dolar = 0
    End Sub

End Class
End Namespace
