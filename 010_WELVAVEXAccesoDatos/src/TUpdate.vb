' Builds an UPDATE statement from queued column assignments. SetValue stores each column and
' expression as a TInto. Genere_Query writes the first assignment after Set and the rest
' comma-separated, then appends the FROM and WHERE text from the TModify base. For SQL Server the
' table gets a dbo. prefix and, if RowLock was set, a With(RowLock) hint.
Option Explicit On
Public Class TUpdate
    Inherits TModify
    Protected _SetValue As New ArrayList
    Protected _RowLock As Boolean = False

    Public WriteOnly Property RowLock() As Boolean
        Set(ByVal value As Boolean)
            _RowLock = value
        End Set
    End Property

    Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Overrides Sub Clear()
        MyBase.Clear()
        _SetValue.Clear()
    End Sub

    Overridable Sub SetValue(ByVal pCampo As String, ByVal Exp As TExpSimples)
        _SetValue.Add(New TInto(pCampo, Exp))
    End Sub
    ' A plain value (SetValue("Col", rw("Col"))) goes in as the TValue it stands for; an expression held as Object as it is.
    Overridable Sub SetValue(ByVal pCampo As String, ByVal pValue As Object)
        SetValue(pCampo, If(TryCast(pValue, TExpSimples), New TValue(pValue)))
    End Sub

    Public Overrides Sub Genere_Query()
        Dim Flag As Boolean = True
        Dim Value As TInto

        ' _Sql is not reset before the loop, so with no SetValue calls only FROM and WHERE are
        ' appended to whatever _Sql already held.
        For Each Value In _SetValue
            If Flag Then
                If _BD = TipoBaseDatos.MSSQL Then
                    If _RowLock Then
                        ' Only the first assignment has four characters cut starting at index 1;
                        ' later ones go in whole after ", ".
                        _Sql = " Update dbo." & _Table & " With(RowLock) " & vbCr & " Set " & Value.Value(_BD).Remove(1, 4)
                    Else
                        _Sql = " Update dbo." & _Table & vbCr & " Set " & Value.Value(_BD).Remove(1, 4)
                    End If
                Else
                    _Sql = " Update " & _Table & vbCr & " Set " & Value.Value(_BD).Remove(1, 4)
                End If
                Flag = False
            Else
                _Sql = _Sql & ", " & vbCr & Value.Value(_BD)
            End If
        Next
        _Sql = _Sql & vbCr & Genere_From() & Genere_Where()

    End Sub
End Class
