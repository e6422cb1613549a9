' Holds one indicator notification record as plain properties over private backing fields, with
' Initialize to return the exposed fields to blank defaults; the class has no other logic.
Namespace WELVAVEX.AccesoTablas
''' <summary>
''' Notification entry for an indicator. Valor is a String here, unlike the Double
''' TRegSucursalIndicador.Valor.
''' </summary>
Public Class TRegSucursalIndicadorNotificacion

    ''' <summary>
    ''' With no constructor, the integer fields start at 0 and the string fields start as Nothing
    ''' until Initialize runs.
    ''' </summary>
    Private _Id As Integer
    Public Property Id() As Integer
        Get
            Return _Id
        End Get
        Set(ByVal value As Integer)
            _Id = value
        End Set
    End Property

    Private _Indicador_Id As Integer
    Public Property Indicador_Id() As Integer
        Get
            Return _Indicador_Id
        End Get
        Set(ByVal value As Integer)
            _Indicador_Id = value
        End Set
    End Property

    Private _Tipo As String
    Public Property Tipo() As String
        Get
            Return _Tipo
        End Get
        Set(ByVal value As String)
            _Tipo = value
        End Set
    End Property

    ''' <summary>
    ''' Free text, so any conversion to a number is left to whoever reads it.
    ''' </summary>
    Private _Valor As String
    Public Property Valor() As String
        Get
            Return _Valor
        End Get
        Set(value As String)
            _Valor = value
        End Set
    End Property

    Private _Fec_Actualizacion As DateTime

    Private _Usuario_Id As Integer
    Public Property Usuario_Id() As Integer
        Get
            Return _Usuario_Id
        End Get
        Set(value As Integer)
            _Usuario_Id = value
        End Set
    End Property


    ''' <summary>
    ''' Travels with the record beside its data, so a caller can check it after an operation.
    ''' </summary>
    Private _MensajeError As String
    Public Property MensajeError() As String
        Get
            Return _MensajeError
        End Get
        Set(value As String)
            _MensajeError = value
        End Set
    End Property

    ''' <summary>
    ''' Resets the ids to 0 and the strings to empty.
    ''' </summary>
    Public Sub Initialize()

        ' Writes the backing fields directly rather than through the setters, and gives strings an
        ' empty value instead of Nothing.
        _Id = 0
        _Indicador_Id = 0
        _Tipo = ""
        _Valor = ""
        _Usuario_Id = 0
        _MensajeError = ""

    End Sub
End Class
End Namespace
