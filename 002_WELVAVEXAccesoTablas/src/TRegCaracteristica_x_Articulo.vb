' Holds one row that links an item, by its text identifier, to a characteristic group, subgroup
' and detail, together with the company and user numbers. Every property is a pass-through.
' Initialize clears all six fields for reuse.
Namespace WELVAVEX.AccesoTablas
Public Class TRegCaracteristica_x_Articulo

    '*************************************************************************************************
    '*** DATOS GENERADOS PARA LA TABLA: GLBC040 ( Caracteristicas de los articulos )   ***
    '*************************************************************************************************

    Private _Emp_Id As Integer
    Public Property Emp_Id() As Integer
        Get
            Return Me._Emp_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Emp_Id = Value
        End Set
    End Property

    ''' <summary>
    ''' Articulo_Id is text, so item codes with leading zeros or letters are stored and compared as
    ''' strings.
    ''' </summary>
    Private _Articulo_Id As String
    Public Property Articulo_Id() As String
        Get
            Return Me._Articulo_Id
        End Get
        Set(ByVal Value As String)
            Me._Articulo_Id = Value
        End Set
    End Property

    ''' <summary>
    ''' CaracterGrupo_Id, CaracterSubGrupo_Id and CaracterSubGrupoDet_Id are set independently.
    ''' Nothing here checks that the detail belongs to the subgroup or the subgroup to the group.
    ''' </summary>
    Private _CaracterGrupo_Id As Integer
    Public Property CaracterGrupo_Id() As Integer
        Get
            Return Me._CaracterGrupo_Id
        End Get
        Set(ByVal Value As Integer)
            Me._CaracterGrupo_Id = Value
        End Set
    End Property

    Private _CaracterSubGrupo_Id As Integer
    Public Property CaracterSubGrupo_Id() As Integer
        Get
            Return Me._CaracterSubGrupo_Id
        End Get
        Set(ByVal Value As Integer)
            Me._CaracterSubGrupo_Id = Value
        End Set
    End Property

    Private _CaracterSubGrupoDet_Id As Integer
    Public Property CaracterSubGrupoDet_Id() As Integer
        Get
            Return Me._CaracterSubGrupoDet_Id
        End Get
        Set(ByVal Value As Integer)
            Me._CaracterSubGrupoDet_Id = Value
        End Set
    End Property

    Private _Usuario_Id As Integer
    Public Property Usuario_Id() As Integer
        Get
            Return Me._Usuario_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Usuario_Id = Value
        End Set
    End Property

    ''' <summary>
    ''' After this runs, all three characteristic ids read 0 and Articulo_Id is an empty string, not
    ''' Nothing.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _Articulo_Id = ""
        _CaracterGrupo_Id = 0
        _CaracterSubGrupo_Id = 0
        _CaracterSubGrupoDet_Id = 0
        _Usuario_Id = 0

    End Sub

End Class
End Namespace
