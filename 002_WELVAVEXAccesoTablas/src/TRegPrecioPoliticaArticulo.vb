' Holds the amount a pricing policy applies to one article in a company, keyed by Emp_Id, a Long
' Politica_Id and a string Articulo_Id. Initialize zeroes the ids and the amount and sets the
' article id to an empty string.
Imports System.Data.SqlClient

Namespace WELVAVEX.AccesoTablas
Public Class TRegPrecioPoliticaArticulo
#Region "Variables Locales"

    Private _Emp_Id As Integer
    Private _Politica_Id As Long
    Private _Articulo_Id As String
    ''' <summary>
    ''' Double, not Decimal, so values such as 0.1 are held as binary approximations.
    ''' TRegPrecioPolitica keeps its policy-level amount as Decimal, so mixing the two needs a
    ''' conversion.
    ''' </summary>
    Private _Politica_Articulo_Monto_Aplicar As Double

#End Region

#Region "Propiedades"
    Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property

    Property Politica_Id() As Long
        Get
            Return _Politica_Id
        End Get
        Set(ByVal value As Long)
            _Politica_Id = value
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


    Property Politica_Articulo_Monto_Aplicar() As Double
        Get
            Return _Politica_Articulo_Monto_Aplicar
        End Get
        Set(ByVal value As Double)
            _Politica_Articulo_Monto_Aplicar = value
        End Set
    End Property

#End Region

    Public Sub Initialize()
        _Emp_Id = 0
        _Politica_Id = 0
        _Articulo_Id = ""
        _Politica_Articulo_Monto_Aplicar = 0

    End Sub

End Class
End Namespace
