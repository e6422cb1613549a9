' Holds one record linking a custom specification name to an Emp_Id and Espec_Id pair, identified
' by Especif_Custom_Id and stamped with Fec_Actualizacion. Callers fill it through the properties
' or reset it with Initialize, and no property checks or converts its value.
Namespace WELVAVEX.AccesoTablas
''' <summary>
''' Ties a custom specification name to an Emp_Id and Espec_Id pair, with its own Especif_Custom_Id.
''' </summary>
Public Class TRegEspecificacionCustom

    Private _Emp_Id As Integer
    Private _Espec_Id As Integer
    Private _Especif_Custom_Id As Integer
    Private _Especif_Custom_Nombre As String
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
    Public Property Especif_Custom_Id() As Integer
        Get
            Return Me._Especif_Custom_Id
        End Get

        Set(ByVal value As Integer)
            Me._Especif_Custom_Id = value
        End Set
    End Property
    Public Property Especif_Custom_Nombre() As String
        Get
            Return Me._Especif_Custom_Nombre
        End Get

        Set(ByVal value As String)
            Me._Especif_Custom_Nombre = value
        End Set
    End Property
    Public Property Fec_Actualizacion() As Date
        Get
            Return Me._Fec_Actualizacion
        End Get

        Set(ByVal value As Date)
            Me._Fec_Actualizacion = value
        End Set
    End Property

    ''' <summary>
    ''' Puts every field back to its empty value so one instance can be reused between records; a
    ''' new instance holds Nothing for the name and Date.MinValue for the date until this runs.
    ''' </summary>
    Public Sub Initialize()

        Me._Emp_Id = 0
        Me._Espec_Id = 0
        Me._Especif_Custom_Id = 0
        Me._Especif_Custom_Nombre = ""
        ' The string converts implicitly to 1 January 1900, which stands for "no update date yet".
        Me._Fec_Actualizacion = "1900/01/01"
    End Sub
End Class
End Namespace
