' One document line of a receipt: an integer document number and type plus the Double amount
' applied to it. TRegSAPRecibo holds a list of these in DetalleDocumentos.
Namespace WELVAVEX.AccesoTablas
Public Class TRegSAPReciboDetalleDocumentos
    Private _Documento As Integer
    Private _Tipo As Integer
    ''' <summary>
    ''' Double is binary floating point, so amounts like 0.10 are approximate. Totals over several
    ''' lines can differ in the last digits.
    ''' </summary>
    Private _Abono As Double


    Public Property Documento() As Integer
        Get
            Return _Documento
        End Get
        Set(value As Integer)
            _Documento = value
        End Set
    End Property

    Public Property Tipo() As Integer
        Get
            Return _Tipo
        End Get
        Set(value As Integer)
            _Tipo = value
        End Set
    End Property

    Public Property Abono() As Double
        Get
            Return _Abono
        End Get
        Set(value As Double)
            _Abono = value
        End Set
    End Property

End Class
End Namespace
