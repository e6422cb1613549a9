' Pairs a VersionEstado result with a DataSet. Initialize sets VersionEstado.Fallo and Nothing, so
' an untouched result reads as Fallo with no data.
Imports System.Data
Imports WELVAVEX.AccesoTablas
Namespace WELVAVEX.AccesoTablas
Public Class TRegSegVersion

    Private _Operacion As VersionEstado
    Private _Datos As DataSet


    Public Property Operacion() As VersionEstado
        Get
            Return _Operacion
        End Get
        Set(ByVal value As VersionEstado)
            _Operacion = value
        End Set
    End Property

    Public Property Datos() As DataSet
        Get
            Return _Datos
        End Get
        Set(ByVal value As DataSet)
            _Datos = value
        End Set
    End Property

    ''' <summary>
    ''' Datos stays Nothing after this until a caller assigns a DataSet.
    ''' </summary>
    Public Sub Initialize()
        _Operacion = VersionEstado.Fallo
        _Datos = Nothing
    End Sub

End Class
End Namespace
