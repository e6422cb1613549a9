Namespace WELVAVEX.AccesoTablas
Public Class TMes

    ''' <summary>
    ''' Builds a new list of Mes from the TTMes enum on each read and drops values of zero or below,
    ''' so callers may change the result freely.
    ''' </summary>
    Public Shared ReadOnly Property Lista_Meses As IList(Of Mes)
        Get
            Dim Lista = New List(Of Mes)
            For Each _id As Integer In [Enum].GetValues(GetType(WELVAVEX.AccesoTablas.TTMes))
                ' A member named A_B_ becomes "A B": underscores turn into spaces, then Trim
                ' removes the trailing one.
                Dim _Nombre As String = [Enum].GetName(GetType(WELVAVEX.AccesoTablas.TTMes), _id).Replace("_", " ").Trim
                Dim _obj As New Mes With {.Numero = _id, .Nombre = _Nombre}
                Lista.Add(_obj)
            Next
            Return Lista.Where(Function(a) a.Numero > 0).ToList
        End Get
    End Property


End Class
End Namespace
