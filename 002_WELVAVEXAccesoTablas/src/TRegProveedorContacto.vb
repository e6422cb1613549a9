' Keeps one supplier contact entry: three integer identifiers, descriptive and communication text
' fields, and an update stamp. Properties pass values to and from their fields unchanged.
' Initialize zeros every identifier, sets every text field to an empty string and sets the stamp
' to 1900-01-01, so no string property returns Nothing after it runs.
Namespace WELVAVEX.AccesoTablas
Public Class TRegProveedorContacto
    Private _Emp_Id As Integer
    Private _Prov_Id As Integer
    Private _Contacto_Id As Integer
    Private _Nombre As String
    Private _Puesto As String
    Private _Email As String
    ''' <summary>
    ''' Phone-style values are kept as text, so leading zeros, spaces, dashes and plus signs survive
    ''' exactly as entered; no format is checked.
    ''' </summary>
    Private _Celular As String
    Private _Fax As String
    Private _Telefono As String
    ''' <summary>
    ''' The extension is held apart from Telefono, and this class never combines the two into one
    ''' number.
    ''' </summary>
    Private _Ext As String
    Private _Fec_Actualizacion As Date

    Public Property Emp_Id As Integer
        Get
            Return _Emp_Id
        End Get
        Set(value As Integer)
            _Emp_Id = value
        End Set
    End Property

    Public Property Prov_Id As Integer
        Get
            Return _Prov_Id
        End Get
        Set(value As Integer)
            _Prov_Id = value
        End Set
    End Property

    Public Property Contacto_Id As Integer
        Get
            Return _Contacto_Id
        End Get
        Set(value As Integer)
            _Contacto_Id = value
        End Set
    End Property

    Public Property Nombre As String
        Get
            Return _Nombre
        End Get
        Set(value As String)
            _Nombre = value
        End Set
    End Property

    Public Property Puesto As String
        Get
            Return _Puesto
        End Get
        Set(value As String)
            _Puesto = value
        End Set
    End Property

    Public Property Email As String
        Get
            Return _Email
        End Get
        Set(value As String)
            _Email = value
        End Set
    End Property

    Public Property Celular As String
        Get
            Return _Celular
        End Get
        Set(value As String)
            _Celular = value
        End Set
    End Property

    Public Property Fax As String
        Get
            Return _Fax
        End Get
        Set(value As String)
            _Fax = value
        End Set
    End Property

    Public Property Telefono As String
        Get
            Return _Telefono
        End Get
        Set(value As String)
            _Telefono = value
        End Set
    End Property

    Public Property Ext As String
        Get
            Return _Ext
        End Get
        Set(value As String)
            _Ext = value
        End Set
    End Property

    Public Property Fec_Actualizacion As Date
        Get
            Return _Fec_Actualizacion
        End Get
        Set(value As Date)
            _Fec_Actualizacion = value
        End Set
    End Property

    Public Sub Initialize()
        Me._Emp_Id = 0
        Me._Prov_Id = 0
        Me._Contacto_Id = 0
        Me._Nombre = ""
        Me._Puesto = ""
        Me._Email = ""
        Me._Celular = ""
        Me._Fax = ""
        Me._Telefono = ""
        Me._Ext = ""
        ' Implicit String-to-Date conversion, which needs Option Strict Off. The result differs
        ' from the #1/1/0001# default, so a reset record can be told apart from one never
        ' initialized by this field.
        Me._Fec_Actualizacion = "1900/01/01"
    End Sub
End Class
End Namespace
