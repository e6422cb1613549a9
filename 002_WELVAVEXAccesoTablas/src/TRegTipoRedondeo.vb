' Plain record for a rounding type: ids, a name, a scale range given by an initial and a final
' Decimal, and a text Tipo. Nothing here performs rounding or uses the range. Initialize resets
' every field to 0 or an empty string.
Imports WELVAVEX.AccesoDatos


Namespace WELVAVEX.AccesoTablas

    Public Class TRegTipoRedondeo
        Public Property Emp_Id() As Integer
            Get
                Return _Emp_Id
            End Get
            Set(ByVal value As Integer)
                _Emp_Id = value
            End Set
        End Property
        Public Property TipoRedondeo_Id() As Integer
            Get
                Return _TipoRedondeo_Id
            End Get
            Set(ByVal value As Integer)
                _TipoRedondeo_Id = value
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
        ''' The scales are Decimal, unlike the Double amounts in the other records, so a value such
        ''' as 0.05 is held exactly.
        ''' </summary>
        Public Property TipoRedondeo_Escala_Inicial() As Decimal
            Get
                Return _TipoRedondeo_Escala_Inicial
            End Get
            Set(ByVal value As Decimal)
                _TipoRedondeo_Escala_Inicial = value
            End Set
        End Property
        ''' <summary>
        ''' No check keeps Escala_Final at or above Escala_Inicial; after Initialize both are 0, an
        ''' empty range.
        ''' </summary>
        Public Property TipoRedondeo_Escala_Final() As Decimal
            Get
                Return _TipoRedondeo_Escala_Final
            End Get
            Set(ByVal value As Decimal)
                _TipoRedondeo_Escala_Final = value
            End Set
        End Property
        ''' <summary>
        ''' TipoRedondeo_Tipo is plain text; the values it may take are not enforced here.
        ''' </summary>
        Public Property TipoRedondeo_Tipo() As String
            Get
                Return _TipoRedondeo_Tipo
            End Get
            Set(ByVal value As String)
                _TipoRedondeo_Tipo = value
            End Set
        End Property

        Private _Emp_Id As Integer
        Private _TipoRedondeo_Id As Integer
        Private _Nombre As String
        Private _TipoRedondeo_Escala_Inicial As Decimal
        Private _TipoRedondeo_Escala_Final As Decimal
        Private _TipoRedondeo_Tipo As String

        Public Sub Initialize()
            _Emp_Id = 0
            _TipoRedondeo_Id = 0
            _Nombre = ""
            _TipoRedondeo_Escala_Inicial = 0
            _TipoRedondeo_Escala_Final = 0
            _TipoRedondeo_Tipo = ""
        End Sub

    End Class

End Namespace
