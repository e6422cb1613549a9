''' <summary>
''' A column, or a piece of SQL text, in a query. Fx gives "Alias.Campo", or the text alone when
''' there is no alias; Value adds the name the column takes in a select list.
''' </summary>
Public Class TField
    Inherits TExpSimples
    Protected _Alias As String

    ''' <summary>An empty column: in New TCase(New TField, ...) it gives the CASE WHEN form.</summary>
    Public Sub New()
        Me.New("", "", "")
    End Sub
    Public Sub New(ByVal pCampo As String)
        Me.New("", pCampo, "")
    End Sub
    Public Sub New(ByVal pAlias As String, ByVal pCampo As String)
        Me.New(pAlias, pCampo, "")
    End Sub
    ''' <summary>
    ''' The (TField.AllCols, alias, campo) form: the same column as New(alias, campo).
    ''' </summary>
    Public NotInheritable Class TAllCols
    End Class
    Public Shared ReadOnly AllCols As New TAllCols
    Public Sub New(ByVal pTodas As TAllCols, ByVal pAlias As String, ByVal pCampo As String)
        Me.New(pAlias, pCampo, "")
    End Sub
    Public Sub New(ByVal pAlias As String, ByVal pCampo As String, ByVal pNameCampo As String)
        _Alias = pAlias
        _Campo = pCampo
        _NameCampo = pNameCampo
    End Sub

    Public Overrides Function Value(ByVal BD As TipoBaseDatos) As String
        Return Fx(BD) & " " & _NameCampo
    End Function
    Public Overrides Function Fx(ByVal BD As TipoBaseDatos) As String
        If Trim(_Alias) = "" Then Return _Campo
        Return _Alias & "." & _Campo
    End Function
End Class

''' <summary>
''' Turns a plain value into the expression that Into and Where take.
''' </summary>
Public Class TUtilField
    Public Shared Function GetValue(ByVal pValue As Object) As TExpSimples
        Return New TValue(pValue)
    End Function
End Class
