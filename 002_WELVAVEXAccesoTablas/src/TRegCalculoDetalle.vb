' Holds one line of a cost calculation as mutable state: thirty private fields covering keys,
' article data, a quantity and a set of cost, tax and pricing amounts, each behind a pass-through
' property, plus Initialize to reset them all. Nothing in the class computes one amount from
' another, so CIF, Costo_Total, Costo_Unitario, Margen and the other figures are whatever a caller
' last stored. Emp_Id, Suc_Id, Calculo_Id and Detalle_Id are plain integers, and the class does
' not check that they identify anything. A new instance holds the language defaults until
' Initialize is called.
Namespace WELVAVEX.AccesoTablas
Public Class TRegCalculoDetalle
    ''' <summary>
    ''' Before Initialize, the three string fields below read Nothing and _Fecha reads #1/1/0001#.
    ''' After it they read "" and 1 January 1900.
    ''' </summary>
    Private _Emp_Id As Integer
    Private _Suc_Id As Integer
    Private _Calculo_Id As Integer
    Private _Detalle_Id As Integer
    Private _Articulo_id As String
    Private _Articulo_Nombre As String
    Private _Nauca_Id As String
    Private _Fecha As Date
    ''' <summary>
    ''' _Cantidad is a Double, so fractional quantities are stored as given, and zero or negative
    ''' values are not rejected.
    ''' </summary>
    Private _Cantidad As Double
    ''' <summary>
    ''' The amounts from _FOB down to _Otros_Nauca are independent Doubles that the class never
    ''' sums. A caller who wants _CIF or _Costo_Total to reflect them must compute and set those
    ''' fields itself.
    ''' </summary>
    Private _FOB As Double
    Private _Flete_Exterior As Double
    Private _Flete_Nacional As Double
    Private _Comision As Double
    Private _Gastos_Aduana As Double
    Private _Seguro As Double
    Private _Descuento As Double
    Private _Financiamiento As Double
    Private _Advalorem As Double
    Private _Selectivo As Double
    Private _Ley6966 As Double
    Private _Sobretasa As Double
    Private _Ventas As Double
    Private _Otros_Nauca As Double
    Private _CIF As Double
    Private _Costo_Total As Double
    ''' <summary>
    ''' _Costo_Unitario is not derived from _Costo_Total. With a total of 500 and a quantity of 4,
    ''' the class still holds whatever unit cost was set. A caller that derives 500 / 4 = 125 must
    ''' guard against Cantidad = 0 itself, because Double division by zero yields infinity or NaN
    ''' rather than an exception.
    ''' </summary>
    Private _Costo_Unitario As Double
    ''' <summary>
    ''' _Por_Descuento, _Margen, _Descuento_Act and _Unit_Act are likewise plain values. Nothing
    ''' here fixes the scale of the percentage-like fields or keeps the _Act pair in step with
    ''' _Descuento and _Costo_Unitario.
    ''' </summary>
    Private _Por_Descuento As Double
    Private _Margen As Double
    Private _Descuento_Act As Double
    Private _Unit_Act As Double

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
    Public Property Detalle_Id As Integer
        Get
            Return _Detalle_Id
        End Get
        Set(ByVal value As Integer)
            _Detalle_Id = value
        End Set
    End Property
    Public Property Articulo_id As String
        Get
            Return _Articulo_id
        End Get
        Set(ByVal value As String)
            _Articulo_id = value
        End Set
    End Property
    Public Property Articulo_Nombre As String
        Get
            Return _Articulo_Nombre
        End Get
        Set(ByVal value As String)
            _Articulo_Nombre = value
        End Set
    End Property
    Public Property Nauca_Id As String
        Get
            Return _Nauca_Id
        End Get
        Set(ByVal value As String)
            _Nauca_Id = value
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
    Public Property Cantidad As Double
        Get
            Return _Cantidad
        End Get
        Set(ByVal value As Double)
            _Cantidad = value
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
    Public Property Seguro As Double
        Get
            Return _Seguro
        End Get
        Set(ByVal value As Double)
            _Seguro = value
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
    Public Property Financiamiento As Double
        Get
            Return _Financiamiento
        End Get
        Set(ByVal value As Double)
            _Financiamiento = value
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
    Public Property CIF As Double
        Get
            Return _CIF
        End Get
        Set(ByVal value As Double)
            _CIF = value
        End Set
    End Property
    Public Property Costo_Total As Double
        Get
            Return _Costo_Total
        End Get
        Set(ByVal value As Double)
            _Costo_Total = value
        End Set
    End Property
    Public Property Costo_Unitario As Double
        Get
            Return _Costo_Unitario
        End Get
        Set(ByVal value As Double)
            _Costo_Unitario = value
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
    Public Property Margen As Double
        Get
            Return _Margen
        End Get
        Set(ByVal value As Double)
            _Margen = value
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
    Public Property Unit_Act As Double
        Get
            Return _Unit_Act
        End Get
        Set(ByVal value As Double)
            _Unit_Act = value
        End Set
    End Property
    ''' <summary>
    ''' Public by default, since it has no modifier. It resets all thirty fields, so an instance can
    ''' be reused for another line without carrying over amounts from the previous one.
    ''' </summary>
    Sub Initialize()
        _Emp_Id = 0
        _Suc_Id = 0
        _Calculo_Id = 0
        _Detalle_Id = 0
        _Articulo_id = ""
        _Articulo_Nombre = ""
        _Nauca_Id = ""
        ' Implicit conversion, which requires Option Strict Off, turns this literal into a Date.
        ' The result is 1 January 1900, the same value the header and invoice classes use.
        _Fecha = "1900/01/01"
        _Cantidad = 0
        _FOB = 0
        _Flete_Exterior = 0
        _Flete_Nacional = 0
        _Comision = 0
        _Gastos_Aduana = 0
        _Seguro = 0
        _Descuento = 0
        _Financiamiento = 0
        _Advalorem = 0
        _Selectivo = 0
        _Ley6966 = 0
        _Sobretasa = 0
        _Ventas = 0
        _Otros_Nauca = 0
        ' _CIF and the cost and pricing fields after it are reset to 0 like the inputs. Reading
        ' them right after Initialize gives 0, not a value computed from the zeroed inputs.
        _CIF = 0
        _Costo_Total = 0
        _Costo_Unitario = 0
        _Por_Descuento = 0
        _Margen = 0
        _Descuento_Act = 0
        _Unit_Act = 0
    End Sub

End Class
End Namespace
