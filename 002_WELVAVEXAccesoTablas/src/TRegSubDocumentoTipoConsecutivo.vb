' Holds one sub-document type row: its key text, a name, an abbreviation, a destination and an
' update date. Each property stores and returns its text unchanged, with no length or format
' limits. Initialize empties the texts and sets the fixed reset date.
Namespace WELVAVEX.AccesoTablas
''' <summary>
''' Unlike the other records here, this one has no company id; Tipo_Consecutivo is the only
''' identifying field.
''' </summary>
Public Class TRegSubDocumentoTipoConsecutivo
    ''' <summary>
    ''' Key kept as text. It is Nothing on a new instance and an empty string after Initialize.
    ''' </summary>
    Private _Tipo_Consecutivo As String
    Private _Tipo_Nombre As String
    Private _Tipo_Abreviatura As String
    ''' <summary>
    ''' Free text; nothing here restricts it to a set of known values.
    ''' </summary>
    Private _Tipo_Destino As String
    ''' <summary>
    ''' DateTime.MinValue on a new instance; 1900-01-01 after Initialize.
    ''' </summary>
    Private _Fec_Actualizacion As DateTime

    Public Property Tipo_Consecutivo() As String
        Get
            Return Me._Tipo_Consecutivo
        End Get
        Set(ByVal value As String)
            Me._Tipo_Consecutivo = value
        End Set
    End Property

    Public Property Tipo_Nombre() As String
        Get
            Return Me._Tipo_Nombre
        End Get
        Set(ByVal value As String)
            Me._Tipo_Nombre = value
        End Set
    End Property

    Public Property Tipo_Abreviatura() As String
        Get
            Return Me._Tipo_Abreviatura
        End Get
        Set(ByVal value As String)
            Me._Tipo_Abreviatura = value
        End Set
    End Property

    Public Property Tipo_Destino() As String
        Get
            Return Me._Tipo_Destino
        End Get
        Set(ByVal value As String)
            Me._Tipo_Destino = value
        End Set
    End Property

    Public Property Fec_Actualizacion() As DateTime
        Get
            Return Me._Fec_Actualizacion
        End Get
        Set(ByVal value As DateTime)
            Me._Fec_Actualizacion = value
        End Set
    End Property

    ''' <summary>
    ''' All texts become empty and the date becomes 1900-01-01.
    ''' </summary>
    Public Sub Initialize()
        Me._Tipo_Consecutivo = ""
        Me._Tipo_Nombre = ""
        Me._Tipo_Abreviatura = ""
        Me._Tipo_Destino = ""
        ' The text is converted at run time to 1900-01-01 00:00.
        Me._Fec_Actualizacion = "1900/01/01"
    End Sub
End Class
End Namespace
