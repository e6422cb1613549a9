' Holds one TRegArticuloXTemporada record, which pairs an Articulo_Id with a Temporada_Id under an
' Emp_Id. It also keeps a last-update date, and every setter stores its value unchecked.
Namespace WELVAVEX.AccesoTablas
Public Class TRegArticuloXTemporada
    Private _Emp_Id As Integer
    Private _Articulo_Id As String
    Private _Temporada_Id As Integer
    Private _Fec_Actualizacion As Date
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
    Public Property Temporada_Id() As Integer
        Get
            Return Me._Temporada_Id
        End Get

        Set(ByVal value As Integer)
            Me._Temporada_Id = value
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
    ''' Clears both keys to zero and Articulo_Id to empty text. It sets the date to 1 January 1900
    ''' through an implicit conversion from text.
    ''' </summary>
    Public Sub Initialize()

        Me._Emp_Id = 0
        Me._Articulo_Id = ""
        Me._Temporada_Id = 0
        Me._Fec_Actualizacion = "1900/01/01"
    End Sub
End Class
End Namespace
