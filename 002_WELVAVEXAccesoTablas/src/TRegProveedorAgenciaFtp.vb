' Holds one provider agency's FTP settings: company, provider and agency ids, an FTP id string,
' the agency FTP URL and a last-update date. Properties pass values straight through, and the URL
' is stored as text without being parsed or checked here. Initialize resets ids to 0, strings to
' empty text and the date to 1900-01-01.
Imports System
Namespace WELVAVEX.AccesoTablas
Public Class TRegProveedorAgenciaFtp

    Private _Emp_Id As Integer
    Private _Prov_Id As Integer
    Private _Agencia_Id As Integer
    Private _FTP_Id As String
    Private _Agencia_FTP_URL As String
    Private _Fec_Actualizacion As Date


    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(value As Integer)
            _Emp_Id = value
        End Set
    End Property

    Public Property Prov_Id() As Integer
        Get
            Return _Prov_Id
        End Get
        Set(value As Integer)
            _Prov_Id = value
        End Set
    End Property

    Public Property Agencia_Id() As Integer
        Get
            Return _Agencia_Id
        End Get
        Set(value As Integer)
            _Agencia_Id = value
        End Set
    End Property


    Public Property FTP_Id() As String
        Get
            Return _FTP_Id
        End Get
        Set(value As String)
            _FTP_Id = value
        End Set
    End Property

    Public Property Agencia_FTP_URL() As String
        Get
            Return _Agencia_FTP_URL
        End Get
        Set(value As String)
            _Agencia_FTP_URL = value
        End Set
    End Property


    Public Property Fec_Actualizacion() As Date
        Get
            Return _Fec_Actualizacion
        End Get
        Set(value As Date)
            _Fec_Actualizacion = value
        End Set
    End Property


    Public Sub Initialize()
        _Emp_Id = 0
        _Prov_Id = 0
        _Agencia_Id = 0
        _FTP_Id = ""
        _Agencia_FTP_URL = ""
        ' Assigning the string to a Date relies on VB's implicit conversion, which compiles only
        ' with Option Strict Off.
        _Fec_Actualizacion = ("1900/01/01")

    End Sub
End Class
End Namespace
