' Checks whether any of the given articles have queued stock entries for a company and branch, and
' loads those entries with the login of the user who applies them. Any matching rows become the
' single "Encabezado" table in _Data and the method returns True.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES


Partial Public Class TMovimiento
    Inherits WELVAVEX.AccesoTablas.TManagerTable

#Region "Abstract Methods"

    Public Function ValidaTraslados(pEmp_Id As Integer, pSuc_Id As Integer, pArticulos As String) As Boolean
        Try
            ' The inner join drops queue rows whose applying user has no Seg_Usuario record.
            Dim JoinToUsuario As New TJoin(TTipoJoin.Inner, "Seg_Usuario", "B", True)
            JoinToUsuario.Where(New TField("A", "Usuario_Id_Aplica"), OperadoresFiltros.igual, New TField("B", "Usuario_Id"))

            Dim Qry As New TQuery(_Transaccion.Conexion)
            Qry.[Selected]((New TField("A", "Articulo_id")))
            Qry.[Selected]((New TField("A", "Documento_id")))
            Qry.[Selected]((New TField("B", "Usuario_Login")))

            Qry.From(New TFrom("Inv_Cola_Existencias", "A", True))
            Qry.From(JoinToUsuario)

            Qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.igual, New TValue(pEmp_Id))
            Qry.Where(New TField("A", "Suc_Id"), OperadoresFiltros.igual, New TValue(pSuc_Id))
            Qry.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(pArticulos))

            If Qry.Open() Then
                If Qry.RowCount > 0 Then
                    _Eof = False
                    ' Clear runs before the copy is added, so _Data holds only this result.
                    Clear()
                    Dim Tabla As System.Data.DataTable = Qry.Data.Copy
                    Tabla.TableName = "Encabezado"
                    _Data.Tables.Add(Tabla)
                    Return True
                End If
                ' No matching rows returns False with _MsgError blank and columns reset.
                _Eof = True
                _MsgError = ""
                _Cols.Initialize()
                Return False
            End If

            ' A failed Open logs the query's error and returns False.
            Metodos.Save_Msg(Me, Qry.MSG_Error, "ListKeyRecepcion")
            Return False
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            ' An exception also returns False, keeping its message in _MsgError.
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region


End Class
