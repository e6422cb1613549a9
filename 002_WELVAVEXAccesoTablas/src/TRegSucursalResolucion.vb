' Holds one Resolucion row for an Emp_Id and Suc_Id as get/set properties over private fields. It
' carries text ids, three dates, the Doc_Inicio, Doc_Final and Doc_Sig_Numero integers, Estado and
' Tipo_Comprobante_FE text, and Establecimiento and Punto_Emision numbers. Properties only store
' values: nothing orders the dates or keeps Doc_Sig_Numero between Doc_Inicio and Doc_Final, so
' such rules rest with the callers. Initialize sets every date to the same 1900 day and every
' number to 0.
Imports System
Imports WELVAVEX.AccesoDatos
Imports System.Data.SqlClient

Namespace WELVAVEX.AccesoTablas
Public Class TRegSucursalResolucion
    Private _Emp_Id As Integer
    Private _Suc_Id As Integer
    ''' <summary>
    ''' SubDoc_Tipo_Consecutivo, Serie_Id and Resolucion_Id are text, so values with letters or
    ''' leading zeros keep their exact form.
    ''' </summary>
    Private _SubDoc_Tipo_Consecutivo As String
    Private _Detalle_Id As Integer
    Private _Serie_Id As String
    Private _Resolucion_Id As String
    ''' <summary>
    ''' Resolucion_Fecha, Resolucion_Fec_Ingreso and Resolucion_Fec_Vencimiento are independent, so
    ''' a Fec_Vencimiento earlier than Resolucion_Fecha is stored without complaint.
    ''' </summary>
    Private _Resolucion_Fecha As Date
    Private _Resolucion_Fec_Ingreso As Date
    Private _Resolucion_Fec_Vencimiento As Date
    ''' <summary>
    ''' Doc_Inicio, Doc_Final and Doc_Sig_Numero are Integers with no link between them. With
    ''' Doc_Inicio 1 and Doc_Final 500, a Doc_Sig_Numero of 501 or 0 is stored just the same. Values
    ''' above 2,147,483,647 do not fit.
    ''' </summary>
    Private _Resolucion_Doc_Inicio As Integer
    Private _Resolucion_Doc_Final As Integer
    Private _Resolucion_Estado As String
    ''' <summary>
    ''' Tipo_Comprobante_FE and Estado are free text, with no allowed list enforced here.
    ''' </summary>
    Private _Resolucion_Tipo_Comprobante_FE As String
    Private _Usuario_Id As Integer
    Private _Resolucion_Doc_Sig_Numero As Integer
    ''' <summary>
    ''' Establecimiento and Punto_Emision are Integers, so a code written as 001 is stored as 1. Any
    ''' zero padding has to be added when the value is formatted.
    ''' </summary>
    Private _Resolucion_Establecimiento As Integer
    Private _Resolucion_Punto_Emision As Integer

    Public Property Emp_Id As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property

    Public Property Suc_Id As Integer
        Get
            Return _Suc_Id
        End Get
        Set(ByVal value As Integer)
            _Suc_Id = value
        End Set
    End Property

    Public Property SubDoc_Tipo_Consecutivo As String
        Get
            Return _SubDoc_Tipo_Consecutivo
        End Get
        Set(value As String)
            _SubDoc_Tipo_Consecutivo = value
        End Set
    End Property


    Public Property Detalle_Id As Integer
        Get
            Return _Detalle_Id
        End Get
        Set(ByVal value As Integer)
            _Detalle_Id = value
        End Set
    End Property

    Public Property Serie_Id As String
        Get
            Return _Serie_Id
        End Get
        Set(ByVal value As String)
            _Serie_Id = value
        End Set
    End Property

    Public Property Resolucion_Id As String
        Get
            Return _Resolucion_Id
        End Get
        Set(ByVal value As String)
            _Resolucion_Id = value
        End Set
    End Property

    Public Property Resolucion_Fecha As Date
        Get
            Return _Resolucion_Fecha
        End Get
        Set(ByVal value As Date)
            _Resolucion_Fecha = value
        End Set
    End Property

    Public Property Resolucion_Fec_Ingreso As Date
        Get
            Return _Resolucion_Fec_Ingreso
        End Get
        Set(ByVal value As Date)
            _Resolucion_Fec_Ingreso = value
        End Set
    End Property

    Public Property Resolucion_Doc_Inicio As Integer
        Get
            Return _Resolucion_Doc_Inicio
        End Get
        Set(ByVal value As Integer)
            _Resolucion_Doc_Inicio = value
        End Set
    End Property

    Public Property Resolucion_Doc_Final As Integer
        Get
            Return _Resolucion_Doc_Final
        End Get
        Set(ByVal value As Integer)
            _Resolucion_Doc_Final = value
        End Set
    End Property

    Public Property Resolucion_Estado As String
        Get
            Return _Resolucion_Estado
        End Get
        Set(ByVal value As String)
            _Resolucion_Estado = value
        End Set
    End Property

    ''' <summary>
    ''' Resolucion_Fec_Vencimiento is declared after Resolucion_Estado rather than beside the other
    ''' dates; the order of properties has no effect on their values.
    ''' </summary>
    Public Property Resolucion_Fec_Vencimiento As Date
        Get
            Return _Resolucion_Fec_Vencimiento
        End Get
        Set(ByVal value As Date)
            _Resolucion_Fec_Vencimiento = value
        End Set
    End Property

    Public Property Resolucion_Tipo_Comprobante_FE As String
        Get
            Return _Resolucion_Tipo_Comprobante_FE
        End Get
        Set(ByVal value As String)
            _Resolucion_Tipo_Comprobante_FE = value
        End Set
    End Property


    Public Property Usuario_Id As Integer
        Get
            Return _Usuario_Id
        End Get
        Set(ByVal value As Integer)
            _Usuario_Id = value
        End Set
    End Property

    Public Property Resolucion_Doc_Sig_Numero As Integer
        Get
            Return _Resolucion_Doc_Sig_Numero
        End Get
        Set(value As Integer)
            _Resolucion_Doc_Sig_Numero = value
        End Set
    End Property

    Public Property Resolucion_Establecimiento As Integer
        Get
            Return _Resolucion_Establecimiento
        End Get
        Set(value As Integer)
            _Resolucion_Establecimiento = value
        End Set
    End Property

    Public Property Resolucion_Punto_Emision As Integer
        Get
            Return _Resolucion_Punto_Emision
        End Get
        Set(value As Integer)
            _Resolucion_Punto_Emision = value
        End Set
    End Property


    ''' <summary>
    ''' Resets all seventeen fields. The three dates take the fixed 1900 day through an implicit
    ''' String-to-Date conversion, and afterwards Doc_Inicio, Doc_Final and Doc_Sig_Numero are all
    ''' 0.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _Suc_Id = 0
        _SubDoc_Tipo_Consecutivo = ""
        _Detalle_Id = 0
        _Serie_Id = ""
        _Resolucion_Id = ""
        _Resolucion_Fecha = "1900/01/01"
        _Resolucion_Fec_Ingreso = "1900/01/01"
        _Resolucion_Fec_Vencimiento = "1900/01/01"
        _Resolucion_Doc_Inicio = 0
        _Resolucion_Doc_Final = 0
        _Resolucion_Estado = ""
        _Resolucion_Tipo_Comprobante_FE = ""
        _Usuario_Id = 0
        _Resolucion_Doc_Sig_Numero = 0
        _Resolucion_Establecimiento = 0
        _Resolucion_Punto_Emision = 0

    End Sub
End Class
End Namespace
