' Carries one e-mail setting row with a numeric type, three text columns and an update date, with
' no logic beyond get/set properties and a reset routine. The date property's public name differs
' from its backing field's name, which matters for any code that maps or binds by property name.
Namespace WELVAVEX.AccesoTablas
Public Class TRegEsquemaEmailUso
#Region "Variables"
    Private _Email_Tipo As Integer
    Private _Email_Clasificacion As String
    Private _Email_Nombre As String
    Private _Email_Uso As String
    Private _Email_Fec_Actualizacion As Date
#End Region
#Region "Propiedades"
    Public Property Email_Tipo() As Integer
        Get
            Return _Email_Tipo
        End Get
        Set(ByVal Value As Integer)
            _Email_Tipo = Value
        End Set
    End Property
    Public Property Email_Clasificacion() As String
        Get
            Return _Email_Clasificacion
        End Get
        Set(ByVal Value As String)
            _Email_Clasificacion = Value
        End Set
    End Property
    Public Property Email_Nombre() As String
        Get
            Return _Email_Nombre
        End Get
        Set(ByVal Value As String)
            _Email_Nombre = Value
        End Set
    End Property
    Public Property Email_Uso() As String
        Get
            Return _Email_Uso
        End Get
        Set(ByVal Value As String)
            _Email_Uso = Value
        End Set
    End Property
    ''' <summary>
    ''' The property is exposed as Email_Fecha_Actualizacion while its field is
    ''' _Email_Fec_Actualizacion, so name-based mapping must use the property spelling.
    ''' </summary>
    Public Property Email_Fecha_Actualizacion() As Date
        Get
            Return _Email_Fec_Actualizacion
        End Get
        Set(ByVal Value As Date)
            _Email_Fec_Actualizacion = Value
        End Set
    End Property
#End Region

#Region "Inicializar"
    Public Sub Initialize()
        _Email_Tipo = 0
        _Email_Clasificacion = ""
        _Email_Nombre = ""
        _Email_Uso = ""
        ' Visual Basic converts the string literal to a Date implicitly, which compiles only with
        ' Option Strict Off. The year-first form gives the first of January 1900, a fixed starting
        ' value rather than the current time.
        _Email_Fec_Actualizacion = "1900-01-01"

    End Sub
#End Region

End Class
End Namespace
