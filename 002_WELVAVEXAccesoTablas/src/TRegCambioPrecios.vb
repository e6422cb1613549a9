' Carries one record made of company and branch ids, a 64-bit Precios_id, an article id and a
' description, user ids and timestamps for Crea, Aplica and Anula, an Estado string, a Detalle
' DataSet and a Boolean flag. Each value sits in a Dim field, which at class level is Private, and
' is reached only through a read/write property of the same type. Initialize sets numbers to 0,
' strings to "", dates to a fixed placeholder parsed by CDate, the DataSet to Nothing and the flag
' to False. This gives the record a known state before the caller fills it.
Imports WELVAVEX.AccesoDatos

Namespace WELVAVEX.AccesoTablas
Public Class TRegCambioPrecios

#Region " Variables Privadas "
    Dim _Emp_id As Int32
    Dim _Suc_id As Int32
    Dim _Precios_id As Int64
    Dim _Articulo_Id As String
    Dim _Descripcion As String
    Dim _Usuario_Aplica As Int64
    Dim _Fecha_Aplica As DateTime
    Dim _Usuario_Anula As Int64
    Dim _Fecha_Anula As DateTime
    Dim _Usuario_Crea As Int64
    Dim _Fecha_Crea As DateTime
    Dim _Estado As String
    ''' <summary>
    ''' The DataSet is held by reference: the setter stores the caller's object itself. Changes the
    ''' caller later makes to its tables are therefore visible through Detalle.
    ''' </summary>
    Dim _Detalle As DataSet
    Dim _Precio_Corporativo As Boolean

#End Region

#Region " Propiedades "

    Property Emp_id() As Int32
        Get
            Return _Emp_id
        End Get
        Set(ByVal value As Int32)
            _Emp_id = value
        End Set
    End Property

    Property Suc_id() As Int32
        Get
            Return _Suc_id
        End Get
        Set(ByVal value As Int32)
            _Suc_id = value
        End Set
    End Property

    Property Precios_id() As Int64
        Get
            Return _Precios_id
        End Get
        Set(ByVal value As Int64)
            _Precios_id = value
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

    Property Descripcion() As String
        Get
            Return _Descripcion
        End Get
        Set(ByVal value As String)
            _Descripcion = value
        End Set
    End Property

    Property Usuario_Aplica() As Int64
        Get
            Return _Usuario_Aplica
        End Get
        Set(ByVal value As Int64)
            _Usuario_Aplica = value
        End Set
    End Property

    Property Fecha_Aplica() As DateTime
        Get
            Return _Fecha_Aplica
        End Get
        Set(ByVal value As DateTime)
            _Fecha_Aplica = value
        End Set
    End Property

    Property Usuario_Anula() As Int64
        Get
            Return _Usuario_Anula
        End Get
        Set(ByVal value As Int64)
            _Usuario_Anula = value
        End Set
    End Property

    Property Fecha_Anula() As DateTime
        Get
            Return _Fecha_Anula
        End Get
        Set(ByVal value As DateTime)
            _Fecha_Anula = value
        End Set
    End Property

    Property Usuario_Crea() As Int64
        Get
            Return _Usuario_Crea
        End Get
        Set(ByVal value As Int64)
            _Usuario_Crea = value
        End Set
    End Property

    Property Fecha_Crea() As DateTime
        Get
            Return _Fecha_Crea
        End Get
        Set(ByVal value As DateTime)
            _Fecha_Crea = value
        End Set
    End Property

    Property Estado() As String
        Get
            Return _Estado
        End Get
        Set(ByVal value As String)
            _Estado = value
        End Set
    End Property

    Property Detalle() As DataSet
        Get
            Return _Detalle
        End Get
        Set(ByVal value As DataSet)
            _Detalle = value
        End Set
    End Property

    ''' <summary>
    ''' The property is spelled Precio_Coporativo while its field is _Precio_Corporativo. Callers
    ''' must use the property spelling.
    ''' </summary>
    Property Precio_Coporativo() As Boolean
        Get
            Return _Precio_Corporativo
        End Get
        Set(ByVal value As Boolean)
            _Precio_Corporativo = value
        End Set
    End Property

#End Region

#Region "Initialize"
    Public Sub Initialize()

        Emp_id = 0
        Suc_id = 0
        Precios_id = 0
        Articulo_Id = ""
        Descripcion = ""
        Usuario_Aplica = 0
        ' All three dates get the same CDate literal instead of staying at DateTime.MinValue,
        ' which is what an instance holds before Initialize. Code that tests for "no date" must
        ' compare against this literal after a reset.
        Fecha_Aplica = CDate("1900/01/01")
        Usuario_Anula = 0
        Fecha_Anula = CDate("1900/01/01")
        Usuario_Crea = 0
        Fecha_Crea = CDate("1900/01/01")
        Estado = ""
        ' Detalle is left as Nothing, so readers must check it before touching its tables.
        Detalle = Nothing
        Precio_Coporativo = False

    End Sub
#End Region

End Class
End Namespace
