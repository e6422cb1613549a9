' Holds one row of the cash-register resolution data. It ties a company, branch and register to a
' document subtype, a series, a resolution number, three dates, a numeric document range, a
' status, a receipt type and establishment and emission-point numbers. Every property reads and
' writes its own private field with no cross-field checks. Initialize resets all 17 fields so the
' instance can be refilled for another register or resolution.
Namespace WELVAVEX.AccesoTablas
Public Class TRegCajaResolucion

    '*************************************************************************************************
    '*** DATOS GENERADOS PARA LA TABLA: GLBL057 ( CAJAS RESOLUCION ) DGI. COSTA RICA ***
    '*************************************************************************************************

    Private _Emp_Id As Integer
    Public Property Emp_Id() As Integer
        Get
            Return Me._Emp_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Emp_Id = Value
        End Set
    End Property

    Private _Suc_Id As Integer
    Public Property Suc_Id() As Integer
        Get
            Return Me._Suc_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Suc_Id = Value
        End Set
    End Property

    Private _Caja_Id As Integer
    Public Property Caja_Id() As Integer
        Get
            Return Me._Caja_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Caja_Id = Value
        End Set
    End Property

    ''' <summary>
    ''' SubDoc_Tipo_Consecutivo is free text. Nothing here limits it to a fixed set of values.
    ''' </summary>
    Private _SubDoc_Tipo_Consecutivo As String
    Public Property SubDoc_Tipo_Consecutivo() As String
        Get
            Return Me._SubDoc_Tipo_Consecutivo
        End Get
        Set(ByVal Value As String)
            Me._SubDoc_Tipo_Consecutivo = Value
        End Set
    End Property

    Private _Detalle_Id As Integer
    Public Property Detalle_Id() As Integer
        Get
            Return Me._Detalle_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Detalle_Id = Value
        End Set
    End Property


    ''' <summary>
    ''' Serie_Id and Resolucion_Id are text, so identifiers with leading zeros or letters are kept
    ''' exactly.
    ''' </summary>
    Private _Serie_Id As String
    Public Property Serie_Id() As String
        Get
            Return Me._Serie_Id
        End Get
        Set(ByVal Value As String)
            Me._Serie_Id = Value
        End Set
    End Property

    Private _Resolucion_Id As String
    Public Property Resolucion_Id() As String
        Get
            Return Me._Resolucion_Id
        End Get
        Set(ByVal Value As String)
            Me._Resolucion_Id = Value
        End Set
    End Property

    ''' <summary>
    ''' Resolucion_Fecha, Resolucion_Fec_Ingreso and Resolucion_Fec_Vencimiento are independent.
    ''' Nothing here checks their order relative to each other.
    ''' </summary>
    Private _Resolucion_Fecha As Date
    Public Property Resolucion_Fecha() As Date
        Get
            Return Me._Resolucion_Fecha
        End Get
        Set(ByVal Value As Date)
            Me._Resolucion_Fecha = Value
        End Set
    End Property

    Private _Resolucion_Fec_Ingreso As Date
    Public Property Resolucion_Fec_Ingreso() As Date
        Get
            Return Me._Resolucion_Fec_Ingreso
        End Get
        Set(ByVal Value As Date)
            Me._Resolucion_Fec_Ingreso = Value
        End Set
    End Property

    ''' <summary>
    ''' Resolucion_Doc_Inicio and Resolucion_Doc_Final are set separately. Nothing here requires the
    ''' start to be at or below the end, and after Initialize both read 0.
    ''' </summary>
    Private _Resolucion_Doc_Inicio As Integer
    Public Property Resolucion_Doc_Inicio() As Integer
        Get
            Return Me._Resolucion_Doc_Inicio
        End Get
        Set(ByVal Value As Integer)
            Me._Resolucion_Doc_Inicio = Value
        End Set
    End Property

    Private _Resolucion_Doc_Final As Integer
    Public Property Resolucion_Doc_Final() As Integer
        Get
            Return Me._Resolucion_Doc_Final
        End Get
        Set(ByVal Value As Integer)
            Me._Resolucion_Doc_Final = Value
        End Set
    End Property


    ''' <summary>
    ''' Resolucion_Estado is free text, with no fixed set of allowed values enforced here.
    ''' </summary>
    Private _Resolucion_Estado As String
    Public Property Resolucion_Estado() As String
        Get
            Return Me._Resolucion_Estado
        End Get
        Set(ByVal Value As String)
            Me._Resolucion_Estado = Value
        End Set
    End Property

    Private _Resolucion_Fec_Vencimiento As Date
    Public Property Resolucion_Fec_Vencimiento() As Date
        Get
            Return Me._Resolucion_Fec_Vencimiento
        End Get
        Set(ByVal Value As Date)
            Me._Resolucion_Fec_Vencimiento = Value
        End Set
    End Property

    ''' <summary>
    ''' Resolucion_Tipo_Comprobante_FE is plain text and is stored as given.
    ''' </summary>
    Private _Resolucion_Tipo_Comprobante_FE As String
    Public Property Resolucion_Tipo_Comprobante_FE() As String
        Get
            Return Me._Resolucion_Tipo_Comprobante_FE
        End Get
        Set(ByVal Value As String)
            Me._Resolucion_Tipo_Comprobante_FE = Value
        End Set
    End Property

    Private _Usuario_Id As Integer
    Public Property Usuario_Id() As Integer
        Get
            Return Me._Usuario_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Usuario_Id = Value
        End Set
    End Property

    ''' <summary>
    ''' Establishment and emission point are Integers, so leading zeros are lost. Where a
    ''' fixed-width code is needed, 1 must be padded, for example with ToString("D3") giving "001".
    ''' </summary>
    Private _Resolucion_Establecimiento As Integer
    Public Property Resolucion_Establecimiento() As Integer
        Get
            Return Me._Resolucion_Establecimiento
        End Get
        Set(ByVal Value As Integer)
            Me._Resolucion_Establecimiento = Value
        End Set
    End Property

    Private _Resolucion_Punto_Emision As Integer
    Public Property Resolucion_Punto_Emision() As Integer
        Get
            Return Me._Resolucion_Punto_Emision
        End Get
        Set(ByVal Value As Integer)
            Me._Resolucion_Punto_Emision = Value
        End Set
    End Property

    ''' <summary>
    ''' Each line resets one field and none depends on another, so the order of these assignments is
    ''' free.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _Suc_Id = 0
        _Caja_Id = 0
        _SubDoc_Tipo_Consecutivo = ""
        _Detalle_Id = 0
        _Serie_Id = ""
        _Resolucion_Id = ""
        ' All three dates reset to 1 January 1900. Any comparison of Resolucion_Fec_Vencimiento
        ' with the current date on a reset record therefore sees a date long past.
        _Resolucion_Fecha = CDate("1900/01/01")
        _Resolucion_Fec_Ingreso = CDate("1900/01/01")
        _Resolucion_Fec_Vencimiento = CDate("1900/01/01")
        _Resolucion_Doc_Inicio = 0
        _Resolucion_Doc_Final = 0
        _Resolucion_Estado = ""
        _Resolucion_Tipo_Comprobante_FE = ""
        _Usuario_Id = 0
        _Resolucion_Establecimiento = 0
        _Resolucion_Punto_Emision = 0

    End Sub

End Class
End Namespace
