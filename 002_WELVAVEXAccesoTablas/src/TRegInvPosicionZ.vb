' Describes one Z-level storage slot beneath a Y position, keyed by company, branch, warehouse, X
' and Y ids. It carries an occupancy flag, a volume capacity and occupied volume, and length,
' width and height, each group with a unit id. The properties only store values. Z_Ocupada is not
' derived from the volumes, and Z_Cubicaje is not computed from Z_Largo, Z_Ancho and Z_Alto, so
' callers must keep these consistent themselves. Initialize resets every value through the public
' properties rather than the fields.
Namespace WELVAVEX.AccesoTablas
Public Class TRegInvPosicionZ
    Private _Emp_Id As Integer
    Private _Suc_Id As Integer
    Private _Bodega_Id As Integer
    Private _Posicion_X_Id As Integer
    Private _Posicion_Y_Id As Integer
    Private _Posicion_Z_Id As Integer
    Private _Posicion_Z_Nombre As String
    ''' <summary>
    ''' Z_Ocupada is independent of Z_Cubicaje_Ocupado. A slot can show Z_Ocupada as False with a
    ''' nonzero occupied volume unless the caller updates both together.
    ''' </summary>
    Private _Z_Ocupada As Boolean
    ''' <summary>
    ''' Z_Cubicaje and Z_Cubicaje_Ocupado share the unit in Unidad_Id_Volumen. For example, a
    ''' capacity of 2.0 with 0.5 occupied leaves 1.5 free in that unit, a subtraction the class
    ''' leaves to its callers.
    ''' </summary>
    Private _Z_Cubicaje As Double
    Private _Z_Cubicaje_Ocupado As Double
    Private _Unidad_Id_Volumen As Integer
    ''' <summary>
    ''' Z_Largo, Z_Ancho and Z_Alto use Unidad_Id_Longitud, a separate unit id from the volume one,
    ''' so their product need not be in the volume unit. For example, 2 by 1 by 0.5 gives 1 only in
    ''' cubed length units.
    ''' </summary>
    Private _Z_Largo As Double
    Private _Z_Ancho As Double
    Private _Z_Alto As Double
    Private _Unidad_Id_Longitud As Integer
    Private _Fec_Actualizacion As Date
    Private _Impresor_Id As Integer
    Public Property Emp_Id As Integer
        Set(value As Integer)
            _Emp_Id = value
        End Set

        Get
            Return _Emp_Id
        End Get
    End Property
    Public Property Suc_Id As Integer
        Set(value As Integer)
            _Suc_Id = value
        End Set

        Get
            Return _Suc_Id
        End Get
    End Property
    Public Property Bodega_Id As Integer
        Set(value As Integer)
            _Bodega_Id = value
        End Set

        Get
            Return _Bodega_Id
        End Get
    End Property
    Public Property Posicion_X_Id As Integer
        Set(value As Integer)
            _Posicion_X_Id = value
        End Set

        Get
            Return _Posicion_X_Id
        End Get
    End Property
    Public Property Posicion_Y_Id As Integer
        Set(value As Integer)
            _Posicion_Y_Id = value
        End Set

        Get
            Return _Posicion_Y_Id
        End Get
    End Property
    Public Property Posicion_Z_Id As Integer
        Set(value As Integer)
            _Posicion_Z_Id = value
        End Set

        Get
            Return _Posicion_Z_Id
        End Get
    End Property
    Public Property Posicion_Z_Nombre As String
        Set(value As String)
            _Posicion_Z_Nombre = value
        End Set

        Get
            Return _Posicion_Z_Nombre
        End Get
    End Property
    Public Property Z_Ocupada As Boolean
        Set(value As Boolean)
            _Z_Ocupada = value
        End Set

        Get
            Return _Z_Ocupada
        End Get
    End Property
    Public Property Z_Cubicaje As Double
        Set(value As Double)
            _Z_Cubicaje = value
        End Set

        Get
            Return _Z_Cubicaje
        End Get
    End Property
    Public Property Z_Cubicaje_Ocupado As Double
        Set(value As Double)
            _Z_Cubicaje_Ocupado = value
        End Set

        Get
            Return _Z_Cubicaje_Ocupado
        End Get
    End Property
    Public Property Unidad_Id_Volumen As Integer
        Set(value As Integer)
            _Unidad_Id_Volumen = value
        End Set

        Get
            Return _Unidad_Id_Volumen
        End Get
    End Property
    Public Property Z_Largo As Double
        Set(value As Double)
            _Z_Largo = value
        End Set

        Get
            Return _Z_Largo
        End Get
    End Property
    Public Property Z_Ancho As Double
        Set(value As Double)
            _Z_Ancho = value
        End Set

        Get
            Return _Z_Ancho
        End Get
    End Property
    Public Property Z_Alto As Double
        Set(value As Double)
            _Z_Alto = value
        End Set

        Get
            Return _Z_Alto
        End Get
    End Property
    Public Property Unidad_Id_Longitud As Integer
        Set(value As Integer)
            _Unidad_Id_Longitud = value
        End Set

        Get
            Return _Unidad_Id_Longitud
        End Get
    End Property
    Public Property Fec_Actualizacion As Date
        Set(value As Date)
            _Fec_Actualizacion = value
        End Set

        Get
            Return _Fec_Actualizacion
        End Get
    End Property
    Public Property Impresor_Id As Integer
        Set(value As Integer)
            _Impresor_Id = value
        End Set

        Get
            Return _Impresor_Id
        End Get
    End Property

    ''' <summary>
    ''' Goes through the property setters instead of the fields. Each setter only stores its value,
    ''' so the effect is the same as writing the fields, but any logic placed in a setter would also
    ''' run during reset.
    ''' </summary>
    Public Sub Initialize()
        Emp_Id = 0
        Suc_Id = 0
        Bodega_Id = 0
        Posicion_X_Id = 0
        Posicion_Y_Id = 0
        Posicion_Z_Id = 0
        Posicion_Z_Nombre = ""
        Z_Ocupada = False
        Z_Cubicaje = 0
        Z_Cubicaje_Ocupado = 0
        Unidad_Id_Volumen = 0
        Z_Largo = 0
        Z_Ancho = 0
        Z_Alto = 0
        Unidad_Id_Longitud = 0
        ' Dimensions, volumes and unit ids all end at 0, and the date ends at 1900-01-01 rather
        ' than Date's default.
        Fec_Actualizacion = CDate("1900/01/01")
        Impresor_Id = 0
    End Sub
End Class
End Namespace
