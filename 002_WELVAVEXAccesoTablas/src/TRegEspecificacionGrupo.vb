' Holds one specification group record for an Emp_Id, keyed by GrupoEsp_Id with a Nombre and an
' update date. The properties store values unchanged, and Initialize returns the record to its
' blank state.
Namespace WELVAVEX.AccesoTablas
''' <summary>
''' A named group of specifications for one Emp_Id. It shares GrupoEsp_Id with
''' TRegEspecificacionesXGrupos.
''' </summary>
Public Class TRegEspecificacionGrupo

    Private _Emp_Id As Integer
    Private _GrupoEsp_Id As Integer
    Private _Nombre As String
    ''' <summary>
    ''' Holds Date.MinValue, not 1900, until Initialize runs.
    ''' </summary>
    Private _Fec_Actualizacion As Date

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
    Public Property Nombre() As String
        Get
            Return Me._Nombre
        End Get

        Set(ByVal value As String)
            Me._Nombre = value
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
    ''' Resets to 0, "" and the 1 January 1900 date.
    ''' </summary>
    Public Sub Initialize()
        Me._Emp_Id = 0
        Me._GrupoEsp_Id = 0
        Me._Nombre = ""
        ' Assigning a string here relies on implicit String-to-Date conversion, so this line
        ' compiles only with Option Strict Off.
        Me._Fec_Actualizacion = "1900/01/01"

    End Sub
End Class
End Namespace
