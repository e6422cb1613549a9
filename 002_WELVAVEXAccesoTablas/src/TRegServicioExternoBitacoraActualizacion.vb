' Carries one row recording a process outcome: a Bitacora_Id, the company, Autorizador_Id and
' Servicio_Id it belongs to, the Proceso_Id, and the process name, state, message and insertion
' time. Properties read and write the fields with no validation. Initialize resets everything to
' zeros, empty strings and a placeholder date so that a single instance can be filled for each new
' entry.
Namespace WELVAVEX.AccesoTablas
Public Class TRegServicioExternoBitacoraActualizacion
    ''' <summary>
    ''' An Integer identifier for the row itself. The class never assigns it, so it stays 0 until a
    ''' caller sets it.
    ''' </summary>
    Private _Bitacora_Id As Integer
    Private _Emp_Id As Integer
    Private _Autorizador_Id As Integer
    Private _Servicio_Id As Integer
    Private _Proceso_Id As Integer
    Private _Proceso_Nombre As String
    ''' <summary>
    ''' Free text, not an enumeration. The class places no limit on which state values may be
    ''' stored.
    ''' </summary>
    Private _Proceso_Estado As String
    Private _Proceso_Mensaje As String
    ''' <summary>
    ''' A record that has been through Initialize and was never filled shows the placeholder date
    ''' here, which callers can compare against to spot an unset time.
    ''' </summary>
    Private _Proceso_Fec_Insercion As DateTime

    Public Sub New()

    End Sub

    Public Property Bitacora_Id() As Integer
        Get
            Return _Bitacora_Id
        End Get
        Set(ByVal value As Integer)
            _Bitacora_Id = value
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
    Public Property Autorizador_Id() As Integer
        Get
            Return _Autorizador_Id
        End Get
        Set(ByVal value As Integer)
            _Autorizador_Id = value
        End Set
    End Property
    Public Property Servicio_Id() As Integer
        Get
            Return _Servicio_Id
        End Get
        Set(ByVal value As Integer)
            _Servicio_Id = value
        End Set
    End Property
    Public Property Proceso_Id() As Integer
        Get
            Return _Proceso_Id
        End Get
        Set(ByVal value As Integer)
            _Proceso_Id = value
        End Set
    End Property
    Public Property Proceso_Nombre() As String
        Get
            Return _Proceso_Nombre
        End Get
        Set(ByVal value As String)
            _Proceso_Nombre = value
        End Set
    End Property
    Public Property Proceso_Estado() As String
        Get
            Return _Proceso_Estado
        End Get
        Set(ByVal value As String)
            _Proceso_Estado = value
        End Set
    End Property
    Public Property Proceso_Mensaje() As String
        Get
            Return _Proceso_Mensaje
        End Get
        Set(ByVal value As String)
            _Proceso_Mensaje = value
        End Set
    End Property
    Public Property Proceso_Fec_Insercion() As DateTime
        Get
            Return _Proceso_Fec_Insercion
        End Get
        Set(ByVal value As DateTime)
            _Proceso_Fec_Insercion = value
        End Set
    End Property

    Sub Initialize()
        ' Assigning Nothing sets all five Integer keys to 0.
        _Bitacora_Id = Nothing
        _Emp_Id = Nothing
        _Autorizador_Id = Nothing
        _Servicio_Id = Nothing
        _Proceso_Id = Nothing
        ' The three text fields become empty strings rather than null, so code building a message
        ' from them after a reset does not need a null check.
        _Proceso_Nombre = String.Empty
        _Proceso_Estado = String.Empty
        _Proceso_Mensaje = String.Empty
        ' The string literal goes through VB's run-time string-to-Date conversion each time
        ' Initialize runs.
        _Proceso_Fec_Insercion = CType("1900/01/01", Date)
    End Sub

End Class
End Namespace
