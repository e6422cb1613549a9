' Holds one price formula type record: a company id, a formula id, a name and two Boolean flags,
' each behind a property that only reads and writes its own private field. Initialize puts an
' existing instance back to zero ids, an empty name and both flags False so it can be reused.
Imports WELVAVEX.AccesoDatos


Namespace WELVAVEX.AccesoTablas

    ''' <summary>
    ''' Price formula type with two Boolean flags. On a new instance both flags are False, and the
    ''' name is Nothing until Initialize sets it to "".
    ''' </summary>
    Public Class TRegPrecioTipoFormula
        Public Property Emp_Id() As Integer
            Get
                Return _Emp_Id
            End Get
            Set(ByVal value As Integer)
                _Emp_Id = value
            End Set
        End Property
        ''' <summary>
        ''' Precio_Tipo_Formula_Id is an Integer like Emp_Id; neither setter rejects 0 or negative
        ''' values, and 0 is also what Initialize writes.
        ''' </summary>
        Public Property Precio_Tipo_Formula_Id() As Integer
            Get
                Return _Precio_Tipo_Formula_Id
            End Get
            Set(ByVal value As Integer)
                _Precio_Tipo_Formula_Id = value
            End Set
        End Property
        Public Property Precio_Tipo_Formula_Nombre() As String
            Get
                Return _Precio_Tipo_Formula_Nombre
            End Get
            Set(ByVal value As String)
                _Precio_Tipo_Formula_Nombre = value
            End Set
        End Property
        ''' <summary>
        ''' The two flags are independent; setting one never changes the other.
        ''' </summary>
        Public Property Precio_Tipo_Formula_PrecioOrigen() As Boolean
            Get
                Return _Precio_Tipo_Formula_PrecioOrigen
            End Get
            Set(ByVal value As Boolean)
                _Precio_Tipo_Formula_PrecioOrigen = value
            End Set
        End Property
        Public Property Precio_Tipo_Formula_PrecioDestino() As Boolean
            Get
                Return _Precio_Tipo_Formula_PrecioDestino
            End Get
            Set(ByVal value As Boolean)
                _Precio_Tipo_Formula_PrecioDestino = value
            End Set
        End Property

        Private _Emp_Id As Integer
        Private _Precio_Tipo_Formula_Id As Integer
        Private _Precio_Tipo_Formula_Nombre As String
        Private _Precio_Tipo_Formula_PrecioOrigen As Boolean
        Private _Precio_Tipo_Formula_PrecioDestino As Boolean

        ''' <summary>
        ''' Writing False to both flags restores them after a caller has set either one to True,
        ''' since a reused instance keeps its last values until this runs.
        ''' </summary>
        Public Sub Initialize()
            _Emp_Id = 0
            _Precio_Tipo_Formula_Id = 0
            _Precio_Tipo_Formula_Nombre = ""
            _Precio_Tipo_Formula_PrecioOrigen = False
            _Precio_Tipo_Formula_PrecioDestino = False
        End Sub

    End Class

End Namespace
