' Represents a resource with its company, id, name, state and three hierarchy levels, plus brand,
' model, serial, a version flag with three version parts, an approval flag, administrator and
' current user ids, current use and two dates. All properties pass straight through to private
' fields without validation. The constructor is empty, so strings start as Nothing and both dates
' as Date.MinValue until Initialize runs. TRegConsultarRecurso carries many of the same facts but
' stores state, version flag, users and last update as text.
Namespace WELVAVEX.AccesoTablas
Public Class TRegRecurso

#Region "Declaraciones"
    Private _Emp_id As Integer
    Private _Recurso_id As Long
    Private _Nombre As String
    Private _Estado As Integer
    ''' <summary>
    ''' The three level ids are Integer here, while TRegRecursoNivel3 keeps Nivel3_id as a Long, so
    ''' values read from there narrow when assigned to Nivel3_id.
    ''' </summary>
    Private _Nivel1_id As Integer
    Private _Nivel2_id As Integer
    Private _Nivel3_id As Integer

    Private _Marca As String
    Private _Modelo As String
    Private _Serie As String
    ''' <summary>
    ''' Version_Aplica is a Boolean flag, and the three version parts are kept regardless of its
    ''' value, since no property here reads it.
    ''' </summary>
    Private _Version_Aplica As Boolean
    Private _Version_Major As Integer
    Private _Version_Minor As Integer
    Private _Version_Revision As Integer

    Private _Aprobacion As Boolean
    ''' <summary>
    ''' The administrator and the current user are held as Integer ids, whereas TRegConsultarRecurso
    ''' exposes them as text.
    ''' </summary>
    Private _Usuario_id_Administrador As Integer
    Private _Usuario_id_Actual As Integer

    ''' <summary>
    ''' Uso_id_Actual has the same Integer type as Uso_id in TRegRecursoUso and TRegRecursoBitacora.
    ''' </summary>
    Private _Uso_id_Actual As Integer
    Private _Fec_Ultimo_Uso As Date

    ''' <summary>
    ''' Ultima_Actualizacion is a Date here while TRegConsultarRecurso holds it as a String.
    ''' </summary>
    Private _Ultima_Actualizacion As Date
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
    Public Property Recurso_id() As Long
        Get
            Return _Recurso_id
        End Get
        Set(value As Long)
            _Recurso_id = value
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
    Public Property Estado() As Integer
        Get
            Return _Estado
        End Get
        Set(value As Integer)
            _Estado = value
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
    Public Property Nivel2_id() As Integer
        Get
            Return _Nivel2_id
        End Get
        Set(value As Integer)
            _Nivel2_id = value
        End Set
    End Property
    Public Property Nivel3_id() As Integer
        Get
            Return _Nivel3_id
        End Get
        Set(value As Integer)
            _Nivel3_id = value
        End Set
    End Property

    Public Property Marca() As String
        Get
            Return _Marca
        End Get
        Set(value As String)
            _Marca = value
        End Set
    End Property
    Public Property Modelo() As String
        Get
            Return _Modelo
        End Get
        Set(value As String)
            _Modelo = value
        End Set
    End Property
    Public Property Serie() As String
        Get
            Return _Serie
        End Get
        Set(value As String)
            _Serie = value
        End Set
    End Property
    Public Property Version_Aplica() As Boolean
        Get
            Return _Version_Aplica
        End Get
        Set(value As Boolean)
            _Version_Aplica = value
        End Set
    End Property
    Public Property Version_Major() As Integer
        Get
            Return _Version_Major
        End Get
        Set(value As Integer)
            _Version_Major = value
        End Set
    End Property
    Public Property Version_Minor() As Integer
        Get
            Return _Version_Minor
        End Get
        Set(value As Integer)
            _Version_Minor = value
        End Set
    End Property
    Public Property Version_Revision() As Integer
        Get
            Return _Version_Revision
        End Get
        Set(value As Integer)
            _Version_Revision = value
        End Set
    End Property

    Public Property Aprobacion() As Boolean
        Get
            Return _Aprobacion
        End Get
        Set(value As Boolean)
            _Aprobacion = value
        End Set
    End Property
    Public Property Usuario_id_Administrador() As Integer
        Get
            Return _Usuario_id_Administrador
        End Get
        Set(value As Integer)
            _Usuario_id_Administrador = value
        End Set
    End Property
    Public Property Usuario_id_Actual() As Integer
        Get
            Return _Usuario_id_Actual
        End Get
        Set(value As Integer)
            _Usuario_id_Actual = value
        End Set
    End Property
    Public Property Uso_id_Actual() As Integer
        Get
            Return _Uso_id_Actual
        End Get
        Set(value As Integer)
            _Uso_id_Actual = value
        End Set
    End Property
    Public Property Fec_Ultimo_Uso() As Date
        Get
            Return _Fec_Ultimo_Uso
        End Get
        Set(value As Date)
            _Fec_Ultimo_Uso = value
        End Set
    End Property

    Public Property Ultima_Actualizacion() As Date
        Get
            Return _Ultima_Actualizacion
        End Get
        Set(value As Date)
            _Ultima_Actualizacion = value
        End Set
    End Property
#End Region

    Public Sub New()
    End Sub

    Public Sub Initialize()
        _Emp_id = 0
            ' Assigning Nothing to the Long Recurso_id stores 0, the same as writing 0.
            _Recurso_id = Nothing
            _Nombre = ""
            _Estado = 0
            _Nivel1_id = 0
            _Nivel2_id = 0
            _Nivel3_id = 0
            _Marca = ""
            _Modelo = ""
            _Serie = ""
            ' After the reset, the flag is off and the version parts below give 0.0.0.
            _Version_Aplica = False
            _Version_Major = 0
            _Version_Minor = 0
            _Version_Revision = 0
            _Aprobacion = False
            _Usuario_id_Administrador = 0
            _Usuario_id_Actual = 0
            _Uso_id_Actual = 0
            ' Both dates get the fixed 1900 placeholder instead of Date.MinValue, so code that
            ' compares them against a sentinel must use the value that matches whether Initialize
            ' ran.
            _Fec_Ultimo_Uso = New Date(1900, 1, 1)
            _Ultima_Actualizacion = New Date(1900, 1, 1)
        End Sub


End Class
End Namespace
