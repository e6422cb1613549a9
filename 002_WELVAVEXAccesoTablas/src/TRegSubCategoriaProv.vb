' Holds one supplier subcategory as five plain values, each behind a get/set property that stores
' and returns it unchanged. Initialize resets the ids to 0, the name to empty text and the update
' date to 1900-01-01. A new instance does not get these values until Initialize is called.
Namespace WELVAVEX.AccesoTablas
''' <summary>
''' Supplier subcategory record, with the same shape as TRegSubCategoriaArt minus the online-store
''' fields.
''' </summary>
Public Class TRegSubCategoriaProv
    Private _Emp_Id As Integer
    Private _Categoria_Id As Integer
    Private _SubCategoria_Id As Integer
    Private _Nombre As String
    Private _Fec_Actualizacion As Date

    Public Property Emp_Id As Integer
        Get
            Return _Emp_Id
        End Get
        Set(value As Integer)
            _Emp_Id = value
        End Set
    End Property

    Public Property Categoria_Id As Integer
        Get
            Return _Categoria_Id
        End Get
        Set(value As Integer)
            _Categoria_Id = value
        End Set
    End Property

    Public Property SubCategoria_Id As Integer
        Get
            Return _SubCategoria_Id
        End Get
        Set(value As Integer)
            _SubCategoria_Id = value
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

    ''' <summary>
    ''' Nothing here updates this date when other properties change, so callers set it themselves.
    ''' Before Initialize it reads Date.MinValue.
    ''' </summary>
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
        Me._Categoria_Id = 0
        Me._SubCategoria_Id = 0
        ' Empty text rather than Nothing, so a reset name can be measured or compared directly.
        Me._Nombre = ""
        ' The update date resets to 1900-01-01 through a run-time text conversion that needs
        ' Option Strict Off.
        Me._Fec_Actualizacion = "1900/01/01"
    End Sub
End Class
End Namespace
