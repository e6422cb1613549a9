' Holds one administrative charge definition for the wallet scheme: its id, name, amount,
' periodicity, active flag, execution date and a sequence number. Fields declared with Dim at
' class level are private, and each property passes straight through to its field.
Namespace WELVAVEX.AccesoTablas
Public Class TRegMonederoCobroAdministrativo
    Dim _Emp_Id As Integer
    Dim _Cobro_Id As Integer
    Dim _Cobro_Nombre As String
    Dim _Cobro_Monto As Double
    Dim _Cobro_Periodicidad As Int32
    Dim _Cobro_Activo As Boolean
    Dim _Fec_Ejecucion As Date
    Dim _Consecutivo As Int32
    ''' <summary>
    ''' The property is spelled Emp_id while its field is _Emp_Id. VB identifiers ignore case, so
    ''' callers may write either spelling, and any other member named Emp_Id would clash with this
    ''' one.
    ''' </summary>
    Public Property Emp_id() As Integer
        Get
            Return Me._Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property


    Public Property Cobro_Id() As Integer
        Get
            Return Me._Cobro_Id
        End Get
        Set(ByVal value As Integer)
            _Cobro_Id = value
        End Set
    End Property

    Public Property Cobro_Nombre() As String
        Get
            Return _Cobro_Nombre
        End Get
        Set(ByVal value As String)
            _Cobro_Nombre = value
        End Set
    End Property

    Public Property Cobro_Monto() As Double
        Get
            Return _Cobro_Monto
        End Get
        Set(ByVal value As Double)
            _Cobro_Monto = value
        End Set
    End Property

    Public Property Cobro_Periodicidad() As Int32
        Get
            Return _Cobro_Periodicidad
        End Get
        Set(ByVal value As Int32)
            _Cobro_Periodicidad = value
        End Set
    End Property

    Public Property Cobro_Activo() As Boolean
        Get
            Return _Cobro_Activo
        End Get
        Set(ByVal value As Boolean)
            _Cobro_Activo = value
        End Set
    End Property

    Public Property Fec_Ejecucion() As Date
        Get
            Return _Fec_Ejecucion
        End Get
        Set(ByVal value As Date)
            Me._Fec_Ejecucion = value
        End Set
    End Property

    ''' <summary>
    ''' Int32 and Integer are the same type, so this Integer property returns the Int32 field with
    ''' no conversion.
    ''' </summary>
    Public Property Consecutivo() As Integer
        Get
            Return Me._Consecutivo
        End Get
        Set(ByVal value As Integer)
            Me._Consecutivo = value
        End Set
    End Property
    ''' <summary>
    ''' Resets every field to zero, empty or False. The date string is turned into a Date by VB's
    ''' late implicit conversion, which is only allowed when Option Strict is Off.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _Cobro_Id = 0
        _Cobro_Monto = 0
        _Cobro_Periodicidad = 0
        _Cobro_Nombre = ""
        _Cobro_Activo = False
        _Fec_Ejecucion = "1900/01/01"
        _Consecutivo = 0
    End Sub
End Class
End Namespace
