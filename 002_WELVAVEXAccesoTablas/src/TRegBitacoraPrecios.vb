' Carries one BitacoraPrecios record: company, bitacora id, user, date, an XML text, a state, a
' reversal date and user, and an optional DataSet of detail. Each property only reads or writes
' its private field. Initialize sets defined defaults before a record is filled.
Imports System.Data.SqlClient
Namespace WELVAVEX.AccesoTablas
Public Class TRegBitacoraPrecios

  
    Private _Emp_Id As Integer      ''int Not Null
    Private _Bitacora_Id As Long      ''char(12) Not Null
    Private _Usuario_Id As Long      ''smallint Not Null
    Private _Fecha As Date      ''datetime Not Null
    ''' <summary>
    ''' _XML is kept as a plain string, and nothing here parses it or checks that it is well-formed.
    ''' </summary>
    Private _XML As String
    Private _Estado As String      ''varchar(2) Null,
    Private _Fecha_Reversion As Date      ''datetime Not Null
    Private _Usuario_Reversion As Integer      ''smallint Not Null
    ''' <summary>
    ''' The DataSet is held by reference, so the getter returns the same object the setter stored.
    ''' </summary>
    Private _Detalle As DataSet ''dataset

    Public Property Emp_Id() As Integer      'int
        Get
            Emp_Id = _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property

    Public Property Bitacora_Id() As Long
        Get
            Bitacora_Id = _Bitacora_Id
        End Get
        Set(ByVal value As Long)
            _Bitacora_Id = value
        End Set
    End Property

    Public Property Usuario_Id() As Long
        Get
            Usuario_Id = _Usuario_Id
        End Get
        Set(ByVal value As Long)
            _Usuario_Id = value
        End Set
    End Property

    Public Property Fecha() As Date      'datetime
        Get
            Fecha = _Fecha
        End Get
        Set(ByVal value As Date)
            _Fecha = value
        End Set
    End Property

    Public Property XML() As String      'varchar(1000)
        Get
            XML = _XML
        End Get
        Set(ByVal value As String)
            _XML = value
        End Set
    End Property

    Public Property Detalle() As DataSet
        Get
            Detalle = _Detalle
        End Get
        Set(ByVal value As DataSet)
            _Detalle = value
        End Set
    End Property

    Public Property Estado() As String      'varchar(2)
        Get
            Estado = _Estado
        End Get
        Set(ByVal value As String)
            _Estado = value
        End Set
    End Property
    Public Property Fecha_Reversion() As Date      'datetime
        Get
            Fecha_Reversion = _Fecha_Reversion
        End Get
        Set(ByVal value As Date)
            _Fecha_Reversion = value
        End Set
    End Property

    Public Property Usuario_Reversion() As Integer
        Get
            Usuario_Reversion = _Usuario_Reversion
        End Get
        Set(ByVal value As Integer)
            _Usuario_Reversion = value
        End Set
    End Property
    ''' <summary>
    ''' Estado starts at "AP" rather than empty. Detalle starts as Nothing, so code reading Detalle
    ''' must first assign a DataSet or check for Nothing. Both dates start at 1 January 1900, and
    ''' both user ids start at 0.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _Bitacora_Id = 0
        _Usuario_Id = 0
        ' Converts the string to a Date at run time, which needs Option Strict Off, giving 1
        ' January 1900 at midnight.
        _Fecha = "1900/01/01"
        _XML = ""
        _Detalle = Nothing
        _Estado = "AP"
        _Fecha_Reversion = "1900/01/01"
        _Usuario_Reversion = 0
    End Sub
End Class
End Namespace
