' Holds the settings of one Autorizador row as get/set properties over private fields, with no
' validation, conversion or database access of its own. The values fall into groups: identifiers,
' a file name with FTP location and login values, a second URL with Usuario, Clave and Llave
' values, Terminal, Banco, Agencia and Canal values, Boolean switches, timeout counts and a
' separate URL_Paquetes. Callers fill an instance property by property and read it back the same
' way. Nothing links one property to another, so keeping related values consistent rests with the
' callers. Initialize gives every field a defined starting value.
Imports System
Imports WELVAVEX.AccesoDatos
Imports System.Data.SqlClient

Namespace WELVAVEX.AccesoTablas
Public Class TRegAutorizadorServicio
    ''' <summary>
    ''' Emp_Id and Autorizador_Id are the only identifiers in the class; nothing here checks that
    ''' they are positive or that a pair is unique.
    ''' </summary>
    Private _Emp_Id As Integer
    Private _Autorizador_Id As Integer
    Private _Autorizador_Nombre As String
    ''' <summary>
    ''' Nombre_Archivo is held apart from the FTP location, and the class never joins it with
    ''' FTP_URL or FTP_Directorio, so no combined path exists here.
    ''' </summary>
    Private _Autorizador_Nombre_Archivo As String
    ''' <summary>
    ''' FTP_URL, FTP_Directorio, FTP_Usuario and FTP_Clave are independent strings. After Initialize
    ''' they are empty text, and an empty value carries no special meaning inside this class.
    ''' </summary>
    Private _Autorizador_FTP_URL As String
    Private _Autorizador_FTP_Directorio As String
    Private _Autorizador_FTP_Usuario As String
    Private _Autorizador_FTP_Clave As String
    ''' <summary>
    ''' Fec_Actualizacion is the only Date field. Unlike sibling classes that start their dates at a
    ''' fixed 1900 value, Initialize stamps it with the current local time.
    ''' </summary>
    Private _Autorizador_Fec_Actualizacion As Date
    Private _Autorizador_CodigoInterno As String
    ''' <summary>
    ''' URL, Usuario, Clave and Llave form a second set of connection strings, separate from the FTP
    ''' ones. URL_Paquetes at the end is another URL kept on its own, with no shared prefix or base.
    ''' </summary>
    Private _Autorizador_URL As String
    Private _Autorizador_Usuario As String
    Private _Autorizador_Clave As String
    Private _Autorizador_Llave As String
    ''' <summary>
    ''' Usuario_Id is a number with no link in code to the Autorizador_Usuario text above; the two
    ''' are set and read separately.
    ''' </summary>
    Private _Usuario_Id As Integer
    ''' <summary>
    ''' Estado is free text with no list of allowed values enforced, so any string, including an
    ''' empty one, is accepted.
    ''' </summary>
    Private _Autorizador_Estado As String
    Private _Autorizador_Terminal As String
    ''' <summary>
    ''' Banco and Agencia are integers, while Terminal and Canal are strings. A value such as 007
    ''' keeps its zeros only in the string fields; stored in Banco, it reads back as 7.
    ''' </summary>
    Private _Autorizador_Banco As Integer
    Private _Autorizador_Agencia As Integer
    Private _Autorizador_Canal As String
    ''' <summary>
    ''' Param_Cadena, Conciliacion_Archivo, Requiere_WebService, Requiere_Confirmacion,
    ''' Permite_Consulta_saldo and, further down, Activa_Confirmacion_Recargas are the six Boolean
    ''' switches. Initialize sets each to False, so each reads as off until a caller sets it True.
    ''' </summary>
    Private _Autorizador_Param_Cadena As Boolean
    Private _Autorizador_Conciliacion_Archivo As Boolean
    Private _Autorizador_Requiere_WebService As Boolean
    Private _Autorizador_Requiere_Confirmacion As Boolean
    Private _Autorizador_Permite_Consulta_saldo As Boolean
    Private _Autorizador_Codigo_SAP As String
    ''' <summary>
    ''' TimeOut and Intentos_TimeOut are plain integers with no unit stated in code. Both are 0
    ''' after Initialize, and nothing here rejects negative values.
    ''' </summary>
    Private _Autorizador_TimeOut As Integer
    Private _Autorizador_Intentos_TimeOut As Integer
    Private _Autorizador_Activa_Confirmacion_Recargas As Boolean
    Private _Autorizador_URL_Paquetes As String

    ''' <summary>
    ''' Every property in this class only reads or writes its matching field. No trimming, range
    ''' check or change notice happens on set, so a value read back is exactly the one last written.
    ''' </summary>
    Public Property Emp_Id As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property

    Public Property Autorizador_Id As Integer
        Get
            Return _Autorizador_Id
        End Get
        Set(ByVal value As Integer)
            _Autorizador_Id = value
        End Set
    End Property

    Public Property Autorizador_Nombre As String
        Get
            Return _Autorizador_Nombre
        End Get
        Set(ByVal value As String)
            _Autorizador_Nombre = value
        End Set
    End Property

    Public Property Autorizador_Nombre_Archivo As String
        Get
            Return _Autorizador_Nombre_Archivo
        End Get
        Set(ByVal value As String)
            _Autorizador_Nombre_Archivo = value
        End Set
    End Property

    Public Property Autorizador_FTP_URL As String
        Get
            Return _Autorizador_FTP_URL
        End Get
        Set(ByVal value As String)
            _Autorizador_FTP_URL = value
        End Set
    End Property

    Public Property Autorizador_FTP_Directorio As String
        Get
            Return _Autorizador_FTP_Directorio
        End Get
        Set(ByVal value As String)
            _Autorizador_FTP_Directorio = value
        End Set
    End Property

    Public Property Autorizador_FTP_Usuario As String
        Get
            Return _Autorizador_FTP_Usuario
        End Get
        Set(ByVal value As String)
            _Autorizador_FTP_Usuario = value
        End Set
    End Property

    Public Property Autorizador_FTP_Clave As String
        Get
            Return _Autorizador_FTP_Clave
        End Get
        Set(ByVal value As String)
            _Autorizador_FTP_Clave = value
        End Set
    End Property

    ''' <summary>
    ''' Date is a value type, so this property can never return Nothing. On an instance that has not
    ''' been through Initialize, it reads as Date's default: midnight on 1 January of year 1.
    ''' </summary>
    Public Property Autorizador_Fec_Actualizacion As Date
        Get
            Return _Autorizador_Fec_Actualizacion
        End Get
        Set(ByVal value As Date)
            _Autorizador_Fec_Actualizacion = value
        End Set
    End Property

    Public Property Autorizador_CodigoInterno As String
        Get
            Return _Autorizador_CodigoInterno
        End Get
        Set(ByVal value As String)
            _Autorizador_CodigoInterno = value
        End Set
    End Property

    Public Property Autorizador_URL As String
        Get
            Return _Autorizador_URL
        End Get
        Set(ByVal value As String)
            _Autorizador_URL = value
        End Set
    End Property

    Public Property Autorizador_Usuario As String
        Get
            Return _Autorizador_Usuario
        End Get
        Set(ByVal value As String)
            _Autorizador_Usuario = value
        End Set
    End Property

    Public Property Autorizador_Clave As String
        Get
            Return _Autorizador_Clave
        End Get
        Set(ByVal value As String)
            _Autorizador_Clave = value
        End Set
    End Property

    Public Property Autorizador_Llave As String
        Get
            Return _Autorizador_Llave
        End Get
        Set(ByVal value As String)
            _Autorizador_Llave = value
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

    Public Property Autorizador_Estado As String
        Get
            Return _Autorizador_Estado
        End Get
        Set(ByVal value As String)
            _Autorizador_Estado = value
        End Set
    End Property

    Public Property Autorizador_Terminal As String
        Get
            Return _Autorizador_Terminal
        End Get
        Set(ByVal value As String)
            _Autorizador_Terminal = value
        End Set
    End Property

    Public Property Autorizador_Banco As Integer
        Get
            Return _Autorizador_Banco
        End Get
        Set(value As Integer)
            _Autorizador_Banco = value
        End Set
    End Property

    Public Property Autorizador_Agencia As Integer
        Get
            Return _Autorizador_Agencia
        End Get
        Set(value As Integer)
            _Autorizador_Agencia = value
        End Set
    End Property

    Public Property Autorizador_Canal As String
        Get
            Return _Autorizador_Canal
        End Get
        Set(value As String)
            _Autorizador_Canal = value
        End Set
    End Property

    Public Property Autorizador_Param_Cadena As Boolean
        Get
            Return _Autorizador_Param_Cadena
        End Get
        Set(value As Boolean)
            _Autorizador_Param_Cadena = value
        End Set
    End Property

    Public Property Autorizador_Conciliacion_Archivo As Boolean
        Get
            Return _Autorizador_Conciliacion_Archivo
        End Get
        Set(value As Boolean)
            _Autorizador_Conciliacion_Archivo = value
        End Set
    End Property

    Public Property Autorizador_Requiere_WebService As Boolean
        Get
            Return _Autorizador_Requiere_WebService
        End Get
        Set(value As Boolean)
            _Autorizador_Requiere_WebService = value
        End Set
    End Property

    Public Property Autorizador_Requiere_Confirmacion As Boolean
        Get
            Return _Autorizador_Requiere_Confirmacion
        End Get
        Set(value As Boolean)
            _Autorizador_Requiere_Confirmacion = value
        End Set
    End Property

    Public Property Autorizador_Permite_Consulta_saldo As Boolean
        Get
            Return _Autorizador_Permite_Consulta_saldo
        End Get
        Set(value As Boolean)
            _Autorizador_Permite_Consulta_saldo = value
        End Set
    End Property

    Public Property Autorizador_Codigo_SAP As String
        Get
            Return _Autorizador_Codigo_SAP
        End Get
        Set(value As String)
            _Autorizador_Codigo_SAP = value
        End Set
    End Property

    Public Property Autorizador_TimeOut As Integer
        Get
            Return _Autorizador_TimeOut
        End Get
        Set(value As Integer)
            _Autorizador_TimeOut = value
        End Set
    End Property

    Public Property Autorizador_Intentos_TimeOut As Integer
        Get
            Return _Autorizador_Intentos_TimeOut
        End Get
        Set(value As Integer)
            _Autorizador_Intentos_TimeOut = value
        End Set
    End Property

    Public Property Autorizador_Activa_Confirmacion_Recargas As Boolean
        Get
            Return _Autorizador_Activa_Confirmacion_Recargas
        End Get
        Set(value As Boolean)
            _Autorizador_Activa_Confirmacion_Recargas = value
        End Set
    End Property

    Public Property Autorizador_URL_Paquetes As String
        Get
            Return _Autorizador_URL_Paquetes
        End Get
        Set(value As String)
            _Autorizador_URL_Paquetes = value
        End Set
    End Property

    ''' <summary>
    ''' Overwrites every field, sending String fields to String.Empty rather than Nothing, so
    ''' callers can compare or concatenate them without null checks. Calling it on a filled instance
    ''' discards all values at once, credentials included.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _Autorizador_Id = 0
        _Autorizador_Nombre = String.Empty
        _Autorizador_Nombre_Archivo = String.Empty
        _Autorizador_FTP_URL = String.Empty
        _Autorizador_FTP_Directorio = String.Empty
        _Autorizador_FTP_Usuario = String.Empty
        _Autorizador_FTP_Clave = String.Empty
        ' Now is read when Initialize runs, so two instances initialized a few seconds apart hold
        ' different stamps. The value is local time, not UTC, and includes the time of day.
        _Autorizador_Fec_Actualizacion = Now
        _Autorizador_CodigoInterno = String.Empty
        _Autorizador_URL = String.Empty
        _Autorizador_Usuario = String.Empty
        _Autorizador_Clave = String.Empty
        _Autorizador_Llave = String.Empty
        _Usuario_Id = 0
        _Autorizador_Estado = String.Empty
        _Autorizador_Terminal = String.Empty
        _Autorizador_Banco = 0
        _Autorizador_Agencia = 0
        _Autorizador_Canal = String.Empty
        ' The six switches start False here, which matches the Boolean default, so this only
        ' changes them on a reused instance.
        _Autorizador_Param_Cadena = False
        _Autorizador_Conciliacion_Archivo = False
        _Autorizador_Requiere_WebService = False
        _Autorizador_Requiere_Confirmacion = False
        _Autorizador_Permite_Consulta_saldo = False
        _Autorizador_Codigo_SAP = String.Empty
        _Autorizador_TimeOut = 0
        _Autorizador_Intentos_TimeOut = 0
        _Autorizador_Activa_Confirmacion_Recargas = False
        _Autorizador_URL_Paquetes = String.Empty
    End Sub
End Class
End Namespace
