' Holds one TRegEspecificacion record: an Emp_Id and Espec_Id pair with a Nombre, two text fields
' Tipo and Tipo_Busqueda, an Orden and a last-update date. The properties store values unchecked,
' and Initialize resets the descriptive fields for reuse.
Namespace WELVAVEX.AccesoTablas
Public Class TRegEspecificacion

    ''' <summary>
    ''' Emp_Id is the only field that Initialize does not touch.
    ''' </summary>
    Private _Emp_Id As Integer
    Private _Espec_Id As Integer
    Private _Nombre As String
    Private _Tipo As String
    Private _Tipo_Busqueda As String
    Private _Orden As Integer
    Private _Fec_Actualizacion As Date

    Public Property Emp_Id() As Integer
        Get
            Return Me._Emp_Id
        End Get

        Set(ByVal value As Integer)
            Me._Emp_Id = value
        End Set
    End Property

    Public Property Espec_Id() As Integer
        Get
            Return Me._Espec_Id
        End Get

        Set(ByVal value As Integer)
            Me._Espec_Id = value
        End Set
    End Property

    Public Property Nombre() As String
        Get
            Return Me._Nombre
        End Get

        Set(ByVal value As String)
            Me._Nombre = value
        End Set
    End Property

    Public Property Tipo() As String
        Get
            Return Me._Tipo
        End Get

        Set(ByVal value As String)
            Me._Tipo = value
        End Set
    End Property

    Public Property Tipo_Busqueda() As String
        Get
            Return Me._Tipo_Busqueda
        End Get

        Set(ByVal value As String)
            Me._Tipo_Busqueda = value
        End Set
    End Property

    Public Property Orden() As Integer
        Get
            Return Me._Orden
        End Get

        Set(ByVal value As Integer)
            Me._Orden = value
        End Set
    End Property


    ''' <summary>
    ''' Unlike most setters in this namespace, this one omits ByVal. ByVal is still the default in
    ''' Visual Basic, so the behaviour is the same.
    ''' </summary>
    Public Property Fec_Actualizacion() As Date
        Get
            Return Me._Fec_Actualizacion
        End Get

        Set(value As Date)
            Me._Fec_Actualizacion = value
        End Set
    End Property

    ''' <summary>
    ''' Resets Espec_Id, the text fields, Orden and the date, but leaves Emp_Id as it was. If an
    ''' object reused for records with Emp_Id 3 is initialized, it keeps 3 until a caller assigns a
    ''' new value.
    ''' </summary>
    Public Sub Initialize()

        Me._Espec_Id = 0
        Me._Nombre = ""
        Me._Tipo = ""
        Me._Tipo_Busqueda = ""
        Me._Orden = 0
        ' The date text is converted implicitly to 1 January 1900, which needs Option Strict off.
        Me._Fec_Actualizacion = "1900/01/01"

    End Sub
End Class
End Namespace
