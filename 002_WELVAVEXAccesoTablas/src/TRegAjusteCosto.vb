' Holds one cost-adjustment record as a plain mutable object with fifteen private fields. Each
' field has a property whose getter and setter read and write it directly, with no validation or
' conversion. Initialize puts every field back to a fixed default, so one instance can be reused
' from record to record. A freshly constructed instance is not the same as an initialized one: its
' strings and its DataSet start as Nothing and its dates at Date.MinValue, not at the empty
' strings and 1 January 1900 that Initialize writes.
Option Strict On
Option Explicit On
Imports System.Data

Namespace WELVAVEX.AccesoTablas
Public Class TRegAjusteCosto

#Region "Declaraciones"
    Private _Consecutivo As Integer
    Private _Emp_Id As Integer
    Private _Suc_Id As Integer
    ''' <summary>
    ''' Ajuste_Id is a Long while the other ids are Integer, so an Integer id widens into it without
    ''' loss.
    ''' </summary>
    Private _Ajuste_Id As Long
    Private _Tipo As Integer
    Private _Comentario As String
    Private _Estado As String
    Private _Usuario_Crea As Integer
    Private _Fecha_Crea As Date
    Private _Usuario_Aplica As Integer
    Private _Fecha_Aplica As Date
    ''' <summary>
    ''' The three cost amounts are stored independently. Nothing here derives Costo_Diferencia from
    ''' Costo_Actual and Costo_Nuevo, so changing Costo_Nuevo alone leaves Costo_Diferencia at
    ''' whatever was last assigned.
    ''' </summary>
    Private _Costo_Actual As Double
    Private _Costo_Nuevo As Double
    Private _Costo_Diferencia As Double
    Private _Detalle As DataSet

#End Region

#Region "Propiedades"

    Public Property Consecutivo() As Integer
        Get
            Return Me._Consecutivo
        End Get
        Set(ByVal Value As Integer)
            Me._Consecutivo = Value
        End Set
    End Property

    Public Property Emp_Id() As Integer
        Get
            Return Me._Emp_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Emp_Id = Value
        End Set
    End Property
    Public Property Suc_Id() As Integer
        Get
            Return Me._Suc_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Suc_Id = Value
        End Set
    End Property

    Public Property Ajuste_Id() As Long
        Get
            Return Me._Ajuste_Id
        End Get
        Set(ByVal Value As Long)
            Me._Ajuste_Id = Value
        End Set
    End Property

    Public Property Tipo() As Integer
        Get
            Return Me._Tipo
        End Get
        Set(ByVal Value As Integer)
            Me._Tipo = Value
        End Set
    End Property
    
    Public Property Comentario() As String
        Get
            Return Me._Comentario
        End Get
        Set(ByVal Value As String)
            Me._Comentario = Value
        End Set
    End Property

    Public Property Estado() As String
        Get
            Return Me._Estado
        End Get
        Set(ByVal Value As String)
            Me._Estado = Value
        End Set
    End Property

    Public Property Usuario_Crea() As Integer
        Get
            Return Me._Usuario_Crea
        End Get
        Set(ByVal Value As Integer)
            Me._Usuario_Crea = Value
        End Set
    End Property

    Public Property Fecha_Crea() As Date
        Get
            Return Me._Fecha_Crea
        End Get
        Set(ByVal Value As Date)
            Me._Fecha_Crea = Value
        End Set
    End Property

    Public Property Usuario_Aplica() As Integer
        Get
            Return Me._Usuario_Aplica
        End Get
        Set(ByVal Value As Integer)
            Me._Usuario_Aplica = Value
        End Set
    End Property

    Public Property Fecha_Aplica() As Date
        Get
            Return Me._Fecha_Aplica
        End Get
        Set(ByVal Value As Date)
            Me._Fecha_Aplica = Value
        End Set
    End Property
    Public Property Costo_Actual() As Double
        Get
            Return Me._Costo_Actual
        End Get
        Set(ByVal Value As Double)
            Me._Costo_Actual = Value
        End Set
    End Property
    Public Property Costo_Nuevo() As Double
        Get
            Return Me._Costo_Nuevo
        End Get
        Set(ByVal Value As Double)
            Me._Costo_Nuevo = Value
        End Set
    End Property
    Public Property Costo_Diferencia() As Double
        Get
            Return Me._Costo_Diferencia
        End Get
        Set(ByVal Value As Double)
            Me._Costo_Diferencia = Value
        End Set
    End Property
    ''' <summary>
    ''' The getter returns the same DataSet reference the record holds, so tables or rows changed
    ''' through the returned object are changed for this record too.
    ''' </summary>
    Public Property Detalle() As DataSet
        Get
            Return Me._Detalle
        End Get
        Set(ByVal Value As DataSet)
            Me._Detalle = Value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Resets every field so the instance can take a new record; none of the setters call it.
    ''' </summary>
    Public Sub Initialize()
        _Consecutivo = 0
        _Emp_Id = 0
        _Suc_Id = 0
        _Ajuste_Id = 0
        _Tipo = 0
        _Comentario = ""
        _Estado = ""
        _Usuario_Crea = 0
        ' Dates reset to 1 January 1900 rather than Date.MinValue, so code that checks for an
        ' unset date after Initialize must compare against that day. CDate parses the year-first
        ' string when this line runs.
        _Fecha_Crea = CDate("1900/01/01")
        _Usuario_Aplica = 0
        _Fecha_Aplica = CDate("1900/01/01")
        _Costo_Actual = 0
        _Costo_Nuevo = 0
        _Costo_Diferencia = 0
        ' After Initialize there is no DataSet, so a caller must assign Detalle before reading its
        ' tables, or it gets a NullReferenceException.
        _Detalle = Nothing
    End Sub

End Class
End Namespace
