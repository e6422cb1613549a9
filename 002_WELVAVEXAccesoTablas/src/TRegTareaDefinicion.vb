' Holds one task definition and its schedule as plain get/set properties. These cover company and
' branch keys, a name and description, an enable value, frequency and periodicity settings, a
' one-off start time, a recurring time window, a date range, a status string and the last and next
' run times. The class does no scheduling itself: nothing here computes Proxima_Corrida from the
' other fields or checks any combination of settings. Callers use Initialize to put every field
' into a known state, since construction alone leaves strings as Nothing and dates as
' DateTime.MinValue.
Namespace WELVAVEX.AccesoTablas
Public Class TRegTareaDefinicion
    Private _Emp_id As Integer
    Private _Suc_id As Integer
    Private _Tarea_id As Integer
    Private _Nombre As String
    Private _Descripcion As String
    ''' <summary>
    ''' _Habilitar is an Integer rather than a Boolean, so it can store any value, not just 0 and 1.
    ''' Initialize sets it to 0.
    ''' </summary>
    Private _Habilitar As Integer
    ''' <summary>
    ''' _Tipo_Frecuencia, _Inicio_Incremento, _Incremento_Frecuencia, _Tipo_Periodicidad,
    ''' _Periodicidad_Recurrente and _Periodicidad_Tiempo are plain integers. This class defines no
    ''' meaning or valid range for any of them.
    ''' </summary>
    Private _Tipo_Frecuencia As Integer
    Private _Inicio_Incremento As Integer
    Private _Incremento_Frecuencia As Integer
    Private _Tipo_Periodicidad As Integer
    ''' <summary>
    ''' Holds a single start time that is stored side by side with the recurring fields below.
    ''' Setting one group neither clears nor checks the other.
    ''' </summary>
    Private _Arranque_Ejecucion_Unica As DateTime
    Private _Periodicidad_Recurrente As Integer
    Private _Periodicidad_Tiempo As Integer
    ''' <summary>
    ''' The recurring start and end hours are full DateTime values, so a date part travels with
    ''' them. After Initialize both are 00:00 on 1 January 1900.
    ''' </summary>
    Private _Hora_Inicio_Recurrente As DateTime
    Private _Hora_Final_Recurrente As DateTime
    ''' <summary>
    ''' _Fec_Final is stored even when _Sin_Fin is True, because this class does not tie the two
    ''' fields together.
    ''' </summary>
    Private _Fec_Inicio As DateTime
    Private _Fec_Final As DateTime
    Private _Estatus As String
    ''' <summary>
    ''' _Ultima_Corrida and _Proxima_Corrida are only stored here. Nothing in this class advances
    ''' them after a run.
    ''' </summary>
    Private _Ultima_Corrida As DateTime
    Private _Proxima_Corrida As DateTime
    Private _Sin_Fin As Boolean

    Public Property Emp_id As Integer
        Get
            Return _Emp_id
        End Get
        Set(ByVal Value As Integer)
            _Emp_id = Value
        End Set
    End Property
    Public Property Suc_id As Integer
        Get
            Return _Suc_id
        End Get
        Set(ByVal Value As Integer)
            _Suc_id = Value
        End Set
    End Property
    Public Property Tarea_id As Integer
        Get
            Return _Tarea_id
        End Get
        Set(ByVal Value As Integer)
            _Tarea_id = Value
        End Set
    End Property
    Public Property Nombre As String
        Get
            Return _Nombre
        End Get
        Set(ByVal Value As String)
            _Nombre = Value
        End Set
    End Property
    Public Property Descripcion As String
        Get
            Return _Descripcion
        End Get
        Set(ByVal Value As String)
            _Descripcion = Value
        End Set
    End Property
    Public Property Habilitar As Integer
        Get
            Return _Habilitar
        End Get
        Set(ByVal Value As Integer)
            _Habilitar = Value
        End Set
    End Property
    Public Property Tipo_Frecuencia As Integer
        Get
            Return _Tipo_Frecuencia
        End Get
        Set(ByVal Value As Integer)
            _Tipo_Frecuencia = Value
        End Set
    End Property
    Public Property Inicio_Incremento As Integer
        Get
            Return _Inicio_Incremento
        End Get
        Set(ByVal Value As Integer)
            _Inicio_Incremento = Value
        End Set
    End Property
    Public Property Incremento_Frecuencia As Integer
        Get
            Return _Incremento_Frecuencia
        End Get
        Set(ByVal Value As Integer)
            _Incremento_Frecuencia = Value
        End Set
    End Property
    Public Property Tipo_Periodicidad As Integer
        Get
            Return _Tipo_Periodicidad
        End Get
        Set(ByVal Value As Integer)
            _Tipo_Periodicidad = Value
        End Set
    End Property
    Public Property Arranque_Ejecucion_Unica As DateTime
        Get
            Return _Arranque_Ejecucion_Unica
        End Get
        Set(ByVal Value As DateTime)
            _Arranque_Ejecucion_Unica = Value
        End Set
    End Property
    Public Property Periodicidad_Recurrente As Integer
        Get
            Return _Periodicidad_Recurrente
        End Get
        Set(ByVal Value As Integer)
            _Periodicidad_Recurrente = Value
        End Set
    End Property
    Public Property Periodicidad_Tiempo As Integer
        Get
            Return _Periodicidad_Tiempo
        End Get
        Set(ByVal Value As Integer)
            _Periodicidad_Tiempo = Value
        End Set
    End Property
    Public Property Hora_Inicio_Recurrente As DateTime
        Get
            Return _Hora_Inicio_Recurrente
        End Get
        Set(ByVal Value As DateTime)
            _Hora_Inicio_Recurrente = Value
        End Set
    End Property
    Public Property Hora_Final_Recurrente As DateTime
        Get
            Return _Hora_Final_Recurrente
        End Get
        Set(ByVal Value As DateTime)
            _Hora_Final_Recurrente = Value
        End Set
    End Property

    Public Property Fec_Inicio As DateTime
        Get
            Return _Fec_Inicio
        End Get
        Set(ByVal Value As DateTime)
            _Fec_Inicio = Value
        End Set
    End Property
    Public Property Fec_Final As DateTime
        Get
            Return _Fec_Final
        End Get
        Set(ByVal Value As DateTime)
            _Fec_Final = Value
        End Set
    End Property
    Public Property Estatus As String
        Get
            Return _Estatus
        End Get
        Set(ByVal Value As String)
            _Estatus = Value
        End Set
    End Property
    Public Property Ultima_Corrida As DateTime
        Get
            Return _Ultima_Corrida
        End Get
        Set(ByVal Value As DateTime)
            _Ultima_Corrida = Value
        End Set
    End Property
    Public Property Proxima_Corrida As DateTime
        Get
            Return _Proxima_Corrida
        End Get
        Set(ByVal Value As DateTime)
            _Proxima_Corrida = Value
        End Set
    End Property
    Public Property Sin_Fin As Boolean
        Get
            Return _Sin_Fin
        End Get
        Set(ByVal Value As Boolean)
            _Sin_Fin = Value
        End Set
    End Property


    ''' <summary>
    ''' Resets all fields to zero, empty strings, False or 1 January 1900 so an instance can be
    ''' reused for another task.
    ''' </summary>
    Public Sub Initialize()
        _Emp_id = 0
        _Suc_id = 0
        _Tarea_id = 0
        _Nombre = ""
        _Descripcion = ""
        _Habilitar = 0
        _Tipo_Frecuencia = 0
        _Inicio_Incremento = 0
        _Incremento_Frecuencia = 0
        _Tipo_Periodicidad = 0
        ' CDate converts the text to a Date using the current culture. Here it yields 1 January
        ' 1900 at 00:00, the same value used for every date field below.
        _Arranque_Ejecucion_Unica = CDate("1900/01/01")
        _Periodicidad_Recurrente = 0
        _Periodicidad_Tiempo = 0
        _Hora_Inicio_Recurrente = CDate("1900/01/01")
        _Hora_Final_Recurrente = CDate("1900/01/01")
        _Fec_Inicio = CDate("1900/01/01")
        _Fec_Final = CDate("1900/01/01")
        _Estatus = ""
        _Ultima_Corrida = CDate("1900/01/01")
        _Proxima_Corrida = CDate("1900/01/01")
        _Sin_Fin = False
    End Sub
End Class
End Namespace
