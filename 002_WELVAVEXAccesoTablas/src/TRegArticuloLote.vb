' Holds one lot record for an article as private fields. Each field sits behind a read/write
' property that stores and returns the value unchanged, with no validation on assignment.
' Initialize puts every field into a blank state. A new instance is not reset until Initialize is
' called, so until then its strings are Nothing and its dates are Date.MinValue.
Namespace WELVAVEX.AccesoTablas
Public Class TRegArticuloLote
    Private _Emp_Id As Integer
    Private _Id_Lote As Integer
    Private _Articulo_Id As String
    Private _Articulo_Nombre As String
    Private _Lote_Numero As String
    Private _Lote_Fecha_Vencimiento As Date
    ''' <summary>
    ''' Lote_Estado is False both on a new instance and after Initialize, so a caller must set it to
    ''' True explicitly.
    ''' </summary>
    Private _Lote_Estado As Boolean
    Private _Lote_Usuario_Modifica As Integer
    Private _Fec_Actualizacion As Date
    Private _Lote_Fecha_Ingreso As Date
    Private _Lote_Usuario_Nombre As String
    ''' <summary>
    ''' Lote_Articulo_Vence is a String, not a Boolean, so any text can be stored in it; nothing in
    ''' this class limits its values.
    ''' </summary>
    Private _Lote_Articulo_Vence As String

#Region "Campos"
    Public Property Emp_Id As Integer
        Set(ByVal Value As Integer)
            _Emp_Id = Value
        End Set
        Get
            Return _Emp_Id
        End Get
    End Property
    Public Property Id_Lote As Integer
        Set(ByVal Value As Integer)
            _Id_Lote = Value
        End Set
        Get
            Return _Id_Lote
        End Get
    End Property

    Public Property Articulo_Id As String
        Set(ByVal Value As String)
            _Articulo_Id = Value
        End Set
        Get
            Return _Articulo_Id
        End Get
    End Property
    Public Property Lote_Numero As String
        Set(ByVal Value As String)
            _Lote_Numero = Value
        End Set
        Get
            Return _Lote_Numero
        End Get
    End Property
    Public Property Lote_Estado As Boolean
        Set(ByVal Value As Boolean)
            _Lote_Estado = Value
        End Set
        Get
            Return _Lote_Estado
        End Get
    End Property
    Public Property Fec_Actualizacion As Date
        Set(ByVal Value As Date)
            _Fec_Actualizacion = Value
        End Set
        Get
            Return _Fec_Actualizacion
        End Get
    End Property
    Public Property Lote_Fecha_Vencimiento As Date
        Set(ByVal Value As Date)
            _Lote_Fecha_Vencimiento = Value
        End Set
        Get
            Return _Lote_Fecha_Vencimiento
        End Get
    End Property
    Public Property Lote_Usuario_Modifica As Integer
        Set(ByVal Value As Integer)
            _Lote_Usuario_Modifica = Value
        End Set
        Get
            Return _Lote_Usuario_Modifica
        End Get
    End Property
    Public Property Lote_Fecha_Ingreso As Date
        Set(ByVal Value As Date)
            _Lote_Fecha_Ingreso = Value
        End Set
        Get
            Return _Lote_Fecha_Ingreso
        End Get
    End Property
    Public Property Lote_Usuario_Nombre As String
        Set(ByVal Value As String)
            _Lote_Usuario_Nombre = Value
        End Set
        Get
            Return _Lote_Usuario_Nombre
        End Get
    End Property
    Public Property Lote_Articulo_Vence As String
        Set(ByVal Value As String)
            _Lote_Articulo_Vence = Value
        End Set
        Get
            Return _Lote_Articulo_Vence
        End Get
    End Property
    Public Property Articulo_Nombre As String
        Set(ByVal Value As String)
            _Articulo_Nombre = Value
        End Set
        Get
            Return _Articulo_Nombre
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Declared without an access modifier, so it is Public. Callers must invoke it explicitly
    ''' because no constructor runs it, and it overwrites every value set before the call.
    ''' </summary>
    Sub Initialize()
        _Emp_Id = 0
        _Id_Lote = 0
        _Articulo_Id = ""
        _Lote_Numero = ""
        ' The string is converted to a Date at run time by implicit conversion, giving 1 January
        ' 1900 as the reset value instead of Date's default of year 1. The same value is used for
        ' the other two dates reset below.
        _Lote_Fecha_Vencimiento = "1900/01/01"
        _Lote_Estado = False
        _Lote_Usuario_Modifica = 0
        _Fec_Actualizacion = "1900/01/01"
        _Lote_Fecha_Ingreso = "1900/01/01"
        _Lote_Usuario_Nombre = ""
        _Lote_Articulo_Vence = ""
        _Articulo_Nombre = ""
    End Sub

End Class
End Namespace
