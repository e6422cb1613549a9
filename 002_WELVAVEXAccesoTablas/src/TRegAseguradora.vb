' Holds one insurer record in memory. Each property's getter and setter read and write its private
' field directly, with no validation. The record covers the insurer's own data, an external
' interface (name, URL, user, password, publication value), copayment and discount flags, and the
' Doc_Id and Subdoc_Id values. Construction does not run Initialize, so until it is called the
' fields keep the language defaults: 0, False, Nothing for every String and DateTime.MinValue for
' the date. Callers that expect empty strings and the 1900-01-01 date must call Initialize after
' creating an instance.
Namespace WELVAVEX.AccesoTablas
Public Class TRegAseguradora
    Private _Id As Int32
    Private _Emp_Id As Int32
    Private _Nombre As String
    Private _Estado As Boolean
    Private _Usuario_Id As Int32
    Private _GrupoObs_Id As Int32
    Private _ImprimeTicket As Boolean
    Private _Fec_Actualizacion As DateTime
    ''' <summary>
    ''' A numeric value kept beside the other interface settings. Nothing here limits its range, and
    ''' Initialize sets it to 0.
    ''' </summary>
    Private _Aseguradora_Publicacion_Interfaz As Int32
    Private _Aseguradora_Nombre_Interfaz As String
    Private _Aseguradora_URL_Interfaz As String
    Private _Aseguradora_Usuario_Interfaz As String
    ''' <summary>
    ''' The setter stores the text exactly as given and the getter returns it unchanged, like the
    ''' interface user name above it.
    ''' </summary>
    Private _Aseguradora_Password_Interfaz As String
    Private _Aseguradora_Interfaz_Externa As Boolean
    Private _Copago_Desc_Financiero As Boolean
    Private _Digita_Poliza_No_Existe As Boolean
    Private _Formula_Copago As Int32
    Private _Acumula_Monedero As Boolean
    Private _Doc_Id As Int32
    Private _Subdoc_Id As Int32
    Private _SubDoc_Defecto As Boolean
    Private _Descuento_Articulo As Boolean
    Private _Descuento_Nota As Boolean
    Private _Imprime_Copago As Boolean

    Public Property Id() As Int32
        Get
            Return _Id
        End Get
        Set(ByVal Value As Int32)
            _Id = Value
        End Set
    End Property
    Public Property Emp_Id() As Int32
        Get
            Return _Emp_Id
        End Get
        Set(ByVal Value As Int32)
            _Emp_Id = Value
        End Set
    End Property
    Public Property Nombre() As String
        Get
            Return _Nombre
        End Get
        Set(ByVal Value As String)
            _Nombre = Value
        End Set
    End Property
    Public Property Estado() As Boolean
        Get
            Return _Estado
        End Get
        Set(ByVal Value As Boolean)
            _Estado = Value
        End Set
    End Property
    Public Property GrupoObs_Id() As Int32
        Get
            Return _GrupoObs_Id
        End Get
        Set(ByVal Value As Int32)
            _GrupoObs_Id = Value
        End Set
    End Property
    Public Property ImprimeTicket() As Boolean
        Get
            Return _ImprimeTicket
        End Get
        Set(ByVal Value As Boolean)
            _ImprimeTicket = Value
        End Set
    End Property
    Public Property Usuario_Id() As Int32
        Get
            Return _Usuario_Id
        End Get
        Set(ByVal Value As Int32)
            _Usuario_Id = Value
        End Set
    End Property

    Public Property Fec_Actualizacion() As DateTime
        Get
            Return _Fec_Actualizacion
        End Get
        Set(ByVal value As DateTime)
            _Fec_Actualizacion = value
        End Set
    End Property

    Public Property Aseguradora_Interfaz_Externa() As Boolean
        Get
            Return _Aseguradora_Interfaz_Externa
        End Get
        Set(ByVal value As Boolean)
            _Aseguradora_Interfaz_Externa = value
        End Set
    End Property

    Public Property Aseguradora_Nombre_Interfaz() As String
        Get
            Return _Aseguradora_Nombre_Interfaz
        End Get
        Set(ByVal value As String)
            _Aseguradora_Nombre_Interfaz = value
        End Set
    End Property

    Public Property Aseguradora_URL_Interfaz() As String
        Get
            Return _Aseguradora_URL_Interfaz
        End Get
        Set(ByVal value As String)
            _Aseguradora_URL_Interfaz = value
        End Set
    End Property

    Public Property Aseguradora_Usuario_Interfaz() As String
        Get
            Return _Aseguradora_Usuario_Interfaz
        End Get
        Set(ByVal value As String)
            _Aseguradora_Usuario_Interfaz = value
        End Set
    End Property

    Public Property Aseguradora_Password_Interfaz() As String
        Get
            Return _Aseguradora_Password_Interfaz
        End Get
        Set(ByVal value As String)
            _Aseguradora_Password_Interfaz = value
        End Set
    End Property

    Public Property Aseguradora_Publicacion_Interfaz() As Int32
        Get
            Return _Aseguradora_Publicacion_Interfaz
        End Get
        Set(ByVal value As Int32)
            _Aseguradora_Publicacion_Interfaz = value
        End Set
    End Property

    Public Property Copago_Desc_Financiero() As Boolean
        Get
            Return _Copago_Desc_Financiero
        End Get
        Set(ByVal value As Boolean)
            _Copago_Desc_Financiero = value
        End Set
    End Property

    Public Property Digita_Poliza_No_Existe() As Boolean
        Get
            Return _Digita_Poliza_No_Existe
        End Get
        Set(ByVal value As Boolean)
            _Digita_Poliza_No_Existe = value
        End Set
    End Property

    ''' <summary>
    ''' Integer and the backing field's Int32 are the same type in VB, so the value passes through
    ''' unchanged in both directions.
    ''' </summary>
    Public Property Formula_Copago() As Integer
        Get
            Return _Formula_Copago
        End Get
        Set(ByVal value As Integer)
            _Formula_Copago = value
        End Set
    End Property

    Public Property Acumula_Monedero() As Boolean
        Get
            Return _Acumula_Monedero
        End Get
        Set(ByVal value As Boolean)
            _Acumula_Monedero = value
        End Set
    End Property

    Public Property Doc_Id As Integer
        Get
            Return _Doc_Id
        End Get
        Set(ByVal value As Integer)
            _Doc_Id = value
        End Set
    End Property

    Public Property Subdoc_Id As Integer
        Get
            Return _Subdoc_Id
        End Get
        Set(ByVal value As Integer)
            _Subdoc_Id = value
        End Set
    End Property

    Public Property SubDoc_Defecto As Boolean
        Get
            Return _SubDoc_Defecto
        End Get
        Set(ByVal value As Boolean)
            _SubDoc_Defecto = value
        End Set
    End Property

    Public Property Descuento_Articulo As Boolean
        Get
            Return _Descuento_Articulo
        End Get
        Set(ByVal value As Boolean)
            _Descuento_Articulo = value
        End Set
    End Property

    Public Property Descuento_Nota As Boolean
        Get
            Return _Descuento_Nota
        End Get
        Set(ByVal value As Boolean)
            _Descuento_Nota = value
        End Set
    End Property

    Public Property Imprime_Copago As Boolean
        Get
            Return _Imprime_Copago
        End Get
        Set(ByVal value As Boolean)
            _Imprime_Copago = value
        End Set
    End Property

    ''' <summary>
    ''' Resets every field in place to a fixed default, so one instance can be reused for another
    ''' insurer. Several Boolean and DateTime fields are assigned numbers or text, which works
    ''' through VB's implicit conversions.
    ''' </summary>
    Public Sub Initialize()
        Me._Id = 0
        Me._Emp_Id = 0
        Me._Nombre = ""
        ' The Integer 1 converts to True, so a reset insurer starts active. Any nonzero number
        ' would also give True.
        Me._Estado = 1
        Me._Usuario_Id = 0
        Me._GrupoObs_Id = 0
        ' The value 1 converts to True, so ticket printing starts enabled after a reset.
        Me._ImprimeTicket = 1

        ' The value 0 converts to False. The later 0 assignments to SubDoc_Defecto,
        ' Descuento_Articulo, Descuento_Nota and Imprime_Copago work the same way and leave those
        ' flags False.
        Me._Aseguradora_Interfaz_Externa = 0
        Me._Aseguradora_Nombre_Interfaz = ""
        Me._Aseguradora_URL_Interfaz = ""
        Me._Aseguradora_Usuario_Interfaz = ""
        Me._Aseguradora_Password_Interfaz = ""
        Me._Aseguradora_Publicacion_Interfaz = 0
        ' The text is converted to a DateTime at run time, giving January 1, 1900. An instance
        ' that was never initialized holds DateTime.MinValue here instead.
        Me._Fec_Actualizacion = "1900/01/01"
        Me._Copago_Desc_Financiero = False
        Me._Digita_Poliza_No_Existe = False
        ' This is the only numeric field that does not reset to 0, so a reset record carries
        ' formula value 1.
        Me._Formula_Copago = 1
        Me._Acumula_Monedero = False
        Me._Doc_Id = 0
        Me._Subdoc_Id = 0
        Me._SubDoc_Defecto = 0
        Me._Descuento_Articulo = 0
        Me._Descuento_Nota = 0
        Me._Imprime_Copago = 0
    End Sub
 
End Class
End Namespace
