' Holds one article's cost and price figures, keyed by company, import id, article and provider.
' Net cost, gross cost and maximum price are each stored twice: once plain and once with an
' _Actual twin. Callers fill the record through the public properties. They call Initialize to
' return every field to a known starting state before the instance is reused.
Imports System.Data.SqlClient

Namespace WELVAVEX.AccesoTablas
Public Class TRegPrecioArticuloExcedenCosto

#Region "Variables Locales"

    Private _Emp_Id As Integer
    ''' <summary>
    ''' Declared Long, unlike the Integer company id, so it can hold values above 2,147,483,647.
    ''' </summary>
    Private _Articulo_Importacion_id As Long
    Private _Articulo_id As String
    Private _Prov_id As Integer
    ''' <summary>
    ''' Each cost or price value pairs with an _Actual counterpart of the same Decimal type. Nothing
    ''' here compares or copies one into the other, so callers must keep the two in step.
    ''' </summary>
    Private _Art_Exc_Costo_Neto As Decimal
    Private _Art_Exc_Costo_Neto_Actual As Decimal
    Private _Art_Exc_Costo_Bruto As Decimal
    Private _Art_Exc_Costo_Bruto_Actual As Decimal
    Private _Art_Exc_Precio_Maximo As Decimal
    Private _Art_Exc_Precio_Maximo_Actual As Decimal
    ''' <summary>
    ''' Status code kept as free text. Initialize sets it to "P" rather than leaving it empty, so a
    ''' reset record carries "P".
    ''' </summary>
    Private _Art_Exc_Estado As String

#End Region

#Region "Propiedades"
    ''' <summary>
    ''' Properties carry no access modifier, so VB makes them Public. Each one only reads or writes
    ''' its backing field with no validation, so negative amounts or empty ids pass straight
    ''' through.
    ''' </summary>
    Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property

    Property Articulo_Importacion_id() As Long
        Get
            Return _Articulo_Importacion_id
        End Get
        Set(ByVal value As Long)
            _Articulo_Importacion_id = value
        End Set
    End Property

    Property Articulo_id() As String
        Get
            Return _Articulo_id
        End Get
        Set(ByVal value As String)
            _Articulo_id = value
        End Set
    End Property

    Property Prov_id() As Long
        Get
            Return _Prov_id
        End Get
        Set(ByVal value As Long)
            _Prov_id = value
        End Set
    End Property

    Property Art_Exc_Costo_Neto() As Decimal
        Get
            Return _Art_Exc_Costo_Neto
        End Get
        Set(ByVal value As Decimal)
            _Art_Exc_Costo_Neto = value
        End Set
    End Property

    Property Art_Exc_Costo_Neto_Actual() As Decimal
        Get
            Return _Art_Exc_Costo_Neto_Actual
        End Get
        Set(ByVal value As Decimal)
            _Art_Exc_Costo_Neto_Actual = value
        End Set
    End Property

    Property Art_Exc_Costo_Bruto() As Decimal
        Get
            Return _Art_Exc_Costo_Bruto
        End Get
        Set(ByVal value As Decimal)
            _Art_Exc_Costo_Bruto = value
        End Set
    End Property

    Property Art_Exc_Costo_Bruto_Actual() As Decimal
        Get
            Return _Art_Exc_Costo_Bruto_Actual
        End Get
        Set(ByVal value As Decimal)
            _Art_Exc_Costo_Bruto_Actual = value
        End Set
    End Property

    Property Art_Exc_Precio_Maximo() As Decimal
        Get
            Return _Art_Exc_Precio_Maximo
        End Get
        Set(ByVal value As Decimal)
            _Art_Exc_Precio_Maximo = value
        End Set
    End Property

    Property Art_Exc_Precio_Maximo_Actual() As Decimal
        Get
            Return _Art_Exc_Precio_Maximo_Actual
        End Get
        Set(ByVal value As Decimal)
            _Art_Exc_Precio_Maximo_Actual = value
        End Set
    End Property

    Property Art_Exc_Estado() As String
        Get
            Return _Art_Exc_Estado
        End Get
        Set(ByVal value As String)
            _Art_Exc_Estado = value
        End Set
    End Property


#End Region

    ''' <summary>
    ''' Puts the record into its reset state: ids and amounts at 0, the article id at an empty
    ''' string rather than Nothing, and the status at "P". Call it before refilling a reused
    ''' instance so no value from a previous article carries into the next.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _Articulo_Importacion_id = 0
        _Articulo_id = ""
        _Prov_id = 0
        _Art_Exc_Costo_Neto = 0
        _Art_Exc_Costo_Neto_Actual = 0
        _Art_Exc_Costo_Bruto = 0
        _Art_Exc_Costo_Bruto_Actual = 0
        _Art_Exc_Precio_Maximo = 0
        _Art_Exc_Precio_Maximo_Actual = 0
        _Art_Exc_Estado = "P"

    End Sub

End Class
End Namespace
