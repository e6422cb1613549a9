' Holds a file attached to an invoice observation within a company. It keeps the file's order, an
' Integer type code, its value as a string and its size. Properties pass values straight through,
' and Initialize clears all five fields to 0 or empty text.
Namespace WELVAVEX.AccesoTablas
Public Class TRegFacturaObservacionArchivo

    Dim _Emp_Id As Integer                            'Número de empresa al que pertenecen estos datos
    Dim _Archivo_Orden As Integer                     'Orden del archivo
    Dim _Archivo_Tipo As Integer                      'Tipo de archivo
    Dim _Archivo_Valor As String                      'Valor del archivo
    Dim _Archivo_Tamano As Integer                      'Tamaño del archivo  

    ''' <summary>
    ''' The property is Emp_id with a lower-case d while the field is _Emp_Id. Visual Basic ignores
    ''' case, so in VB code both spellings resolve to the same member.
    ''' </summary>
    Public Property Emp_id As Integer
        Get
            Emp_id = _Emp_Id
        End Get
        Set(ByVal Value As Integer)
            _Emp_Id = Value
        End Set
    End Property

    Public Property Archivo_Orden As Integer
        Get
            Archivo_Orden = _Archivo_Orden
        End Get
        Set(ByVal Value As Integer)
            _Archivo_Orden = Value
        End Set
    End Property

    Public Property Archivo_Tipo As Integer
        Get
            Archivo_Tipo = _Archivo_Tipo
        End Get
        Set(ByVal Value As Integer)
            _Archivo_Tipo = Value
        End Set
    End Property

    Public Property Archivo_Valor As String
        Get
            Archivo_Valor = _Archivo_Valor
        End Get
        Set(ByVal Value As String)
            _Archivo_Valor = Value
        End Set
    End Property

    ''' <summary>
    ''' Archivo_Tamano is an Integer, so a size above 2,147,483,647 cannot be stored.
    ''' </summary>
    Public Property Archivo_Tamano As Integer
        Get
            Archivo_Tamano = _Archivo_Tamano
        End Get
        Set(ByVal Value As Integer)
            _Archivo_Tamano = Value
        End Set
    End Property

    Public Sub Initialize()
        _Emp_Id = 0
        _Archivo_Orden = 0
        _Archivo_Tipo = 0
        _Archivo_Valor = ""
        _Archivo_Tamano = 0

    End Sub

End Class
End Namespace
