' Holds the header of an inventory count for one Emp, Suc and physical bodega. The header carries
' a numeric Tipo, a per-bodega Conteo_id, start and count dates, a P/I/C/A Estado and an
' application stamp. Properties only store values. Initialize sets zeros, empty strings and
' 1900/01/01 dates and should run before the record is filled.
Namespace WELVAVEX.AccesoTablas
	Public Class TRegInvConteoEncabezado

		Private _Emp_id As Integer
		Property Emp_id() As Integer
			Get
				Return _Emp_id
			End Get
			Set(ByVal value As Integer)
				_Emp_id = value
			End Set
		End Property

		Private _Suc_id As Integer
		Property Suc_id() As Integer
			Get
				Return _Suc_id
			End Get
			Set(ByVal value As Integer)
				_Suc_id = value
			End Set
		End Property

		Private _Bodega_id As Integer
        ' id de bodega física
		Property Bodega_id() As Integer
			Get
				Return _Bodega_id
			End Get
			Set(ByVal value As Integer)
				_Bodega_id = value
			End Set
		End Property

		''' <summary>
		''' Only an integer is stored; nothing checks that it exists in the lookup table named
		''' below.
		''' </summary>
		Private _Tipo As Integer
        ' Tipo: consulta directa en tabla intInvConteoTipo
        Property Tipo() As Integer
            Get
                Return _Tipo
            End Get
            Set(ByVal value As Integer)
                _Tipo = value
            End Set
        End Property

        Private _Conteo_id As Integer
		' id correlativo consecutivo por bodega / estanteria a contar el inventario
		Property Conteo_id() As Integer
			Get
				Return _Conteo_id
			End Get
			Set(ByVal value As Integer)
				_Conteo_id = value
			End Set
		End Property

		''' <summary>
		''' Fecha_Inicio and Fecha are independent, so a count date earlier than its start date is
		''' accepted.
		''' </summary>
		Private _Fecha_Inicio As DateTime
		Property Fecha_Inicio() As DateTime
			Get
				Return _Fecha_Inicio
			End Get
			Set(ByVal value As DateTime)
				_Fecha_Inicio = value
			End Set
		End Property

		Private _Fecha As DateTime
		Property Fecha() As DateTime
			Get
				Return _Fecha
			End Get
			Set(ByVal value As DateTime)
				_Fecha = value
			End Set
		End Property

		''' <summary>
		''' Any string is accepted; the empty string Initialize sets matches none of the four
		''' states.
		''' </summary>
		Private _Estado As String
        'Estado : P = PROGRAMADO 
        '         I = INICIADO
        '         C = CERRADO PARA INGRESO DE CONTEOS
        '         A = APLICADO 
        Property Estado() As String
			Get
				Return _Estado
			End Get
			Set(ByVal value As String)
				_Estado = value
			End Set
		End Property

		Private _Fecha_Aplica As DateTime
		Property Fecha_Aplica() As DateTime
			Get
				Return _Fecha_Aplica
			End Get
			Set(ByVal value As DateTime)
				_Fecha_Aplica = value
			End Set
		End Property

		Private _Usuario_Aplica As Integer
		Property Usuario_Aplica() As Integer
			Get
				Return _Usuario_Aplica
			End Get
			Set(ByVal value As Integer)
				_Usuario_Aplica = value
			End Set
		End Property

		''' <summary>
		''' Resets in place; the date strings are converted to DateTime at run time, so they depend
		''' on the current culture.
		''' </summary>
		Public Sub Initialize()
            _Emp_id = 0
            _Suc_id = 0
            _Bodega_id = 0
            _Tipo = 0
            _Conteo_id = 0
            _Fecha_Inicio = "1900/01/01"
            _Fecha = "1900/01/01"
            _Estado = ""
            _Fecha_Aplica = "1900/01/01"
            _Usuario_Aplica = 0
        End Sub
	End Class
End Namespace
