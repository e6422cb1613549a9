' Holds one location record. It has a text ID and name, four levels each given as an integer id
' plus a name, a reference, free-text notes and directions, a zone id, locality text and number, a
' color id and color name, and a side. Every property reads or writes its backing field directly
' with no checks. Nothing ties a level id to its level name, or Color_Id to Color_Nombre, so
' callers must fill both halves of each pair. Initialize is the only member that sets several
' fields at once.
Namespace WELVAVEX.AccesoTablas
Public Class TRegExpOrdenUbicacion
    ''' <summary>
    ''' Text rather than a number, so any id format, including leading zeros, is kept as given.
    ''' </summary>
    Private _ID As String
    Private _Nombre As String
    ''' <summary>
    ''' Nivel1 through Nivel4 each pair this integer id with the matching Nivel*_Nombre string
    ''' below. The two halves are stored independently, and no property checks that they agree.
    ''' </summary>
    Private _Nivel1_Id As Integer
    Private _Nivel2_Id As Integer
    Private _Nivel3_Id As Integer
    Private _Nivel4_Id As Integer
    Private _Nivel1_Nombre As String
    Private _Nivel2_Nombre As String
    Private _Nivel3_Nombre As String
    Private _Nivel4_Nombre As String
    Private _Referencia As String
    Private _Ubicacion_Observaciones As String
    Private _Ubicacion_Senas As String
    ''' <summary>
    ''' Zona_Id is numeric, while Localidad and NumLocalidad are both text, so a locality number
    ''' such as "007" keeps its leading zeros.
    ''' </summary>
    Private _Zona_Id As Integer
    Private _Localidad As String
    Private _NumLocalidad As String
    ''' <summary>
    ''' Color_Id and Color_Nombre have the same types as TRegColor's Color_Id and Nombre, so a
    ''' TRegColor can be copied in field by field.
    ''' </summary>
    Private _Color_Id As Integer
    Private _Color_Nombre As String
    ''' <summary>
    ''' Free text; no property restricts which values Lado may take.
    ''' </summary>
    Private _Lado As String

    Public Property ID As String
        Get
            Return Me._ID
        End Get
        Set(ByVal Value As String)
            Me._ID = Value
        End Set
    End Property

    Public Property Nombre As String
        Get
            Return Me._Nombre
        End Get

        Set(ByVal Value As String)
            Me._Nombre = Value
        End Set
    End Property

    Public Property Nivel1_Id As Integer
        Get
            Return Me._Nivel1_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Nivel1_Id = Value
        End Set
    End Property

    Public Property Nivel2_Id As Integer
        Get
            Return Me._Nivel2_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Nivel2_Id = Value
        End Set
    End Property

    Public Property Nivel3_Id As Integer
        Get
            Return Me._Nivel3_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Nivel3_Id = Value
        End Set
    End Property

    Public Property Nivel4_Id As Integer
        Get
            Return Me._Nivel4_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Nivel4_Id = Value
        End Set
    End Property

    Public Property Nivel1_Nombre() As String
        Get
            Return Me._Nivel1_Nombre
        End Get
        Set(ByVal Value As String)
            Me._Nivel1_Nombre = Value
        End Set
    End Property

    Public Property Nivel2_Nombre() As String
        Get
            Return Me._Nivel2_Nombre
        End Get
        Set(ByVal Value As String)
            Me._Nivel2_Nombre = Value
        End Set
    End Property

    Public Property Nivel3_Nombre() As String
        Get
            Return Me._Nivel3_Nombre
        End Get
        Set(ByVal Value As String)
            Me._Nivel3_Nombre = Value
        End Set
    End Property

    Public Property Nivel4_Nombre() As String
        Get
            Return Me._Nivel4_Nombre
        End Get
        Set(ByVal Value As String)
            Me._Nivel4_Nombre = Value
        End Set
    End Property

    Public Property Referencia As String
        Get
            Return Me._Referencia
        End Get

        Set(ByVal Value As String)
            Me._Referencia = Value
        End Set
    End Property

    Public Property Ubicacion_Observaciones As String
        Get
            Return Me._Ubicacion_Observaciones
        End Get
        Set(ByVal Value As String)
            Me._Ubicacion_Observaciones = Value
        End Set
    End Property

    Public Property Ubicacion_Senas As String
        Get
            Return Me._Ubicacion_Senas
        End Get
        Set(ByVal Value As String)
            Me._Ubicacion_Senas = Value
        End Set
    End Property

    Public Property Zona_Id As Integer
        Get
            Return Me._Zona_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Zona_Id = Value
        End Set
    End Property

    Public Property Localidad As String
        Get
            Return Me._Localidad
        End Get
        Set(ByVal Value As String)
            Me._Localidad = Value
        End Set
    End Property

    Public Property NumLocalidad As String
        Get
            Return Me._NumLocalidad
        End Get
        Set(ByVal Value As String)
            Me._NumLocalidad = Value
        End Set
    End Property

    Public Property Color_Id As Integer
        Get
            Return Me._Color_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Color_Id = Value
        End Set
    End Property

    Public Property Color_Nombre As String
        Get
            Return Me._Color_Nombre
        End Get
        Set(ByVal Value As String)
            Me._Color_Nombre = Value
        End Set
    End Property

    Public Property Lado As String
        Get
            Return Me._Lado
        End Get
        Set(ByVal Value As String)
            Me._Lado = Value
        End Set
    End Property

    ''' <summary>
    ''' Sets the numeric ids to 0 by assigning Nothing, the Integer default, and every text field to
    ''' String.Empty. After a reset, no string property returns Nothing; on a new instance before
    ''' this runs, all of them do.
    ''' </summary>
    Sub Initialize()
        Me._ID = String.Empty
        Me._Nombre = String.Empty
        Me._Nivel1_Id = Nothing
        Me._Nivel2_Id = Nothing
        Me._Nivel3_Id = Nothing
        Me._Nivel4_Id = Nothing
        Me._Nivel1_Nombre = String.Empty
        Me._Nivel2_Nombre = String.Empty
        Me._Nivel3_Nombre = String.Empty
        Me._Nivel4_Nombre = String.Empty
        Me._Referencia = String.Empty
        Me._Ubicacion_Observaciones = String.Empty
        Me._Ubicacion_Senas = String.Empty
        Me._Zona_Id = Nothing
        Me._Localidad = String.Empty
        Me._NumLocalidad = String.Empty
        Me._Color_Id = Nothing
        Me._Color_Nombre = String.Empty
        Me._Lado = String.Empty
    End Sub
End Class
End Namespace
