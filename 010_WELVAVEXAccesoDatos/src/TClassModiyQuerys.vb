''' <summary>
''' Builds and runs data-changing statements through the connection held by the base query. TInsert
''' collects column and expression pairs through Into. In Genere_Query it turns them into an INSERT
''' ... VALUES statement, or, when the base query has a FROM part, an INSERT ... SELECT that appends
''' the base class's FROM, WHERE, EXISTS, GROUP BY and HAVING text. TModify's Execute and
''' ExecuteImagen regenerate the SQL, run it, and record either the affected-row count or the error
''' message.
''' </summary>
Public Class TInsert
    Inherits TModify
    Protected _InsertInto As New ArrayList
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub


    Public Overrides Sub Clear()
        MyBase.Clear()
        _InsertInto.Clear()
    End Sub

    Public Overridable Sub Into(ByVal pCampo As String, ByVal Exp As TExpSimples)
        _InsertInto.Add(New TInto(pCampo, Exp))
    End Sub
    ' A plain value (Into("Col", rw("Col"))) goes in as the TValue it stands for; an expression held as Object as it is.
    Public Overridable Sub Into(ByVal pCampo As String, ByVal pValue As Object)
        ' The two-argument If builds a TValue only when TryCast gives Nothing.
        Into(pCampo, If(TryCast(pValue, TExpSimples), New TValue(pValue)))
    End Sub

    Public Overrides Sub Genere_Query()
        Dim Rta As Boolean = True
        Dim vFrom As String = Genere_From()
        Dim vSelect As String = ""
        Dim vValues As String = ""
        Dim expresion As TInto
        ' An empty FROM part selects the VALUES form. For example, Into("a", x) and Into("b", y)
        ' produce the column list ( a, b ) and then Values( x,y ) on separate lines.
        If vFrom.Trim = "" Then

            For Each expresion In _InsertInto
                If Rta Then
                    vSelect = " Insert into " & _Table & vbCr & " ( " & expresion.Campo
                    vValues = " Values" & vbCr & "( " & expresion.Exp(_BD)
                    Rta = False
                Else
                    vSelect = vSelect & ", " & expresion.Campo
                    vValues = vValues & "," & expresion.Exp(_BD)
                End If


            Next

            _Sql = vSelect & " )" & vbCr & vValues & " )"
        Else
            For Each expresion In _InsertInto
                If Rta Then
                    vSelect = " Insert into " & _Table & vbCr & " ( " & expresion.Campo
                    vValues = " (Select " & expresion.exp(_BD)
                    Rta = False
                Else
                    vSelect = vSelect & ", " & expresion.Campo
                    vValues = vValues & "," & expresion.Exp(_BD)
                End If

            Next
            ' The SELECT form wraps the value list, the FROM text and the base class's clauses in
            ' one outer pair of parentheses.
            _Sql = vSelect & " )" & " " & vbCr & vValues & vbCr & vFrom & Genere_Where() & Genere_Exists() & Genere_groupBy() & Genere_having() & " ) "

        End If
    End Sub

End Class

Public Class TModify
    Inherits TStandarQuery

    Protected _Table As String = ""
    Public WriteOnly Property Table() As String
        Set(ByVal value As String)
            _Table = value
        End Set
    End Property
    Protected _RowAfected As Integer

    Public ReadOnly Property RowAfected() As Integer
        Get
            Return _RowAfected
        End Get
    End Property

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    Public Overridable function Execute() As boolean
        Try

            Genere_Query()
            ' On success the connection's row count is copied. On failure the count resets to 0
            ' and the connection's error text goes into _MsgError. An exception keeps the previous
            ' count and stores only its message.
            If _Conexion.Ejecutar(_Sql) Then
                _RowAfected = _Conexion.RowAfected
                Return true
            End If
            _RowAfected = 0
            _MsgError = _Conexion.ErrorDB
            Return false
        Catch ex As Exception
            _MsgError = ex.Message
            Return false
        End Try
    End Function
    Public Function ExecuteImagen(ByVal pArchivo As Byte()) As Boolean
        Try

            Genere_Query()
            ' Same flow as Execute, with the byte array handed to the connection along with the
            ' SQL.
            If _Conexion.EjecutarImagen(_Sql, pArchivo) Then
                _RowAfected = _Conexion.RowAfected
                Return True
            End If
            _RowAfected = 0
            _MsgError = _Conexion.ErrorDB
            Return False
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
End Class
