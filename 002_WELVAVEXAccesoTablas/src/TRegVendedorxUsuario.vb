' Holds one row assigning a salesperson to a user within a company, with the salesperson's name
' and an update date. Properties store their values unchanged. Initialize sets the ids to 0, the
' name to empty and the date to a fixed value.
Namespace WELVAVEX.AccesoTablas
''' <summary>
''' Salesperson assigned to a user within a company.
''' </summary>
Public Class TRegVendedorxUsuario
    Private _Usuario_Id As Integer
    Private _Emp_Id As Integer
    ''' <summary>
    ''' Int64, while Usuario_Id is Integer.
    ''' </summary>
    Private _Vendedor_Id As Int64
    ''' <summary>
    ''' Name as text. It is Nothing on a new instance and empty after Initialize.
    ''' </summary>
    Private _Vendedor_Nombre As String
    ''' <summary>
    ''' DateTime.MinValue (0001-01-01) on a new instance; 1900-01-01 00:00 after Initialize.
    ''' </summary>
    Private _Fec_Acualizacion As DateTime


    Public Property Usuario_Id() As Integer
        Get
            Return Me._Usuario_Id
        End Get
        Set(ByVal value As Integer)
            Me._Usuario_Id = value
        End Set
    End Property

    Public Property Emp_Id() As Integer
        Get
            Return Me._Emp_Id
        End Get
        Set(ByVal value As Integer)
            Me._Emp_Id = value
        End Set
    End Property

    Public Property Vendedor_Id() As Int64
        Get
            Return Me._Vendedor_Id
        End Get
        Set(ByVal value As Int64)
            Me._Vendedor_Id = value
        End Set
    End Property

    Public Property Vendedor_Nombre() As String
        Get
            Return Me._Vendedor_Nombre
        End Get
        Set(ByVal value As String)
            Me._Vendedor_Nombre = value
        End Set
    End Property

    Public Property Fec_Acualizacion() As DateTime
        Get
            Return Me._Fec_Acualizacion
        End Get
        Set(ByVal value As DateTime)
            Me._Fec_Acualizacion = value
        End Set
    End Property

    ''' <summary>
    ''' Resets the ids to 0, the name to empty and the date to 1900-01-01.
    ''' </summary>
    Public Sub Initialize()
        Me._Usuario_Id = 0
        Me._Emp_Id = 0
        ' The Integer 0 widens into the Int64 field, so no overflow can occur here.
        Me._Vendedor_Id = 0
        Me._Vendedor_Nombre = ""
        ' The text is converted to DateTime at run time, giving midnight on 1900-01-01.
        Me._Fec_Acualizacion = "1900/01/01"
    End Sub

End Class
End Namespace
