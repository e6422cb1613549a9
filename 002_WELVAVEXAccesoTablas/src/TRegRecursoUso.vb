' Holds a use record with an Integer id, a name and a last update date behind plain properties.
' Initialize sets them to zero, empty text and the 1900 placeholder, which the empty constructor
' does not do.
Namespace WELVAVEX.AccesoTablas
    Public Class TRegRecursoUso

#Region "Declaraciones"
        ''' <summary>
        ''' Uso_id is an Integer, the same type as Uso_id_Actual in TRegRecurso and Uso_id in
        ''' TRegRecursoBitacora, so ids move between them without conversion.
        ''' </summary>
        Private _Uso_id As Integer
        Private _Nombre As String
        Private _Ult_Actualizacion As Date
#End Region

#Region "Propiedades"
        Public Property Uso_id() As Integer
            Get
                Return _Uso_id
            End Get
            Set(value As Integer)
                _Uso_id = value
            End Set
        End Property

        Public Property Nombre() As String
            Get
                Return _Nombre
            End Get
            Set(value As String)
                _Nombre = value
            End Set
        End Property
        Public Property Ult_Actualizacion() As Date
            Get
                Return _Ult_Actualizacion
            End Get
            Set(value As Date)
                _Ult_Actualizacion = value
            End Set
        End Property
#End Region
        Public Sub New()
        End Sub
        Public Sub Initialize()
            _Uso_id = 0
            _Nombre = ""
            _Ult_Actualizacion = New Date(1900, 1, 1)
        End Sub
    End Class
End Namespace
