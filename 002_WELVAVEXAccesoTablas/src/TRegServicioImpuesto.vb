' Links a tax Impuesto_Id to a Servicio_Id for a company, with a Consecutivo number, an update
' time and the tax name. Servicio_Id is held as text. Consecutivo is exposed as Long over an
' Integer field. Initialize resets only some of the fields, so a reused instance can carry values
' over from its previous row.
Namespace WELVAVEX.AccesoTablas
Public Class TRegServicioImpuesto
    ''' <summary>
    ''' Stored as Integer, although the Consecutivo property below reads and writes Long.
    ''' </summary>
    Private _Consecutivo As Integer
    Private _Emp_Id As Integer
    ''' <summary>
    ''' Text rather than a number, and Initialize resets it to the string "0", not to an empty
    ''' string.
    ''' </summary>
    Private _Servicio_Id As String
    Private _Impuesto_Id As Integer
    Private _Fec_Actualizacion As DateTime
    Private _Impuesto_Nombre As String
    Sub New()
    End Sub
    Public Property Impuesto_Nombre() As String
        Get
            Return _Impuesto_Nombre
        End Get
        Set(ByVal value As String)
            _Impuesto_Nombre = value
        End Set
    End Property
    ''' <summary>
    ''' Reading widens the Integer to Long, which is exact. Writing narrows the Long back into the
    ''' Integer field through VB's implicit conversion, so a value such as 3000000000 throws
    ''' OverflowException.
    ''' </summary>
    Public Property Consecutivo() As Long
        Get
            Return CType(_Consecutivo, Long)
        End Get
        Set(ByVal value As Long)
            _Consecutivo = value
        End Set
    End Property
    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property
    Public Property Servicio_Id() As String
        Get
            Return _Servicio_Id
        End Get
        Set(ByVal value As String)
            _Servicio_Id = value
        End Set
    End Property
    Public Property Impuesto_Id() As Integer
        Get
            Return _Impuesto_Id
        End Get
        Set(ByVal value As Integer)
            _Impuesto_Id = value
        End Set
    End Property
    Public Property Fec_Actualizacion() As DateTime
        Get
            Return _Fec_Actualizacion
        End Get
        Set(ByVal value As DateTime)
            _Fec_Actualizacion = value
        End Set
    End Property
    ''' <summary>
    ''' Consecutivo and Impuesto_Nombre are not reset here and keep whatever they held before the
    ''' call.
    ''' </summary>
    Sub Initialize()
        _Emp_Id = Nothing
        _Servicio_Id = "0"
        _Impuesto_Id = Nothing
        _Fec_Actualizacion = CType("1900/01/01", Date)
    End Sub
End Class
End Namespace
