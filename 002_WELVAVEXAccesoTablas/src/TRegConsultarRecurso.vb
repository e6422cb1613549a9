' Carries a resource as presented for lookup. Ids and hierarchy levels are numbers, but state,
' administrator, current user, current use and current log are text, alongside brand, model,
' serial, version parts and an approval flag. Every property passes straight to its backing field
' with no checks. The empty constructor leaves strings as Nothing and numbers at zero, so
' Initialize is the step that puts the text fields into a known state. Compared with TRegRecurso,
' Estado, Version_Aplica and Ultima_Actualizacion are strings here instead of Integer, Boolean and
' Date, and the user fields are text instead of Integer ids.
Namespace WELVAVEX.AccesoTablas
    Public Class TRegConsultarRecurso

#Region "Declaraciones"
        Private _Emp_id As Integer
        ''' <summary>
        ''' Recurso_id is a Long, matching TRegRecurso, so values copied between the two need no
        ''' narrowing.
        ''' </summary>
        Private _Recurso_id As Long
        ''' <summary>
        ''' Estado is text here, so assigning the Integer Estado of TRegRecurso needs a conversion
        ''' such as CStr, which yields the digits of the number.
        ''' </summary>
        Private _Estado As String
        Private _Nivel1_id As Integer
        Private _Nivel2_id As Integer
        Private _Nivel3_id As Integer
        Private _Administrador As String
        Private _Usuario_Actual As String
        Private _Uso_Actual As String
        Private _Bitacora_Actual As String

        Private _Marca As String
        Private _Modelo As String
        Private _Serie As String
        ''' <summary>
        ''' Version_Aplica is a String here although TRegRecurso keeps it as Boolean, and a Boolean
        ''' passed through CStr becomes the text True or False.
        ''' </summary>
        Private _Version_Aplica As String
        Private _Version_Major As Integer
        Private _Version_Minor As Integer
        Private _Version_Revision As Integer
        ''' <summary>
        ''' Ultima_Actualizacion is text here while TRegRecurso stores a Date, so any date placed in
        ''' it carries whatever format the converting code used.
        ''' </summary>
        Private _Ultima_Actualizacion As String

        ''' <summary>
        ''' Declared with Dim, which at class level means Private, so it can only be reached through
        ''' the Requiere_Aprobacion property, like the fields above.
        ''' </summary>
        Dim _Requiere_Aprobacion As Boolean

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

        Public Property Estado() As String
            Get
                Return _Estado
            End Get
            Set(value As String)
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
        Public Property Administrador() As String
            Get
                Return _Administrador
            End Get
            Set(value As String)
                _Administrador = value
            End Set
        End Property
        Public Property Usuario_Actual() As String
            Get
                Return _Usuario_Actual
            End Get
            Set(value As String)
                _Usuario_Actual = value
            End Set
        End Property
        Public Property Uso_Actual() As String
            Get
                Return _Uso_Actual
            End Get
            Set(value As String)
                _Uso_Actual = value
            End Set
        End Property
        Public Property Bitacora_Actual() As String
            Get
                Return _Bitacora_Actual
            End Get
            Set(value As String)
                _Bitacora_Actual = value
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
        Public Property Version_Aplica() As String
            Get
                Return _Version_Aplica
            End Get
            Set(value As String)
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
        Public Property Ultima_Actualizacion() As String
            Get
                Return _Ultima_Actualizacion
            End Get
            Set(value As String)
                _Ultima_Actualizacion = value
            End Set
        End Property

        Public Property Requiere_Aprobacion() As Boolean
            Get
                Return _Requiere_Aprobacion
            End Get
            Set(value As Boolean)
                _Requiere_Aprobacion = value
            End Set
        End Property


#End Region

        Public Sub New()
        End Sub

        Public Sub Initialize()
            _Emp_id = 0
            ' Assigning Nothing to a Long stores 0, so this gives the same result as the zero
            ' assignments beside it.
            _Recurso_id = Nothing
            _Estado = ""
            _Nivel1_id = 0
            _Nivel2_id = 0
            _Nivel3_id = 0
            _Administrador = ""
            _Usuario_Actual = ""
            _Uso_Actual = ""
            _Bitacora_Actual = ""
            _Marca = ""
            _Modelo = ""
            _Serie = ""
            ' CStr(False) produces the text False, so after Initialize this field is not empty,
            ' unlike the other string fields reset here.
            _Version_Aplica = CStr(False)
            _Version_Major = 0
            _Version_Minor = 0
            _Version_Revision = 0
            _Ultima_Actualizacion = ""
            ' None of these assignments reads another field, so their order has no effect on the
            ' result.
            _Requiere_Aprobacion = False

        End Sub


    End Class
End Namespace
