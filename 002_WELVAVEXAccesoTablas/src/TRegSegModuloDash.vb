' Holds a module record: Modulo_Id, a name, four separate version integers, a Versiones_Atras
' count, an AssemblyName string and an update date. Each property reads and writes its field
' directly. Initialize zeroes the numbers, empties the strings and sets the date to 1900/01/01.
Namespace WELVAVEX.AccesoTablas

Public Class TRegSegModuloDash
    Private _Modulo_Id As Integer
    Private _Nombre As String
    ''' <summary>
    ''' Major, Minor, Release and Build are kept as four independent integers that nothing here
    ''' combines or orders. Any comparison or formatted version string has to be built by the caller
    ''' from all four.
    ''' </summary>
    Private _Major As Integer
    Private _Minor As Integer
    Private _Release As Integer
    Private _Build As Integer
    Private _Versiones_Atras As Integer
    Private _AssemblyName As String
    Private _Fec_Actualizacion As Date

    Property Modulo_Id As Integer
        Get
            Return _Modulo_Id
        End Get
        Set
            _Modulo_Id = Value
        End Set
    End Property

    Property Nombre As String
        Get
            Return _Nombre
        End Get
        Set
            _Nombre = Value
        End Set
    End Property

    Property Major As Integer
        Get
            Return _Major
        End Get
        Set
            _Major = Value
        End Set
    End Property

    Property Minor As Integer
        Get
            Return _Minor
        End Get
        Set
            _Minor = Value
        End Set
    End Property

    Property Release As Integer
        Get
            Return _Release
        End Get
        Set
            _Release = Value
        End Set
    End Property

    Property Build As Integer
        Get
            Return _Build
        End Get
        Set
            _Build = Value
        End Set
    End Property

    Property Versiones_Atras As Integer
        Get
            Return _Versiones_Atras
        End Get
        Set
            _Versiones_Atras = Value
        End Set
    End Property

    Property AssemblyName As String
        Get
            Return _AssemblyName
        End Get
        Set
            _AssemblyName = Value
        End Set
    End Property
    Property Fec_Actualizacion As Date
        Get
            Return _Fec_Actualizacion
        End Get
        Set
            _Fec_Actualizacion = Value
        End Set
    End Property

    Sub Initialize()
        _Modulo_Id = 0
        _Nombre = ""
        _Major = 0
        _Minor = 0
        _Release = 0
        _Build = 0
        _Versiones_Atras = 0
        _AssemblyName = ""
        _Fec_Actualizacion = "1900/01/01"
    End Sub
End Class

End Namespace
