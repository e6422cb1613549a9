' Holds one CajaAutonoma record keyed by Emp_Id, Suc_Id and Caja_Id, with an Autorizador_Id, two
' Tarjeta fields, a Usuario_Id, a Password text, an Autonoma_Facturacion_Pago text and an update
' date. Properties store and return values unchanged with no checks. Callers that rely on empty
' strings instead of Nothing must call Initialize first.
Namespace WELVAVEX.AccesoTablas
Public Class TRegCajaAutonoma

    Private _Emp_Id As Integer

    Private _Suc_Id As Integer

    Private _Caja_Id As Integer

    Private _Autorizador_Id As Integer

    ''' <summary>
    ''' Tarjeta_Operacion_Id is a String while Tarjeta_Id is an Integer. They are separate fields,
    ''' and neither is derived from the other.
    ''' </summary>
    Private _Tarjeta_Operacion_Id As String

    Private _Tarjeta_Id As Integer

    Private _Usuario_Id As Integer

    ''' <summary>
    ''' Password is held and returned exactly as assigned.
    ''' </summary>
    Private _Password As String

    Private _Autonoma_Facturacion_Pago As String

    Private _Autonoma_Fec_Actualizacion As Date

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

    Public Property Caja_Id() As Integer
        Get
            Return Me._Caja_Id
        End Get
        Set(ByVal value As Integer)
            Me._Caja_Id = value
        End Set
    End Property

    Public Property Autorizador_Id() As Integer
        Get
            Return Me._Autorizador_Id
        End Get
        Set(ByVal value As Integer)
            Me._Autorizador_Id = value
        End Set
    End Property

    Public Property Tarjeta_Operacion_Id() As String
        Get
            Return Me._Tarjeta_Operacion_Id
        End Get
        Set(ByVal value As String)
            Me._Tarjeta_Operacion_Id = value
        End Set
    End Property

    Public Property Tarjeta_Id() As Integer
        Get
            Return Me._Tarjeta_Id
        End Get
        Set(ByVal value As Integer)
            Me._Tarjeta_Id = value
        End Set
    End Property

    Public Property Usuario_Id() As Integer
        Get
            Return Me._Usuario_Id
        End Get
        Set(ByVal value As Integer)
            Me._Usuario_Id = value
        End Set
    End Property

    Public Property Password() As String
        Get
            Return Me._Password
        End Get
        Set(ByVal value As String)
            Me._Password = value
        End Set
    End Property

    Public Property Autonoma_Facturacion_Pago() As String
        Get
            Return Me._Autonoma_Facturacion_Pago
        End Get
        Set(ByVal value As String)
            Me._Autonoma_Facturacion_Pago = value
        End Set
    End Property

    Public Property Autonoma_Fec_Actualizacion() As Date
        Get
            Return Me._Autonoma_Fec_Actualizacion
        End Get
        Set(ByVal value As Date)
            Me._Autonoma_Fec_Actualizacion = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Resets all ten fields to zero, empty strings or the 1900 date.
    ''' </summary>
    Public Sub Initialize()

        _Emp_Id = 0

        _Suc_Id = 0

        _Caja_Id = 0

        _Autorizador_Id = 0

        _Tarjeta_Operacion_Id = ""

        _Tarjeta_Id = 0

        _Usuario_Id = 0

        _Password = ""

        _Autonoma_Facturacion_Pago = ""

        ' Implicit conversion turns the string into the Date 1 January 1900, the reset value for
        ' Autonoma_Fec_Actualizacion.
        _Autonoma_Fec_Actualizacion = "1900/01/01"

    End Sub

End Class
End Namespace
