' Holds one record as plain fields behind read/write properties, with no logic beyond storing what
' callers assign. The scalar fields carry the Emp_id, Suc_id and Dist_id values, a status text, a
' comment, a percentage, Politica and tipo codes, a Boleta_id, and which user created and applied
' the record and when. Two DataSets carry detail rows for articles and orders. The class only
' holds references to them and never fills or reads them. Initialize is the only method and
' returns every field to a default, so a caller reusing an instance calls it before filling the
' properties again.
Namespace WELVAVEX.AccesoTablas
Public Class TRegDistribucion1

    Private _Emp_id As Integer
    Private _Suc_id As Integer
    Private _Dist_id As Long
    Private _Estado As String
    Private _Comentario As String
    Private _Porcentaje As Double
    Private _Politica As Integer
    Private _tipo As Integer
    Private _Boleta_id As Long
    Private _Fecha_Crea As DateTime
    Private _Fecha_Aplica As DateTime
    Private _Usuario_Crea As Long
    Private _Usuario_Aplica As Long
    ''' <summary>
    ''' Both DataSet fields hold references. The setters store the caller's object itself, so any
    ''' later change the caller makes to that DataSet shows through this record as well.
    ''' </summary>
    Private _DsArtDetalle As DataSet
    Private _DsPedDetalle As DataSet

    Public Property Emp_id() As Integer
        Get
            Return Me._Emp_id
        End Get
        Set(ByVal Valor As Integer)
            Me._Emp_id = Valor
        End Set
    End Property

    Public Property Suc_id() As Integer
        Get
            Return Me._Suc_id
        End Get
        Set(ByVal Valor As Integer)
            Me._Suc_id = Valor
        End Set
    End Property

    Public Property Dist_id() As Long
        Get
            Return Me._Dist_id
        End Get
        Set(ByVal Valor As Long)
            Me._Dist_id = Valor
        End Set
    End Property

    Public Property Estado() As String
        Get
            Return Me._Estado
        End Get
        Set(ByVal Valor As String)
            Me._Estado = Valor
        End Set
    End Property

    Public Property Comentario() As String
        Get
            Return Me._Comentario
        End Get
        Set(ByVal Valor As String)
            Me._Comentario = Valor
        End Set
    End Property

    Public Property Porcentaje() As Double
        Get
            Return Me._Porcentaje
        End Get
        Set(ByVal Valor As Double)
            Me._Porcentaje = Valor
        End Set
    End Property

    Public Property Politica() As Integer
        Get
            Return Me._Politica
        End Get
        Set(ByVal Valor As Integer)
            Me._Politica = Valor
        End Set
    End Property

    Public Property tipo() As Integer
        Get
            Return Me._tipo
        End Get
        Set(ByVal Valor As Integer)
            Me._tipo = Valor
        End Set
    End Property

    Public Property Boleta_id() As Long
        Get
            Return Me._Boleta_id
        End Get
        Set(ByVal Valor As Long)
            Me._Boleta_id = Valor
        End Set
    End Property

    Public Property Fecha_Crea() As DateTime
        Get
            Return Me._Fecha_Crea
        End Get
        Set(ByVal Valor As DateTime)
            Me._Fecha_Crea = Valor
        End Set
    End Property

    Public Property Fecha_Aplica() As DateTime
        Get
            Return Me._Fecha_Aplica
        End Get
        Set(ByVal Valor As DateTime)
            Me._Fecha_Aplica = Valor
        End Set
    End Property

    Public Property Usuario_Crea() As Long
        Get
            Return Me._Usuario_Crea
        End Get
        Set(ByVal Valor As Long)
            Me._Usuario_Crea = Valor
        End Set
    End Property

    Public Property Usuario_Aplica() As Long
        Get
            Return Me._Usuario_Aplica
        End Get
        Set(ByVal Valor As Long)
            Me._Usuario_Aplica = Valor
        End Set
    End Property


    Public Property DsPedDetalle() As DataSet
        Get
            Return Me._DsPedDetalle
        End Get
        Set(ByVal Valor As DataSet)
            Me._DsPedDetalle = Valor
        End Set
    End Property


    Public Property DsArtDetalle() As DataSet
        Get
            Return Me._DsArtDetalle
        End Get
        Set(ByVal Valor As DataSet)
            Me._DsArtDetalle = Valor
        End Set
    End Property

    ''' <summary>
    ''' Resets all fifteen fields. The two DataSets go to Nothing rather than to empty DataSets, so
    ''' after this call DsPedDetalle and DsArtDetalle must be assigned before any of their members
    ''' is used.
    ''' </summary>
    Public Sub Initialize()

        Me._Emp_id = 0
        Me._Suc_id = 0
        Me._Dist_id = 0
        Me._Estado = ""
        Me._Comentario = ""
        Me._Porcentaje = 0
        Me._Politica = 0
        Me._tipo = 0
        Me._Boleta_id = 0
        ' The string is turned into a DateTime at run time by Visual Basic's implicit
        ' String-to-Date conversion, which parses with the current culture. The result is 1 Jan
        ' 1900 rather than DateTime's own default of 1 Jan 0001.
        Me._Fecha_Crea = "1900/01/01"
        Me._Fecha_Aplica = "1900/01/01"
        Me._Usuario_Crea = 0
        Me._Usuario_Aplica = 0
        Me._DsPedDetalle = Nothing
        Me._DsArtDetalle = Nothing

    End Sub

End Class
End Namespace
