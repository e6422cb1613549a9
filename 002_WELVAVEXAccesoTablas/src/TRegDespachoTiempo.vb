' Holds one timing entry for a dispatch line: a Consecutivo number, Emp, CEDI and Suc keys,
' Pedido, SubPedido and Detalle keys, a Detalle_Usuario key, an Estado text, a date, and the
' Usuario and Password strings. Like the price record, it only stores values. Initialize puts all
' twelve members at 0, "" or 1900-01-01 so one instance can be reused.
Namespace WELVAVEX.AccesoTablas
''' <summary>
''' Timing record for a dispatch line. Pedido, SubPedido and Detalle are Int64, while Emp, CEDI, Suc
''' and Detalle_Usuario are Int32.
''' </summary>
Public Class TRegDespachoTiempo

    ''' <summary>
    ''' Initialize is placed before the members it sets, which Visual Basic allows. Usuario,
    ''' Password and Estado become "" so none of them is Nothing after the call.
    ''' </summary>
    Public Sub Initialize()

        ' On a new instance that skips this call, the three strings are Nothing and Fecha is
        ' DateTime.MinValue, not these values.
        Consecutivo = 0
        Emp_Id = 0
        CEDI_Id = 0
        Suc_Id = 0
        Pedido_Id = 0
        SubPedido_Id = 0
        Detalle_Id = 0
        Detalle_Usuario_Id = 0
        Estado = ""
        ' Unset date marker, the same 1900-01-01 value used by the other records in this
        ' namespace.
        Fecha = CDate("1900/01/01")
        Usuario = ""
        Password = ""

    End Sub

#Region "Propiedades"

#Region "Campos"

    ''' <summary>
    ''' The Int64 members accept values up to 9,223,372,036,854,775,807. Moving one into an Int32
    ''' such as Detalle_Usuario_Id needs a conversion that throws OverflowException past
    ''' 2,147,483,647.
    ''' </summary>
    Private _Consecutivo As Int64
    Public Property Consecutivo() As Int64
        Get
            Return _Consecutivo
        End Get
        Set(ByVal value As Int64)
            _Consecutivo = value
        End Set
    End Property


    Private _Emp_Id As Int32
    Public Property Emp_Id() As Int32
        Get
            Return _Emp_Id
        End Get
        Set(ByVal value As Int32)
            _Emp_Id = value
        End Set
    End Property

    Private _CEDI_Id As Int32
    Public Property CEDI_Id() As Int32
        Get
            Return _CEDI_Id
        End Get
        Set(ByVal value As Int32)
            _CEDI_Id = value
        End Set
    End Property

    Private _Suc_Id As Int32
    Public Property Suc_Id() As Int32
        Get
            Return _Suc_Id
        End Get
        Set(ByVal value As Int32)
            _Suc_Id = value
        End Set
    End Property

    Private _Pedido_Id As Int64
    Public Property Pedido_Id() As Int64
        Get
            Return _Pedido_Id
        End Get
        Set(ByVal value As Int64)
            _Pedido_Id = value
        End Set
    End Property

    Private _SubPedido_Id As Int64
    Public Property SubPedido_Id() As Int64
        Get
            Return _SubPedido_Id
        End Get
        Set(ByVal value As Int64)
            _SubPedido_Id = value
        End Set
    End Property

    ''' <summary>
    ''' Detalle_Id is Int64 here, while TRegCalculoPrecios declares its Detalle_id as Int32. Copying
    ''' a large value from this record into that one can overflow.
    ''' </summary>
    Private _Detalle_Id As Int64
    Public Property Detalle_Id() As Int64
        Get
            Return _Detalle_Id
        End Get
        Set(ByVal value As Int64)
            _Detalle_Id = value
        End Set
    End Property

    Private _Detalle_Usuario_Id As Int32
    Public Property Detalle_Usuario_Id() As Int32
        Get
            Return _Detalle_Usuario_Id
        End Get
        Set(ByVal value As Int32)
            _Detalle_Usuario_Id = value
        End Set
    End Property

    ''' <summary>
    ''' Estado is free text. Nothing here limits it to a set of values, and it may be Nothing until
    ''' Initialize or a setter runs.
    ''' </summary>
    Private _Estado As String
    Public Property Estado() As String
        Get
            Return _Estado
        End Get
        Set(ByVal value As String)
            _Estado = value
        End Set
    End Property

    Private _Fecha As DateTime
    Public Property Fecha() As DateTime
        Get
            Return _Fecha
        End Get
        Set(ByVal value As DateTime)
            _Fecha = value
        End Set
    End Property

    Private _Usuario As String
    Public Property Usuario() As String
        Get
            Return _Usuario
        End Get
        Set(ByVal value As String)
            _Usuario = value
        End Set
    End Property

    ''' <summary>
    ''' The getter returns exactly the string last set. The only change this class makes to it is
    ''' Initialize setting it to "".
    ''' </summary>
    Private _Password As String
    Public Property Password() As String
        Get
            Return _Password
        End Get
        Set(ByVal value As String)
            _Password = value
        End Set
    End Property


#End Region
#End Region
End Class
End Namespace
