' Plain lookup record of an Estado_Id with a name, description and update date. Unlike the other
' records in this namespace it carries no Emp_Id, so an instance is not tied to a company id.
' Initialize resets the fields to 0, empty strings and 1 January 1900.
Imports WELVAVEX.AccesoDatos

Namespace WELVAVEX.AccesoTablas

    Public Class TRegTallerEstado
        Public Property Estado_Id() As Integer
            Get
                Return _Estado_Id
            End Get
            Set(ByVal value As Integer)
                _Estado_Id = value
            End Set
        End Property
        Public Property Nombre() As String
            Get
                Return _Nombre
            End Get
            Set(ByVal value As String)
                _Nombre = value
            End Set
        End Property
        Public Property Descripcion() As String
            Get
                Return _Descripcion
            End Get
            Set(ByVal value As String)
                _Descripcion = value
            End Set
        End Property
        Public Property Fec_Actualizacion() As Date
            Get
                Return _Fec_Actualizacion
            End Get
            Set(ByVal value As Date)
                _Fec_Actualizacion = value
            End Set
        End Property

        Private _Estado_Id As Integer
        Private _Nombre As String
        Private _Descripcion As String
        Private _Fec_Actualizacion As Date

        Public Sub Initialize()
            _Estado_Id = 0
            _Nombre = ""
            _Descripcion = ""
            ' Before Initialize, a new instance reports Date.MinValue here and Nothing for both
            ' strings.
            _Fec_Actualizacion = CDate("1900/01/01")
        End Sub

    End Class

End Namespace
