''' <summary>
''' Builds the SQL text fragments that a query builder strings together: table or subquery sources,
''' CROSS APPLY, joins, WHERE and OR conditions, HAVING, ORDER BY, GROUP BY, insert assignments,
''' parameters and column definitions. Each object holds its parts until asked for text, then
''' renders them through a Value or Fx call for a given TipoBaseDatos. MSSQL and ORACLE get
''' different syntax in places. TWhere and THaving conditions start with " AND   ". The join and
''' OR-group classes rewrite that prefix into " ON ", " OR (", " (" or " OR " to change how the
''' condition attaches. Nested queries and unions have Genere_Query called just before their SQL is
''' read, so their text is rebuilt on every render.
''' </summary>
Public Class TFrom

    ''' <summary>
    ''' Table name used when neither a subquery nor a union was given; only the two table
    ''' constructors set it.
    ''' </summary>
    Protected _Table As String
    ''' <summary>
    ''' Each constructor sets at most one of _Query and _Union. value checks _Query first, then
    ''' _Union, and falls back to _Table.
    ''' </summary>
    Protected _Query As TQuery = Nothing
    Protected _Union As TUnion = Nothing
    Protected _Alias As String
    ''' <summary>
    ''' When true, the MSSQL table form gets WITH(NOLOCK). Both table constructors default it to
    ''' True, and the subquery and union constructors force it to False.
    ''' </summary>
    Protected _With_Hint As boolean

    Public sub new(ByVal pTable As String, ByVal pAlias As String, optional pWith_Hint as boolean = TRUE)

        _Table = pTable
        _Alias = pAlias
        _With_Hint = pWith_Hint

    End sub
    Public sub new(ByVal pTable As String, optional pWith_Hint as boolean = TRUE)

        _Table = pTable
        ' An empty alias still leaves its separating space in the MSSQL output, e.g. "dbo.Cliente
        ' WITH(NOLOCK) ".
        _Alias = ""
         _With_Hint = pWith_Hint
    End sub

    Public Sub new(ByVal pQuery As TQuery, ByVal pAlias As String)

        _Query = pQuery
        _Alias = pAlias
        _With_Hint = False

    End Sub
    Public Sub new(ByVal pUnion As TUnion, ByVal pAlias As String)

        _Union = pUnion
        _Alias = pAlias
        _With_Hint = false

    End Sub

    ''' <summary>
    ''' The MSSQL result ends with a space so the next fragment can be appended directly. For
    ''' example, table Cliente with alias c and the hint on gives "dbo.Cliente c WITH(NOLOCK) ", and
    ''' a subquery with alias s gives "(&lt;its SQL&gt;) s ".
    ''' </summary>
    Public Overridable Function value(ByVal BD As TipoBaseDatos) As String
        If BD = TipoBaseDatos.MSSQL Then
            If not isnothing(_Query) Then

                ' The subquery's SQL is regenerated here, so changes made to it after this source
                ' was built still appear in the output.
                _Query.Genere_Query()
                Return "(" & _Query.SQL & ") " & _Alias & " "
            else
                if not isnothing(_Union) Then

                    _Union.Genere_Query()
                    Return "(" & _Union.SQL & ") " & _Alias & " "
                else
                    If _With_Hint Then
                        Return "dbo." & _Table & Space(1) & _Alias & Space(1) & "WITH(NOLOCK) "
                    Else
                        Return "dbo." & _Table & Space(1) & _Alias & Space(1)
                    End If
                end if
            End If
        Else
            ' Other databases get only the table name and alias, with no schema prefix, no lock
            ' hint and no trailing space.
            Return _Table & Space(1) & _Alias
        End If
    End Function
End Class
Public Class TCrossApply
    ''' <summary>
    ''' SQL text placed verbatim inside the parentheses; it is neither generated nor checked here.
    ''' </summary>
    Protected _Query As String


    Protected _Alias As String

    Public Sub New(pQuery As String, pAlias As String)

        _Query = pQuery
        _Alias = pAlias

    End Sub
    Public Overridable Function Value(ByVal BD As TipoBaseDatos) As String


        ' BD does not change the output. For example, query "select top 1 x from t" and alias a
        ' give "CROSS APPLY ( select top 1 x from t) AS a"; an empty or Nothing alias drops the AS
        ' part.
        Return "CROSS APPLY ( " & _Query & ")" & If(String.IsNullOrEmpty(_Alias), "", " AS " & _Alias)


    End Function
End Class

Public Class TJoin
    Inherits TFrom
    ''' <summary>
    ''' Holds TWhere objects in the order they were added; value renders them in that order, and the
    ''' first one becomes the ON clause.
    ''' </summary>
    Protected _Where As New ArrayList
    Protected _Tipo As TTipoJoin
    ' Other names share these values, so the SQL keyword comes from here and not from ToString.
    Protected Shared ReadOnly _NombresTipo() As String = {"Left", "Right", "Inner", "Full"}
    Public Sub New(ByVal pTipo As TTipoJoin, ByVal pTable As String, ByVal pAlias As String, optional pWith_Hint as boolean = TRUE)    
        MyBase.new(pTable, pAlias, pWith_Hint)
        _Tipo = pTipo
    End Sub

    ''' <summary>
    ''' The alias is empty and the lock hint defaults to True through TFrom.
    ''' </summary>
    Public Sub New(ByVal pTipo As TTipoJoin, ByVal pTable As String)
        MyBase.new(pTable, "")
        _Tipo = pTipo
    End Sub

    ''' <summary>
    ''' Subquery joins never get the lock hint, because TFrom's query constructor sets it to False.
    ''' </summary>
    Public Sub New(ByVal pTipo As TTipoJoin, ByVal pQuery As TQuery, ByVal pAlias As String)
        MyBase.new(pQuery, pAlias)
        _Tipo = pTipo

    End Sub

    Public Overrides Function value(ByVal BD As TipoBaseDatos) As String
        Dim Wheres As String = ""


        Dim first As Boolean = True
        Dim _Item As TWhere

        ' Each condition comes from TWhere.Value with its " AND   " prefix, and only the first has
        ' that prefix swapped for " ON ". With two conditions the text reads " ON a.x = b.x" then
        ' " AND   a.y = b.y", each followed by a carriage return.
        For Each _Item In _Where
            If first Then
                Wheres = Wheres & _Item.Value(BD).Replace(" AND   ", " ON ") & vbCr
                first = False
            Else
                Wheres = Wheres & _Item.Value(BD) & vbCr
            End If
        Next _Item


        ' _NombresTipo is indexed by the numeric value of _Tipo, so those values must run 0 to 3
        ' in the order Left, Right, Inner, Full; any other value throws IndexOutOfRangeException.
        ' With no Where calls, Wheres stays empty and no ON clause is written.
        Return _NombresTipo(_Tipo) & " Join " & MyBase.Value(BD) & vbCr & Wheres
    End Function
    ''' <summary>
    ''' A left-out operator means Igual.
    ''' </summary>
    Public Overridable Function Where(ByVal Valor1 As TExpSimples, Optional ByVal Comparacion As OperadoresFiltros = OperadoresFiltros.Igual, Optional ByVal Valor2 As TExpSimples = Nothing) As TJoin
        ' Passes Nothing as the subquery, so join conditions always compare expressions. Returning
        ' Me lets several conditions be chained on one join.
        _Where.Add(New TWhere(Valor1, Comparacion, Valor2, Nothing))
        Return Me
    End Function
    ''' <summary>
    ''' Two-expression shorthand for an equality condition. Unlike the function overload it returns
    ''' nothing, so it cannot be chained.
    ''' </summary>
    Public Overridable Sub Where(ByVal Valor1 As TExpSimples, ByVal Valor2 As TExpSimples)
        _Where.Add(New TWhere(Valor1, OperadoresFiltros.Igual, Valor2, Nothing))
    End Sub

End Class

''' <summary>
''' One condition rendered as " AND   " plus a comparison. The right-hand side is a second
''' expression (_Valor2), or the parenthesized SQL of a subquery when _Valor3 is set.
''' </summary>
Public Class TWhere
    Protected _Valor1 As TExpSimples
    Protected _Comparacion As OperadoresFiltros
    Protected _Valor2 As TExpSimples
    ''' <summary>
    ''' When set, this subquery replaces _Valor2 as the right-hand side, and _Valor2 is not read.
    ''' </summary>
    Protected _Valor3 As TStandarQuery


    ''' <summary>A left-out operator means Igual.</summary>
    Public Sub New(ByVal Valor1 As TExpSimples, Optional ByVal Comparacion As OperadoresFiltros = OperadoresFiltros.Igual, Optional ByVal Valor2 As TExpSimples = Nothing, Optional ByVal Valor3 As TStandarQuery = Nothing)
        _Valor1 = Valor1
        _Valor2 = Valor2
        _Valor3 = Valor3
        _Comparacion = Comparacion
    End Sub
    ''' <summary>
    ''' An operator with no matching branch leaves the result empty. Es_Nulo and No_Es_Nulo never
    ''' read the right-hand side.
    ''' </summary>
    Public Overridable Function Value(ByVal BD As TipoBaseDatos) As String
        Dim a As String = ""
        If IsNothing(_Valor3) Then
            If _Comparacion = OperadoresFiltros.Diferente AndAlso IsNothing(_Valor2) Then
                ' Different from no value: the column holds one.
                a = " AND   " & _Valor1.Fx(BD) & " is not null"

            ElseIf _Comparacion = OperadoresFiltros.Diferente Then
                a = " AND   " & _Valor1.Fx(BD) & " <> " & _Valor2.Fx(BD)

            ElseIf _Comparacion = OperadoresFiltros.Igual Then
                a = " AND   " & _Valor1.Fx(BD) & " = " & _Valor2.Fx(BD)

            ElseIf _Comparacion = OperadoresFiltros.Mayor Then
                a = " AND   " & _Valor1.Fx(BD) & " > " & _Valor2.Fx(BD)

            ElseIf _Comparacion = OperadoresFiltros.MayorOIgual Then
                a = " AND   " & _Valor1.Fx(BD) & " >= " & _Valor2.Fx(BD)

            ElseIf _Comparacion = OperadoresFiltros.Menor Then
                a = " AND   " & _Valor1.Fx(BD) & " < " & _Valor2.Fx(BD)

            ElseIf _Comparacion = OperadoresFiltros.MenorOIgual Then
                a = " AND   " & _Valor1.Fx(BD) & " <= " & _Valor2.Fx(BD)

            ElseIf _Comparacion = OperadoresFiltros.Parecido Then
                ' On Oracle both sides are upper-cased so the match ignores letter case; other
                ' databases get no case folding here.
                If BD = TipoBaseDatos.ORACLE Then
                    ' The right-hand text has its surrounding single quotes trimmed and is
                    ' rewrapped in '%...%'. For example, a value rendered as 'ana' becomes Like
                    ' '%ANA%' on Oracle.
                    a = " AND   UPPER(" & _Valor1.Fx(BD).ToString & ")  Like '%" & _Valor2.Fx(BD).Trim("'"c).ToUpper & "%'"
                Else
                    a = " AND   " & _Valor1.Fx(BD).ToString & "  Like '%" & _Valor2.Fx(BD).Trim("'"c) & "%'"
                End If

            ElseIf _Comparacion = OperadoresFiltros.En Then
                ' Only the parentheses are added here, so _Valor2's text goes straight inside
                ' them; e.g. 1,2,3 gives in (1,2,3).
                a = " AND   " & _Valor1.Fx(BD) & " in (" & _Valor2.Fx(BD) & ")"
            ElseIf _Comparacion = OperadoresFiltros.No_En Then
                a = " AND   " & _Valor1.Fx(BD) & " not in (" & _Valor2.Fx(BD) & ")"
            ElseIf _Comparacion = OperadoresFiltros.Es_Nulo Then
                a = " AND   " & _Valor1.Fx(BD) & " is null"
            ElseIf _Comparacion = OperadoresFiltros.No_Es_Nulo Then
                a = " AND   " & _Valor1.Fx(BD) & " is not null"

            End If
        Else

            ' Regenerates the subquery's SQL before any branch below reads it.
            _Valor3.Genere_Query()

            If _Comparacion = OperadoresFiltros.Diferente Then
                a = " AND   " & _Valor1.Fx(BD) & " <> (" & _Valor3.SQL & ")"

            ElseIf _Comparacion = OperadoresFiltros.Igual Then
                a = " AND   " & _Valor1.Fx(BD) & " = (" & _Valor3.SQL & ")"

            ElseIf _Comparacion = OperadoresFiltros.Mayor Then
                a = " AND   " & _Valor1.Fx(BD) & " > (" & _Valor3.SQL & ")"

            ElseIf _Comparacion = OperadoresFiltros.MayorOIgual Then
                a = " AND   " & _Valor1.Fx(BD) & " >= (" & _Valor3.SQL & ")"

            ElseIf _Comparacion = OperadoresFiltros.Menor Then
                a = " AND   " & _Valor1.Fx(BD) & " < (" & _Valor3.SQL & ")"

            ElseIf _Comparacion = OperadoresFiltros.MenorOIgual Then
                a = " AND   " & _Valor1.Fx(BD) & " <= (" & _Valor3.SQL & ")"

            ElseIf _Comparacion = OperadoresFiltros.Parecido Then
                If BD = TipoBaseDatos.ORACLE Then
                    ' The pattern is built in SQL by concatenating '%' around the subquery result,
                    ' because its value is known only when the query runs. Oracle uses || and
                    ' other databases use +.
                    a = " AND   UPPER(" & _Valor1.Fx(BD).ToString & ")  Like UPPER('%' || (" & _Valor3.SQL & ") || '%')"
                Else
                    a = " AND   " & _Valor1.Fx(BD).ToString & "  Like '%' + (" & _Valor3.SQL & ") + '%'"
                End If

            ElseIf _Comparacion = OperadoresFiltros.En Then
                a = " AND   " & _Valor1.Fx(BD) & " in (" & _Valor3.SQL & ")"
            ElseIf _Comparacion = OperadoresFiltros.No_En Then
                a = " AND   " & _Valor1.Fx(BD) & " not in (" & _Valor3.SQL & ")"
            ElseIf _Comparacion = OperadoresFiltros.Es_Nulo Then
                ' The null tests ignore the subquery, though it has already been generated above.
                a = " AND   " & _Valor1.Fx(BD) & " is null"
            ElseIf _Comparacion = OperadoresFiltros.No_Es_Nulo Then
                a = " AND   " & _Valor1.Fx(BD) & " is not null"

            End If

        End If
        Return a
    End Function

End Class

''' <summary>
''' Same comparisons as TWhere, but prefixed with " OR   " and always against a second expression.
''' It has no subquery form and no special case for Diferente with no value.
''' </summary>
Public Class TWhereOR
    Protected _Valor1 As TExpSimples
    Protected _Comparacion As OperadoresFiltros
    Protected _Valor2 As TExpSimples


    Public Sub New(ByVal Valor1 As TExpSimples, ByVal Comparacion As OperadoresFiltros, ByVal Valor2 As TExpSimples)
        _Valor1 = Valor1
        _Valor2 = Valor2
        _Comparacion = Comparacion
    End Sub
    ''' <summary>
    ''' Operators outside the listed ones yield an empty string.
    ''' </summary>
    Public Overridable Function Value(ByVal BD As TipoBaseDatos) As String
        Dim a As String = ""
        If _Comparacion = OperadoresFiltros.Diferente Then
            a = " OR   " & _Valor1.Fx(BD) & " <> " & _Valor2.Fx(BD)

        ElseIf _Comparacion = OperadoresFiltros.Igual Then
            a = " OR   " & _Valor1.Fx(BD) & " = " & _Valor2.Fx(BD)

        ElseIf _Comparacion = OperadoresFiltros.Mayor Then
            a = " OR   " & _Valor1.Fx(BD) & " > " & _Valor2.Fx(BD)

        ElseIf _Comparacion = OperadoresFiltros.MayorOIgual Then
            a = " OR   " & _Valor1.Fx(BD) & " >= " & _Valor2.Fx(BD)

        ElseIf _Comparacion = OperadoresFiltros.Menor Then
            a = " OR   " & _Valor1.Fx(BD) & " < " & _Valor2.Fx(BD)

        ElseIf _Comparacion = OperadoresFiltros.MenorOIgual Then
            a = " OR   " & _Valor1.Fx(BD) & " <= " & _Valor2.Fx(BD)

        ElseIf _Comparacion = OperadoresFiltros.Parecido Then
            If BD = TipoBaseDatos.ORACLE Then
                a = " OR   UPPER(" & _Valor1.Fx(BD).ToString & ")  Like '%" & _Valor2.Fx(BD).Trim("'"c).ToUpper & "%'"
            Else
                a = " OR   " & _Valor1.Fx(BD).ToString & "  Like '%" & _Valor2.Fx(BD).Trim("'"c) & "%'"
            End If

        ElseIf _Comparacion = OperadoresFiltros.En Then
            a = " OR   " & _Valor1.Fx(BD) & " in (" & _Valor2.Fx(BD) & ")"
        ElseIf _Comparacion = OperadoresFiltros.No_En Then
            a = " OR   " & _Valor1.Fx(BD) & " not in (" & _Valor2.Fx(BD) & ")"
        ElseIf _Comparacion = OperadoresFiltros.Es_Nulo Then
            a = " OR   " & _Valor1.Fx(BD) & " is null"
        ElseIf _Comparacion = OperadoresFiltros.No_Es_Nulo Then
            a = " OR   " & _Valor1.Fx(BD) & " is not null"

        End If
        Return a
    End Function

End Class

''' <summary>
''' Renders two conditions as one OR group: the first condition's " AND" becomes " OR (" and the
''' group closes after the second. For example, " AND   a = 1" and " AND   b = 2" give " OR (   a =
''' 1 AND   b = 2)".
''' </summary>
Public Class TWhereOR2

    Protected _Valor1 As TWhere

    Protected _Valor2 As TWhere


    Public Sub New(ByVal Valor1 As TWhere, ByVal Valor2 As TWhere)
        _Valor1 = Valor1
        _Valor2 = Valor2
    End Sub
    Public Overridable Function Value(ByVal BD As TipoBaseDatos) As String

        Return _Valor1.Value(BD).Replace(" AND", " OR (") & _Valor2.Value(BD) & ")"

    End Function

End Class
''' <summary>
''' Like TWhereOR2, but when _EsPrimerWhere is true the group opens with " (" instead of " OR (".
''' That gives " (   a = 1 AND   b = 2)", which can stand as the first condition after WHERE.
''' </summary>
Public Class TWhereOR3

    Protected _Valor1 As TWhere

    Protected _Valor2 As TWhere
    Protected _EsPrimerWhere As Boolean

    Public Sub New(ByVal Valor1 As TWhere, ByVal Valor2 As TWhere, ByVal pEsPrimerWhere As Boolean)
        _EsPrimerWhere = pEsPrimerWhere
        _Valor1 = Valor1
        _Valor2 = Valor2
    End Sub
    Public Overridable Function Value(ByVal BD As TipoBaseDatos) As String


        If _EsPrimerWhere Then
            Return _Valor1.Value(BD).Replace(" AND", " (") & _Valor2.Value(BD) & ")"
        Else
            ' In this branch a missing second condition is allowed, and the group closes right
            ' after the first, e.g. " OR (   a = 1)".
            Return _Valor1.Value(BD).Replace(" AND", " OR (") & If(IsNothing(_Valor2), "", _Valor2.Value(BD)) & ")"
        End If

    End Function

End Class
'************************************************************************************************
Public Class TWhereOR4

    Protected _Valor1 As TWhere

    Protected _Valor2 As TWhere
    Protected _Valor3 As TWhere
    Protected _EsPrimerWhere As Boolean
    ''' <summary>
    ''' Read only when _EsPrimerWhere is false; in that case true opens the group with " (" rather
    ''' than " OR (".
    ''' </summary>
    Protected _EsPrimerOr As Boolean

    Public Sub New(ByVal pEsPrimerWhere As Boolean, ByVal pEsPrimerOr As Boolean, ByVal Valor1 As TWhere, Optional ByVal Valor2 As TWhere = Nothing, Optional ByVal Valor3 As TWhere = Nothing)

        _EsPrimerWhere = pEsPrimerWhere
        _EsPrimerOr = pEsPrimerOr
        _Valor1 = Valor1
        _Valor2 = Valor2
        _Valor3 = Valor3


    End Sub
    ''' <summary>
    ''' Builds one parenthesized group of up to three AND-joined conditions, skipping the second and
    ''' third when they are Nothing. The group opens with " (" if either flag says it comes first,
    ''' and with " OR (" otherwise, e.g. " OR (   a = 1 AND   b = 2)".
    ''' </summary>
    Public Overridable Function Value(ByVal BD As TipoBaseDatos) As String
        Dim a As String = ""

        If _EsPrimerWhere Then
            a = _Valor1.Value(BD).Replace(" AND", " (")
            If Not IsNothing(_Valor2) Then
                a = a & _Valor2.Value(BD)
            End If
            If Not IsNothing(_Valor3) Then
                a = a & _Valor3.Value(BD)
            End If
            Return a & ")"
        Else

            If _EsPrimerOr Then
                a = _Valor1.Value(BD).Replace(" AND", " (")
                If Not IsNothing(_Valor2) Then
                    a = a & _Valor2.Value(BD)
                End If
                If Not IsNothing(_Valor3) Then
                    a = a & _Valor3.Value(BD)
                End If
                Return a & ")"
            Else
                a = _Valor1.Value(BD).Replace(" AND", " OR (")
                If Not IsNothing(_Valor2) Then
                    a = a & _Valor2.Value(BD)
                End If
                If Not IsNothing(_Valor3) Then
                    a = a & _Valor3.Value(BD)
                End If
                Return a & ")"


            End If
        End If


    End Function

End Class
'***************************************************************************************************
Public Class TWhereOR5

    Protected _Valor1 As TWhere

    Protected _Valor2 As TWhere
    Protected _EsPrimerWhere As Boolean


    Public Sub New(ByVal pEsPrimerWhere As Boolean, ByVal Valor1 As TWhere, ByVal Valor2 As TWhere)

        _EsPrimerWhere = pEsPrimerWhere
        _Valor1 = Valor1
        _Valor2 = Valor2


    End Sub
    ''' <summary>
    ''' The first condition is kept as rendered; only the second has " AND" turned into " OR", and
    ''' then a closing parenthesis is added. For example, " AND   a = 1" and " AND   b = 2" give "
    ''' AND   a = 1 OR   b = 2)".
    ''' </summary>
    Public Overridable Function Value(ByVal BD As TipoBaseDatos) As String


        Return _Valor1.Value(BD) & _Valor2.Value(BD).Replace(" AND", " OR") & ")"

        
    End Function

End Class
'***************************************************************************************************
Public Class TWhereOR6

    Protected _Valor1 As TWhere

    Protected _Valor2 As TWhere
    Protected _Valor3 As TWhere
    Protected _EsPrimerWhere As Boolean


    Public Sub New(ByVal pEsPrimerWhere As Boolean, ByVal Valor1 As TWhere, ByVal Valor2 As TWhere, ByVal Valor3 As TWhere)

        _EsPrimerWhere = pEsPrimerWhere
        _Valor1 = Valor1
        _Valor2 = Valor2
        _Valor3 = Valor3

    End Sub
    ''' <summary>
    ''' Same as TWhereOR5, with a third condition also turned into an OR term before the closing
    ''' parenthesis.
    ''' </summary>
    Public Overridable Function Value(ByVal BD As TipoBaseDatos) As String
        
        Return _Valor1.Value(BD) & _Valor2.Value(BD).Replace(" AND", " OR") & _Valor3.Value(BD).Replace(" AND", " OR") & ")"

    End Function

End Class

''' <summary>
''' HAVING condition that compares either a TExpFunctionsGen or a TExpOperation against a TValue,
''' prefixed with " AND   " like TWhere.
''' </summary>
Public Class THaving
    Private _Valor1 As TExpFunctionsGen
    Private _ValorOp As TExpOperation
    Private _Comparacion As OperadoresFiltros
    Private _Valor2 As TValue

    Public Sub New(ByVal Valor1 As TExpFunctionsGen, ByVal Comparacion As OperadoresFiltros, ByVal Valor2 As TValue)
        _Valor1 = Valor1
        _Valor2 = Valor2
        _Comparacion = Comparacion
    End Sub
    Public Sub New(ByVal Valor1 As TExpOperation, ByVal Comparacion As OperadoresFiltros, ByVal Valor2 As TValue)
        ' Leaving _Valor1 as Nothing is what makes Value use _ValorOp instead.
        _Valor1 = Nothing
        _ValorOp = Valor1
        _Valor2 = Valor2
        _Comparacion = Comparacion
    End Sub
    ''' <summary>
    ''' Only the six equality and ordering operators are handled; any other operator yields an empty
    ''' string.
    ''' </summary>
    Public Function Value(ByVal BD As TipoBaseDatos) As String
        Dim a As String = ""
        If Not IsNothing(_Valor1) Then
            If _Comparacion = OperadoresFiltros.Diferente Then
                a = " AND   " & _Valor1.Fx(BD) & " <> " & _Valor2.Fx(BD)

            ElseIf _Comparacion = OperadoresFiltros.Igual Then
                a = " AND   " & _Valor1.Fx(BD) & " = " & _Valor2.Fx(BD)

            ElseIf _Comparacion = OperadoresFiltros.Mayor Then
                a = " AND   " & _Valor1.Fx(BD) & " > " & _Valor2.Fx(BD)

            ElseIf _Comparacion = OperadoresFiltros.MayorOIgual Then
                a = " AND   " & _Valor1.Fx(BD) & " >= " & _Valor2.Fx(BD)

            ElseIf _Comparacion = OperadoresFiltros.Menor Then
                a = " AND   " & _Valor1.Fx(BD) & " < " & _Valor2.Fx(BD)

            ElseIf _Comparacion = OperadoresFiltros.MenorOIgual Then
                a = " AND   " & _Valor1.Fx(BD) & " <= " & _Valor2.Fx(BD)

            End If
        Else
            If _Comparacion = OperadoresFiltros.Diferente Then
                a = " AND   " & _ValorOp.Fx(BD) & " <> " & _Valor2.Fx(BD)

            ElseIf _Comparacion = OperadoresFiltros.Igual Then
                a = " AND   " & _ValorOp.Fx(BD) & " = " & _Valor2.Fx(BD)

            ElseIf _Comparacion = OperadoresFiltros.Mayor Then
                a = " AND   " & _ValorOp.Fx(BD) & " > " & _Valor2.Fx(BD)

            ElseIf _Comparacion = OperadoresFiltros.MayorOIgual Then
                a = " AND   " & _ValorOp.Fx(BD) & " >= " & _Valor2.Fx(BD)

            ElseIf _Comparacion = OperadoresFiltros.Menor Then
                a = " AND   " & _ValorOp.Fx(BD) & " < " & _Valor2.Fx(BD)

            ElseIf _Comparacion = OperadoresFiltros.MenorOIgual Then
                a = " AND   " & _ValorOp.Fx(BD) & " <= " & _Valor2.Fx(BD)

            End If
        End If
        Return a
    End Function

End Class

Public Class TOrdenBy
    Private _Valor As TExpSimples
    Private _Tipo As TipoOrden
    Public Sub New(ByVal Valor As TExpSimples, ByVal pTipo As TipoOrden)
        _Valor = Valor
        _Tipo = pTipo
    End Sub
    ''' <summary>
    ''' Any TipoOrden other than Ascendente or Descendente renders the expression alone, with no
    ''' direction keyword.
    ''' </summary>
    Public Function Fx(ByVal BD As TipoBaseDatos) As String
        Select Case _Tipo
            Case TipoOrden.Ascendente
                Return _Valor.Fx(BD) & " Asc"
            Case TipoOrden.Descendente
                Return _Valor.Fx(BD) & " Desc"
            Case Else
                Return _Valor.Fx(BD)
        End Select
    End Function
End Class

Public Class TGroupBy
    Private _Valor As TExpSimples
    Public Sub New(ByVal Valor As TExpSimples)
        _Valor = Valor
    End Sub
    Public Function Fx(ByVal BD As TipoBaseDatos) As String
        Return _Valor.Fx(BD)
    End Function
End Class

Public Class TInto
    Private _Campo As String
    Private _Exp As TExpSimples
    Public ReadOnly Property Campo() As String
        Get
            Return _Campo
        End Get

    End Property
    ''' <summary>
    ''' Default property, so an item can be read as expresion(bd) as well as expresion.Exp(bd);
    ''' TInsert reads it to fill its value list.
    ''' </summary>
    Default Public ReadOnly Property Exp(ByVal Bd As TipoBaseDatos) As String
        Get
            Return _Exp.fx(Bd)
        End Get

    End Property
    Public Sub New(ByVal pCampo As String, ByVal pExp As TExpSimples)
        _Campo = pCampo
        _Exp = pExp
    End Sub
    ''' <summary>
    ''' Assignment form "     Campo = expr" with five leading spaces. TInsert in this document reads
    ''' Campo and Exp separately instead.
    ''' </summary>
    Public Function Value(ByVal Bd As TipoBaseDatos) As String
        Return "     " & _Campo & " = " & _Exp.fx(Bd)
    End Function

End Class
Public Class TParamSP
    Protected _Valor As TExpSimples
    Protected _Tipo As TTipoParamSP

    Public Sub New(ByVal pValue As TExpSimples, Optional ByVal ptipo As TTipoParamSP = TTipoParamSP.Input)
        _Tipo = ptipo
        _Valor = pValue

    End Sub

    ''' <summary>
    ''' Both database branches return the expression's own text, so the output depends on neither BD
    ''' nor _Tipo.
    ''' </summary>
    Public Function Fx(ByVal BD As TipoBaseDatos) As String
        If BD = TipoBaseDatos.MSSQL Then

            Return _Valor.Fx(BD)
        Else
            Return _Valor.Fx(BD)
        End If
    End Function
End Class

Public Class TParamFn
    Protected _Valor As TExpSimples


    Public Sub New(ByVal pValue As TExpSimples)

        _Valor = pValue

    End Sub

    Public Function Fx(ByVal BD As TipoBaseDatos) As String
        If BD = TipoBaseDatos.MSSQL Then

            Return _Valor.Fx(BD)
        Else
            Return _Valor.Fx(BD)
        End If
    End Function
End Class

''' <summary>
''' Column definition for a table script, made of name, type, optional length and default value;
''' only MSSQL gets any text.
''' </summary>
Public Class TColumn
    Protected _Campo As String
    Protected _Default As TValue
    Protected _Tipo As TTTypeColumn
    Protected _AceptaNulls As Boolean
    ''' <summary>
    ''' Only the four-argument constructor sets the length, and only VarChar columns write it.
    ''' </summary>
    Protected _Tamano As Integer
    Public Sub New(ByVal pCampo As String, ByVal pTipo As TTTypeColumn, ByVal pDefault As TValue)
        _Campo = pCampo
        _Tipo = pTipo
        _Default = pDefault
    End Sub
    Public Sub New(ByVal pCampo As String, ByVal pTipo As TTTypeColumn, ByVal pDefault As TValue, ByVal pTamano As Integer)
        _Campo = pCampo
        _Tipo = pTipo
        _Default = pDefault
        _Tamano = pTamano
    End Sub

    Public Overridable Function Value(ByVal BD As TipoBaseDatos) As String

        If BD = TipoBaseDatos.MSSQL Then
            Dim a As String = ""
            If _AceptaNulls Then
                a = "NOT NULL"
            End If
            ' The enum name of _Tipo is written as the SQL type name. VarChar also gets its
            ' length, so length 50 gives " Nombre VarChar (50) ..." before the default.
            Select Case _Tipo

                Case TTTypeColumn.VarChar
                    Return " " & _Campo & " " & _Tipo.ToString() & " (" & _Tamano.ToString & ") " & a & " Default( " & _Default.Value(BD) & " ) "
            End Select
            Return " " & _Campo & " " & _Tipo.ToString() & " " & a & " Default( " & _Default.Value(BD) & " ) "
        Else
            ' Other databases get an empty definition.
            Return ""
        End If
    End Function

End Class
