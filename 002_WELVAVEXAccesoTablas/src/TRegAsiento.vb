' Carries one Asiento record as plain properties, and each property reads or writes its private
' field without checks or conversions. The note beside each field gives the SQL column type it
' mirrors. Detalle holds related rows as a DataSet. Calling Initialize before filling an instance
' gives every field a defined default: empty strings, zero numbers, 1 January 1900 for dates and
' an empty DataSet for Detalle.
Imports System.Data.SqlClient
Namespace WELVAVEX.AccesoTablas
Public Class TRegAsiento

    Private _Emp_id As Integer      ''int Not NULL,
    Private _Cadena_id As Integer      ''int Not NULL,
    Private _Suc_id As Integer      ''int Not NULL,
    Private _Tipo As String      ''varchar(2) Not NULL,
    Private _Asiento_Id As Long      ''bigint Not NULL,
    Private _Estado As String      ''varchar(2) Not NULL,
    ''' <summary>
    ''' Credito_Total, Debito_Total and Diferencia are stored independently, and nothing here
    ''' derives Diferencia. Setting the totals to 100 and 80 leaves Diferencia at its old value
    ''' until the caller sets it to 20.
    ''' </summary>
    Private _Credito_Total As Double      ''float Null,
    Private _Debito_Total As Double      ''float Null,
    Private _Diferencia As Double      ''float NULL,
    Private _Usuario_Crea As Integer     ''int Not Null,
    ''' <summary>
    ''' _Usuario_Crea_Nombre has no column note and sits beside the numeric _Usuario_Crea. Nothing
    ''' here keeps the two in step.
    ''' </summary>
    Private _Usuario_Crea_Nombre As String
    Private _Fecha_Crea As Date      ''datetime Not Null,
    Private _Usuario_Envia As Integer     ''int Not Null,
    Private _Fecha_Envia As Date      ''datetime Not Null,

    ''' <summary>
    ''' _Detalle is a reference. The property hands out and stores the same DataSet object, so a
    ''' change made through one holder of that object is seen by every other holder.
    ''' </summary>
    Private _Detalle As DataSet

    Public Property Emp_id() As Integer      'int
        Get
            Emp_id = _Emp_id
        End Get
        Set(ByVal value As Integer)
            _Emp_id = value
        End Set
    End Property

    Public Property Cadena_id() As Integer      'int
        Get
            Cadena_id = _Cadena_id
        End Get
        Set(ByVal value As Integer)
            _Cadena_id = value
        End Set
    End Property
    Public Property Suc_id() As Integer      'int
        Get
            Suc_id = _Suc_id
        End Get
        Set(ByVal value As Integer)
            _Suc_id = value
        End Set
    End Property

    Public Property Usuario_Crea_Nombre() As String
        Get
            Usuario_Crea_Nombre = _Usuario_Crea_Nombre
        End Get
        Set(ByVal value As String)
            _Usuario_Crea_Nombre = value
        End Set
    End Property
    Public Property Tipo() As String      'varchar(2)
        Get
            Tipo = _Tipo
        End Get
        Set(ByVal value As String)
            _Tipo = value
        End Set
    End Property
    Public Property Asiento_Id() As Long    'bigint
        Get
            Asiento_Id = _Asiento_Id
        End Get
        Set(ByVal value As Long)
            _Asiento_Id = value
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

    Public Property Credito_Total() As Double      'float
        Get
            Credito_Total = _Credito_Total
        End Get
        Set(ByVal value As Double)
            _Credito_Total = value
        End Set
    End Property
    Public Property Debito_Total() As Double      'float
        Get
            Debito_Total = _Debito_Total
        End Get
        Set(ByVal value As Double)
            _Debito_Total = value
        End Set
    End Property

    Public Property Diferencia() As Double      'float
        Get
            Diferencia = _Diferencia
        End Get
        Set(ByVal value As Double)
            _Diferencia = value
        End Set
    End Property

    Public Property Usuario_Crea() As Integer      'int
        Get
            Usuario_Crea = _Usuario_Crea
        End Get
        Set(ByVal value As Integer)
            _Usuario_Crea = value
        End Set
    End Property

    Public Property Fecha_Crea() As Date      'datetime
        Get
            Fecha_Crea = _Fecha_Crea
        End Get
        Set(ByVal value As Date)
            _Fecha_Crea = value
        End Set
    End Property

    Public Property Usuario_Envia() As Integer      'int
        Get
            Usuario_Envia = _Usuario_Envia
        End Get
        Set(ByVal value As Integer)
            _Usuario_Envia = value
        End Set
    End Property

    Public Property Fecha_Envia() As Date      'datetime
        Get
            Fecha_Envia = _Fecha_Envia
        End Get
        Set(ByVal value As Date)
            _Fecha_Envia = value
        End Set
    End Property
    Public Property Detalle As DataSet
        Get
            Return _Detalle
        End Get
        Set(value As DataSet)
            _Detalle = value
        End Set
    End Property
    ''' <summary>
    ''' Resets every field declared in the class. Before it runs, strings are Nothing, dates are 1
    ''' January 0001 and Detalle is Nothing. After it runs, strings are empty, dates are 1 January
    ''' 1900 and Detalle is a new empty DataSet, so Detalle.Tables can be read without a null check.
    ''' </summary>
    Public Sub Initialize()
        _Emp_id = 0
        _Cadena_id = 0
        _Suc_id = 0
        _Tipo = ""
        _Asiento_Id = 0
        _Estado = ""
        _Credito_Total = 0
        _Debito_Total = 0
        _Diferencia = 0
        _Usuario_Crea = 0
        _Usuario_Crea_Nombre = ""
        ' The string is converted to a Date at run time, which compiles only with Option Strict
        ' Off. The year-first form yields 1 January 1900 at midnight.
        _Fecha_Crea = "1900/01/01"
        _Usuario_Envia = 0
        _Fecha_Envia = "1900/01/01"
        _Detalle = New DataSet
    End Sub
End Class
End Namespace
