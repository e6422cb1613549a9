' Holds a level-three entry keyed by company, Nivel1_id, Nivel2_id and Nivel3_id, with a name, an
' email, a notify flag and an update date. Properties are plain pass-throughs. Initialize is
' required after construction to replace Nothing strings and Date.MinValue with empty text and the
' 1900 placeholder.
Namespace WELVAVEX.AccesoTablas
    Public Class TRegRecursoNivel3
#Region "Declaraciones"
        Private _Emp_id As Integer
        Private _Nivel1_id As Integer
        Private _Nivel2_id As Integer
        ''' <summary>
        ''' Nivel3_id is a Long here while TRegRecurso and TRegConsultarRecurso declare it Integer,
        ''' so copying this value into them narrows and overflows above Integer.MaxValue.
        ''' </summary>
        Private _Nivel3_id As Long
        Private _Nombre As String
        ''' <summary>
        ''' Email is stored as given with no format check, and Notificar is a separate flag; nothing
        ''' here ties one to the other, such as requiring an address when the flag is on.
        ''' </summary>
        Private _Email As String
        Private _Notificar As Boolean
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

        Public Property Nivel2_id() As Integer
            Get
                Return _Nivel2_id
            End Get
            Set(value As Integer)
                _Nivel2_id = value
            End Set
        End Property

        Public Property Nivel3_id() As Long
            Get
                Return _Nivel3_id
            End Get
            Set(value As Long)
                _Nivel3_id = value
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
        Public Sub New()
        End Sub
        Public Sub Initialize()
            _Emp_id = 0
            _Nivel1_id = 0
            _Nivel2_id = 0
            _Nivel3_id = 0
            _Nombre = ""
            _Email = ""
            ' Notificar is reset to False together with the empty Email.
            _Notificar = False
            _Fec_Actualizacion = New Date(1900, 1, 1)
        End Sub
    End Class
End Namespace
