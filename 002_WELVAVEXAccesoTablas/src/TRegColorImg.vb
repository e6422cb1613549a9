' Pairs a System.Drawing.Color with an integer count and three further integers. All five are
' independent pass-through properties with no Initialize. A new instance starts with the default
' Color value, which is Color.Empty, and zeros.
Namespace WELVAVEX.AccesoTablas
Public Class TRegColorImg

    Private __Color As System.Drawing.Color
    Public Property _Color() As System.Drawing.Color
        Get
            Return __Color
        End Get
        Set(ByVal Value As System.Drawing.Color)
            __Color = Value
        End Set
    End Property

    ''' <summary>
    ''' _Apariciones is only stored. Nothing here increments it when _Color is set.
    ''' </summary>
    Private __Apariciones As Integer
    Public Property _Apariciones() As Integer
        Get
            Return __Apariciones
        End Get
        Set(ByVal Value As Integer)
            __Apariciones = Value
        End Set
    End Property

    ''' <summary>
    ''' _R, _G and _B are not derived from _Color. Setting any one of these leaves the other four
    ''' unchanged.
    ''' </summary>
    Private __R As Integer
    Public Property _R() As Integer
        Get
            Return __R
        End Get
        Set(ByVal Value As Integer)
            __R = Value
        End Set
    End Property

    Private __G As Integer
    Public Property _G() As Integer
        Get
            Return __G
        End Get
        Set(ByVal Value As Integer)
            __G = Value
        End Set
    End Property

    Private __B As Integer
    Public Property _B() As Integer
        Get
            Return __B
        End Get
        Set(ByVal Value As Integer)
            __B = value
        End Set
    End Property

End Class
End Namespace
