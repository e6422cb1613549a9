' Links one credit note to one invoice, identified by Emp_Id, Nota_Id and Suc_Id alongside
' Cadena_Id, Bodega_Id, Boleta_Id and a string Factura_Id. Every property is a direct
' pass-through. There is no Initialize, so a new instance starts with every Integer at 0 and
' Factura_Id at Nothing. TRegNotaCreditoEncabezado holds these links in its Facturas list.
Option Strict On
Option Explicit On
Namespace WELVAVEX.AccesoTablas
Public Class TRegNotaCreditoFactura

    Private _Emp_Id As Integer
    Private _Nota_Id As Integer
    Private _Suc_Id As Integer
    Private _Cadena_Id As Integer
    Private _Bodega_Id As Integer
    Private _Boleta_Id As Integer
    ''' <summary>
    ''' Factura_Id is a string, as TRegCalculoFactura.Factura_id is, so the two compare without
    ''' conversion. Nothing and "" are treated as equal by =.
    ''' </summary>
    Private _Factura_Id As String

    Public Property Emp_Id() As Integer
        Get
            Return Me._Emp_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Emp_Id = Value

        End Set
    End Property
    Public Property Cadena_Id() As Integer
        Get
            Return Me._Cadena_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Cadena_Id = Value

        End Set
    End Property


    Public Property Nota_Id() As Integer
        Get
            Return Me._Nota_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Nota_Id = Value

        End Set
    End Property

    Public Property Suc_Id() As Integer
        Get
            Return Me._Suc_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Suc_Id = Value
        End Set
    End Property
    Public Property Boleta_Id() As Integer
        Get
            Return Me._Boleta_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Boleta_Id = Value
        End Set
    End Property

    Public Property Bodega_Id() As Integer
        Get
            Return Me._Bodega_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Bodega_Id = Value
        End Set
    End Property

    Public Property Factura_Id() As String
        Get
            Return Me._Factura_Id
        End Get
        Set(ByVal Value As String)
            Me._Factura_Id = Value
        End Set
    End Property

End Class
End Namespace
