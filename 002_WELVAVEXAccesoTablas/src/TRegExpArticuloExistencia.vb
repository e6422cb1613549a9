' Carries three integer ids, a text article id, two Decimal quantities (Disponible and
' Limite_Cantidad) and a Respuesta_Codigo/Respuesta_Mensaje text pair. All are unchecked
' pass-through properties. No member relates Disponible to Limite_Cantidad, so any comparison
' between them is left to the caller.
Namespace WELVAVEX.AccesoTablas
Public Class TRegExpArticuloExistencia
    Private _Emp_Id As Integer
    Private _Suc_Id As Integer
    Private _Bodega_Id As Integer
    Private _Articulo_Id As String
    ''' <summary>
    ''' Decimal holds values such as 0.1 exactly, unlike the Double quantities in
    ''' TRegExpOrdenDetalle, so sums of these fields do not pick up binary rounding error.
    ''' </summary>
    Private _Disponible As Decimal
    Private _Limite_Cantidad As Decimal
    ''' <summary>
    ''' The code and message are independent strings; setting one does not clear or update the
    ''' other.
    ''' </summary>
    Private _Respuesta_Codigo As String
    Private _Respuesta_Mensaje As String

    Public Property Emp_Id() As Integer
        Get
            Return Me._Emp_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Emp_Id = Value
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

    Public Property Bodega_Id() As Integer
        Get
            Return Me._Bodega_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Bodega_Id = Value
        End Set
    End Property

    Public Property Disponible() As Decimal
        Get
            Return Me._Disponible
        End Get
        Set(ByVal Value As Decimal)
            Me._Disponible = Value
        End Set
    End Property

    Public Property Limite_Cantidad() As Decimal
        Get
            Return Me._Limite_Cantidad
        End Get
        Set(ByVal Value As Decimal)
            Me._Limite_Cantidad = Value
        End Set
    End Property

    Public Property Articulo_Id() As String
        Get
            Return Me._Articulo_Id
        End Get
        Set(ByVal Value As String)
            Me._Articulo_Id = Value
        End Set
    End Property

    Public Property Respuesta_Codigo() As String
        Get
            Return Me._Respuesta_Codigo
        End Get
        Set(ByVal Value As String)
            Me._Respuesta_Codigo = Value
        End Set
    End Property

    Public Property Respuesta_Mensaje() As String
        Get
            Return Me._Respuesta_Mensaje
        End Get
        Set(ByVal Value As String)
            Me._Respuesta_Mensaje = Value
        End Set
    End Property
    ''' <summary>
    ''' Resets the ids to 0, the article id and both response strings to empty text, and both
    ''' quantities to 0D by assigning Nothing. After a reset, Respuesta_Codigo reads as "" rather
    ''' than Nothing.
    ''' </summary>
    Sub Initialize()

        Me._Emp_Id = 0
        Me._Suc_Id = 0
        Me._Bodega_Id = 0
        Me._Articulo_Id = ""
        Me._Disponible = Nothing
        Me._Limite_Cantidad = Nothing
        Me._Respuesta_Codigo = ""
        Me._Respuesta_Mensaje = ""
    End Sub
End Class
End Namespace
