' Holds a report description record with a Long report id, description text, image text, a title
' and an update date, each exposed by a plain property. The constructor sets nothing, so
' Initialize is needed to replace Nothing strings with empty ones and Date.MinValue with the fixed
' 1900 date.
Namespace WELVAVEX.AccesoTablas
    Public Class TRegDescripciones

#Region "Declaraciones"
        Private _Report_ID As Long
        Private _Desc As String
        Private _Imagen As String

        Private _Fec_Actualizacion As Date
        Private _Titulo As String
#End Region

#Region "Propiedades"
        Public Property Report_ID() As Long
            Get
                Return _Report_ID
            End Get
            Set(value As Long)
                _Report_ID = value
            End Set
        End Property

        Public Property Desc() As String
            Get
                Return _Desc
            End Get
            Set(value As String)
                _Desc = value
            End Set
        End Property

        Public Property Imagen() As String
            Get
                Return _Imagen
            End Get
            Set(value As String)
                _Imagen = value
            End Set
        End Property

        Public Property Fec_Actualizacion() As Date
            Get
                Return _Fec_Actualizacion
            End Get
            Set(value As Date)
                _Fec_Actualizacion = value
            End Set
        End Property
        Public Property Titulo() As String
            Get
                Return _Titulo
            End Get
            Set(value As String)
                _Titulo = value
            End Set
        End Property

#End Region
        Public Sub New()
        End Sub
        Public Sub Initialize()
            _Report_ID = 0
            _Desc = ""
            _Imagen = ""
            ' CDate parses this text at run time using the current culture's date rules, while
            ' other classes here build the same placeholder with New Date(1900, 1, 1), which does
            ' not depend on culture.
            _Fec_Actualizacion = CDate("1900/01/01")
            _Titulo = ""
        End Sub
    End Class
End Namespace
