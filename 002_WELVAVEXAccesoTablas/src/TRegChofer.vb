' Carries one driver row as plain properties over private fields, with no checks or computed
' values; Initialize sets every field back to 0, empty text or the reset date so one instance can
' serve for the next driver.
Namespace WELVAVEX.AccesoTablas
''' <summary>
''' One driver, tied to a branch through Suc_Id. Chofer_Identificacion is free text, and nothing
''' here checks its format or uniqueness.
''' </summary>
Public Class TRegChofer
    Private _Emp_Id As Integer
    Public Property Emp_Id() As Integer
        Get
            Return Me._Emp_Id
        End Get
        Set(ByVal value As Integer)
            Me._Emp_Id = value
        End Set
    End Property
    Private _Chofer_Id As Integer
    Public Property Chofer_Id() As Integer
        Get
            Return Me._Chofer_Id
        End Get
        Set(ByVal value As Integer)
            Me._Chofer_Id = value
        End Set
    End Property
    ''' <summary>
    ''' 0 after Initialize; nothing here confirms the value refers to an existing branch.
    ''' </summary>
    Private _Suc_Id As Integer
    Public Property Suc_Id() As Integer
        Get
            Return Me._Suc_Id
        End Get
        Set(ByVal value As Integer)
            Me._Suc_Id = value
        End Set
    End Property
    Private _Nombre As String
    Public Property Nombre() As String
        Get
            Return Me._Nombre
        End Get
        Set(ByVal value As String)
            Me._Nombre = value
        End Set
    End Property
    Private _Chofer_Identificacion As String
    Public Property Chofer_Identificacion() As String
        Get
            Return Me._Chofer_Identificacion
        End Get
        Set(ByVal value As String)
            Me._Chofer_Identificacion = value
        End Set
    End Property

    ''' <summary>
    ''' A new instance holds DateTime.MinValue until Initialize stores 1900-01-01, so code treating
    ''' the date as unset has to accept both.
    ''' </summary>
    Private _Fec_Actualizacion As DateTime
    Public Property Fec_Actualizacion() As DateTime
        Get
            Return Me._Fec_Actualizacion
        End Get
        Set(ByVal value As DateTime)
            Me._Fec_Actualizacion = value
        End Set
    End Property
    Public Sub Initialize()
        Me._Emp_Id = 0
        Me._Chofer_Id = 0
        Me._Suc_Id = 0
        ' Empty strings, not Nothing, so Nombre and Chofer_Identificacion can be used without a
        ' null check after a reset, though not on a new instance.
        Me._Nombre = ""
        Me._Chofer_Identificacion = ""
        ' Converted from the string at run time; 1900-01-01 is the reset update date.
        Me._Fec_Actualizacion = "1900/01/01"
    End Sub
End Class
End Namespace
