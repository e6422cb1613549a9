' Holds one payment type record: Tipo_Id and Tipo_Nombre name the type, Consecutivo is a separate
' Long counter, and Codigo_Interfaz holds an external code as text. Values pass straight through
' the properties, and Initialize resets every field so an instance can be reused.
Namespace WELVAVEX.AccesoTablas
''' <summary>
''' A payment type with its Codigo_Interfaz. Consecutivo is a Long, wider than the Integer Tipo_Id,
''' so it can go past 2,147,483,647.
''' </summary>
Public Class TRegTipoForma_Pago
    Private _Consecutivo As Long
    Private _Tipo_Id As Integer
    Private _Tipo_Nombre As String
    Private _Fec_Actualizacion As Date
    ''' <summary>
    ''' Kept as a String rather than a number, so leading zeros or letters in the code are kept as
    ''' given.
    ''' </summary>
    Private _Codigo_Interfaz As String
    Public Property Consecutivo() As Long
        Get
            Return Me._Consecutivo
        End Get

        Set(ByVal value As Long)
            Me._Consecutivo = value
        End Set
    End Property
    Public Property Tipo_Id() As Integer
        Get
            Return Me._Tipo_Id
        End Get

        Set(ByVal value As Integer)
            Me._Tipo_Id = value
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
    Public Property Fec_Actualizacion() As Date
        Get
            Return Me._Fec_Actualizacion
        End Get

        Set(ByVal value As Date)
            Me._Fec_Actualizacion = value
        End Set
    End Property
    Public Property Codigo_Interfaz() As String
        Get
            Return Me._Codigo_Interfaz
        End Get

        Set(ByVal value As String)
            Me._Codigo_Interfaz = value
        End Set
    End Property
    ''' <summary>
    ''' Resets to zero, "" and the 1 January 1900 date.
    ''' </summary>
    Public Sub Initialize()

        Me._Consecutivo = 0
        Me._Tipo_Id = 0
        Me._Tipo_Nombre = ""
        ' Uses the same 1 January 1900 marker as the other record types for an unset update date,
        ' converted from the string at run time.
        Me._Fec_Actualizacion = "1900/01/01"
        Me._Codigo_Interfaz = ""
    End Sub
End Class
End Namespace
