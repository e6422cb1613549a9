' Provides the leaf expressions of the SQL builder: literal values, raw or quoted text fragments,
' and the select-all star. Each class is a TExpSimples whose Fx(BD) returns its SQL text for the
' dialect chosen by BD and whose Value(BD) is what a select list uses. TValue does most of the
' work, turning a .NET value into a SQL literal according to its runtime type. It has an MSSQL
' rendering and a rendering for other databases, which differ mainly in how dates are written.
Option Strict On
#Region "Class TValue"

''' <summary>
''' Holds one .NET value and renders it as a SQL literal. A Nothing value is stored as the string
''' "0", so it renders as the quoted text '0', not as NULL.
''' </summary>
Public Class TValue
    Inherits TExpSimples

#Region "Atributos"
    Private _Value As Object
    ''' <summary>
    ''' When True, a string value is treated as subquery text and written inside parentheses instead
    ''' of as a quoted literal.
    ''' </summary>
    Private _SubQuery As Boolean = False
#End Region

#Region "Metodos"

    Public Sub New(ByVal pValue As Object)
        MyBase.New()
        _TipoExp = "ExpSimplesValue"
        If pValue Is Nothing Then
            _Value = "0"
        Else
            _Value = pValue
        End If
        _NameCampo = ""
    End Sub

    Public Sub New(ByVal pValue As Object, ByVal pNameCampo As String)
        MyBase.New()
        _TipoExp = "ExpSimplesValue"
        If pValue Is Nothing Then
            _Value = "0"
        Else
            _Value = pValue
        End If
        _NameCampo = pNameCampo
    End Sub

    Public Sub New(ByVal pValue As Object, ByVal pNameCampo As String, ByVal pSubQuery As Boolean)
        MyBase.New()
        _SubQuery = False
        _TipoExp = "ExpSimplesValue"
        If pValue Is Nothing Then
            _Value = "0"
        Else
            _Value = pValue
        End If
        _NameCampo = pNameCampo
        _SubQuery = pSubQuery
    End Sub

    Public Overrides Function Value(ByVal BD As TipoBaseDatos) As String
        Value = Fx(BD) + " " + _NameCampo
    End Function
    Public Overrides Function Fx(ByVal BD As TipoBaseDatos) As String
        If BD = TipoBaseDatos.MSSQL Then
            Fx = ValueMSSQL()
        Else
            Fx = ValueORACLE()
        End If
    End Function

    Private Function ValueORACLE() As String
        ' Type checks are exact. A type not listed below, such as Single or Byte, falls through to
        ' the CStr path at the end.
        If _Value.GetType Is Type.GetType("System.String") Then
            If _SubQuery Then
                ' Every single quote is stripped from the subquery text and the result is stored
                ' back into _Value, so later calls see the stripped text too and any string
                ' literals inside the subquery lose their quotes.
                _Value = _Value.ToString.Replace("'", "")
                Return "(" + _Value.ToString.Trim + ")"
            Else
                ' Numeric-looking text drops its commas before quoting, so "1,250" becomes '1250'.
                ' This also overwrites _Value.
                If IsNumeric(_Value) Then
                    _Value = _Value.ToString.Replace(",", "")
                End If
                Dim vTexto As String = _Value.ToString.Trim
                ' A value that callers give already between quotes, such as "'AP'", is written as it stands between them.
                If vTexto.Length > 1 AndAlso vTexto.StartsWith("'") AndAlso vTexto.EndsWith("'") Then vTexto = vTexto.Substring(1, vTexto.Length - 2)
                ' Inner quotes are doubled, so it's is written as 'it''s'.
                Return "'" + vTexto.Replace("'", "''") + "'"
            End If
        Else
            If _Value.GetType Is Type.GetType("System.DateTime") Then
                ' Only the hour or the minute decides whether the time is kept. A value at
                ' 00:00:45 is written as a date alone, which drops the seconds.
                If CDate(_Value).Hour > 0 Or CDate(_Value).Minute > 0 Then
                    If CDate(_Value).Hour < 12 Then
                        ' The text uses a 12-hour clock with the culture's AM/PM designator, with
                        ' dots removed for cultures that write it as a.m. The AM or PM mask is
                        ' chosen by the hour. For 14:05:09 in a culture whose designator is PM,
                        ' the time part is 02:05:09PM.
                        Return " TO_DATE('" + Format(CDate(_Value), "yyyyMMdd hh:mm:sstt").Replace(".", "") + "', 'YYYYMMDD HH:MI:SSAM')"
                    Else
                        Return " TO_DATE('" + Format(CDate(_Value), "yyyyMMdd hh:mm:sstt").Replace(".", "") + "', 'YYYYMMDD HH:MI:SSPM')"
                    End If
                Else
                    Return " TO_DATE('" + Format(CDate(_Value), "yyyyMMdd").Replace(".", "") + "', 'YYYYMMDD')"
                End If
            ElseIf _Value.GetType Is Type.GetType("System.Double") Then
                ' Doubles and Decimals turn a decimal comma into a dot, so a culture that prints
                ' 2,5 still produces 2.5.
                Return _Value.ToString.Replace(",", ".")
            ElseIf _Value.GetType Is Type.GetType("System.Int16") Then
                Return _Value.ToString.Replace(",", "")
            ElseIf _Value.GetType Is Type.GetType("System.Int32") Then
                Return _Value.ToString.Replace(",", "")
            ElseIf _Value.GetType Is Type.GetType("System.Int64") Then
                Return _Value.ToString.Replace(",", "")
            ElseIf _Value.GetType Is Type.GetType("System.Decimal") Then
                Return _Value.ToString.Replace(",", ".")
            ElseIf _Value.GetType Is Type.GetType("System.Boolean") Then
                ' Booleans are written as 1 or 0.
                Return CStr(IIf(CBool(_Value), 1, 0))
            End If
            Dim rvalue As String = CStr(_Value)
            Return rvalue.Replace(",", ".")
        End If
    End Function

    ''' <summary>
    ''' Follows the same rules as ValueORACLE except for dates, which become plain quoted strings
    ''' instead of TO_DATE calls.
    ''' </summary>
    Private Function ValueMSSQL() As String
        If _Value.GetType Is Type.GetType("System.String") Then
            If _SubQuery Then
                _Value = _Value.ToString.Replace("'", "")
                Return "(" + _Value.ToString.Trim + ")"
            Else
                If IsNumeric(_Value) Then
                    _Value = _Value.ToString.Replace(",", "")
                End If
                Dim vTexto As String = _Value.ToString.Trim
                ' A value that callers give already between quotes, such as "'AP'", is written as it stands between them.
                If vTexto.Length > 1 AndAlso vTexto.StartsWith("'") AndAlso vTexto.EndsWith("'") Then vTexto = vTexto.Substring(1, vTexto.Length - 2)
                Return "'" + vTexto.Replace("'", "''") + "'"
            End If
        Else
            If _Value.GetType Is Type.GetType("System.DateTime") Then
                If CDate(_Value).Hour > 0 Or CDate(_Value).Minute > 0 Then
                    ' Uses a 24-hour clock, so 14:05:09 stays 14:05:09 after the yyyyMMdd part.
                    Return "'" + Format(CDate(_Value), "yyyyMMdd HH:mm:ss") + "'"
                Else
                    Return "'" + Format(CDate(_Value), "yyyyMMdd") + "'"
                End If
            ElseIf _Value.GetType Is Type.GetType("System.Double") Then
                Return _Value.ToString.Replace(",", ".")
            ElseIf _Value.GetType Is Type.GetType("System.Int16") Then
                Return _Value.ToString.Replace(",", "")
            ElseIf _Value.GetType Is Type.GetType("System.Int32") Then
                Return _Value.ToString.Replace(",", "")
            ElseIf _Value.GetType Is Type.GetType("System.Int64") Then
                Return _Value.ToString.Replace(",", "")
            ElseIf _Value.GetType Is Type.GetType("System.Decimal") Then
                Return _Value.ToString.Replace(",", ".")
            ElseIf _Value.GetType Is Type.GetType("System.Boolean") Then
                Return CStr(IIf(CBool(_Value), 1, 0))
            End If
            Dim rvalue As String = CStr(_Value)
            Return rvalue.Replace(",", ".")
        End If
    End Function

#End Region

End Class


#End Region

#Region "Class TConjunto"

''' <summary>
''' Passes a SQL fragment written by the caller through unchanged for both Value and Fx, with no
''' quoting and no alias.
''' </summary>
Public Class TConjunto
    Inherits TExpSimples

#Region "Metodos"
    Public Sub New(ByVal pValue As String)
        MyBase.New()
        _Campo = pValue
    End Sub

    Public Overrides Function Value(ByVal BD As TipoBaseDatos) As String
        Return _Campo
    End Function
    Public Overrides Function Fx(ByVal BD As TipoBaseDatos) As String
        Fx = _Campo
    End Function
#End Region
End Class

#End Region

#Region "Class TConjuntoString"

''' <summary>
''' Writes its text as one quoted SQL string literal with inner quotes doubled; Value is the same as
''' Fx.
''' </summary>
Public Class TConjuntoString
    Inherits TExpSimples

#Region "Metodos"
    Public Sub New(ByVal pValue As String)
        MyBase.New()
        _Campo = pValue
    End Sub

    Public Overrides Function Value(ByVal BD As TipoBaseDatos) As String
        Value = Fx(BD)
    End Function
    Public Overrides Function Fx(ByVal BD As TipoBaseDatos) As String
        Fx = "'" + _Campo.Replace("'", "''") + "'"
    End Function
#End Region
End Class

#End Region

#Region "Class TAsterisco"

''' <summary>
''' Renders the select-all star, qualified by the alias when one is given. An alias of t yields "t.*
''' ", and a blank or whitespace-only alias yields " * ".
''' </summary>
Public Class TAsterisco
    Inherits TExpSimples

#Region "Atributos"

    Protected _Alias As String

#End Region

#Region "Metodos"

    Public Sub New(ByVal pAlias As String)
        MyBase.New()
        _Alias = pAlias
        _NameCampo = ""
    End Sub

    Public Sub New()
        MyBase.New()
        _Alias = ""
        _NameCampo = ""
    End Sub

    Public Overrides Function Value(ByVal BD As TipoBaseDatos) As String
        Value = Fx(BD)
    End Function

    Public Overrides Function Fx(ByVal BD As TipoBaseDatos) As String
        If _Alias.Trim = "" Then
            Fx = " * "
        Else
            Fx = _Alias + ".* "
        End If
    End Function

#End Region

End Class

#End Region
