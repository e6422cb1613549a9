' Holds one record with company and branch ids, a 64-bit Dist_id, Estado and Comentario text, a
' Porcentaje, Politica and tipo codes, Boleta_id and Bodega_id, create and apply users and dates,
' two DataSets, a Prov_Distribuye flag, a Fecha_PreDistribucion date and a Clase string. Each
' value is a Private field reached through a read/write property. Bodega_id is the only one whose
' property type differs from its field type. Initialize resets everything to 0, "", False, Nothing
' or a CDate placeholder, and the caller fills the record from there.
Imports WELVAVEX.AccesoDatos

Namespace WELVAVEX.AccesoTablas
Public Class TRegDistribucion

#Region " Variables Privadas "

	Private _Emp_id As Int32
    Private _Suc_id As Int32
	Private _Dist_id As Int64
	Private _Estado As String
	Private _Comentario As String
    ''' <summary>
    ''' Porcentaje is stored exactly as given. Nothing here fixes whether 15 or 0.15 means fifteen
    ''' percent, so callers must agree on the scale.
    ''' </summary>
    Private _Porcentaje As Double
    Private _Politica As Int32
    Private _tipo As Int32
	Private _Boleta_id As Int64
	Private _Bodega_id As Int64
	Private _Fecha_Crea As DateTime
	Private _Fecha_Aplica As DateTime
	Private _Usuario_Crea As Int64
	Private _Usuario_Aplica As Int64
	''' <summary>
	''' DsArtDetalle and DsPedDetalle hold caller-supplied DataSets by reference, so their tables
	''' are shared with the caller. Both are Nothing after Initialize.
	''' </summary>
	Private _DsArtDetalle As DataSet
	Private _DsPedDetalle As DataSet
    Private _Prov_Distribuye As Boolean
    Private _Fecha_PreDistribucion As DateTime
    Private _Clase As String

#End Region

#Region " Propiedades "

    Property Emp_id() As Int32
        Get
            Return _Emp_id
        End Get
        Set(ByVal value As Int32)
            _Emp_id = value
        End Set
    End Property

    Property Suc_id() As Int32
        Get
            Return _Suc_id
        End Get
        Set(ByVal value As Int32)
            _Suc_id = value
        End Set
    End Property

	Property Dist_id() As Int64
		Get
			Return _Dist_id
		End Get
		Set(ByVal value As Int64)
			_Dist_id = value
		End Set
	End Property

	Property Estado() As String
		Get
			Return _Estado
		End Get
		Set(ByVal value As String)
			_Estado = value
		End Set
	End Property

	Property Comentario() As String
		Get
			Return _Comentario
		End Get
		Set(ByVal value As String)
			_Comentario = value
		End Set
	End Property

	Property Porcentaje() As Double
		Get
			Return _Porcentaje
		End Get
		Set(ByVal value As Double)
			_Porcentaje = value
		End Set
	End Property

    Property Politica() As Int32
        Get
            Return _Politica
        End Get
        Set(ByVal value As Int32)
            _Politica = value
        End Set
    End Property

    Property tipo() As Int32
        Get
            Return _tipo
        End Get
        Set(ByVal value As Int32)
            _tipo = value
        End Set
    End Property

    Property Boleta_id() As Int64
        Get
            Return _Boleta_id
        End Get
        Set(ByVal value As Int64)
            _Boleta_id = value
        End Set
    End Property

    ''' <summary>
    ''' The getter narrows the Int64 field with CInt, and the setter widens an Int32 into it.
    ''' Because only this setter writes the field, values stay within Int32 range and round-trip
    ''' unchanged: for example, 42 goes in, 42L is stored and 42 comes out.
    ''' </summary>
    Property Bodega_id() As Int32
        Get
            Return CInt(_Bodega_id)
        End Get
        Set(ByVal value As Int32)
            _Bodega_id = value
        End Set
    End Property

    Property Fecha_Crea() As DateTime
        Get
            Return _Fecha_Crea
        End Get
        Set(ByVal value As DateTime)
            _Fecha_Crea = value
        End Set
    End Property

    Property Fecha_Aplica() As DateTime
        Get
            Return _Fecha_Aplica
        End Get
        Set(ByVal value As DateTime)
            _Fecha_Aplica = value
        End Set
    End Property

    Property Usuario_Crea() As Int64
        Get
            Return _Usuario_Crea
        End Get
        Set(ByVal value As Int64)
            _Usuario_Crea = value
        End Set
    End Property

    Property Usuario_Aplica() As Int64
        Get
            Return _Usuario_Aplica
        End Get
        Set(ByVal value As Int64)
            _Usuario_Aplica = value
        End Set
    End Property


    Property DsPedDetalle() As DataSet
        Get
            Return _DsPedDetalle
        End Get
        Set(ByVal value As DataSet)
            _DsPedDetalle = value
        End Set
    End Property

    Property DsArtDetalle() As DataSet
        Get
            Return _DsArtDetalle
        End Get
        Set(ByVal value As DataSet)
            _DsArtDetalle = value
        End Set
    End Property


    Property Prov_Distribuye() As Boolean
        Get
            Return _Prov_Distribuye
        End Get
        Set(ByVal value As Boolean)
            _Prov_Distribuye = value
        End Set
    End Property

    Property Fecha_PreDistribucion() As DateTime
        Get
            Return _Fecha_PreDistribucion
        End Get
        Set(ByVal value As DateTime)
            _Fecha_PreDistribucion = value
        End Set
    End Property

    Property Clase() As String
        Get
            Return _Clase
        End Get
        Set(ByVal value As String)
            _Clase = value
        End Set
    End Property


#End Region

#Region "Initialize"
    Public Sub Initialize()

        Emp_id = 0
        Suc_id = 0
		Dist_id = 0
		Estado = ""
		Comentario = ""
		Porcentaje = 0
        Politica = 0
        tipo = 0
		' Bodega_id is reset through its Int32 setter, so the Int64 field ends at 0L.
		Bodega_id = 0
		Boleta_id = 0
		Fecha_Crea = CDate("1900/01/01")
		Fecha_Aplica = CDate("1900/01/01")
		Usuario_Crea = 0
		Usuario_Aplica = 0
		' Setting the DataSets to Nothing only drops the references held here. The caller's tables
		' are not cleared or disposed.
		DsPedDetalle = Nothing
		DsArtDetalle = Nothing
        Prov_Distribuye = False
        ' Fecha_PreDistribucion gets the same CDate placeholder as Fecha_Crea and Fecha_Aplica, so
        ' all three dates can be tested against one value after a reset.
        Fecha_PreDistribucion = CDate("1900/01/01")
        Clase = ""

    End Sub
#End Region

End Class
End Namespace
