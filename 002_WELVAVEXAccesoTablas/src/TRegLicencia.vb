' Holds one TRegLicencia record: a Licencia text, Empresa and Sucursal integers, and the matching
' name text for each. The properties store values unchecked, and Initialize clears all five
' fields.
Namespace WELVAVEX.AccesoTablas
Public Class TRegLicencia


    ''' <summary>
    ''' The Licencia text is stored exactly as assigned. This class does not check its format or
    ''' content.
    ''' </summary>
    Private _Licencia As String
    Private _Empresa As Integer
    Private _Empresa_Nombre As String
    Private _Sucursal As Integer
    Private _Sucursal_Nombre As String
    Public Property Licencia() As String
        Get
            Return Me._Licencia
        End Get

        Set(value As String)
            Me._Licencia = value
        End Set
    End Property
    Public Property Empresa() As Integer
        Get
            Return Me._Empresa
        End Get

        Set(value As Integer)
            Me._Empresa = value
        End Set
    End Property
    Public Property Empresa_Nombre() As String
        Get
            Return Me._Empresa_Nombre
        End Get

        Set(value As String)
            Me._Empresa_Nombre = value
        End Set
    End Property
    Public Property Sucursal() As Integer
        Get
            Return Me._Sucursal
        End Get

        Set(value As Integer)
            Me._Sucursal = value
        End Set
    End Property
    Public Property Sucursal_Nombre() As String
        Get
            Return Me._Sucursal_Nombre
        End Get

        Set(value As String)
            Me._Sucursal_Nombre = value
        End Set
    End Property
    ''' <summary>
    ''' Resets every field. Text becomes empty rather than Nothing, and both integers become zero.
    ''' </summary>
    Public Sub Initialize()
        Me._Licencia = ""
        Me._Empresa = 0
        Me._Empresa_Nombre = ""
        Me._Sucursal = 0
        Me._Sucursal_Nombre = ""

    End Sub

End Class
End Namespace
