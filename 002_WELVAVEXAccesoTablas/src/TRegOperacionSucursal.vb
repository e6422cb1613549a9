' Pairs an opening user and date with a closing user and date under Emp_id, Suc_id and
' Operacion_id, plus an Estado string, all behind plain read/write properties. Nothing checks that
' Fecha_Cierre falls after Fecha_Apertura or that the closing fields agree with Estado, so the
' caller must enforce any such order. After Initialize, both users are 0, both dates are
' 1900-01-01 and Estado is "".
Namespace WELVAVEX.AccesoTablas
Public Class TRegOperacionSucursal
    Private _Emp_id As Integer
    Private _Suc_id As Integer
    Private _Operacion_id As Integer
    ''' <summary>
    ''' The opening and closing users are separate Integers, and 0 means unset. Assigning one leaves
    ''' the other unchanged.
    ''' </summary>
    Private _Usuario_Apertura As Integer
    Private _Fecha_Apertura As Date
    Private _Usuario_Cierre As Integer
    Private _Fecha_Cierre As Date
    Private _Estado As String

    Public Property Emp_id() As Integer
        Get
            Return _Emp_id
        End Get
        Set(value As Integer)
            _Emp_id = value
        End Set
    End Property

    Public Property Suc_id() As Integer
        Get
            Return _Suc_id
        End Get
        Set(value As Integer)
            _Suc_id = value
        End Set
    End Property

    Public Property Operacion_id() As Integer
        Get
            Return _Operacion_id
        End Get
        Set(value As Integer)
            _Operacion_id = value
        End Set
    End Property

    Public Property Usuario_Apertura() As Integer
        Get
            Return _Usuario_Apertura
        End Get
        Set(value As Integer)
            _Usuario_Apertura = value
        End Set
    End Property

    Public Property Fecha_Apertura() As Date
        Get
            Return _Fecha_Apertura
        End Get
        Set(value As Date)
            _Fecha_Apertura = value
        End Set
    End Property

    Public Property Usuario_Cierre() As Integer
        Get
            Return _Usuario_Cierre
        End Get
        Set(value As Integer)
            _Usuario_Cierre = value
        End Set
    End Property

    Public Property Fecha_Cierre() As Date
        Get
            Return _Fecha_Cierre
        End Get
        Set(value As Date)
            _Fecha_Cierre = value
        End Set
    End Property

    Public Property Estado() As String
        Get
            Return _Estado
        End Get
        Set(value As String)
            _Estado = value
        End Set
    End Property

    Public Sub Initialize()
        _Emp_id = 0
        _Suc_id = 0
        _Operacion_id = 0
        _Usuario_Apertura = 0
        ' The implicit String-to-Date conversion gives 1 January 1900 at midnight. A later
        ' comparison such as Fecha_Cierre > Fecha_Apertura is False while both still hold this
        ' reset value.
        _Fecha_Apertura = "1900/01/01"
        _Usuario_Cierre = 0
        ' The closing date gets the same reset value as the opening date, so a cleared object
        ' cannot tell which date was filled first.
        _Fecha_Cierre = "1900/01/01"
        ' Estado is reset to "" rather than Nothing, so comparing it with a string literal is
        ' valid straight after Initialize.
        _Estado = ""
    End Sub
End Class
End Namespace
