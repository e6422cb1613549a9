''' <summary>
''' A column, or a piece of SQL text, in a query. Fx gives "Alias.Campo", or the text alone when
''' there is no alias; Value adds the name the column takes in a select list.
''' </summary>
Public Class TField
    Inherits TExpSimples
    Protected _Alias As String

    Public Sub New(ByVal pCampo As String)
        Me.New("", pCampo, "")
    End Sub
    Public Sub New(ByVal pAlias As String, ByVal pCampo As String)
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
