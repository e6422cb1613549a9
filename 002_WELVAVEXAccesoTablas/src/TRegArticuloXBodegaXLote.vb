' Holds one record per Emp_Id, Suc_Id, Bodega_Id, Articulo_Id and Lote_Numero, with an Existencia
' quantity and a Fecha_Vencimiento date. Each field sits behind a property that stores the value
' unchanged. Initialize clears the keys and quantity to zero or empty and sets the date to a fixed
' 1900 value.
Namespace WELVAVEX.AccesoTablas
Public Class TRegArticuloXBodegaXLote 

    Private _Emp_Id As Integer

    Private _Suc_Id As Integer

    Private _Bodega_Id As Integer

    Private _Articulo_Id As String

    Private _Lote_Numero As String

    ''' <summary>
    ''' Existencia is a Double, so a value such as 2.5 is kept as given; no property check stops
    ''' negative values.
    ''' </summary>
    Private _Existencia As Double

    Private _Fecha_Vencimiento As Date

#Region "Campos"

    Public Property Emp_Id() As Integer
        Get
            Return Me._Emp_Id
        End Get
        Set(ByVal value As Integer)
            Me._Emp_Id = value
        End Set
    End Property

    Public Property Suc_Id() As Integer
        Get
            Return Me._Suc_Id
        End Get
        Set(ByVal value As Integer)
            Me._Suc_Id = value
        End Set
    End Property

    Public Property Bodega_Id() As Integer
        Get
            Return Me._Bodega_Id
        End Get
        Set(ByVal value As Integer)
            Me._Bodega_Id = value
        End Set
    End Property

    Public Property Articulo_Id() As String
        Get
            Return Me._Articulo_Id
        End Get
        Set(ByVal value As String)
            Me._Articulo_Id = value
        End Set
    End Property

    Public Property Lote_Numero() As String
        Get
            Return Me._Lote_Numero
        End Get
        Set(ByVal value As String)
            Me._Lote_Numero = value
        End Set
    End Property

    Public Property Existencia() As Double
        Get
            Return Me._Existencia
        End Get
        Set(ByVal value As Double)
            Me._Existencia = value
        End Set
    End Property

    Public Property Fecha_Vencimiento() As Date
        Get
            Return Me._Fecha_Vencimiento
        End Get
        Set(ByVal value As Date)
            Me._Fecha_Vencimiento = value
        End Set
    End Property

#End Region

    Public Sub Initialize()

        _Emp_Id = 0

        _Suc_Id = 0

        _Bodega_Id = 0

        _Articulo_Id = ""

        _Lote_Numero = ""

        _Existencia = 0

        ' The string becomes the Date 1 January 1900 through implicit conversion. Without this
        ' call the field keeps Date.MinValue, and Articulo_Id and Lote_Numero stay Nothing.
        _Fecha_Vencimiento = "1900/01/01"

    End Sub

End Class
End Namespace
