' Holds one queued item: Cola_Id, the company, branch, CEDI and warehouse ids, the document type
' and id, Cola_Fecha, Cola_Intentos_Envio and Cola_Msg_Error. The class only stores values and
' never increments the counter or sets the message itself, so whatever processes the queue must
' update both.
Namespace WELVAVEX.AccesoTablas
Public Class TRegCediInterfazColaEnvio
    Private _Cola_Id As Integer
    Public Property Cola_Id() As Integer
        Get
            Return _Cola_Id
        End Get
        Set(ByVal value As Integer)
            _Cola_Id = value
        End Set
    End Property

    Private _Emp_Id As Integer
    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property

    Private _Suc_Id As Integer
    Public Property Suc_Id() As Integer
        Get
            Return _Suc_Id
        End Get
        Set(ByVal value As Integer)
            _Suc_Id = value
        End Set
    End Property

    Private _CEDI_Id As Integer
    Public Property CEDI_Id() As Integer
        Get
            Return _CEDI_Id
        End Get
        Set(ByVal value As Integer)
            _CEDI_Id = value
        End Set
    End Property

    Private _Bodega_Id As Integer
    Public Property Bodega_Id() As Integer
        Get
            Return _Bodega_Id
        End Get
        Set(ByVal value As Integer)
            _Bodega_Id = value
        End Set
    End Property

    Private _Documento_Tipo As String
    Public Property Documento_Tipo() As String
        Get
            Return _Documento_Tipo
        End Get
        Set(ByVal value As String)
            _Documento_Tipo = value
        End Set
    End Property

    Private _Documento_Id As Integer
    Public Property Documento_Id() As Integer
        Get
            Return _Documento_Id
        End Get
        Set(ByVal value As Integer)
            _Documento_Id = value
        End Set
    End Property

    Private _Cola_Fecha As DateTime
    Public Property Cola_Fecha() As DateTime
        Get
            Return _Cola_Fecha
        End Get
        Set(ByVal value As DateTime)
            _Cola_Fecha = value
        End Set
    End Property

    ''' <summary>
    ''' A plain Integer with no bound here, so any limit on the count must come from the caller.
    ''' </summary>
    Private _Cola_Intentos_Envio As Integer
    Public Property Cola_Intentos_Envio() As Integer
        Get
            Return _Cola_Intentos_Envio
        End Get
        Set(ByVal value As Integer)
            _Cola_Intentos_Envio = value
        End Set
    End Property

    Private _Cola_Msg_Error As String
    Public Property Cola_Msg_Error() As String
        Get
            Return _Cola_Msg_Error
        End Get
        Set(ByVal value As String)
            _Cola_Msg_Error = value
        End Set
    End Property

    ''' <summary>
    ''' Resets all ten fields; without this call the two strings start as Nothing.
    ''' </summary>
    Public Sub Initialize()
        _Cola_Id = 0
        _Emp_Id = 0
        _Suc_Id = 0
        _CEDI_Id = 0
        _Bodega_Id = 0
        _Documento_Tipo = ""
        _Documento_Id = 0
        ' CDate parses the year-first text to January 1, 1900, not the Date default of year 1.
        _Cola_Fecha = CDate("1900/01/01")
        _Cola_Intentos_Envio = 0
        _Cola_Msg_Error = ""
    End Sub
End Class
End Namespace
