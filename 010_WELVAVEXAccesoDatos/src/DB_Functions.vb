' Builds SQL text for SQL Server and Oracle from small expression objects, and adds query classes
' and helpers that run that text through an Acceso_Generico connection. Each expression renders
' itself two ways: Fx(BD) gives the bare SQL for the chosen engine, and Value(BD) gives the same
' text with the alias in _NameCampo appended. Functions nest by calling Fx on the expressions they
' wrap, so a tree of objects becomes one string from the inside out. The table and query classes
' fill _Sql in Genere_Query, and their Execute calls it first, so tables and columns must be set
' before Execute. The Rutinas module picks the connection class from the registry and reads column
' names from the SQL Server catalog.
Option Strict Off
Option Explicit On
Imports System
Imports Microsoft.Win32
Imports System.Data


''' <summary>
''' Wraps an expression in REPLACE(expr,'old','new'). Both engines get the same text. The
''' constructors take any TExpresion but store it in _Expr, which is typed TExpSimples; with Option
''' Strict Off that cast happens at run time, so passing an aggregate such as TSum throws
''' InvalidCastException.
''' </summary>
Public Class TReplace
    Inherits TExpFunctions
    Private _OldChar As String
    Private _NewChar As String

    Public Sub New(pExpr As TExpresion, pOldChar As String, pNewChar As String)
        _Expr = pExpr
        _OldChar = pOldChar
        _NewChar = pNewChar
    End Sub
    Public Sub New(pExpr As TExpresion, pOldChar As String, pNewChar As String, pNameCampo As String)
        _Expr = pExpr
        _OldChar = pOldChar
        _NewChar = pNewChar
        _NameCampo = pNameCampo
    End Sub
    Public Overrides Function Value(BD As TipoBaseDatos) As String
        Return Fx(BD) & _NameCampo
    End Function

    ''' <summary>
    ''' The old and new strings are written between single quotes exactly as given. For expression
    ''' text X, old "-" and new "" the result is " REPLACE( X,'-','') ".
    ''' </summary>
    Public Overrides Function Fx(BD As TipoBaseDatos) As String
        If BD = TipoBaseDatos.MSSQL Then
            Fx = " REPLACE( " & _Expr.Fx(BD) & ",'" & _OldChar & "','" & _NewChar & "') "
        Else
            Fx = " REPLACE( " & _Expr.Fx(BD) & ",'" & _OldChar & "','" & _NewChar & "') "
        End If
    End Function
End Class
''' <summary>
''' Turns a date expression into text in one of the FormatoFechas layouts, using CONVERT styles on
''' SQL Server and TO_CHAR masks on Oracle.
''' </summary>
Public Class TDateTOString
	Inherits TExpFunctions
	Protected _DateFormat As FormatoFechas

	Public Sub New(pExpression As TExpresion, pDateFormat As FormatoFechas, pNameCampo As String)
		_Expr = pExpression
		_NameCampo = pNameCampo
		_DateFormat = pDateFormat
	End Sub
	Public Sub New(pExpression As TExpresion, pDateFormat As FormatoFechas)
		_Expr = pExpression
		_NameCampo = ""
		_DateFormat = pDateFormat
	End Sub
	''' <summary>The date alone, as yyyymmdd text.</summary>
	Public Sub New(pExpression As TExpresion)
		Me.New(pExpression, FormatoFechas.YYYYMMdd)
	End Sub
	Public Overrides Function Value(BD As TipoBaseDatos) As String
		Return Fx(BD) & _NameCampo
	End Function

	Public Overrides Function Fx(BD As TipoBaseDatos) As String
		If BD = TipoBaseDatos.MSSQL Then
			' The SQL Server style numbers are 112 for yyyymmdd, 103 for dd/mm/yyyy, 101 for
			' mm/dd/yyyy and 108 for hh:mi:ss. VarChar(10) is wide enough for each of them.
			Select Case (_DateFormat)
				Case FormatoFechas.YYYYMMddHHmmss
					' On SQL Server the full date-time format leaves the expression unconverted
					' and only adds a trailing space.
					Fx = _Expr.Fx(BD) & " "
				Case FormatoFechas.YYYYMMdd
					Fx = "Convert(VarChar(10), " & _Expr.Fx(BD) & ",112) "
				Case FormatoFechas.ddMMYYYY
					Fx = "Convert(VarChar(10), " & _Expr.Fx(BD) & ",103) "
				Case FormatoFechas.MMddYYYY
					Fx = "Convert(VarChar(10), " & _Expr.Fx(BD) & ",101) "
				Case FormatoFechas.HHmmss
					Fx = "Convert(VarChar(10), " & _Expr.Fx(BD) & ",108) "
				Case Else
					' A format with no case here renders as an empty string, so the surrounding
					' SQL gets nothing in this position.
					Fx = ""
			End Select
		Else
			Select Case (_DateFormat)
				Case FormatoFechas.YYYYMMddHHmmss
					' In Oracle masks, hh is the 12-hour clock, so these masks give no AM/PM
					' marker.
					Fx = "TO_CHAR (" & _Expr.Fx(BD) & ", 'yyyy/MM/dd hh:mi:ss') "
				Case FormatoFechas.YYYYMMdd
					Fx = "TO_CHAR (" & _Expr.Fx(BD) & ", 'yyyymmdd') "
				Case FormatoFechas.ddMMYYYY
					Fx = "TO_CHAR (" & _Expr.Fx(BD) & ", 'dd/mm/yyyy' ) "
				Case FormatoFechas.MMddYYYY
					Fx = "TO_CHAR (" & _Expr.Fx(BD) & ", 'mm/dd/yyyy') "
				Case FormatoFechas.HHmmss
					Fx = "TO_CHAR (" & _Expr.Fx(BD) & ", 'hh:mi:ss') "
				Case Else
					Fx = ""
			End Select
		End If
	End Function
End Class
''' <summary>
''' Converts text to a date. On SQL Server the text is parsed by Convert with no style number. On
''' Oracle the text must follow the 'YYYYMMDD HH:MI:SSPM' mask, for example 20240131 03:15:00PM.
''' </summary>
Public Class TStringTODate
	Inherits TExpFunctions
	Public Sub New(pExpression As TExpresion, pNameCampo As String)
		_Expr = pExpression
		_NameCampo = pNameCampo
	End Sub
	Public Sub New(pExpression As TExpresion)
		_Expr = pExpression
		_NameCampo = ""
	End Sub

	Public Overrides Function Value(BD As TipoBaseDatos) As String
		Return Fx(BD) & _NameCampo
	End Function

	Public Overrides Function Fx(BD As TipoBaseDatos) As String
		If BD = TipoBaseDatos.MSSQL Then
			Return "Convert(datetime, " & _Expr.Fx(BD) & " ) "
		Else
			Return "TO_DATE (" & _Expr.Fx(BD) & ", 'YYYYMMDD HH:MI:SSPM') "
		End If
	End Function
End Class
''' <summary>
''' Extracts one part of a date. On SQL Server the result is the number DATEPART returns; on Oracle
''' it is the TO_CHAR text for the same mask.
''' </summary>
Public Class TDatePart
	Inherits TExpFunctions
	Protected _DatePart As PartOfDate
	' Other names share these values, so the SQL keyword comes from here and not from ToString.
	Friend Shared ReadOnly NombresPart() As String = {"YYYY", "YY", "MM", "DD", "HH", "MI", "SS", "WW", "DY", "DW"}
	Public Sub New(expression As TExpresion, DatePart As PartOfDate, NameCampo As String)
		_Expr = expression
		_NameCampo = NameCampo
		_DatePart = DatePart
	End Sub
	Public Overrides Function Value(BD As TipoBaseDatos) As String
		Return Fx(BD) & _NameCampo
	End Function

	''' <summary>
	''' The PartOfDate value is used directly as an index into NombresPart, so the enum's numbers
	''' must run 0 to 9 in the order of the array. A value outside that range throws
	''' IndexOutOfRangeException.
	''' </summary>
	Public Overrides Function Fx(BD As TipoBaseDatos) As String
		If BD = TipoBaseDatos.MSSQL Then
			' NombresPart gives the DATEPART keyword in SQL Server and the TO_CHAR format in Oracle.
			Return "DatePart(" & NombresPart(_DatePart) & ", " & _Expr.Fx(BD) & ") "
		Else
			Return "To_CHAR( " & _Expr.Fx(BD) & ",'" & NombresPart(_DatePart) & "') "
		End If
	End Function
End Class
''' <summary>
''' Adds an amount of date parts to a date on SQL Server, borrowing the keywords from
''' TDatePart.NombresPart. The Oracle branch renders an empty string.
''' </summary>
Public Class TDateADD
	Inherits TExpFunctions
	Protected _DatePart As PartOfDate
	Protected _ExprCantidad As TExpSimples
	Public Sub New(ExpFecha As TExpresion, ExpCantidad As TExpresion, DatePart As PartOfDate, NameCampo As String)
		_Expr = ExpFecha
		' _ExprCantidad is typed TExpSimples, so the amount must be a TExpSimples at run time or
		' this assignment throws InvalidCastException. Plain numbers qualify through the widening
		' operators of TExpSimples.
		_ExprCantidad = ExpCantidad
		_NameCampo = NameCampo
		_DatePart = DatePart
	End Sub
	Public Overrides Function Value(BD As TipoBaseDatos) As String
		Return Fx(BD) & _NameCampo
	End Function

	Public Overrides Function Fx(BD As TipoBaseDatos) As String
		If BD = TipoBaseDatos.MSSQL Then
			' SQL Server order is DATEADD(part, amount, date); the part keyword comes from NombresPart.
			Return "DateAdd(" & TDatePart.NombresPart(_DatePart) & ", " & _ExprCantidad.Fx(BD) & ", " & _Expr.Fx(BD) & ") "
		Else
			Return ""
		End If
	End Function
End Class
''' <summary>
''' Counts date-part boundaries between a start and an end expression on SQL Server. For part DD,
''' start 2024-01-31 and end 2024-02-01, the count is 1. The Oracle branch renders an empty string.
''' </summary>
Public Class TDateDiff
	Inherits TExpFunctions
	Protected _DatePart As PartOfDate
	Protected _ExprFin As TExpresion
	Public Sub New(ExpInicio As TExpresion, ExpFin As TExpresion, DatePart As PartOfDate, NameCampo As String)
		_Expr = ExpInicio
		_ExprFin = ExpFin
		_NameCampo = NameCampo
		_DatePart = DatePart
	End Sub
	Public Overrides Function Value(BD As TipoBaseDatos) As String
		Return Fx(BD) & _NameCampo
	End Function

	Public Overrides Function Fx(BD As TipoBaseDatos) As String
		If BD = TipoBaseDatos.MSSQL Then
			' SQL Server order is DATEDIFF(part, start, end): the count of part boundaries from start to end.
			Return "DateDiff(" & TDatePart.NombresPart(_DatePart) & ", " & _Expr.Fx(BD) & ", " & _ExprFin.Fx(BD) & ") "
		Else
			Return ""
		End If
	End Function
End Class
''' <summary>
''' Renders the current server time as getdate() on SQL Server. The parameterless constructor leaves
''' _NameCampo unset, so Value appends no alias text.
''' </summary>
Public Class TGetDate
	Inherits TExpFunctions

	Public Sub New()
	End Sub
	Public Sub New(NameCampo As String)
		_NameCampo = NameCampo
	End Sub
	Public Overrides Function Value(BD As TipoBaseDatos) As String
		Return Fx(BD) & _NameCampo
	End Function

	Public Overrides Function Fx(BD As TipoBaseDatos) As String
		If BD = TipoBaseDatos.MSSQL Then
			Return " getdate() "
		Else
			Return ""
		End If
	End Function
End Class
''' <summary>
''' Rounds an expression to _Decimales places. _Function is sent only to SQL Server and only when it
''' equals 1, which makes ROUND truncate instead of round.
''' </summary>
Public Class TRound
	Inherits TExpFunctions
	Protected _Decimales As Integer
	Protected _Function As Integer

	Public Sub New(pExpression As TExpresion, pDecimales As Integer, pNameCampo As String, Optional pFunction As Integer = 0)
		_Expr = pExpression
		_NameCampo = pNameCampo
		_Decimales = pDecimales
		_Function = pFunction
	End Sub
	Public Sub New(pExpression As TExpresion, pDecimales As Integer, Optional pFunction As Integer = 0)
		_Expr = pExpression
		_NameCampo = ""
		_Decimales = pDecimales
		_Function = pFunction
	End Sub
	Public Overrides Function Value(BD As TipoBaseDatos) As String
		Return Fx(BD) & _NameCampo
	End Function

	Public Overrides Function Fx(BD As TipoBaseDatos) As String
		If BD = TipoBaseDatos.MSSQL Then
			' Example: 2 decimals with _Function 1 gives "Round( X,2,1)". Any other value,
			' including 0, drops the third argument, as does every Oracle call.
			If _Function = 1 Then
				Return "Round( " & _Expr.Fx(BD) & "," & _Decimales.ToString() & "," & _Function.ToString() & ")"
			Else
				Return "Round( " & _Expr.Fx(BD) & "," & _Decimales.ToString() & ")"
			End If
		Else
			Return "Round( " & _Expr.Fx(BD) & "," & _Decimales.ToString() & ")"
		End If
	End Function
End Class
''' <summary>
''' Floor of an expression, with the same text for both engines. Fx ends in ")" with no trailing
''' space, so Value joins the alias directly unless the alias itself begins with a space.
''' </summary>
Public Class TFloor
	Inherits TExpFunctions
	Public Sub New(pExpression As TExpresion, pNameCampo As String)
		_Expr = pExpression
		_NameCampo = pNameCampo
	End Sub
	Public Sub New(pExpression As TExpresion)
		_Expr = pExpression
		_NameCampo = ""
	End Sub
	Public Overrides Function Value(BD As TipoBaseDatos) As String
		Return Fx(BD) & _NameCampo
	End Function

	Public Overrides Function Fx(BD As TipoBaseDatos) As String
		If BD = TipoBaseDatos.MSSQL Then
			Return "Floor( " & _Expr.Fx(BD) & ")"
		Else
			Return "Floor( " & _Expr.Fx(BD) & ")"
		End If
	End Function
End Class
''' <summary>
''' Base of every expression node. _TipoExp names the node's family ("ExpSimples", "ExpOperation",
''' "ExpFunctions" or "ExpFunctionsGen"), so a caller can tell which branch of the hierarchy it
''' holds.
''' </summary>
Public MustInherit Class TExpresion

    Protected _Campo As String
    Protected _TipoExp As String

    Public ReadOnly Property TipoExp As String
        Get
            Return _TipoExp
        End Get
    End Property

    ''' <summary>
    ''' Both base renderings return an empty string, so a subclass that overrides neither
    ''' contributes nothing to the SQL.
    ''' </summary>
    Public Overridable Function Value(BD As TipoBaseDatos) As String
        Value = ""
    End Function
    Public Overridable Function Fx(BD As TipoBaseDatos) As String
        Fx = ""
    End Function
End Class

''' <summary>
''' Base of expressions that can stand anywhere a value is expected, and the owner of the alias
''' field _NameCampo shared by its subclasses. Aggregates derive from TExpresion directly, so they
''' are not TExpSimples.
''' </summary>
Public Class TExpSimples
	Inherits TExpresion
	Protected _NameCampo As String

	Public Sub New()
		_TipoExp = "ExpSimples"
	End Sub

	' Callers pass plain values where an expression goes (Into("Col", _Cols.X), Where(f, , _Cols.X)):
	' each becomes the TValue they stand for.
	Public Shared Widening Operator CType(ByVal pValue As String) As TExpSimples
		Return New TValue(pValue)
	End Operator
	Public Shared Widening Operator CType(ByVal pValue As Integer) As TExpSimples
		Return New TValue(pValue)
	End Operator
	Public Shared Widening Operator CType(ByVal pValue As Long) As TExpSimples
		Return New TValue(pValue)
	End Operator
	Public Shared Widening Operator CType(ByVal pValue As Short) As TExpSimples
		Return New TValue(pValue)
	End Operator
	Public Shared Widening Operator CType(ByVal pValue As Double) As TExpSimples
		Return New TValue(pValue)
	End Operator
	Public Shared Widening Operator CType(ByVal pValue As Decimal) As TExpSimples
		Return New TValue(pValue)
	End Operator
	Public Shared Widening Operator CType(ByVal pValue As Boolean) As TExpSimples
		Return New TValue(pValue)
	End Operator
	Public Shared Widening Operator CType(ByVal pValue As Date) As TExpSimples
		Return New TValue(pValue)
	End Operator
End Class
''' <summary>
''' Binary arithmetic between two expressions. Each operation is wrapped in parentheses, so nesting
''' keeps its order: (a + b) used as the left side of a multiplication with c renders as "( ( a + b)
''' * c) ".
''' </summary>
Public Class TExpOperation
	Inherits TExpSimples

	Private _Oper As OperacionExp
	Private _Valor1 As TExpresion
	Private _Valor2 As TExpresion

	Public Sub New()
		_TipoExp = "ExpOperation"
	End Sub
	Public Sub New(Valor1 As TExpresion, Oper As OperacionExp, Valor2 As TExpresion)
		_Valor1 = Valor1
		_Valor2 = Valor2
		_Oper = Oper
		_NameCampo = ""
	End Sub
	Public Sub New(Valor1 As TExpresion, Oper As OperacionExp, Valor2 As TExpresion, pNameCampo As String)
		_Valor1 = Valor1
		_Valor2 = Valor2
		_Oper = Oper
		_NameCampo = pNameCampo
	End Sub
	Public Overrides Function Value(BD As TipoBaseDatos) As String
		Return Fx(BD) & _NameCampo
	End Function
	Public Overrides Function Fx(BD As TipoBaseDatos) As String
		' Both engines get the same operator text: "%" for Mod and "&" for BitAnd.
		Select Case _Oper
			Case OperacionExp.Suma
				Fx = "( " & _Valor1.Fx(BD) & " + " & _Valor2.Fx(BD) & ") "
			Case OperacionExp.Resta
				Fx = "( " & _Valor1.Fx(BD) & " - " & _Valor2.Fx(BD) & ") "
			Case OperacionExp.Div
				Fx = "( " & _Valor1.Fx(BD) & " / " & _Valor2.Fx(BD) & ") "
			Case OperacionExp.BitAnd
				Fx = "( " & _Valor1.Fx(BD) & " & " & _Valor2.Fx(BD) & ") "
			Case OperacionExp.Mod
				Fx = "( " & _Valor1.Fx(BD) & " % " & _Valor2.Fx(BD) & ") "
			' Any OperacionExp without its own case, including an unset _Oper, renders as
			' multiplication.
			Case Else
				Fx = "( " & _Valor1.Fx(BD) & " * " & _Valor2.Fx(BD) & ") "
		End Select
	End Function
End Class

''' <summary>
''' Ceiling of an expression, with the same text for both engines. As with TFloor, Value joins the
''' alias right after the closing parenthesis.
''' </summary>
Public Class TCeiling
	Inherits TExpFunctions
	Public Sub New(pExpression As TExpresion, pNameCampo As String)
		_Expr = pExpression
		_NameCampo = pNameCampo
	End Sub
	Public Sub New(pExpression As TExpresion)
		_Expr = pExpression
		_NameCampo = ""
	End Sub
	Public Overrides Function Value(BD As TipoBaseDatos) As String
		Return Fx(BD) & _NameCampo
	End Function

	Public Overrides Function Fx(BD As TipoBaseDatos) As String
		If BD = TipoBaseDatos.MSSQL Then
			Return "Ceiling( " & _Expr.Fx(BD) & ")"
		Else
			Return "Ceiling( " & _Expr.Fx(BD) & ")"
		End If
	End Function
End Class
''' <summary>
''' Converts to an integer, with CONVERT(INT, ...) on SQL Server and TO_NUMBER on Oracle. It keeps
''' its own _Exp and leaves the inherited _Expr unset. Value puts a space before the alias.
''' </summary>
Public Class TConvertToInt
	Inherits TExpFunctions
	Private _Exp As TExpresion

	Public Sub New(pExp As TExpresion)
		_Exp = pExp
		_NameCampo = ""
	End Sub

	Public Sub New(pExp As TExpresion, pNameCampo As String)
		_Exp = pExp
		_NameCampo = pNameCampo
	End Sub

	Public Overrides Function Value(BD As TipoBaseDatos) As String
		Return Fx(BD) & " " & _NameCampo
	End Function

	Public Overrides Function Fx(BD As TipoBaseDatos) As String
		If BD = TipoBaseDatos.MSSQL Then
			Return " CONVERT(INT, " & _Exp.Fx(BD) & ")"
		Else
			Return " TO_NUMBER( " & _Exp.Fx(BD) & ")"
		End If
	End Function
End Class
''' <summary>
''' Replaces a null expression with _Result by emitting isNull(expr,result); the same text goes to
''' both engines.
''' </summary>
Public Class TIsNull
	Inherits TExpFunctions
	Private _Exp As TExpresion
	Private _Result As TExpresion
	Public Sub New(pExp As TExpresion, pResult As TExpresion)
		_Exp = pExp
		_NameCampo = ""
		_Result = pResult
	End Sub
	Public Sub New(pExp As TExpresion, pResult As TExpresion, pNameCampo As String)
		_Exp = pExp
		_NameCampo = pNameCampo
		_Result = pResult
	End Sub
	Public Overrides Function Value(BD As TipoBaseDatos) As String
		Return Fx(BD) & " " & _NameCampo
	End Function

	Public Overrides Function Fx(BD As TipoBaseDatos) As String
		Fx = " isNull( " & _Exp.Fx(BD) & "," & _Result.Fx(BD) & ")"
	End Function
End Class
''' <summary>
''' CAST to the SQL type named in _NombresType, indexed by the TypeField value. The enum's numbers
''' must therefore match that array's order, 0 to 5.
''' </summary>
Public Class TCast
	Inherits TExpFunctions
	Private _Type As TypeField
	' Other names share these values, so the SQL type comes from here and not from ToString.
	Private Shared ReadOnly _NombresType() As String = {"Money", "Float", "Int", "Smallint", "Varchar", "Bit"}
	Private _Exp As TExpresion
	Private _Tamano As String
	Public Sub New(pExp As TExpresion, pType As TypeField)
		_Exp = pExp
		_Type = pType
		_NameCampo = ""
		_Tamano = ""
	End Sub
	Public Sub New(pExp As TExpresion, pType As TypeField, pNameCampo As String)
		_Exp = pExp
		_Type = pType
		_NameCampo = pNameCampo
		_Tamano = ""
	End Sub
	Public Sub New(pExp As TExpresion, pType As TypeField, pTamano As Integer)
		_Exp = pExp
		_Type = pType
		_NameCampo = ""
		_Tamano = pTamano.ToString()
	End Sub
	Public Sub New(pExp As TExpresion, pType As TypeField, pTamano As Integer, pNameCampo As String)
		_Exp = pExp
		_Type = pType
		_NameCampo = pNameCampo
		_Tamano = pTamano.ToString()
	End Sub
	Public Overrides Function Value(BD As TipoBaseDatos) As String
		Return Fx(BD) & " " & _NameCampo
	End Function

	''' <summary>
	''' Example: TypeField.Varchar with size 50 gives " CAST ( X as Varchar(50))". The same type
	''' with no size gives " CAST ( X as Varchar)".
	''' </summary>
	Public Overrides Function Fx(BD As TipoBaseDatos) As String
		' The size is only used for Varchar; for other types it is ignored. The type name comes
		' from _NombresType.
		If _Type = TypeField.Varchar AndAlso Not String.IsNullOrEmpty(_Tamano) Then
			Fx = " CAST ( " & _Exp.Fx(BD) & " as " & _NombresType(_Type) & "(" & _Tamano & "))"
		Else
			Fx = " CAST ( " & _Exp.Fx(BD) & " as " & _NombresType(_Type) & ")"
		End If
	End Function
End Class
''' <summary>
''' Absolute value, with the same text for both engines; Value adds a space before the alias.
''' </summary>
Public Class TAbs
	Inherits TExpFunctions
	Private _Exp As TExpresion

	Public Sub New(pExp As TExpresion)
		_Exp = pExp
		_NameCampo = ""
	End Sub

	Public Sub New(pExp As TExpresion, pNameCampo As String)
		_Exp = pExp
		_NameCampo = pNameCampo
	End Sub

	Public Overrides Function Value(BD As TipoBaseDatos) As String
		Return Fx(BD) & " " & _NameCampo
	End Function

	Public Overrides Function Fx(BD As TipoBaseDatos) As String
		Fx = " ABS ( " & _Exp.Fx(BD) & ")"
	End Function
End Class
''' <summary>
''' Finds the position of fixed text inside an expression with CHARINDEX.
''' </summary>
Public Class TCharIndex
	Inherits TExpFunctions
	Private _Exp As TExpSimples
	Public Sub New(pTextoBusca As String, pExp As TExpSimples)
		_Exp = pExp
		' The searched text is stored in _NameCampo, so Fx quotes it as the pattern and Value also
		' appends it after the call as the alias.
		_NameCampo = pTextoBusca
	End Sub
	Public Overrides Function Value(BD As TipoBaseDatos) As String
		Return Fx(BD) & " " & _NameCampo
	End Function

	Public Overrides Function Fx(BD As TipoBaseDatos) As String
		Fx = " CHARINDEX ( '" & _NameCampo & "', " & _Exp.Fx(BD) & ")"
	End Function
End Class
''' <summary>
''' Aggregate SUM. Like TCount, TMin, TMax and TAVG, it derives from TExpFunctionsGen rather than
''' TExpSimples, so it cannot be stored as the inner expression of a TExpFunctions without a
''' run-time cast failure. It keeps its own _NameCampo because TExpresion has none.
''' </summary>
Public Class TSum
	Inherits TExpFunctionsGen
	Protected _NameCampo As String

	Public Sub New(expression As TExpSimples, NameCampo As String)
		_Expr = expression
		_NameCampo = NameCampo
	End Sub
	Public Sub New(expression As TExpSimples)
		_Expr = expression
		_NameCampo = ""
	End Sub
	''' <summary>
	''' Value builds the call itself rather than through Fx; the two differ only by the alias after
	''' the closing ") ".
	''' </summary>
	Public Overrides Function Value(BD As TipoBaseDatos) As String
		Return "Sum(" & _Expr.Fx(BD) & ") " & _NameCampo
	End Function
	Public Overrides Function Fx(BD As TipoBaseDatos) As String
		Return "Sum(" & _Expr.Fx(BD) & ") "
	End Function
End Class
Public Class TCount
	Inherits TExpFunctionsGen
	Protected _NameCampo As String

	Public Sub New(expression As TExpSimples, NameCampo As String)
		_Expr = expression
		_NameCampo = NameCampo
	End Sub
	Public Sub New(expression As TExpSimples)
		_Expr = expression
		_NameCampo = ""
	End Sub
	Public Overrides Function Value(BD As TipoBaseDatos) As String
		Return "Count(" & _Expr.Fx(BD) & ") " & _NameCampo
	End Function
	Public Overrides Function Fx(BD As TipoBaseDatos) As String
		Return "Count(" & _Expr.Fx(BD) & ") "
	End Function
End Class
Public Class TMin
	Inherits TExpFunctionsGen
	Protected _NameCampo As String

	Public Sub New(expression As TExpSimples, NameCampo As String)
		_Expr = expression
		_NameCampo = NameCampo
	End Sub
	Public Sub New(expression As TExpSimples)
		_Expr = expression
		_NameCampo = ""
	End Sub
	Public Overrides Function Value(BD As TipoBaseDatos) As String
		Return "Min(" & _Expr.Fx(BD) & ") " & _NameCampo
	End Function
	Public Overrides Function Fx(BD As TipoBaseDatos) As String
		Return "Min(" & _Expr.Fx(BD) & ") "
	End Function
End Class
Public Class TMax
	Inherits TExpFunctionsGen
	Protected _NameCampo As String

	Public Sub New(expression As TExpSimples, NameCampo As String)
		_Expr = expression
		_NameCampo = NameCampo
	End Sub
	Public Sub New(expression As TExpSimples)
		_Expr = expression
		_NameCampo = ""
	End Sub
	Public Overrides Function Value(BD As TipoBaseDatos) As String
		Return "Max(" & _Expr.Fx(BD) & ") " & _NameCampo
	End Function
	Public Overrides Function Fx(BD As TipoBaseDatos) As String
		Return "Max(" & _Expr.Fx(BD) & ") "
	End Function
End Class
Public Class TAVG
	Inherits TExpFunctionsGen
	Protected _NameCampo As String

	Public Sub New(expression As TExpSimples, NameCampo As String)
		_Expr = expression
		_NameCampo = NameCampo
	End Sub
	Public Sub New(expression As TExpSimples)
		_Expr = expression
		_NameCampo = ""
	End Sub
	Public Overrides Function Value(BD As TipoBaseDatos) As String
		Return "Avg(" & _Expr.Fx(BD) & ") " & _NameCampo
	End Function
	Public Overrides Function Fx(BD As TipoBaseDatos) As String
		Return "Avg(" & _Expr.Fx(BD) & ") "
	End Function
End Class

Public Module Rutinas

    ''' <summary>
    ''' Chooses the connection class from two registry values under HKEY_LOCAL_MACHINE\Software.
    ''' Conexion is passed as the connection name. Tipo is compared, ignoring case, with the text
    ''' "MSSQL"; any other Tipo gives the Oracle class.
    ''' </summary>
    Public Function CrearObjetoConexion() As Acceso_Generico
        Dim _Nombre_Conexion As String
        Dim _Key_Registry As RegistryKey
        ' If any of these keys is absent, OpenSubKey returns Nothing and the next member call
        ' throws NullReferenceException.
        Using _Key_Software As RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software")
            Using _Key_CyvoDor As RegistryKey = _Key_Software.OpenSubKey("CyvoDor")
                _Key_Registry = _Key_CyvoDor.OpenSubKey("Sincronizador")
            End Using
        End Using

        ' The subkey handle stays open after its parent keys are closed and is released when this
        ' block ends. A missing Tipo value throws on ToString.
        Using _Key_Registry
            _Nombre_Conexion = _Key_Registry.GetValue("Conexion")
            If _Key_Registry.GetValue("Tipo").ToString.ToUpper = TipoBaseDatos.MSSQL.ToString.ToUpper Then
                CrearObjetoConexion = New Acceso_MSSQLServer(_Nombre_Conexion, TipoBaseDatos.MSSQL)
            Else
                CrearObjetoConexion = New Acceso_ORACLE(_Nombre_Conexion, TipoBaseDatos.ORACLE)
            End If
        End Using
    End Function

    ''' <summary>
    ''' The date is turned into "yyyy/MM/dd" text and converted back to DateTime on return, because
    ''' Option Strict is off. The result has the same day at midnight.
    ''' </summary>
    Public Function GetDate(pDate As Date) As DateTime
        GetDate = pDate.ToString("yyyy/MM/dd")
    End Function

    ''' <summary>
    ''' Joins the time of day to a fixed 1900/01/01 date, so results from different days differ only
    ''' by their time.
    ''' </summary>
    Public Function GetTime(pDate As Date) As DateTime
        GetTime = "1900/01/01 " & pDate.ToShortTimeString
    End Function

    ''' <summary>Spanish name of month pMes (1 = Enero); any other number gives "".</summary>
    Public Function GetMesNombre(pMes As Integer) As String
        Dim vMeses() As String = {"", "Enero", "Febrero", "Marzo", "Abril", "Mayo", "Junio", "Julio", "Agosto", "Septiembre", "Octubre", "Noviembre", "Diciembre"}
        If pMes < 1 OrElse pMes > 12 Then Return ""
        Return vMeses(pMes)
    End Function
    Public Function Redondear(pMonto As Double, pDatos As DataTable) As Double
        Dim DataRedondeo As DataRow = Nothing
        Dim pIsRedondeo As Boolean = False
        For Each DataRedondeo In pDatos.Rows
            If DataRedondeo("Redondeo_Desde") >= pMonto And DataRedondeo("Redondeo_Hasta") > pMonto Then
                pIsRedondeo = True
                Exit For
            End If
        Next

        Redondear = pMonto
    End Function

    ''' <summary>
    ''' Returns the columns of a user table (sys.objects type 'U') by that name. If none is found,
    ''' it tries the view of that name instead. Any exception gives Nothing, while a name that
    ''' matches neither gives an empty list.
    ''' </summary>
    Public Function Obtener_Columnas_Tabla(pTransaccion As TTransaction, pNombre_Tabla As String) As List(Of String)
        Dim _Lista_Columnas As List(Of String) = Nothing
        Try
            Using pConexion As New Data.SqlClient.SqlConnection(pTransaccion.Conexion.StringDeConexion)
                ' The query runs on a new SqlConnection opened from the transaction's connection
                ' string, so it is outside that transaction.
                Dim pComando As New Data.SqlClient.SqlCommand("select c.name Columna from sys.objects o inner join sys.columns c ON o.object_id = c.object_id where o.type='U' and o.name = @Nombre", pConexion)
                pComando.Parameters.AddWithValue("@Nombre", If(pNombre_Tabla, ""))
                pComando.Connection.Open()
                Using pReader As Data.SqlClient.SqlDataReader = pComando.ExecuteReader
                    _Lista_Columnas = New List(Of String)
                    While pReader.Read
                        _Lista_Columnas.Add(pReader("Columna").ToString)
                    End While
                End Using
            End Using
            ' An empty list also means the name was not a user table, so the lookup moves on to
            ' views.
            If IsNothing(_Lista_Columnas) OrElse _Lista_Columnas.Count = 0 Then
                _Lista_Columnas = Obtener_Columnas_Vista(pTransaccion, pNombre_Tabla)
            End If
            Return _Lista_Columnas
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Column names of a view, read from INFORMATION_SCHEMA by view name. It returns an empty list
    ''' when no view matches and Nothing on any exception.
    ''' </summary>
    Public Function Obtener_Columnas_Vista(pTransaccion As TTransaction, pNombre_Vista As String) As List(Of String)
        Dim _Lista_Columnas As List(Of String) = Nothing
        Try
            Using pConexion As New Data.SqlClient.SqlConnection(pTransaccion.Conexion.StringDeConexion)
                Dim pComando As New Data.SqlClient.SqlCommand("select c.COLUMN_NAME Columna from INFORMATION_SCHEMA.VIEWS v inner join INFORMATION_SCHEMA.COLUMNS c on c.TABLE_SCHEMA = v.TABLE_SCHEMA and c.TABLE_NAME = v.TABLE_NAME where v.TABLE_NAME = @Nombre", pConexion)
                pComando.Parameters.AddWithValue("@Nombre", If(pNombre_Vista, ""))
                pComando.Connection.Open()
                Using pReader As Data.SqlClient.SqlDataReader = pComando.ExecuteReader
                    _Lista_Columnas = New List(Of String)
                    While pReader.Read
                        _Lista_Columnas.Add(pReader("Columna").ToString)
                    End While
                End Using
            End Using
            Return _Lista_Columnas
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

End Module

''' <summary>
''' Base of the scalar functions. Because it derives from TExpSimples, a function can be nested
''' inside another function or operation. _Expr holds the wrapped expression for the subclasses that
''' use it.
''' </summary>
Public Class TExpFunctions
    Inherits TExpSimples
    Protected _Expr As TExpSimples

    Public Sub New()
        _TipoExp = "ExpFunctions"
    End Sub
End Class
''' <summary>
''' Base of the aggregates. Its _Expr is TExpSimples, so an aggregate's argument can be a column,
''' value, operation or scalar function, but not another aggregate.
''' </summary>
Public Class TExpFunctionsGen
	Inherits TExpresion
	Protected _Expr As TExpSimples
	Public Sub New()
		_TipoExp = "ExpFunctionsGen"
	End Sub
End Class
''' <summary>
''' Runs SQL text given through StringSql as a SELECT. Genere_Query is empty, so the text runs as
''' set.
''' </summary>
Public Class TExecute
	Inherits TStandarQuery

	Protected _RowCount As Integer

	Public ReadOnly Property RowCount As Long
		Get
			Return _RowCount
		End Get
	End Property
	Public WriteOnly Property StringSql As String
		Set(value As String)
			_Sql = value
		End Set
	End Property

	Public Sub New(pConexion As Acceso_Generico)
		MyBase.New(pConexion)
		_Sql = ""
	End Sub

	Public Overrides Sub Clear()
		_Sql = ""
	End Sub
	Public Overrides Sub Genere_Query()
	End Sub

	''' <summary>
	''' On success RowCount takes the number of rows returned. On a connection error or exception,
	''' _MsgError holds the message, False is returned and RowCount keeps its earlier value.
	''' </summary>
	Public Overridable Function Execute() As Boolean
		Try
			Genere_Query()
			' Seleccionar is followed by a check of HuboError, so a failed select is reported
			' through ErrorDB rather than by an exception.
			_Data = _Conexion.Seleccionar(_Sql)
			If _Conexion.HuboError Then
				_MsgError = _Conexion.ErrorDB
				Return False
			Else
				_RowCount = Data.Rows.Count
				Return True
			End If
		Catch ex As Exception
			_MsgError = ex.Message
			Return False
		End Try
	End Function
End Class
''' <summary>
''' Adds each column given to From to _Tabla as its own ALTER TABLE ... ADD statement. All the
''' statements are joined with carriage returns and sent as one batch by Execute.
''' </summary>
Public Class TAlterTable
    Inherits TSql
    Protected _Tabla As String
    Protected _Campos As ArrayList

    Public Property Tabla As String
        Get
            Return _Tabla
        End Get
        Set(value As String)
            _Tabla = value
        End Set
    End Property
    Public Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        _Data = New DataTable
        _Campos = New ArrayList
    End Sub
    Public Overrides Sub Clear()
        _Tabla = ""
        _Campos.Clear()
    End Sub
    ''' <summary>
    ''' Each TColumn renders its definition through Value. For columns A and B the batch is two
    ''' ALTER TABLE lines, one per column.
    ''' </summary>
    Public Overrides Sub Genere_Query()
        Dim pCol As TColumn
        Dim pPrimero As Boolean = True
        _Sql = ""
        For Each pCol In _Campos
            If _BD = TipoBaseDatos.MSSQL Then
                _Sql &= " ALTER TABLE " & _Tabla & " ADD " & pCol.Value(_BD) & vbCr
            Else
            End If
        Next
    End Sub

    Public Overridable Sub From(pCol As TColumn)
        _Campos.Add(pCol)
    End Sub
    Public Overridable Function Execute() As Boolean
        Try
            Genere_Query()

            If _Conexion.Ejecutar(_Sql) Then
                Return True
            End If

            _MsgError = _Conexion.ErrorDB

            Return False
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
End Class
''' <summary>
''' Builds one CREATE TABLE statement from the columns added through From, in the order they were
''' added, and runs it with Execute.
''' </summary>
Public Class TCreateTable
    Inherits TSql
    Protected _Tabla As String
    Protected _Campos As ArrayList

    Public Property Tabla As String
        Get
            Return _Tabla
        End Get
        Set(value As String)
            _Tabla = value
        End Set
    End Property
    Public Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        _Data = New DataTable
        _Campos = New ArrayList
    End Sub
    Public Overrides Sub Clear()
        _Tabla = ""
        _Campos.Clear()
    End Sub
    ''' <summary>
    ''' The first column opens "CREATE TABLE name(" and each later one adds " ," and its definition;
    ''' for columns A and B the result is "CREATE TABLE T(A ,B ) ".
    ''' </summary>
    Public Overrides Sub Genere_Query()
        Dim pCol As TColumn
        Dim pPrimero As Boolean = True
        _Sql = ""
        For Each pCol In _Campos
            If _BD = TipoBaseDatos.MSSQL Then
                If pPrimero Then
                    _Sql = "CREATE TABLE " & _Tabla & "(" & pCol.Value(_BD)
                    pPrimero = False
                Else
                    _Sql &= " ," & pCol.Value(_BD)
                End If
            Else
            End If
        Next
        ' The closing parenthesis is added after the loop whatever the column count, so with no
        ' columns _Sql is only " ) ".
        _Sql &= " ) "
    End Sub

    Public Overridable Sub From(pCol As TColumn)
        _Campos.Add(pCol)
    End Sub
    Public Overridable Function Execute() As Boolean
        Try
            Genere_Query()

            If _Conexion.Ejecutar(_Sql) Then
                Return True
            End If

            _MsgError = _Conexion.ErrorDB

            Return False
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
End Class
''' <summary>
''' DELETE built from the table and conditions held by TModify, with its From, Where, WhereOR and
''' Exists parts joined in that order.
''' </summary>
Public Class TDelete
    Inherits TModify
    Public Sub New(pConexion As Acceso_Generico)
        MyBase.new(pConexion)
    End Sub

    Public Overrides Sub Genere_Query()
        If _BD = TipoBaseDatos.MSSQL Then
            ' On SQL Server the table name is prefixed with the dbo schema; Oracle gets the bare
            ' name.
            _Sql = " Delete dbo." & _Table & vbCr & Genere_From() & Genere_Where() & Genere_WhereOR() & Genere_Exists()
        Else
            _Sql = " Delete " & _Table & vbCr & Genere_From() & Genere_Where() & Genere_WhereOR() & Genere_Exists()
        End If
    End Sub
End Class
''' <summary>
''' Drops the table named in Tabla, with the same statement for both engines. Execute reports
''' failure through _MsgError.
''' </summary>
Public Class TDropTable
    Inherits TSql
    Protected _Tabla As String

    Public Property Tabla As String
        Get
            Return _Tabla
        End Get
        Set(value As String)
            _Tabla = value
        End Set
    End Property

    Public Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        _Data = New DataTable
    End Sub
    Public Overrides Sub Clear()
        _Tabla = ""
    End Sub
    Public Overrides Sub Genere_Query()
        If _BD = TipoBaseDatos.MSSQL Then
            _Sql = "DROP TABLE " & _Tabla
        Else
            _Sql = "DROP TABLE " & _Tabla
        End If
    End Sub
    Public Overridable Function Execute() As Boolean
        Try
            Genere_Query()

            If _Conexion.Ejecutar(_Sql) Then
                Return True
            End If

            _MsgError = _Conexion.ErrorDB

            Return False
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
End Class
''' <summary>
''' Builds an EXISTS or NOT EXISTS subquery fragment to be appended to another query's conditions.
''' Because it begins with " and", it must follow an existing condition.
''' </summary>
Public Class TExists
    Inherits TStandarQuery
    Protected _NotExits As Boolean
    Public WriteOnly Property NotExits As Boolean
        Set(value As Boolean)
            _NotExits = value
        End Set
    End Property

    Public Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        _NotExits = False
    End Sub
    Public Overrides Sub Clear()
        MyBase.Clear()
    End Sub
    ''' <summary>
    ''' NotExits chosen before Genere_Query picks the negated form. The subquery selects the
    ''' constant 1 and closes its own parenthesis after Having.
    ''' </summary>
    Public Overrides Sub Genere_Query()
        If _NotExits Then
            _Sql = " and    not Exists (Select 1 "
        Else
            _Sql = " and    Exists (Select 1 "
        End If
        _Sql &= Genere_From() & Genere_Where() & Genere_Groupby() & vbCr & Genere_Having() & " ) "
    End Sub
End Class
