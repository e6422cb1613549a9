Namespace WELVAVEX.AccesoTablas
    ''' <summary>
    ''' The accounting filters (part 014): parent chain of a catalogue account, and entry type and
    ''' number range as numbers. A zero number or an empty text means no filter on that column.
    ''' </summary>
    Partial Public Class ParamFilter
        Public Padres As String
        Public intTipo As Integer
        Public NumeroInt As Integer
        Public NumeroHastaInt As Integer
    End Class
End Namespace
