' Holds one row that pairs an article with a promotion for a company, plus the date the row was
' last updated. The article id is text, while the company and promotion ids are Integer.
' Initialize clears the four fields to 0, empty text and 1900-01-01.
Namespace WELVAVEX.AccesoTablas
''' <summary>
''' Links an article to a promotion within a company.
''' </summary>
Public Class TRegPromoPatrocinadorArt
    Private _Emp_Id As Integer
    Private _Promocion_Id As Integer
    ''' <summary>
    ''' Text, so leading zeros are kept: "007" and "7" are stored as different values.
    ''' </summary>
    Private _Articulo_Id As String
    ''' <summary>
    ''' DateTime.MinValue on a new instance; 1900-01-01 after Initialize.
    ''' </summary>
    Private _Fecha_Actualizacion As DateTime

    Public Property Emp_Id() As Integer
        Get
            Return Me._Emp_Id
        End Get
        Set(ByVal value As Integer)
            Me._Emp_Id = value
        End Set
    End Property

    Public Property Promocion_Id() As Integer
        Get
            Return Me._Promocion_Id
        End Get
        Set(ByVal value As Integer)
            Me._Promocion_Id = value
        End Set
    End Property

    Public Property Articulo_Id() As String
        Get
            Return Me._Articulo_Id
        End Get
        Set(ByVal value As String)
            Me._Articulo_Id = value
        End Set
    End Property

    Public Property Fecha_Actualizacion() As DateTime
        Get
            Return Me._Fecha_Actualizacion
        End Get
        Set(ByVal value As DateTime)
            Me._Fecha_Actualizacion = value
        End Set
    End Property

    ''' <summary>
    ''' Resets the ids to 0, the article to empty and the date to 1900-01-01.
    ''' </summary>
    Public Sub Initialize()
        Me._Emp_Id = 0
        Me._Promocion_Id = 0
        Me._Articulo_Id = ""
        ' Run-time conversion of the text gives midnight on 1900-01-01.
        Me._Fecha_Actualizacion = "1900/01/01"
    End Sub
End Class
End Namespace
