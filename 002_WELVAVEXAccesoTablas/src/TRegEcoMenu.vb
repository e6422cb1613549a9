' Holds one menu entry with an ID, a Nombre, an integer Tipo, two image strings and a single
' nested TRegEcoSubMenu, all exposed through pass-through properties.
Namespace WELVAVEX.AccesoTablas
Public Class TRegEcoMenu
	Private _ID As Integer
	Private _Nombre As String
	Private _Tipo As Integer
    Private _Imagen_Menu As String
    Private _Imagen_Header As String
    Private _SubMenu As TRegEcoSubMenu

    Public Property ID() As Integer
		Get
			Return _ID
		End Get
		Set(ByVal value As Integer)
			_ID = value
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

	''' <summary>
	''' Tipo is an unconstrained Integer. Any value is accepted, and it reads 0 after Initialize.
	''' </summary>
	Public Property Tipo() As Integer
		Get
			Return _Tipo
		End Get
		Set(ByVal value As Integer)
			_Tipo = value
        End Set
    End Property

    Public Property Imagen_Menu() As String
        Get
            Return _Imagen_Menu
        End Get
        Set(ByVal value As String)
            _Imagen_Menu = value
        End Set
    End Property

    Public Property Imagen_Header() As String
        Get
            Return _Imagen_Header
        End Get
        Set(ByVal value As String)
            _Imagen_Header = value
        End Set
    End Property

	Public Property SubMenu() As TRegEcoSubMenu
		Get
			Return _SubMenu
		End Get
		Set(ByVal value As TRegEcoSubMenu)
			_SubMenu = value
		End Set
    End Property

	''' <summary>
	''' Unlike the other fields, SubMenu receives a newly created TRegEcoSubMenu rather than a blank
	''' value, which replaces whatever SubMenu held before the call.
	''' </summary>
	Sub Initialize()
		_ID = 0
		_Nombre = ""
		_Tipo = 0
		_Imagen_Menu = ""
        _Imagen_Header = ""
		_SubMenu = New TRegEcoSubMenu
	End Sub
End Class
End Namespace
