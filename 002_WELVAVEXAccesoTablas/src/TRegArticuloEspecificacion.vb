' Holds one article specification row as private fields behind read-write properties, and no
' setter validates or changes its value. The three Integer ids and the text Articulo_Id sit beside
' ArtEspec_Valor, which carries the value itself as text. Initialize is the one method with logic
' and puts each field into a known default state. A new instance holds Nothing for both strings
' and 0001-01-01 for the date until Initialize runs.
Namespace WELVAVEX.AccesoTablas
''' <summary>
''' Specification value of an article for a company.
''' </summary>
Public Class TRegArticuloEspecificacion
    Private _Emp_Id As Integer
    Private _Articulo_Id As String
    Private _Espec_Id As Integer
    Private _Espec_Custom_Id As Integer
    Private _ArtEspec_Valor As String
    ''' <summary>
    ''' Int64 storage behind an Integer property. Initialize writes this field directly as 0, so the
    ''' property's narrowing conversion is not involved there.
    ''' </summary>
    Private _Consecutivo As Int64
    ''' <summary>
    ''' DateTime.MinValue (0001-01-01) on a new instance. After Initialize it is 1900-01-01.
    ''' </summary>
    Private _Fecha_Act_UC As DateTime

    Public Property Emp_Id() As Integer
        Get
            Return Me._Emp_Id
        End Get
        Set(ByVal value As Integer)
            Me._Emp_Id = value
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

    Public Property Espec_Id() As Integer
        Get
            Return Me._Espec_Id
        End Get
        Set(ByVal value As Integer)
            Me._Espec_Id = value
        End Set
    End Property

    Public Property Espec_Custom_Id() As Integer
        Get
            Return Me._Espec_Custom_Id
        End Get
        Set(ByVal value As Integer)
            Me._Espec_Custom_Id = value
        End Set
    End Property

    Public Property ArtEspec_Valor() As String
        Get
            Return Me._ArtEspec_Valor
        End Get
        Set(ByVal value As String)
            Me._ArtEspec_Valor = value
        End Set
    End Property

    ''' <summary>
    ''' Integer property over an Int64 field: reads narrow the value, and one above 2,147,483,647
    ''' raises an OverflowException.
    ''' </summary>
    Public Property Consecutivo() As Integer
        Get
            Return Me._Consecutivo
        End Get
        Set(ByVal value As Integer)
            Me._Consecutivo = value
        End Set
    End Property

    Public Property Fecha_Act_UC() As DateTime
        Get
            Return Me._Fecha_Act_UC
        End Get
        Set(ByVal value As DateTime)
            Me._Fecha_Act_UC = value
        End Set
    End Property

    Public Sub Initialize()
        Me._Emp_Id = 0
        Me._Articulo_Id = ""
        Me._Espec_Id = 0
        Me._Espec_Custom_Id = 0
        ' ArtEspec_Valor is a String, so assigning 0 stores the text "0", not an empty string.
        Me._ArtEspec_Valor = 0
        ' The text is converted to DateTime at run time, giving 1900-01-01 00:00 as the reset
        ' value.
        Me._Fecha_Act_UC = "1900/01/01"
        ' Reset through the field rather than the property, so no conversion through Integer takes
        ' place.
        Me._Consecutivo = 0
    End Sub
End Class
End Namespace
