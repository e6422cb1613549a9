' Builds SQL function text for two dialects: MSSQL, and every other TipoBaseDatos value, which
' gets forms such as DECODE, SUBSTR, TO_CHAR, TRIM, LENGTH and || concatenation. Each class holds
' one or more TExpresion operands, and its Fx renders them by calling Fx on those operands with
' the same BD, so nested expressions render recursively in one dialect. Value adds _NameCampo
' after Fx so the result can serve as a select-list column with an alias. TCase collects TWhen
' branches through AddWhen before Fx runs, and each TWhen renders either a "When ... Then" clause
' or a "value, result" pair for DECODE.
Option Strict On
#Region "Class WHEN"

''' <summary>
''' One branch of a TCase, holding a test expression, an optional second operand with its comparison
''' operator, and the result written when the branch matches.
''' </summary>
Public Class TWhen
#Region "Atributos"
    Private _Exp As TExpresion
    Private _Exp2 As TExpresion
    Private _Result As TExpresion
    ''' <summary>
    ''' Read only when _Exp2 is set. The two-argument constructor leaves it at Igual.
    ''' </summary>
    Private _Comparacion As OperadoresFiltros

#End Region

#Region "Metodos"
    ''' <summary>
    ''' Simple branch: with _Exp2 left Nothing, Fx writes " When exp Then result". The expression is
    ''' then matched against the CASE base expression, or in a searched CASE it must itself be a
    ''' condition.
    ''' </summary>
    Public Sub New(ByVal pExp As TExpresion, ByVal pResult As TExpresion)
        _Exp = pExp
        _Result = pResult
        _Exp2 = Nothing
        _Comparacion = OperadoresFiltros.Igual
    End Sub


    ''' <summary>
    ''' Branch with its own test, for example a.x &gt; 10, written as " When a.x &gt; 10 Then
    ''' result" in the When form.
    ''' </summary>
    Public Sub New(ByVal pExp As TExpresion, ByVal pComparacion As OperadoresFiltros, ByVal pExp2 As TExpresion, ByVal pResult As TExpresion)
        _Exp = pExp
        _Result = pResult
        _Exp2 = pExp2
        _Comparacion = pComparacion
    End Sub

    ''' <summary>
    ''' pBuscado is True for a CASE with no base expression: that form is written as When ... Then
    ''' on every database, as DECODE needs a base expression.
    ''' </summary>
    Public Function Fx(ByVal BD As TipoBaseDatos, Optional ByVal pBuscado As Boolean = False) As String
        Dim str As String

        ' The When form is used on MSSQL and for any searched CASE. Every other case gets the
        ' comma pair that DECODE expects.
        If BD = TipoBaseDatos.MSSQL OrElse pBuscado Then
            If _Exp2 Is Nothing Then
                Fx = " When " + _Exp.Fx(BD) + " Then " + _Result.Fx(BD)
                Exit Function
            Else
                ' Traced example: _Exp renders a.x, Mayor, _Exp2 renders 10 and the result renders
                ' 'H', which gives " When a.x > 10 Then 'H'".
                Select Case _Comparacion
                    Case OperadoresFiltros.Diferente
                        str = " <> "
                    Case OperadoresFiltros.Igual
                        str = " = "
                    Case OperadoresFiltros.Mayor
                        str = " > "
                    Case OperadoresFiltros.MayorOIgual
                        str = " >= "
                    Case OperadoresFiltros.Menor
                        str = " < "
                    Case OperadoresFiltros.MenorOIgual
                        str = " <= "
                    ' The null tests write only _Exp and leave _Exp2 out, although _Exp2 must be
                    ' non-Nothing to reach this Select.
                    Case OperadoresFiltros.Es_Nulo
                        Return " When " + _Exp.Fx(BD) + " is null Then " + _Result.Fx(BD)
                    Case OperadoresFiltros.No_Es_Nulo
                        Return " When " + _Exp.Fx(BD) + " is not null Then " + _Result.Fx(BD)
                    Case OperadoresFiltros.En
                        ' Usar cuando se necesite usar el In
                        str = " In "
                        ' _Exp2 is wrapped in parentheses, so it should render a comma list or a
                        ' subquery. For example, 1,2 gives " When a.x In (1,2) Then ...".
                        Return " When " + _Exp.Fx(BD) + str + "(" + _Exp2.Fx(BD) + ")" + " Then " + _Result.Fx(BD)
                    ' Any operator not listed above is written as equality.
                    Case Else
                        str = " =  "
                End Select
                Return " When " + _Exp.Fx(BD) + str + _Exp2.Fx(BD) + " Then " + _Result.Fx(BD)
            End If
        Else
            ' DECODE pair: only _Exp and _Result are written. TCase.Fx adds the comma that
            ' separates consecutive pairs.
            Return _Exp.Fx(BD) + ", " + _Result.Fx(BD)
        End If

    End Function
#End Region

End Class


#End Region

#Region "class TCASE"

''' <summary>
''' Renders a CASE expression on MSSQL or whenever there is no base expression. Otherwise it renders
''' DECODE with the base expression first, the branch pairs next and the optional default last.
''' </summary>
Public Class TCase
    Inherits TExpFunctions

#Region "Atributos"

    ''' <summary>
    ''' When Nothing, the CASE is searched: each TWhen must carry a full condition, and the When
    ''' form is used on every database.
    ''' </summary>
    Private _Exp As TExpresion ' Utlizar solo cuando en el WHEN se coloque un resultado como posible valor
    ''' <summary>
    ''' Holds TWhen objects in the order they were added. Fx iterates it as TWhen, so any other item
    ''' type would fail the cast during rendering.
    ''' </summary>
    Private _Lista As New ArrayList
    ''' <summary>
    ''' Nothing means the output has no Else part and no DECODE default.
    ''' </summary>
    Private _Else As TExpresion

#End Region

#Region "Metodos"

    Public Sub New(ByVal pExp As TExpresion)
        MyBase.New()
        _Exp = pExp
        _NameCampo = ""
        _Else = Nothing
    End Sub

    Public Sub New(ByVal pExp As TExpresion, ByVal pElse As TExpresion)
        MyBase.New()
        _Exp = pExp
        _NameCampo = ""
        _Else = pElse
    End Sub

    Public Sub New(ByVal pExp As TExpresion, ByVal pElse As TExpresion, ByVal pNameCampo As String)
        MyBase.New()
        _Exp = pExp
        _NameCampo = pNameCampo
        _Else = pElse
    End Sub

    Public Sub New(ByVal pExp As TExpresion, ByVal pNameCampo As String)
        MyBase.New()
        _Exp = pExp
        _NameCampo = pNameCampo
        _Else = Nothing
    End Sub

    ''' <summary>
    ''' Branches render in the order they are added, and that order decides which branch matches
    ''' first.
    ''' </summary>
    Public Sub AddWhen(ByVal pValor As TExpresion, ByVal pResult As TExpresion)
        _Lista.Add(New TWhen(pValor, pResult))
    End Sub

    Public Sub AddWhen(ByVal pValor1 As TExpresion, ByVal pComparacion As OperadoresFiltros, ByVal pValor2 As TExpresion, ByVal pResult As TExpresion)
        _Lista.Add(New TWhen(pValor1, pComparacion, pValor2, pResult))
    End Sub

    Public Overrides Function Value(ByVal BD As TipoBaseDatos) As String
        Value = Fx(BD) + " " + _NameCampo
    End Function
    Public Overrides Function Fx(ByVal BD As TipoBaseDatos) As String
        Dim ls_when As String
        ls_when = ""
        For Each obj As TWhen In _Lista
            ' Commas go only between DECODE pairs. None is written before the first branch,
            ' because ls_when is still empty, and none is written in the When form.
            If ls_when <> "" AndAlso BD <> TipoBaseDatos.MSSQL AndAlso _Exp IsNot Nothing Then ls_when += ","
            ' Passing _Exp Is Nothing as pBuscado makes searched branches use the When form even
            ' off MSSQL. Each branch ends with a carriage return, Chr(13).
            ls_when += obj.Fx(BD, _Exp Is Nothing) + CStr(Chr(13))
        Next


        ' Traced MSSQL example: base a.t, branches 1 to 'A' and 2 to 'B', Else 'Z'. The output is
        ' " Case a.t", CR, " When 1 Then 'A'", CR, " When 2 Then 'B'", CR, " Else 'Z' End ".
        If BD = TipoBaseDatos.MSSQL OrElse _Exp Is Nothing Then
            If _Exp IsNot Nothing Then
                If _Else IsNot Nothing Then
                    Fx = " Case " + _Exp.Fx(BD) + Chr(13) + ls_when + " Else " + _Else.Fx(BD) + " End "
                    Exit Function
                Else
                    Fx = " Case " + _Exp.Fx(BD) + Chr(13) + ls_when + " End "
                    Exit Function
                End If

            Else
                ' Searched form: nothing comes between Case and the first When.
                If _Else IsNot Nothing Then
                    Fx = " Case " + ls_when + " Else " + _Else.Fx(BD) + " End "
                    Exit Function
                Else
                    Fx = " Case " + ls_when + " End "
                    Exit Function
                End If
            End If
        Else
            ' Traced example: base a.t with branches 1 to 'A' and 2 to 'B'. The output is " DECODE
            ' ( a.t , ", CR, "1, 'A'", CR, ",2, 'B'", CR, then ",'Z' )" when the Else is 'Z'.
            If _Else IsNot Nothing Then
                Fx = " DECODE ( " + _Exp.Fx(BD) + " , " + Chr(13) + ls_when + "," + _Else.Fx(BD) + " ) "
            Else
                Fx = " DECODE ( " + _Exp.Fx(BD) + " , " + Chr(13) + ls_when + " ) "
            End If
        End If
    End Function
#End Region

End Class

#End Region

#Region "TSubString"

''' <summary>
''' Extracts part of a string by start position and length.
''' </summary>
Public Class TSubString
    Inherits TExpFunctions

#Region "Atributos"

    Private _Start As Integer
    Private _Length As Integer

    ' Usar solo si se necesita poner alias a la expresion
    Private _Alias As String

#End Region

#Region "Metodos"

    Public Sub New(ByVal pExpr As TExpresion, ByVal pstart As Integer, ByVal plength As Integer, ByVal pAlias As String)
        MyBase.New()
        ' CType throws InvalidCastException at run time if pExpr is not a TExpSimples.
        _Expr = CType(pExpr, TExpSimples)
        _Start = pstart
        _Length = plength

        'solo usado por SQL Server
        _Alias = pAlias
    End Sub

    Public Overrides Function Value(ByVal BD As TipoBaseDatos) As String
        ' No space is added before _NameCampo. On MSSQL, Fx ends with the alias right after ") ".
        Value = Fx(BD) + _NameCampo
    End Function
    Public Overrides Function Fx(ByVal BD As TipoBaseDatos) As String
        If BD = TipoBaseDatos.MSSQL Then
            ' Traced example: _Expr renders t.nombre, start 1, length 3, alias ini. The output is
            ' "Substring(t.nombre,1,3) ini".
            Fx = "Substring(" + _Expr.Fx(BD) + "," + CStr(_Start) + "," + CStr(_Length) + ") " + _Alias
        Else
            ' The non-MSSQL form writes _Expr.Fx, a dot and the inherited _Campo, which yields a
            ' qualified column name as the first argument.
            Fx = "SUBSTR(" + _Expr.Fx(BD) + "." + _Campo + "," + CStr(_Start) + "," + CStr(_Length) + ") "
        End If
    End Function

#End Region
End Class

#End Region

#Region "TIntegerToString"

Public Class TIntegerToString
    Inherits TExpFunctions

#Region "Atributos"

    ''' <summary>
    ''' Kept as text because it is only concatenated into the Varchar length.
    ''' </summary>
    Protected _Length As String

#End Region

#Region "Metodos"

    Public Sub New(ByVal expression As TExpresion, ByVal Length As Integer, ByVal NameCampo As String)
        Call MyBase.New()

        _Expr = CType(expression, TExpSimples)
        _NameCampo = NameCampo
        _Length = CStr(Length)
    End Sub

    Public Overrides Function Value(ByVal BD As TipoBaseDatos) As String
        Value = Fx(BD) + " " + _NameCampo
    End Function
    Public Overrides Function Fx(ByVal BD As TipoBaseDatos) As String
        If BD = TipoBaseDatos.MSSQL Then
            ' With Length 10 and an expression that renders x, the output is "Convert(Varchar(10 )
            ' , x )". The other dialect's TO_CHAR ignores the length.
            Fx = "Convert(Varchar(" + _Length + " ) , " + _Expr.Fx(BD) + " )"
        Else
            Fx = "TO_CHAR(" + _Expr.Fx(BD) + ")"
        End If

    End Function

#End Region

End Class

#End Region

#Region "TLower"

Public Class TLower
    Inherits TExpFunctions

#Region "Atributos"
    Private _Exp As TExpresion
#End Region

#Region "Metodos"

    Public Sub New(ByVal pExp As TExpresion)
        MyBase.New()
        _Exp = pExp
        _NameCampo = ""
    End Sub

    Public Sub New(ByVal pExp As TExpresion, ByVal pNameCampo As String)
        MyBase.New()
        _Exp = pExp
        _NameCampo = pNameCampo
    End Sub

    Public Overrides Function Value(ByVal BD As TipoBaseDatos) As String
        Value = Fx(BD) + " " + _NameCampo
    End Function
    Public Overrides Function Fx(ByVal BD As TipoBaseDatos) As String
        ' The same text is written for every database, so BD matters only for how _Exp itself
        ' renders.
        Fx = " LOWER( " + _Exp.Fx(BD) + ")"
    End Function

#End Region

End Class

#End Region

#Region "TUpper"

Public Class TUpper
    Inherits TExpFunctions

#Region "Atributos"
    Private _Exp As TExpresion
#End Region

#Region "Metodos"

    Public Sub New(ByVal pExp As TExpresion)
        MyBase.New()
        _Exp = pExp
        _NameCampo = ""
    End Sub

    Public Sub New(ByVal pExp As TExpresion, ByVal pNameCampo As String)
        MyBase.New()
        _Exp = pExp
        _NameCampo = pNameCampo
    End Sub

    Public Overrides Function Value(ByVal BD As TipoBaseDatos) As String
        Value = Fx(BD) + " " + _NameCampo
    End Function
    Public Overrides Function Fx(ByVal BD As TipoBaseDatos) As String
        ' The same text is written for every database, so BD matters only for how _Exp itself
        ' renders.
        Fx = " UPPER( " + _Exp.Fx(BD) + ")"
    End Function

#End Region

End Class

#End Region

#Region "TTrim"

Public Class TTrim
    Inherits TExpFunctions

#Region "Atributos"
    Private _Exp As TExpresion
#End Region

#Region "Metodos"

    Public Sub New(ByVal pExp As TExpresion)
        MyBase.New()
        _Exp = pExp
        _NameCampo = ""
    End Sub

    Public Sub New(ByVal pExp As TExpresion, ByVal pNameCampo As String)
        MyBase.New()
        _Exp = pExp
        _NameCampo = pNameCampo
    End Sub

    Public Overrides Function Value(ByVal BD As TipoBaseDatos) As String
        Value = Fx(BD) + " " + _NameCampo
    End Function
    Public Overrides Function Fx(ByVal BD As TipoBaseDatos) As String
        If BD = TipoBaseDatos.MSSQL Then
            ' MSSQL trims both ends by nesting LTRIM inside RTRIM. The other dialect uses a single
            ' TRIM.
            Fx = " LTRIM(RTRIM( " + _Exp.Fx(BD) + "))"
        Else
            Fx = " TRIM( " + _Exp.Fx(BD) + ")"
        End If
    End Function

#End Region

End Class

#End Region

#Region "TLength"

Public Class TLength
    Inherits TExpFunctions

#Region "Atributos"
    Private _Exp As TExpresion
#End Region

#Region "Metodos"

    Public Sub New(ByVal pExp As TExpresion)
        MyBase.New()
        _Exp = pExp
        _NameCampo = ""
    End Sub

    Public Sub New(ByVal pExp As TExpresion, ByVal pNameCampo As String)
        MyBase.New()
        _Exp = pExp
        _NameCampo = pNameCampo
    End Sub

    Public Overrides Function Value(ByVal BD As TipoBaseDatos) As String
        Value = Fx(BD) + " " + _NameCampo
    End Function
    Public Overrides Function Fx(ByVal BD As TipoBaseDatos) As String
        ' Only the function name differs between dialects: LEN on MSSQL, LENGTH otherwise.
        If BD = TipoBaseDatos.MSSQL Then
            Fx = " LEN( " + _Exp.Fx(BD) + ")"
        Else
            Fx = " LENGTH( " + _Exp.Fx(BD) + ")"
        End If
    End Function

#End Region

End Class

#End Region

#Region "TConvertToString"

Public Class TConvertToString
    Inherits TExpFunctions

#Region "Atributos"

    Private _Exp As TExpresion

    ''' <summary>
    ''' Style argument written as CONVERT's third argument on MSSQL. "" means no style is written.
    ''' </summary>
    Private _Tipo As String
    ''' <summary>
    ''' 0 means plain VARCHAR with no explicit length. It is read only when _Tipo is not "".
    ''' </summary>
    Private _Length As Integer

#End Region

#Region "Metodos"

    Public Sub New(ByVal pExp As TExpresion)
        MyBase.New()
        _Exp = pExp
        _NameCampo = ""
        _Tipo = ""
        _Length = 0
    End Sub

    Public Sub New(ByVal pExp As TExpresion, ByVal pTipo As String, ByVal pNameCampo As String)
        MyBase.New()
        _Exp = pExp
        ' _NameCampo is assigned twice here. Its final value is pNameCampo.
        _NameCampo = ""
        _Tipo = pTipo
        _NameCampo = pNameCampo
        _Length = 0
    End Sub

    Public Sub New(ByVal pExp As TExpresion, ByVal pNameCampo As String)
        MyBase.New()
        _Exp = pExp
        _NameCampo = pNameCampo
        _Tipo = ""
        _Length = 0
    End Sub

    Public Sub New(ByVal pExp As TExpresion, ByVal pTipo As String, ByVal pNameCampo As String, ByVal pLength As Integer)
        MyBase.New()
        _Exp = pExp
        _NameCampo = ""
        _Tipo = pTipo
        _NameCampo = pNameCampo
        _Length = pLength
    End Sub
    Public Overrides Function Value(ByVal BD As TipoBaseDatos) As String
        Value = Fx(BD) + " " + _NameCampo
    End Function
    Public Overrides Function Fx(ByVal BD As TipoBaseDatos) As String
        If BD = TipoBaseDatos.MSSQL Then
            ' MSSQL has three cases. With no style, VARCHAR(50) is used. A style with length 0
            ' gives plain VARCHAR. With style "101" and length 10, the output is
            ' "Convert(VarChar(10), x, 101)".
            If _Tipo = "" Then
                Fx = " CONVERT(VARCHAR(50), " + _Exp.Fx(BD) + ")"
            Else
                If _Length = 0 Then
                    Fx = " CONVERT(VARCHAR, " + _Exp.Fx(BD) + "," + _Tipo + ")"
                Else
                    Fx = "Convert(VarChar(" + CStr(_Length) + "), " + _Exp.Fx(BD) + ", " + _Tipo + ")"
                End If
            End If
        Else
            ' The other dialect ignores both _Tipo and _Length.
            Fx = " TO_CHAR( " + _Exp.Fx(BD) + ")"
        End If
    End Function

#End Region

End Class
#End Region

#Region "TConvertToDatetime"

Public Class TConvertToDatetime
    Inherits TExpFunctions

#Region "Atributos"

    Private _Exp As TExpresion

    ' 101 para fecha
    ' 108 para hora
    Private _Tipo As String

#End Region

#Region "Metodos"

    Public Sub New(ByVal pExp As TExpresion, ByVal pTipo As String)
        MyBase.New()
        _Exp = pExp
        _NameCampo = ""
        _Tipo = pTipo
    End Sub

    Public Sub New(ByVal pExp As TExpresion, ByVal pTipo As String, ByVal pNameCampo As String)
        MyBase.New()
        _Exp = pExp
        _NameCampo = pNameCampo
        _Tipo = pTipo

    End Sub

    Public Overrides Function Value(ByVal BD As TipoBaseDatos) As String
        Value = Fx(BD) + " " + _NameCampo
    End Function
    Public Overrides Function Fx(ByVal BD As TipoBaseDatos) As String
        If BD = TipoBaseDatos.MSSQL Then
            ' _Tipo is written as given, so an empty _Tipo leaves a trailing comma before ")".
            Fx = " CONVERT(datetime, " + _Exp.Fx(BD) + "," + _Tipo + ")"
        Else
            Fx = " TO_Datetime( " + _Exp.Fx(BD) + ")"
        End If
    End Function

#End Region


End Class

#End Region

#Region "TConcat"

''' <summary>
''' Joins two expressions with a literal separator between them, using + on MSSQL and || on other
''' databases.
''' </summary>
Public Class TConcat
    Inherits TExpFunctions

#Region "Atributos"

    Private _Valor1 As TExpresion
    Private _Valor2 As TExpresion

    Private _Separador As String

#End Region

#Region "Metodos"

    Public Sub New(ByVal pAlias1 As String, ByVal pCampo1 As String, ByVal pAlias2 As String, ByVal pCampo2 As String, _
                   ByVal pNombreCampo As String, ByVal pSeparador As String)
        MyBase.New()
        ' The alias/field constructors wrap each column in TConvertToString, so both operands
        ' render as strings: CONVERT(VARCHAR(50), ...) on MSSQL and TO_CHAR otherwise.
        _Valor1 = New TConvertToString(New TField(pAlias1, pCampo1))
        _Valor2 = New TConvertToString(New TField(pAlias2, pCampo2))
        _Separador = pSeparador
        _NameCampo = pNombreCampo
    End Sub

    Public Sub New(ByVal pValor1 As TExpresion, ByVal pValor2 As TExpresion, ByVal pNombreCampo As String, ByVal pSeparador As String)
        MyBase.New()
        _Valor1 = pValor1
        _Valor2 = pValor2
        _Separador = pSeparador
        _NameCampo = pNombreCampo
    End Sub

    Public Sub New(ByVal pValor1 As TExpresion, ByVal pValor2 As TExpresion, ByVal pSeparador As String)
        MyBase.New()
        _Valor1 = pValor1
        _Valor2 = pValor2
        _Separador = pSeparador
        _NameCampo = ""
    End Sub

    Public Sub New(ByVal pAlias1 As String, ByVal pCampo1 As String, ByVal pAlias2 As String, ByVal pCampo2 As String, ByVal pSeparador As String)
        MyBase.New()
        _Valor1 = New TConvertToString(New TField(pAlias1, pCampo1))
        _Valor2 = New TConvertToString(New TField(pAlias2, pCampo2))
        _Separador = pSeparador
        _NameCampo = ""
    End Sub

    Public Overrides Function Value(ByVal BD As TipoBaseDatos) As String
        Value = Fx(BD) + " " + _NameCampo
    End Function
    Public Overrides Function Fx(ByVal BD As TipoBaseDatos) As String
        If BD = TipoBaseDatos.MSSQL Then
            ' Replace doubles each single quote so the separator stays one string literal. For
            ' example, separator O'K renders as 'O''K'. A Nothing separator throws
            ' NullReferenceException here.
            Fx = _Valor1.Fx(BD) + " + '" + _Separador.Replace("'", "''") + "' + " + _Valor2.Fx(BD)
        Else
            Fx = _Valor1.Fx(BD) + " || '" + _Separador.Replace("'", "''") + "' || " + _Valor2.Fx(BD)
        End If
    End Function

#End Region

End Class
#End Region
