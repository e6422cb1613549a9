' Holds one purchasing-centre row as plain properties, each backed by a private field with no
' validation. A caller creates the object, may call Initialize to put every field into a known
' empty state, then fills the properties.
Namespace WELVAVEX.AccesoTablas
Public Class TRegCentroCompra
    Private _Emp_ID As Integer
    Private _CC_ID As Integer
    Private _Nombre As String
    Private _Activo As Boolean
    Private _Fec_Actualizacion As Date
    Private _Suc_Destino_Excesos As Integer

    ''' <summary>
    ''' The constructor sets nothing, so until Initialize runs Nombre is Nothing rather than "" and
    ''' Fec_Actualizacion holds Date's default minimum value.
    ''' </summary>
    Public Sub New()
    End Sub

    Property Emp_ID As Integer
        Get
            Return _Emp_ID
        End Get
        Set(ByVal Value As Integer)
            _Emp_ID = Value
        End Set
    End Property

    Property CC_ID As Integer
        Get
            Return _CC_ID
        End Get
        Set(ByVal Value As Integer)
            _CC_ID = Value
        End Set
    End Property

    Property Nombre As String
        Get
            Return _Nombre
        End Get
        Set(ByVal Value As String)
            _Nombre = Value
        End Set
    End Property

    Property Activo As Boolean
        Get
            Return _Activo
        End Get
        Set(ByVal Value As Boolean)
            _Activo = Value
        End Set
    End Property

	Property Fec_Actualizacion As Date
		Get
			Return _Fec_Actualizacion
		End Get
		Set(ByVal Value As Date)
			_Fec_Actualizacion = Value
		End Set
	End Property

	Property Suc_Destino_Excesos As Integer
		Get
			Return _Suc_Destino_Excesos
		End Get
		Set(ByVal Value As Integer)
			_Suc_Destino_Excesos = Value
		End Set
	End Property


	Public Sub Initialize()
        _Emp_ID = 0
        _CC_ID = 0
        _Nombre = ""
        _Activo = False
        ' Assigning a string literal to a Date field relies on Visual Basic's implicit conversion,
        ' which compiles only with Option Strict Off; the result is 1 January 1900.
        _Fec_Actualizacion = "1900/01/01"
        _Suc_Destino_Excesos = 0
    End Sub

End Class
End Namespace
