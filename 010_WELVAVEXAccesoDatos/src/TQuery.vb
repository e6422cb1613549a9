' Builds SQL text from lists of clause objects and runs it through a connection object. TSql holds
' the connection, the database kind, the generated text, the error message and the result table.
' TStandarQuery keeps lists of FROM, CROSS APPLY, WHERE, OR-group, EXISTS, GROUP BY and HAVING
' items and joins their rendered text into a fragment with no select list. TQuery adds the select
' list, DISTINCT, a row limit and ORDER BY to make a full statement, and TStoreProcedure builds an
' Exec call. Callers add items first and then call Open, Schema or Execute, which rebuild _Sql on
' every call. Failures are not thrown: these methods return False and leave the message in
' MSG_Error.
Imports System.Data
Imports System.Data.OleDb


''' <summary>
''' Adds a select list, DISTINCT, a row limit, manual grouping and ordering on top of the inherited
''' clause lists, and overrides Genere_Query to write the whole SELECT statement itself instead of
''' using the base concatenation.
''' </summary>
Public Class TQuery : Inherits TStandarQuery
    ''' <summary>
    ''' When True, the first select item is written after "Select Distinct" instead of "Select".
    ''' </summary>
    Protected _Distinct As Boolean
    ''' <summary>
    ''' A value of zero or more makes Genere_Query prefix the statement with "Set Rowcount N". The
    ''' constructor sets -1, which leaves the prefix out.
    ''' </summary>
    Protected _Top As Integer
    ''' <summary>
    ''' TExpresion items, written in the order they were added. Each item's TipoExp also decides
    ''' whether it is copied into the automatic GROUP BY list.
    ''' </summary>
    Protected _Select As ArrayList
    Protected _Ordenes As ArrayList
    ''' <summary>
    ''' TGroupBy items. When this list has any entries, it replaces the automatic GROUP BY built
    ''' from the select list.
    ''' </summary>
    Protected _Grupos_Manual As ArrayList
    ''' <summary>
    ''' Set to 0 before each Open or Schema, and to the number of returned rows only when the call
    ''' succeeds.
    ''' </summary>
    Protected _RowCount As Long

    Public WriteOnly Property Distinct() As Boolean
        Set(ByVal value As Boolean)
            _Distinct = value
        End Set
    End Property
    ''' <summary>
    ''' Write-only. There is no getter, so the current limit cannot be read back from outside.
    ''' </summary>
    Public WriteOnly Property Top() As Integer
        Set(ByVal value As Integer)
            _Top = value
        End Set
    End Property
    Public ReadOnly Property RowCount() As Long
        Get
            Return _RowCount
        End Get
    End Property

    ''' <summary>
    ''' The base constructors store the connection, read its database kind and create the clause
    ''' lists and an empty result table. No limit and no DISTINCT is the starting state.
    ''' </summary>
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        _Select = New ArrayList
        _Ordenes = New ArrayList
        _Grupos_Manual = New ArrayList
        _Distinct = False
        _Top = -1
    End Sub
    ''' <summary>
    ''' Empties the select, order and manual group lists after the base lists. _Distinct and _Top
    ''' keep their values, so a reused query still carries its old limit.
    ''' </summary>
    Public Overrides Sub Clear()
        MyBase.Clear()
        _Select.Clear()
        _Ordenes.Clear()
        _Grupos_Manual.Clear()
    End Sub
    ''' <summary>Gives back the query, so calls can be chained (part 029).</summary>
    Public Overridable Function Selected(ByVal Valor As TExpresion) As TQuery
        _Select.Add(Valor)
        Return Me
    End Function
    ''' <summary>A column named by text alone.</summary>
    Public Overridable Sub Selected(ByVal pCampo As String)
        _Select.Add(New TField(pCampo))
    End Sub
    ''' <summary>
    ''' An empty pNombre picks the two-argument TField constructor, so passing "" is the same as
    ''' leaving the name out.
    ''' </summary>
    Public Overridable Sub Selected(ByVal pAlias As String, ByVal pCampo As String, Optional ByVal pNombre As String = "")
        If pNombre = "" Then
            _Select.Add(New TField(pAlias, pCampo))
        Else
            _Select.Add(New TField(pAlias, pCampo, pNombre))
        End If
    End Sub
    ''' <summary>
    ''' A TipoOrden.Ninguno default passes no explicit direction to TOrdenBy. Entries are written in
    ''' the order added.
    ''' </summary>
    Public Overridable Overloads Sub OrdenBy(ByVal pAlias As String, ByVal pCampo As String, Optional ByVal pTipo As TipoOrden = TipoOrden.Ninguno)
        _Ordenes.Add(New TOrdenBy(New TField(pAlias, pCampo), pTipo))
    End Sub
    ''' <summary>
    ''' Returns the query so calls can be chained. Any call here turns off the automatic GROUP BY
    ''' that Genere_Query would otherwise build from the select list.
    ''' </summary>
    Public Overridable Function GroupBy(ByVal pAlias As String, ByVal pCampo As String) As TQuery
        _Grupos_Manual.Add(New TGroupBy(New TField(pAlias, pCampo)))
        Return Me
    End Function
    Public Overridable Overloads Sub OrdenBy(ByVal Exp As TExpSimples, Optional ByVal pTipo As TipoOrden = TipoOrden.Ninguno)
        _Ordenes.Add(New TOrdenBy(Exp, pTipo))
    End Sub
    ''' <summary>
    ''' Rebuilds the SQL, runs it and replaces Data with the returned table. Errors reported by the
    ''' connection and thrown exceptions both end in False, with the text stored in _MsgError.
    ''' </summary>
    Public Overridable Function Open() As Boolean
        Try
            _RowCount = 0
            Genere_Query()
            ' The connection signals failure through HuboError rather than an exception, so the
            ' flag must be checked right after the call.
            _Data = _Conexion.Seleccionar(_Sql)
            If _Conexion.HuboError Then
                _MsgError = _Conexion.ErrorDB
                Return False
            End If
            ' If Seleccionar returned Nothing without setting HuboError, this line throws and the
            ' Catch turns the failure into False.
            _RowCount = Data.Rows.Count
            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same steps as Open, but fetches through Seleccionar_Schema, so Data holds what that
    ''' connection method returns for the generated SQL.
    ''' </summary>
    Public Overridable Function Schema() As Boolean
        Try
            _RowCount = 0
            Genere_Query()
            _Data = _Conexion.Seleccionar_Schema(_Sql)
            If _Conexion.HuboError Then
                _MsgError = _Conexion.ErrorDB
                Return False
            End If
            _RowCount = Data.Rows.Count
            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Writes the statement in this order: optional Set Rowcount, Select list, From, Cross Apply,
    ''' AND conditions, the six OR-group builders, EXISTS parts, GROUP BY with HAVING, and Order by.
    ''' Example: Top 10, Distinct, items a.x and b.y give "Set Rowcount 10 Select Distinct a.x,
    ''' b.y".
    ''' </summary>
    Public Overrides Sub Genere_Query()
        Dim vExp As TExpresion
        Dim vOrden As TOrdenBy
        Dim vGrupo As TGroupBy
        Dim vExists As TExists
        Dim vFrom As TFrom
        Dim vCross As TCrossApply
        Dim vHaving As THaving
        Dim vWhere As TWhere
        ' Set when any select item is an aggregate-style expression. Only then is the automatic
        ' GROUP BY written.
        Dim vHayFunciones As Boolean = False
        Dim vPrimeraVez As Boolean = True
        ' The inherited group list is rebuilt from the select list on every call, so repeated
        ' calls do not pile up duplicates.
        _Groupby.Clear()
        For Each vExp In _Select
            If vPrimeraVez Then
                ' A limit of 0 still writes "Set Rowcount 0". In SQL Server that setting means no
                ' limit.
                If Not (_Top < 0) Then
                    _Sql = "Set Rowcount " & _Top.ToString()
                Else
                    _Sql = ""
                End If
                If _Distinct Then
                    _Sql = _Sql & " Select Distinct " & vExp.Value(_BD)
                Else
                    _Sql = _Sql & " Select " & vExp.Value(_BD)
                End If
                vPrimeraVez = False
            Else
                _Sql = _Sql & ", " & vExp.Value(_BD)
            End If
            ' Both sides are upper-cased, so the type match ignores case. Function expressions
            ' mark the query as aggregated, plain value expressions are left out, and every other
            ' item becomes a GROUP BY term.
            If vExp.TipoExp.ToUpper() = "ExpFunctionsGen".ToUpper() Then
                vHayFunciones = True
            ElseIf vExp.TipoExp.ToUpper() <> "ExpSimplesValue".ToUpper() Then
                _Groupby.Add(vExp)
            End If
        Next
        ' The From part is written inline here instead of through Genere_From, so the two copies
        ' must be kept in step when either changes.
        _Sql = _Sql & vbCr
        vPrimeraVez = True
        For Each vFrom In _From
            If vPrimeraVez Then
                _Sql = _Sql & " From " & vFrom.value(_BD)
                vPrimeraVez = False
            Else
                ' An entry whose text has "JOIN" after its first character goes on its own line
                ' with no comma. Any other entry is added as another comma-separated table, as in
                ' "From A a, B b".
                If vFrom.value(_BD).ToUpper().IndexOf("JOIN") > 0 Then
                    _Sql = _Sql & vbCr & "      " & vFrom.value(_BD)
                Else
                    _Sql = _Sql & ", " & vbCr & "     " & vFrom.value(_BD)
                End If
            End If
        Next
        ' Cross Apply text follows From directly, with no separator, so each item's text must
        ' start with its own spacing.
        For Each vCross In _CrossApply
            _Sql = _Sql & vCross.Value(_BD) & vbCr
        Next
        vPrimeraVez = True
        For Each vWhere In _WhereAND
            If vPrimeraVez Then
                ' Only the first condition's " AND   " marker (AND followed by three spaces)
                ' becomes " WHERE ". String.Replace changes every such marker inside that item's
                ' text. Later conditions keep their AND, so they chain.
                _Sql = _Sql & vbCr & vWhere.Value(_BD).Replace(" AND   ", " WHERE ") & vbCr
                vPrimeraVez = False
            Else
                _Sql = _Sql & vWhere.Value(_BD) & vbCr
            End If
        Next
        ' Each OR builder returns an empty string when its list is empty, so an unused group adds
        ' only a line break.
        _Sql = _Sql & vbCr & Genere_WhereOR()
        _Sql = _Sql & vbCr & Genere_WhereOR2()
        _Sql = _Sql & vbCr & Genere_WhereOR3()
        _Sql = _Sql & vbCr & Genere_WhereOR4()
        _Sql = _Sql & vbCr & Genere_WhereOR5()
        _Sql = _Sql & vbCr & Genere_WhereOR6()
        ' Each EXISTS object is rebuilt just before its SQL is read, so changes made to it after
        ' it was added still show up.
        For Each vExists In _Exists
            vExists.Genere_Query()
            _Sql = _Sql & vExists.SQL & vbCr
        Next
        ' Automatic grouping happens only with an aggregate in the select list and no manual
        ' groups. Example: select a.x, SUM(b.y) gives " Group by " followed by a.x's Fx text.
        ' Without an aggregate and without manual groups, the HAVING entries are never written.
        If vHayFunciones And _Grupos_Manual.Count = 0 Then
            vPrimeraVez = True
            For Each vExp In _Groupby
                If vPrimeraVez Then
                    _Sql = _Sql & " Group by " & vExp.Fx(_BD)
                    vPrimeraVez = False
                Else
                    _Sql = _Sql & " , " & vExp.Fx(_BD)
                End If
            Next
            _Sql = _Sql & vbCr
            If _Having.Count > 0 Then
                vPrimeraVez = True
                For Each vHaving In _Having
                    If vPrimeraVez Then
                        _Sql = _Sql & vHaving.Value(_BD).Replace(" AND   ", " HAVING ") & vbCr
                        vPrimeraVez = False
                    Else
                        _Sql = _Sql & vHaving.Value(_BD) & vbCr
                    End If
                Next
            End If
        End If
        ' Manual groups are written whether or not aggregates exist, and Genere_Having adds the
        ' HAVING part right after them.
        If _Grupos_Manual.Count > 0 Then
            vPrimeraVez = True
            For Each vGrupo In _Grupos_Manual
                If vPrimeraVez Then
                    _Sql = _Sql & " Group by " & vGrupo.Fx(_BD)
                    vPrimeraVez = False
                Else
                    _Sql = _Sql & " , " & vGrupo.Fx(_BD)
                End If
            Next
            _Sql = _Sql & vbCr & Genere_Having()
        End If
        ' Each order entry's Fx text is joined with " , " after a single " Order by ".
        If _Ordenes.Count > 0 Then
            vPrimeraVez = True
            For Each vOrden In _Ordenes
                If vPrimeraVez Then
                    _Sql = _Sql & " Order by " & vOrden.Fx(_BD)
                    vPrimeraVez = False
                Else
                    _Sql = _Sql & " , " & vOrden.Fx(_BD)
                End If
            Next
        End If
    End Sub
End Class


''' <summary>
''' Shared base for generated statements. It holds the connection and its database kind, the last
''' SQL text, the last error message and the last result table. Subclasses define how to clear their
''' inputs and build _Sql.
''' </summary>
Public MustInherit Class TSql
    Protected _Conexion As Acceso_Generico
    Protected _MsgError As String
    Protected _Data As DataTable
    Protected _BD As TipoBaseDatos
    Protected _Sql As String

    Public MustOverride Sub Clear()
    Public MustOverride Sub Genere_Query()

    ''' <summary>
    ''' Inicialize reads TipoBD from the connection, so pConexion must not be Nothing.
    ''' </summary>
    Public Sub New(ByVal pConexion As Acceso_Generico)
        Me._Conexion = pConexion
        Inicialize()
    End Sub

    ReadOnly Property SQL() As String
        Get
            Return _Sql
        End Get
    End Property
    ReadOnly Property MSG_Error() As String
        Get
            Return _MsgError
        End Get
    End Property
    ReadOnly Property Data() As DataTable
        Get
            Return Me._Data
        End Get
    End Property
    ''' <summary>
    ''' Overridable, and called from the base constructor, so an override runs before the subclass
    ''' constructor has created its own lists.
    ''' </summary>
    Protected Overridable Sub Inicialize()
        _MsgError = ""
        _Sql = ""
        Me._BD = Me._Conexion.TipoBD
    End Sub
End Class


''' <summary>
''' Holds the clause lists and joins their rendered text into a fragment that starts at From and has
''' no select list. TQuery builds on these same lists and writes its own full statement.
''' </summary>
Public Class TStandarQuery : Inherits TSql
    Protected _From As ArrayList
    Protected _CrossApply As ArrayList
    Protected _WhereAND As ArrayList
    'En Sql Where precedido por AND
    Protected _WhereOR As ArrayList
    'En Sql Where precedido por OR
    Protected _WhereOR2 As ArrayList
    Protected _WhereOR3 As ArrayList
    Protected _WhereOR4 As ArrayList
    Protected _WhereOR5 As ArrayList
    Protected _WhereOR6 As ArrayList
    ''' <summary>
    ''' TQuery's Genere_Query refills this list from the select list, while the base class only
    ''' writes out what is already in it.
    ''' </summary>
    Protected _Groupby As ArrayList
    'Lista de Query para el Genere_Groupby() 
    Protected _Having As ArrayList
    Protected _Exists As ArrayList
    Protected _EsPrimerWhere As Boolean


    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        _From = New ArrayList
        _CrossApply = New ArrayList
        _WhereAND = New ArrayList
        _WhereOR = New ArrayList
        _WhereOR2 = New ArrayList
        _WhereOR3 = New ArrayList
        _WhereOR4 = New ArrayList
        _WhereOR5 = New ArrayList
        _WhereOR6 = New ArrayList
        _Groupby = New ArrayList
        _Having = New ArrayList
        _Exists = New ArrayList
        Me._Data = New DataTable
    End Sub
    ''' <summary>
    ''' Also empties the rows of the current result table, while its column definitions stay in
    ''' place.
    ''' </summary>
    Public Overrides Sub Clear()
        _From.Clear()
        _CrossApply.Clear()
        _WhereAND.Clear()
        _WhereOR.Clear()
        _WhereOR2.Clear()
        _WhereOR3.Clear()
        _WhereOR4.Clear()
        _WhereOR5.Clear()
        _WhereOR6.Clear()
        _Exists.Clear()
        _Groupby.Clear()
        _Having.Clear()
        _MsgError = ""
        Me._Data.Rows.Clear()
    End Sub
    ''' <summary>Gives back the query itself, so calls can be chained.</summary>
    Public Overridable Function From(ByVal Table As TFrom) As Object
        _From.Add(Table)
        Return Me
    End Function
    ''' <summary>
    ''' Adds a table with an alias. The string overloads return nothing, so they cannot be chained
    ''' the way the TFrom overload can.
    ''' </summary>
    Public Overridable Sub From(ByVal pTable As String, ByVal pAlias As String)
        _From.Add(New TFrom(pTable, pAlias))
    End Sub
    ''' <summary>A table without alias, or a subquery under an alias.</summary>
    Public Overridable Sub From(ByVal pTable As String)
        _From.Add(New TFrom(pTable))
    End Sub
    ''' <summary>
    ''' The inner TQuery is handed to TFrom as an object, so later changes to it are seen only if
    ''' TFrom renders it at generation time.
    ''' </summary>
    Public Overridable Sub From(ByVal pQuery As TQuery, ByVal pAlias As String)
        _From.Add(New TFrom(pQuery, pAlias))
    End Sub
    ''' <summary>
    ''' Items are written in the order added, right after the From part.
    ''' </summary>
    Public Overridable Sub CrossApply(ByVal Query As TCrossApply)
        _CrossApply.Add(Query)
    End Sub
    ''' <summary>
    ''' A left-out operator means Igual. Gives back the query itself, so calls can be chained.
    ''' </summary>
    Public Overridable Overloads Function Where(ByVal Valor1 As TExpSimples, Optional ByVal Comparacion As OperadoresFiltros = OperadoresFiltros.Igual, Optional ByVal Valor2 As TExpSimples = Nothing) As Object
        ' Valor2 may be left as Nothing; TWhere receives it as given together with a Nothing
        ' subquery.
        _WhereAND.Add(New TWhere(Valor1, Comparacion, Valor2, Nothing))
        Return Me
    End Function
    ''' <summary>
    ''' Shortcut for an equality test between two expressions. Unlike the optional-operator
    ''' overload, it returns nothing.
    ''' </summary>
    Public Overridable Overloads Sub Where(ByVal Valor1 As TExpSimples, ByVal Valor2 As TExpSimples)
        _WhereAND.Add(New TWhere(Valor1, OperadoresFiltros.Igual, Valor2, Nothing))
    End Sub
    ''' <summary>A column named by text, with or without its table alias.</summary>
    Public Overridable Overloads Sub Where(ByVal pCampo As String, Optional ByVal Comparacion As OperadoresFiltros = OperadoresFiltros.Igual, Optional ByVal Valor2 As TExpSimples = Nothing)
        Where(New TField(pCampo), Comparacion, Valor2)
    End Sub
    Public Overridable Overloads Sub Where(ByVal pAlias As String, ByVal pCampo As String, Optional ByVal Comparacion As OperadoresFiltros = OperadoresFiltros.Igual, Optional ByVal Valor2 As TExpSimples = Nothing)
        Where(New TField(pAlias, pCampo), Comparacion, Valor2)
    End Sub
    Public Overridable Overloads Sub Where(ByVal pWhere As TWhere)
        _WhereAND.Add(pWhere)
    End Sub
    ''' <summary>
    ''' Valor3 is passed to TWhere as a subquery operand, which lets a condition compare against
    ''' another generated fragment.
    ''' </summary>
    Public Overridable Overloads Sub Where(ByVal Valor1 As TExpSimples, ByVal Comparacion As OperadoresFiltros, ByVal Valor2 As TExpSimples, ByVal Valor3 As TStandarQuery)
        _WhereAND.Add(New TWhere(Valor1, Comparacion, Valor2, Valor3))
    End Sub

    ''' <summary>A left-out operator means Igual, as in Where.</summary>
    Public Overridable Overloads Sub WhereOR(ByVal Valor1 As TExpSimples, Optional ByVal Comparacion As OperadoresFiltros = OperadoresFiltros.Igual, Optional ByVal Valor2 As TExpSimples = Nothing)
        ' Goes into the first OR list. Genere_WhereOR opens a parenthesis at the first entry and
        ' closes it after the last.
        _WhereOR.Add(New TWhereOR(Valor1, Comparacion, Valor2))
    End Sub
    ''' <summary>
    ''' Each pair goes into the second OR list, which is written after the first OR group.
    ''' </summary>
    Public Overridable Overloads Sub WhereOR(ByVal Valor1 As TWhere, ByVal Valor2 As TWhere)
        _WhereOR2.Add(New TWhereOR2(Valor1, Valor2))
    End Sub
    ''' <summary>
    ''' Records the flag on the query and passes it to the entry. Genere_WhereOR3 itself decides
    ''' between WHERE and AND only from whether AND conditions exist.
    ''' </summary>
    Public Overridable Overloads Sub WhereOR(ByVal Valor1 As TWhere, ByVal Valor2 As TWhere, ByVal pEsPrimerWhere As Boolean)
        Me._EsPrimerWhere = pEsPrimerWhere
        _WhereOR3.Add(New TWhereOR3(Valor1, Valor2, pEsPrimerWhere))
    End Sub
    ''' <summary>
    ''' Valor2 and Valor3 are optional, so an entry may carry one to three conditions.
    ''' </summary>
    Public Overridable Overloads Sub WhereOR(ByVal pEsPrimerWhere As Boolean, pEsPrimerOr As Boolean, Valor1 As TWhere, Optional Valor2 As TWhere = Nothing, Optional Valor3 As TWhere = Nothing)
        Me._EsPrimerWhere = pEsPrimerWhere
        _WhereOR4.Add(New TWhereOR4(pEsPrimerWhere, pEsPrimerOr, Valor1, Valor2, Valor3))
    End Sub
    Public Overridable Overloads Sub WhereOR(ByVal pEsPrimerWhere As Boolean, Valor1 As TWhere, Valor2 As TWhere)
        _WhereOR5.Add(New TWhereOR5(pEsPrimerWhere, Valor1, Valor2))
    End Sub
    Public Overridable Overloads Sub WhereOR(ByVal pEsPrimerWhere As Boolean, Valor1 As TWhere, Valor2 As TWhere, Valor3 As TWhere)
        _WhereOR6.Add(New TWhereOR6(pEsPrimerWhere, Valor1, Valor2, Valor3))
    End Sub
    ''' <summary>
    ''' The EXISTS object keeps its own lists and is regenerated each time the outer query is built.
    ''' </summary>
    Public Overridable Sub AndExits(ByVal Exists As TExists)
        _Exists.Add(Exists)
    End Sub
    ''' <summary>
    ''' Two overloads accept either a function expression or an arithmetic expression on the left,
    ''' compared with a plain value.
    ''' </summary>
    Public Overridable Overloads Sub Having(ByVal Valor1 As TExpFunctionsGen, ByVal Comparacion As OperadoresFiltros, ByVal Valor2 As TValue)
        _Having.Add(New THaving(Valor1, Comparacion, Valor2))
    End Sub
    Public Overridable Overloads Sub Having(ByVal Valor1 As TExpOperation, ByVal Comparacion As OperadoresFiltros, ByVal Valor2 As TValue)
        _Having.Add(New THaving(Valor1, Comparacion, Valor2))
    End Sub
    ''' <summary>
    ''' Joins the fragments in clause order. Each builder returns an empty string for an empty list,
    ''' so unused clauses drop out.
    ''' </summary>
    Public Overrides Sub Genere_Query()
        _Sql = Genere_From() + Genere_Cross_Apply() + Genere_Where() + Genere_WhereOR() + Genere_WhereOR2() + Genere_WhereOR3 + Genere_WhereOR4 + Genere_WhereOR5 + Genere_WhereOR6 + Genere_Exists() + Genere_Groupby() & vbCr + Genere_Having()
    End Sub

    ''' <summary>
    ''' The first table follows " From ". The whole part ends with a line break only when at least
    ''' one table exists.
    ''' </summary>
    Protected Overridable Function Genere_From() As String
        Dim vDatas As TFrom
        Dim vBD As TipoBaseDatos = _BD
        Dim vPrimeraVez As Boolean = True
        Dim vRet As String = ""
        If _From.Count > 0 Then
            For Each vDatas In _From
                If vPrimeraVez Then
                    vRet = vRet & " From " & vDatas.value(vBD)
                    vPrimeraVez = False
                Else
                    If vDatas.value(vBD).ToUpper().IndexOf("JOIN") > 0 Then
                        vRet = vRet & vbCr & "      " + vDatas.value(vBD)
                    Else
                        vRet = vRet & ", " & vbCr & "     " + vDatas.value(vBD)
                    End If
                End If
            Next
            vRet = vRet & vbCr
        End If
        Return vRet
    End Function
    Protected Overridable Function Genere_Cross_Apply() As String
        Dim vDatas As TCrossApply
        Dim vBD As TipoBaseDatos = _BD
        Dim vRet As String = ""
        If _CrossApply.Count > 0 Then
            For Each vDatas In _CrossApply
                vRet = vRet & vDatas.Value(vBD) & vbCr
            Next
        End If
        Return vRet
    End Function
    ''' <summary>
    ''' Same first-condition swap of " AND   " to " WHERE " as in TQuery. An empty AND list returns
    ''' "".
    ''' </summary>
    Protected Overridable Function Genere_Where() As String
        Dim vDatas As TWhere
        Dim vBD As TipoBaseDatos = _BD

        Dim vPrimeraVez As Boolean = True

        Dim vRet As String = ""
        If _WhereAND.Count > 0 Then

            For Each vDatas In _WhereAND

                If vPrimeraVez Then
                    vRet = vRet & vDatas.Value(vBD).Replace(" AND   ", " WHERE ") & vbCr
                    vPrimeraVez = False
                Else
                    vRet = vRet & vDatas.Value(vBD) & vbCr
                End If
            Next
        End If
        Return vRet
    End Function
    ''' <summary>
    ''' Writes the first OR group as one parenthesised block. The first entry's " OR   " marker
    ''' becomes " WHERE (" when there are no AND conditions, or " AND (" when there are. Example:
    ''' with one AND condition, two entries produce " AND (c1 OR c2)".
    ''' </summary>
    Protected Overridable Function Genere_WhereOR() As String
        Dim vDatas As TWhereOR
        Dim vBD As TipoBaseDatos = _BD

        Dim vPrimeraVez As Boolean = True
        ' Only the AND list is checked, so the choice between WHERE and AND ignores whether other
        ' OR groups were written before this one.
        Dim vTieneAND As Boolean = (_WhereAND.Count > 0)

        Dim vRet As String = ""
        If _WhereOR.Count > 0 Then
            For Each vDatas In _WhereOR
                If vPrimeraVez Then
                    If Not vTieneAND Then
                        vRet = vRet & vDatas.Value(vBD).Replace(" OR   ", " WHERE (") & vbCr
                    Else
                        vRet = vRet & vDatas.Value(vBD).Replace(" OR   ", " AND (") & vbCr
                    End If

                    vPrimeraVez = False
                Else
                    vRet = vRet & vDatas.Value(vBD) & vbCr
                End If
            Next
            ' Closes the parenthesis opened by the first entry's replacement.
            Return vRet & ")"
        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Only the first entry's " OR (" is changed to " WHERE (" or " AND ("; later entries keep
    ''' their own OR. No closing parenthesis is appended here.
    ''' </summary>
    Protected Overridable Function Genere_WhereOR2() As String
        Dim vDatas As TWhereOR2
        Dim vBD As TipoBaseDatos = _BD

        Dim vPrimeraVez As Boolean = True
        Dim vTieneAND As Boolean = (_WhereAND.Count > 0)

        Dim vRet As String = ""
        If _WhereOR2.Count > 0 Then
            For Each vDatas In _WhereOR2
                If vPrimeraVez Then
                    If Not vTieneAND Then
                        vRet = vRet & vDatas.Value(vBD).Replace(" OR (", " WHERE (") & vbCr
                    Else
                        vRet = vRet & vDatas.Value(vBD).Replace(" OR (", " AND (") & vbCr
                    End If

                    vPrimeraVez = False
                Else
                    vRet = vRet & vDatas.Value(vBD) & vbCr
                End If
            Next
            Return vRet
        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Starts from " AND (" and, when there are no AND conditions, turns it into " WHERE (". All
    ''' entries are then written inside the parentheses, and a final ")" closes them.
    ''' </summary>
    Protected Overridable Function Genere_WhereOR3() As String
        Dim vDatas As TWhereOR3
        Dim vBD As TipoBaseDatos = _BD

        Dim vPrimeraVez As Boolean = True
        Dim vTieneAND As Boolean = (_WhereAND.Count > 0)

        Dim vRet As String = " AND ("
        If _WhereOR3.Count > 0 Then
            For Each vDatas In _WhereOR3
                If vPrimeraVez Then
                    If Not vTieneAND Then
                        vRet = vRet.Replace(" AND (", " WHERE (") & vDatas.Value(vBD) & vbCr
                    Else
                        vRet = vRet & vDatas.Value(vBD) & vbCr
                    End If

                    vPrimeraVez = False
                Else
                    vRet = vRet & vDatas.Value(vBD) & vbCr
                End If
            Next
            Return vRet & ")"
        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Builds its block exactly as Genere_WhereOR3 does, but reads the fourth OR list.
    ''' </summary>
    Protected Overridable Function Genere_WhereOR4() As String
        Dim vDatas As TWhereOR4
        Dim vBD As TipoBaseDatos = _BD

        Dim vPrimeraVez As Boolean = True
        Dim vTieneAND As Boolean = (_WhereAND.Count > 0)

        Dim vRet As String = " AND ("
        If _WhereOR4.Count > 0 Then
            For Each vDatas In _WhereOR4
                If vPrimeraVez Then
                    If Not vTieneAND Then
                        vRet = vRet.Replace(" AND (", " WHERE (") & vDatas.Value(vBD) & vbCr
                    Else
                        vRet = vRet & vDatas.Value(vBD) & vbCr
                    End If

                    vPrimeraVez = False
                Else
                    vRet = vRet & vDatas.Value(vBD) & vbCr
                End If
            Next
            Return vRet & ")"
        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Each entry's " AND " becomes " WHERE (" for the first entry when there are no AND
    ''' conditions, and " AND (" in every other case. No closing parenthesis is appended here.
    ''' </summary>
    Protected Overridable Function Genere_WhereOR5() As String
        Dim vDatas As TWhereOR5
        Dim vBD As TipoBaseDatos = _BD

        Dim vPrimeraVez As Boolean = True
        Dim vTieneAND As Boolean = (_WhereAND.Count > 0)

        Dim vRet As String = ""
        If _WhereOR5.Count > 0 Then
            For Each vDatas In _WhereOR5
                If vPrimeraVez Then
                    If Not vTieneAND Then
                        vRet = vRet & vDatas.Value(vBD).Replace(" AND ", " WHERE (") & vbCr
                    Else
                        vRet = vRet & vDatas.Value(vBD).Replace(" AND ", " AND (") & vbCr
                    End If

                    vPrimeraVez = False
                Else
                    vRet = vRet & vDatas.Value(vBD).Replace(" AND ", " AND (") & vbCr
                End If
            Next
            Return vRet
        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Same replacements as Genere_WhereOR5, applied to the sixth OR list.
    ''' </summary>
    Protected Overridable Function Genere_WhereOR6() As String
        Dim vDatas As TWhereOR6
        Dim vBD As TipoBaseDatos = _BD

        Dim vPrimeraVez As Boolean = True
        Dim vTieneAND As Boolean = (_WhereAND.Count > 0)

        Dim vRet As String = ""
        If _WhereOR6.Count > 0 Then
            For Each vDatas In _WhereOR6
                If vPrimeraVez Then
                    If Not vTieneAND Then
                        vRet = vRet & vDatas.Value(vBD).Replace(" AND ", " WHERE (") & vbCr
                    Else
                        vRet = vRet & vDatas.Value(vBD).Replace(" AND ", " AND (") & vbCr
                    End If

                    vPrimeraVez = False
                Else
                    vRet = vRet & vDatas.Value(vBD).Replace(" AND ", " AND (") & vbCr
                End If
            Next
            Return vRet
        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Uses each expression's Fx text, not Value, joined with " , ". An empty list gives "".
    ''' </summary>
    Protected Overridable Function Genere_Groupby() As String
        Dim vDatas As TExpresion
        Dim vBD As TipoBaseDatos = _BD
        Dim vPrimeraVez As Boolean = True
        Dim vRet As String = ""
        If _Groupby.Count > 0 Then
            For Each vDatas In _Groupby
                If vPrimeraVez Then
                    vRet = vRet & " Group by " & vDatas.Fx(vBD)
                    vPrimeraVez = False
                Else
                    vRet = vRet & " , " & vDatas.Fx(vBD)
                End If
            Next
            vRet = vRet & vbCr
        End If
        Return vRet
    End Function
    ''' <summary>
    ''' The first entry's " AND   " marker becomes " HAVING "; later entries keep AND. A non-empty
    ''' result ends with an extra line break.
    ''' </summary>
    Protected Overridable Function Genere_Having() As String
        Dim vDatas As THaving
        Dim vBD As TipoBaseDatos = _BD
        Dim vPrimeraVez As Boolean = True
        Dim vRet As String = ""
        If _Having.Count > 0 Then
            vPrimeraVez = True
            For Each vDatas In _Having
                If vPrimeraVez Then
                    vRet = vRet & vDatas.Value(vBD).Replace(" AND   ", " HAVING ") & vbCr
                    vPrimeraVez = False
                Else
                    vRet = vRet & vDatas.Value(vBD) & vbCr
                End If
            Next
            vRet = vRet & vbCr
        End If
        Return vRet
    End Function

    ''' <summary>
    ''' Each EXISTS text is rebuilt and then added with a line break before it. TQuery instead puts
    ''' the line break after it.
    ''' </summary>
    Protected Overridable Function Genere_Exists() As String
        Dim vDatas As TExists
        Dim vRet As String = ""
        For Each vDatas In _Exists
            vDatas.Genere_Query()
            vRet = vRet & vbCr & vDatas.SQL
        Next
        Return vRet
    End Function

End Class

''' <summary>
''' Builds and runs a stored procedure call from a procedure name and a list of typed parameters.
''' </summary>
Public Class TStoreProcedure : Inherits TSql
    Protected _Param As ArrayList
    Protected _SpName As String
    ''' <summary>
    ''' After a non-returning call this holds the count reported by the connection. After a
    ''' returning call it holds the number of rows fetched.
    ''' </summary>
    Protected _RowAfected As Integer
    ''' <summary>
    ''' Chooses between running the call as a command (False) and fetching its rows into Data
    ''' (True).
    ''' </summary>
    Protected _ResultData As Boolean

    Public WriteOnly Property SpName() As String
        Set(ByVal value As String)
            Me._SpName = value
        End Set
    End Property
    ReadOnly Property RowAfected() As Integer
        Get
            Return _RowAfected
        End Get
    End Property
    WriteOnly Property ResultData() As Boolean
        Set(ByVal value As Boolean)
            Me._ResultData = value
        End Set
    End Property
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        _Param = New ArrayList
        _SpName = ""
        Me._Data = New DataTable
        Me._ResultData = False
    End Sub
    ''' <summary>
    ''' Only the parameters are cleared; the procedure name, the flag and the last result stay.
    ''' </summary>
    Public Overrides Sub Clear()
        _Param.Clear()
    End Sub
    Public Overridable Overloads Sub Param(ByVal pValue As TValue, Optional ByVal ptipo As TTipoParamSP = TTipoParamSP.Input)
        _Param.Add(New TParamSP(pValue, ptipo))
    End Sub
    Public Overridable Overloads Sub Param(ByVal pConjunto As TConjunto, Optional ByVal ptipo As TTipoParamSP = TTipoParamSP.Input)
        _Param.Add(New TParamSP(pConjunto, ptipo))
    End Sub
    Public Overridable Overloads Sub Param(ByVal pConjunto As TConjuntoString, Optional ByVal ptipo As TTipoParamSP = TTipoParamSP.Input)
        _Param.Add(New TParamSP(pConjunto, ptipo))
    End Sub
    ''' <summary>
    ''' Text is built only for MSSQL connections. For any other kind, _Sql keeps its previous value.
    ''' </summary>
    Public Overrides Sub Genere_Query()
        'Si es Sql Server
        Dim vDatas As TParamSP
        Dim VPrimeraVez As Boolean

        If _BD = TipoBaseDatos.MSSQL Then
            VPrimeraVez = True
            If _Param.Count = 0 Then
                _Sql = " Exec dbo." & _SpName
            Else
                For Each vDatas In _Param
                    If VPrimeraVez Then
                        ' The first parameter is separated from the name by a space and each later
                        ' one by a comma. Example: name P with two parameters gives " Exec dbo.P
                        ' f1,f2", where f1 and f2 are each parameter's Fx text.
                        _Sql = " Exec dbo." & _SpName & " " & vDatas.Fx(_BD)
                        VPrimeraVez = False
                    Else
                        ' Me.SQL returns _Sql, so this appends to the text built so far.
                        _Sql = Me.SQL & "," & vDatas.Fx(_BD)
                    End If
                Next
            End If
        End If

    End Sub
    ''' <summary>
    ''' Builds the call and runs it in the mode chosen by ResultData. Connection errors and
    ''' exceptions both end in False, with the text in _MsgError.
    ''' </summary>
    Public Overridable Function Execute() As Boolean
        Try
            Genere_Query()
            ' Command mode relies on Ejecutar's Boolean result, not on HuboError.
            If Not _ResultData Then
                If _Conexion.Ejecutar(_Sql) Then
                    _RowAfected = _Conexion.RowAfected
                    Return True
                Else
                    _RowAfected = 0
                    _MsgError = _Conexion.ErrorDB
                    Return False
                End If
            Else
                ' Returning mode replaces Data with the fetched table and checks HuboError, as
                ' Open does.
                _Data = _Conexion.Seleccionar(_Sql)
                If _Conexion.HuboError Then
                    _MsgError = _Conexion.ErrorDB
                    Return False
                End If
                _RowAfected = Me._Data.Rows.Count
                Return True
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
End Class
