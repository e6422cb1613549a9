' Holds one TRegFormat_Ticket_Detalle record. Formato_Id and Formato_Parte are kept with a
' Formato_Linea number, a name, a code text, a Boolean Formato_Encabezado and five integer values:
' Largo, Inicio, Minimo, Final and Maximo. The setters store values without checks, and Initialize
' clears every field for reuse.
Namespace WELVAVEX.AccesoTablas
Public Class TRegFormat_Ticket_Detalle

    ''' <summary>
    ''' Formato_Id and Formato_Linea are plain integers with no uniqueness check. Two detail records
    ''' with the same pair can coexist in memory.
    ''' </summary>
    Private _Formato_Id As Integer
    Private _Formato_Parte As String
    Private _Formato_Linea As Integer
    Private _Formato_Nombre As String
    Private _Formato_Codigo As String
    ''' <summary>
    ''' None of these five integers is checked against another. For example, Formato_Minimo 10 with
    ''' Formato_Maximo 4, or Formato_Inicio past Formato_Final, is stored as given.
    ''' </summary>
    Private _Formato_Largo As Integer
    Private _Formato_Inicio As Integer
    Private _Formato_Minimo As Integer
    Private _Formato_Final As Integer
    Private _Formato_Maximo As Integer
    ''' <summary>
    ''' Defaults to False after Initialize because 0 converts implicitly to False.
    ''' </summary>
    Private _Formato_Encabezado As Boolean
    Public Property Formato_Parte() As String
        Get
            Return Me._Formato_Parte
        End Get

        Set(value As String)
            Me._Formato_Parte = value
        End Set
    End Property

    Public Property Formato_Id() As Integer
        Get
            Return Me._Formato_Id
        End Get

        Set(value As Integer)
            Me._Formato_Id = value
        End Set
    End Property

    Public Property Formato_Linea() As Integer
        Get
            Return Me._Formato_Linea
        End Get

        Set(value As Integer)
            Me._Formato_Linea = value
        End Set
    End Property

    Public Property Formato_Nombre() As String
        Get
            Return Me._Formato_Nombre
        End Get

        Set(value As String)
            Me._Formato_Nombre = value
        End Set
    End Property


    Public Property Formato_Codigo() As String
        Get
            Return Me._Formato_Codigo
        End Get

        Set(value As String)
            Me._Formato_Codigo = value
        End Set
    End Property

    Public Property Formato_Largo() As Integer
        Get
            Return Me._Formato_Largo
        End Get

        Set(value As Integer)
            Me._Formato_Largo = value
        End Set
    End Property

    Public Property Formato_Inicio() As Integer
        Get
            Return Me._Formato_Inicio
        End Get

        Set(value As Integer)
            Me._Formato_Inicio = value
        End Set
    End Property

    Public Property Formato_Minimo() As Integer
        Get
            Return Me._Formato_Minimo
        End Get

        Set(value As Integer)
            Me._Formato_Minimo = value
        End Set
    End Property

    Public Property Formato_Final() As Integer
        Get
            Return Me._Formato_Final
        End Get

        Set(value As Integer)
            Me._Formato_Final = value
        End Set
    End Property

    Public Property Formato_Maximo() As Integer
        Get
            Return Me._Formato_Maximo
        End Get

        Set(value As Integer)
            Me._Formato_Maximo = value
        End Set
    End Property

    Public Property Formato_Encabezado() As Boolean
        Get
            Return Me._Formato_Encabezado
        End Get

        Set(value As Boolean)
            Me._Formato_Encabezado = value
        End Set
    End Property

    ''' <summary>
    ''' Resets all eleven fields. Text becomes empty rather than Nothing, and numbers become zero.
    ''' </summary>
    Public Sub Initialize()
        Me._Formato_Id = 0
        Me._Formato_Parte = ""
        Me._Formato_Linea = 0
        Me._Formato_Nombre = ""
        Me._Formato_Codigo = ""
        Me._Formato_Largo = 0
        Me._Formato_Inicio = 0
        Me._Formato_Minimo = 0
        Me._Formato_Final = 0
        Me._Formato_Maximo = 0
        ' The integer 0 becomes False through implicit Boolean conversion.
        Me._Formato_Encabezado = 0


    End Sub
End Class
End Namespace
