''' <summary>
''' Calls a database function by building "select dbo.Name (p1,p2)" from the parameters added
''' through Param and running it as a query. Genere_Query writes SQL only for MSSQL. Execute
''' regenerates that SQL, fetches the result into _Data, and reports either the connection's error
''' text or the row count.
''' </summary>
Public Class TFunction
    Inherits TSql
    Protected _Param As New ArrayList
    Protected _FnName As String = ""

    Public WriteOnly Property FnName() As String
        Set(ByVal value As String)
            _FnName = value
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
        _Data = New DataTable
    End Sub


    ''' <summary>
    ''' Resets only the parameter list, not the function name or the last result.
    ''' </summary>
    Public Overrides Sub Clear()
        _Param.Clear()
    End Sub

    Public Overridable Sub Param(ByVal pValue As TValue)
        _Param.Add(New TParamFn(pValue))
    End Sub

    Public Overridable Sub Param(ByVal pConjunto As TConjunto)
        _Param.Add(New TParamFn(pConjunto))
    End Sub

    Public Overridable Sub Param(ByVal pConjunto As TConjuntoString)
        _Param.Add(New TParamFn(pConjunto))
    End Sub

    Public Overrides Sub Genere_Query()
        Dim _Fx As TParamFn
        Dim _Prim As Boolean
        If _BD = TipoBaseDatos.MSSQL Then
            _Prim = True
            ' With no parameters the name is selected without parentheses, e.g. "select dbo.Fn".
            If _Param.Count = 0 Then
                _Sql = "select dbo." & _FnName

            Else

                For Each _Fx In _Param
                    If _Prim Then
                        _Sql = "select dbo." & _FnName & " (" & _Fx.Fx(_BD)
                        _Prim = False
                    Else

                        _Sql = SQL & "," & _Fx.Fx(_BD)
                    End If

                Next _Fx
                _Sql = SQL & ")"
            End If
        End If

    End Sub


    Public Overridable function Execute() As boolean
        Try

            genere_query()
            _Data = _Conexion.Seleccionar(_Sql)
            If _Conexion.HuboError Then
                _MsgError = _Conexion.ErrorDB
                Return False
            End If
            ' RowAfected here counts the rows returned by the call, not rows changed.
            _RowAfected = _Data.Rows.Count
            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
End Class
