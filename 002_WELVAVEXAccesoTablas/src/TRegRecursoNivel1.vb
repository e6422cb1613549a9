' Holds one first-level grouping record as mutable fields behind pass-through properties, with no
' validation or change tracking. A caller either keeps the type defaults left by New or calls
' Initialize to get empty strings and a fixed 1900 date, then fills the properties.
Namespace WELVAVEX.AccesoTablas
    ''' <summary>
    ''' First level of the grouping, with a contact Email and a Notificar flag; Email is not checked
    ''' here.
    ''' </summary>
    Public Class TRegRecursoNivel1
#Region "Declaraciones"
        Private _Emp_id As Integer
        Private _Nivel1_id As Integer
        Private _Nombre As String
        Private _Email As String
        Private _Notificar As Boolean
        ''' <summary>
        ''' New leaves this at 1 Jan 0001 and Initialize sets it to 1 Jan 1900, so code testing for
        ''' an unset date must allow for both values.
        ''' </summary>
        Private _Fec_Actualizacion As Date
#End Region

#Region "Propiedades"
        Public Property Emp_id() As Integer
            Get
                Return _Emp_id
            End Get
            Set(value As Integer)
                _Emp_id = value
            End Set
        End Property
        Public Property Nivel1_id() As Integer
            Get
                Return _Nivel1_id
            End Get
            Set(value As Integer)
                _Nivel1_id = value
            End Set
        End Property

        Public Property Nombre() As String
            Get
                Return _Nombre
            End Get
            Set(value As String)
                _Nombre = value
            End Set
        End Property
        Public Property Email() As String
            Get
                Return _Email
            End Get
            Set(value As String)
                _Email = value
            End Set
        End Property
        ''' <summary>
        ''' Defaults to False after New and after Initialize. Nothing here links it to Email, so it
        ''' can be True while Email is empty or Nothing.
        ''' </summary>
        Public Property Notificar() As Boolean
            Get
                Return _Notificar
            End Get
            Set(value As Boolean)
                _Notificar = value
            End Set
        End Property


        Public Property Fec_Actualizacion() As Date
            Get
                Return _Fec_Actualizacion
            End Get
            Set(value As Date)
                _Fec_Actualizacion = value
            End Set
        End Property
#End Region
        ''' <summary>
        ''' Sets nothing itself, so every field keeps its type default until a property or
        ''' Initialize assigns it.
        ''' </summary>
        Public Sub New()
        End Sub
        ''' <summary>
        ''' Resets strings to empty and Fec_Actualizacion to 1 Jan 1900; after New alone the strings
        ''' are Nothing.
        ''' </summary>
        Public Sub Initialize()
            _Emp_id = 0
            _Nivel1_id = 0
            _Nombre = ""
            _Email = ""
            _Notificar = False
            _Fec_Actualizacion = New Date(1900, 1, 1)
        End Sub
    End Class
End Namespace
