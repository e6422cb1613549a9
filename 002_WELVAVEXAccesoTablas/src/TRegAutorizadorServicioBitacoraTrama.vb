' Holds one Bitacora entry tied to a document. It has the Integer keys Emp_Id, TipoDoc_Id, Suc_Id,
' Caja_Id, Autorizador_Id and Servicio_Id, two Long document numbers, five text fields and a
' timestamp. Each property reads or writes its field directly with no checks. Initialize sets the
' numbers to zero and the texts to String.Empty. It stamps Bitacora_Fecha with the current local
' time rather than a fixed date.
Namespace WELVAVEX.AccesoTablas
Public Class TRegAutorizadorServicioBitacoraTrama 

    Private _Emp_Id As Integer

    Private _TipoDoc_Id As Integer

    Private _Suc_Id As Integer

    Private _Caja_Id As Integer

    ''' <summary>
    ''' Documento_Id and Documento_Serv_Externo are Long, so unlike the Integer keys around them
    ''' they accept values beyond 2,147,483,647.
    ''' </summary>
    Private _Documento_Id As Long

    Private _Autorizador_Id As Integer

    Private _Servicio_Id As Integer

    Private _Documento_Serv_Externo As Long

    ''' <summary>
    ''' Bitacora_Trama holds free text of any length; the class neither parses nor limits it.
    ''' </summary>
    Private _Bitacora_Trama As String

    Private _Bitacora_Estado As String

    Private _Bitacora_Codigo_Respuesta As String

    Private _Bitacora_Referencia As String

    Private _Bitacora_Usuario As String

    Private _Bitacora_Fecha As Date

#Region "Campos"

    Public Property Emp_Id() As Integer
        Get
            Return Me._Emp_Id
        End Get
        Set(ByVal value As Integer)
            Me._Emp_Id = value
        End Set
    End Property

    Public Property TipoDoc_Id() As Integer
        Get
            Return Me._TipoDoc_Id
        End Get
        Set(ByVal value As Integer)
            Me._TipoDoc_Id = value
        End Set
    End Property

    Public Property Suc_Id() As Integer
        Get
            Return Me._Suc_Id
        End Get
        Set(ByVal value As Integer)
            Me._Suc_Id = value
        End Set
    End Property

    Public Property Caja_Id() As Integer
        Get
            Return Me._Caja_Id
        End Get
        Set(ByVal value As Integer)
            Me._Caja_Id = value
        End Set
    End Property

    Public Property Documento_Id() As Long
        Get
            Return Me._Documento_Id
        End Get
        Set(ByVal value As Long)
            Me._Documento_Id = value
        End Set
    End Property

    Public Property Autorizador_Id() As Integer
        Get
            Return Me._Autorizador_Id
        End Get
        Set(ByVal value As Integer)
            Me._Autorizador_Id = value
        End Set
    End Property

    Public Property Servicio_Id() As Integer
        Get
            Return Me._Servicio_Id
        End Get
        Set(ByVal value As Integer)
            Me._Servicio_Id = value
        End Set
    End Property

    Public Property Documento_Serv_Externo() As Long
        Get
            Return Me._Documento_Serv_Externo
        End Get
        Set(ByVal value As Long)
            Me._Documento_Serv_Externo = value
        End Set
    End Property

    Public Property Bitacora_Trama() As String
        Get
            Return Me._Bitacora_Trama
        End Get
        Set(ByVal value As String)
            Me._Bitacora_Trama = value
        End Set
    End Property

    Public Property Bitacora_Estado() As String
        Get
            Return Me._Bitacora_Estado
        End Get
        Set(ByVal value As String)
            Me._Bitacora_Estado = value
        End Set
    End Property

    Public Property Bitacora_Codigo_Respuesta() As String
        Get
            Return Me._Bitacora_Codigo_Respuesta
        End Get
        Set(ByVal value As String)
            Me._Bitacora_Codigo_Respuesta = value
        End Set
    End Property

    Public Property Bitacora_Referencia() As String
        Get
            Return Me._Bitacora_Referencia
        End Get
        Set(ByVal value As String)
            Me._Bitacora_Referencia = value
        End Set
    End Property

    Public Property Bitacora_Usuario() As String
        Get
            Return Me._Bitacora_Usuario
        End Get
        Set(ByVal value As String)
            Me._Bitacora_Usuario = value
        End Set
    End Property

    Public Property Bitacora_Fecha() As Date
        Get
            Return Me._Bitacora_Fecha
        End Get
        Set(ByVal value As Date)
            Me._Bitacora_Fecha = value
        End Set
    End Property


#End Region


    ''' <summary>
    ''' Must be called explicitly after New. Until then every String field is Nothing and
    ''' Bitacora_Fecha is Date.MinValue.
    ''' </summary>
    Public Sub Initialize()

        _Emp_Id = 0

        _TipoDoc_Id = 0

        _Suc_Id = 0

        _Caja_Id = 0

        _Documento_Id = 0

        _Autorizador_Id = 0

        _Servicio_Id = 0

        _Documento_Serv_Externo = 0

        ' String.Empty, not Nothing, so string methods called on these five fields after
        ' Initialize do not throw.
        _Bitacora_Trama = String.Empty

        _Bitacora_Estado = String.Empty

        _Bitacora_Codigo_Respuesta = String.Empty

        _Bitacora_Referencia = String.Empty

        _Bitacora_Usuario = String.Empty

        ' Now is read each time Initialize runs, so two calls a moment apart give different
        ' timestamps. A caller that needs a specific date must set Bitacora_Fecha after this call,
        ' because a later Initialize overwrites it.
        _Bitacora_Fecha = Now

    End Sub

End Class
End Namespace
