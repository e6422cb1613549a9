' Holds one TRegCajaLector record keyed by Emp_Id, Suc_Id and Caja_Id. The record carries Puerto,
' BitsXSegundo, BitDato, Paridad, ParadaBit and ControlFujo settings plus two integer start/end
' pairs. All properties pass values straight to their private fields, so any range rule has to be
' enforced by the code that fills or reads the record. Initialize resets every field, including
' the keys.
Namespace WELVAVEX.AccesoTablas
Public Class TRegCajaLector


    ''' <summary>
    ''' These three integers together name the record. Nothing here stops two records from sharing
    ''' the same combination.
    ''' </summary>
    Private _Emp_Id As Integer
    Private _Suc_Id As Integer
    Private _Caja_Id As Integer
    Private _Puerto As String
    Private _BitsXSegundo As Integer
    Private _BitDato As Integer
    ''' <summary>
    ''' Paridad and ControlFujo are kept as free text and BitsXSegundo, BitDato and ParadaBit as
    ''' plain integers. This class does no conversion or validation, so an unexpected value is
    ''' stored as given and only shows up wherever the value is finally used.
    ''' </summary>
    Private _Paridad As String
    Private _ParadaBit As Integer
    Private _ControlFujo As String
    ''' <summary>
    ''' InicioCodigo and FinalCodigo are stored as a pair, and no check makes the start lower than
    ''' or equal to the end. For example, 5 and 2 are accepted as they are.
    ''' </summary>
    Private _InicioCodigo As Integer
    Private _FinalCodigo As Integer
    ''' <summary>
    ''' CodigoPeso is text, while its InicioPeso and FinalPeso positions are integers. As with the
    ''' other pair, the setters accept any order or sign.
    ''' </summary>
    Private _CodigoPeso As String
    Private _InicioPeso As Integer
    Private _FinalPeso As Integer
    Public Property Emp_Id() As Integer
        Get
            Return Me._Emp_Id
        End Get

        Set(ByVal value As Integer)
            Me._Emp_Id = value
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
    Public Property BitsXSegundo() As Integer
        Get
            Return Me._BitsXSegundo
        End Get

        Set(ByVal value As Integer)
            Me._BitsXSegundo = value
        End Set
    End Property
    Public Property BitDato() As Integer
        Get
            Return Me._BitDato
        End Get

        Set(ByVal value As Integer)
            Me._BitDato = value
        End Set
    End Property
    Public Property ParadaBit() As Integer
        Get
            Return Me._ParadaBit
        End Get

        Set(ByVal value As Integer)
            Me._ParadaBit = value
        End Set
    End Property
    Public Property Puerto() As String
        Get
            Return Me._Puerto
        End Get

        Set(ByVal value As String)
            Me._Puerto = value
        End Set
    End Property
    Public Property Paridad() As String
        Get
            Return Me._Paridad
        End Get

        Set(ByVal value As String)
            Me._Paridad = value
        End Set
    End Property

    Public Property ControlFujo() As String
        Get
            Return Me._ControlFujo
        End Get

        Set(ByVal value As String)
            Me._ControlFujo = value
        End Set
    End Property

    Public Property InicioCodigo() As Integer
        Get
            Return Me._InicioCodigo
        End Get

        Set(ByVal value As Integer)
            Me._InicioCodigo = value
        End Set
    End Property

    Public Property FinalCodigo() As Integer
        Get
            Return Me._FinalCodigo
        End Get

        Set(ByVal value As Integer)
            Me._FinalCodigo = value
        End Set
    End Property

    Public Property CodigoPeso() As String
        Get
            Return Me._CodigoPeso
        End Get

        Set(ByVal value As String)
            Me._CodigoPeso = value
        End Set
    End Property

    Public Property InicioPeso() As Integer
        Get
            Return Me._InicioPeso
        End Get

        Set(ByVal value As Integer)
            Me._InicioPeso = value
        End Set
    End Property

    Public Property FinalPeso() As Integer
        Get
            Return Me._FinalPeso
        End Get

        Set(ByVal value As Integer)
            Me._FinalPeso = value
        End Set
    End Property
    ''' <summary>
    ''' Resets all fourteen fields. The text settings become empty rather than Nothing, and every
    ''' number, including the three keys, becomes zero.
    ''' </summary>
    Public Sub Initialize()
        Me._Emp_Id = 0
        Me._Suc_Id = 0
        Me._Caja_Id = 0
        ' After reset, Puerto is empty text and BitsXSegundo is zero. A caller that reuses the
        ' object has to set these before relying on them.
        Me._Puerto = ""
        Me._BitsXSegundo = 0
        Me._ParadaBit = 0
        Me._Paridad = ""
        Me._ControlFujo = ""
        Me._BitDato = 0
        Me._InicioCodigo = 0
        Me._FinalCodigo = 0
        Me._CodigoPeso = ""
        Me._InicioPeso = 0
        Me._FinalPeso = 0
    End Sub
End Class
End Namespace
