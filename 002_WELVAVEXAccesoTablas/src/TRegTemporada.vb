' Holds one TRegTemporada record: Emp_Id, Temporada_Id, a Descripcion, Inicia and Finaliza, and a
' last-update date. The setters store values without checks, and Initialize clears every field.
Namespace WELVAVEX.AccesoTablas
Public Class TRegTemporada
    Private _Emp_Id As Integer
    Private _Temporada_Id As Integer
    Private _Descripcion As String
    ''' <summary>
    ''' Inicia and Finaliza are text, not Date. No parsing happens here, and nothing checks that
    ''' Inicia comes before Finaliza.
    ''' </summary>
    Private _Inicia As String
    Private _Finaliza As String
    Private _Fec_Actualizacion As Date
    Public Property Emp_Id() As Integer
        Get
            Return Me._Emp_Id
        End Get

        Set(ByVal value As Integer)
            Me._Emp_Id = value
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
    Public Property Descripcion() As String
        Get
            Return Me._Descripcion
        End Get

        Set(ByVal value As String)
            Me._Descripcion = value
        End Set
    End Property
    Public Property Inicia() As String
        Get
            Return Me._Inicia
        End Get

        Set(ByVal value As String)
            Me._Inicia = value
        End Set
    End Property
    Public Property Finaliza() As String
        Get
            Return Me._Finaliza
        End Get

        Set(ByVal value As String)
            Me._Finaliza = value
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
    ''' Resets all six fields. Text becomes empty rather than Nothing, and the date becomes 1
    ''' January 1900 through implicit conversion from text.
    ''' </summary>
    Public Sub Initialize()
        Me._Emp_Id = 0
        Me._Temporada_Id = 0
        Me._Descripcion = ""
        Me._Inicia = ""
        Me._Finaliza = ""
        Me._Fec_Actualizacion = "1900/01/01"
    End Sub
End Class
End Namespace
