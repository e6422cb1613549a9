' Holds one supplier classification row for a company. It has a name, a percentage and an amount
' for both percepción and retención, a flag, and an update date. The four numeric values are
' Doubles stored exactly as given, with no range or sign checks and no link between a percentage
' and its amount. Properties only pass values through, and Initialize clears the fields for reuse.
Namespace WELVAVEX.AccesoTablas
''' <summary>
''' Supplier class with a percentage and an amount for both percepción and retención.
''' </summary>
Public Class TRegProveedorClasificacion
    Private _Emp_Id As Integer
    Private _Clasificacion_Id As Integer
    Private _Nombre As String
    ''' <summary>
    ''' A Double, so a rate such as 3.5 keeps its fraction. The record does not say whether 3.5
    ''' means 3.5% or a factor.
    ''' </summary>
    Private _Porc_Percepcion As Double
    Private _Porc_Retencion As Double
    ''' <summary>
    ''' Stored beside Porc_Percepcion; setting one does not change the other.
    ''' </summary>
    Private _Monto_Percepcion As Double
    ''' <summary>
    ''' Also independent of its percentage, Porc_Retencion.
    ''' </summary>
    Private _Monto_Retencion As Double
    ''' <summary>
    ''' Separate flag, independent of which percentages or amounts are set.
    ''' </summary>
    Private _Clasificacion_Es_Percepcion As Boolean
    ''' <summary>
    ''' DateTime.MinValue on a new instance; 1900-01-01 after Initialize.
    ''' </summary>
    Private _Fec_Actualizacion As DateTime

    Public Property Emp_Id() As Integer
        Get
            Return Me._Emp_Id
        End Get
        Set(ByVal value As Integer)
            Me._Emp_Id = value
        End Set
    End Property

    Public Property Clasificacion_Id() As Integer
        Get
            Return Me._Clasificacion_Id
        End Get
        Set(ByVal value As Integer)
            Me._Clasificacion_Id = value
        End Set
    End Property

    Public Property Nombre() As String
        Get
            Return Me._Nombre
        End Get
        Set(ByVal value As String)
            Me._Nombre = value
        End Set
    End Property

    Public Property Porc_Percepcion() As Double
        Get
            Return Me._Porc_Percepcion
        End Get
        Set(ByVal value As Double)
            Me._Porc_Percepcion = value
        End Set
    End Property

    Public Property Porc_Retencion() As Double
        Get
            Return Me._Porc_Retencion
        End Get
        Set(ByVal value As Double)
            Me._Porc_Retencion = value
        End Set
    End Property

    Public Property Monto_Percepcion() As Double
        Get
            Return Me._Monto_Percepcion
        End Get
        Set(ByVal value As Double)
            Me._Monto_Percepcion = value
        End Set
    End Property

    Public Property Monto_Retencion() As Double
        Get
            Return Me._Monto_Retencion
        End Get
        Set(ByVal value As Double)
            Me._Monto_Retencion = value
        End Set
    End Property

    Public Property Fec_Actualizacion() As DateTime
        Get
            Return Me._Fec_Actualizacion
        End Get
        Set(ByVal value As DateTime)
            Me._Fec_Actualizacion = value
        End Set
    End Property

	Public Property Clasificacion_Es_Percepcion() As Boolean
		Get
			Return Me._Clasificacion_Es_Percepcion
		End Get
		Set(ByVal value As Boolean)
			Me._Clasificacion_Es_Percepcion = value
		End Set
	End Property

	''' <summary>
	''' All four percentages and amounts reset to 0.0 and the flag to False, so a reset class adds
	''' no percepción or retención.
	''' </summary>
	Public Sub Initialize()
		Me._Emp_Id = 0
		Me._Clasificacion_Id = 0
		Me._Nombre = ""
		Me._Porc_Percepcion = 0.0
		Me._Porc_Retencion = 0.0
		Me._Monto_Percepcion = 0.0
		Me._Monto_Retencion = 0.0
		Me._Clasificacion_Es_Percepcion = False
		' The string becomes DateTime 1900-01-01 00:00 when assigned.
		Me._Fec_Actualizacion = "1900/01/01"
	End Sub
End Class
End Namespace
