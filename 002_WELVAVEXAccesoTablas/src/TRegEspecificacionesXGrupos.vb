' Holds one TRegEspecificacionesXGrupos record that joins a GrupoEsp_Id to an Espec_Id under an
' Emp_Id. It carries Espec_Nombre alongside the IDs, and all setters store values without checks.
Namespace WELVAVEX.AccesoTablas
Public Class TRegEspecificacionesXGrupos

    Private _Emp_Id As Integer
    Private _GrupoEsp_Id As Integer
    Private _Espec_Id As Integer
    ''' <summary>
    ''' Espec_Nombre is the only text field in the record, and Initialize does not reset it.
    ''' </summary>
    Private _Espec_Nombre As String
    Private _Fec_Actualizacion As Date

    Public Property Espec_Nombre() As String
        Get
            Return Me._Espec_Nombre
        End Get

        Set(ByVal value As String)
            Me._Espec_Nombre = value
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
    Public Property GrupoEsp_Id() As Integer
        Get
            Return Me._GrupoEsp_Id
        End Get

        Set(ByVal value As Integer)
            Me._GrupoEsp_Id = value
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

    Public Property Fec_Actualizacion() As Date
        Get
            Return Me._Fec_Actualizacion
        End Get

        Set(value As Date)
            Me._Fec_Actualizacion = value
        End Set
    End Property

    ''' <summary>
    ''' Zeroes the three IDs and sets the date to 1 January 1900. Espec_Nombre is untouched, so a
    ''' reused object keeps the previous name until it is assigned again, and a new object keeps
    ''' Nothing.
    ''' </summary>
    Public Sub Initialize()
        Me._Emp_Id = 0
        Me._GrupoEsp_Id = 0
        Me._Espec_Id = 0
        Me._Fec_Actualizacion = "1900/01/01"

    End Sub
End Class
End Namespace
