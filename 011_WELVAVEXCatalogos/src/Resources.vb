''' <summary>
''' The texts the part's messages are built from, under the resource names the calls use.
''' </summary>
Friend Class Resources
    ''' <summary>Goes before a line number, as in "Fila: 5. ...", like the other load messages.</summary>
    Friend Shared ReadOnly Property Lineas As String
        Get
            Return "Fila: "
        End Get
    End Property
End Class
