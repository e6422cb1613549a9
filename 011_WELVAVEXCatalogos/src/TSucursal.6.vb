' Adds branch listing queries to TSucursal, each built with a TQuery on the current transaction's
' connection. List_x_Tipo and ListSucCedi_Inicial load their result table into the object's own
' _Data, set _Eof and reset _Cols, so callers read the rows through the object afterwards.
' ListSucCedi and ListSucCediCliente instead return a list of TRegSucursal, limited to branches
' the current _Usuario is assigned to. Each failure is logged with Save_Msg and copied to
' _MsgError; the Boolean methods then return False and the list methods return Nothing.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES

Partial Public Class TSucursal
    Inherits TManagerTable

    ''' <summary>
    ''' Caller sets _Cols.Emp_Id and _Cols.Suc_Id first. The branch is read through a separate
    ''' TSucursal so this object's columns and data stay untouched until the type-specific query
    ''' succeeds.
    ''' </summary>
    Public Function List_x_Tipo() As Boolean
        Dim x As New TSucursal(_Transaccion.Conexion)
        Dim A As New TQuery(_Transaccion.Conexion)
        Dim Reg As TRegSucursal
        Try
            x.Col.Emp_Id = _Cols.Emp_Id
            x.Col.Suc_Id = _Cols.Suc_Id
            ' ListKey fills x.Col from the key; when it fails, the method falls through to the "La
            ' sucursal no existe" message and returns False.
            If x.ListKey Then
                Reg = x.Col
                ' A type not matched by any Case runs no query and still returns True, leaving
                ' _Data and _Eof as they were.
                Select Case Reg.Tipo
                    Case TTipo_Suc.Administrativa
                        A.Selected(New TField("A", "Suc_Id", "Id"))
                        A.Selected(New TField("A", "Suc_Nombre", "Nombre"))
                        A.From(New TFrom("Sucursal", "A", True))
                        A.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                        ' Suc_Id 0 is excluded in the Administrativa, Operativa and
                        ' ListSucCedi_Inicial queries, and in both list methods.
                        A.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Diferente, New TValue(0))
                        A.Where(New TField("A", "Suc_Tipo"), OperadoresFiltros.Igual, New TValue(TTipo_Suc.Administrativa))
                        ' Lists administrative branches of the same company and chain, including
                        ' the branch itself. For example, branch 5 with Cadena_Id 3 in company 1
                        ' yields every Administrativa row of company 1, chain 3, sorted by name.
                        A.Where(New TField("A", "Cadena_Id"), OperadoresFiltros.Igual, New TValue(Reg.Cadena_Id))
                        A.OrdenBy(New TField("A", "Suc_Nombre"), TipoOrden.Ascendente)

                        If A.Open Then
                            ' _Eof is taken from the query before Clear runs. _Cols.Initialize
                            ' afterwards resets the Emp_Id and Suc_Id the caller supplied.
                            _Eof = A.RowCount <= 0
                            Clear()
                            _Data.Tables.Add(A.Data)
                            _MsgError = ""
                            _Cols.Initialize()
                        Else
                            Save_Msg(Me, A.MSG_Error, "List_x_Tipo")
                            _MsgError = A.MSG_Error
                            Return False
                        End If

                    ' Same as the administrative case, but keeps only Operativa branches of the
                    ' same company and chain.
                    Case TTipo_Suc.Operativa
                        A.Selected(New TField("A", "Suc_Id", "Id"))
                        A.Selected(New TField("A", "Suc_Nombre", "Nombre"))
                        A.From(New TFrom("Sucursal", "A", True))
                        A.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                        A.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Diferente, New TValue(0))
                        A.Where(New TField("A", "Cadena_Id"), OperadoresFiltros.Igual, New TValue(Reg.Cadena_Id))
                        A.Where(New TField("A", "Suc_Tipo"), OperadoresFiltros.Igual, New TValue(TTipo_Suc.Operativa))
                        A.OrdenBy(New TField("A", "Suc_Nombre"), TipoOrden.Ascendente)

                        If A.Open Then
                            _Eof = A.RowCount <= 0
                            Clear()
                            _Data.Tables.Add(A.Data)
                            _MsgError = ""
                            _Cols.Initialize()
                        Else
                            Save_Msg(Me, A.MSG_Error, "List_x_Tipo")
                            _MsgError = A.MSG_Error
                            Return False
                        End If

                    ' A CEDI lists only itself: the filter is its own Suc_Id, so at most that one
                    ' row comes back and no ordering is set.
                    Case TTipo_Suc.CEDI
                        A.Selected(New TField("A", "Suc_Id", "Id"))
                        A.Selected(New TField("A", "Suc_Nombre", "Nombre"))
                        A.From(New TFrom("Sucursal", "A", True))
                        A.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                        A.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                        A.Where(New TField("A", "Suc_Tipo"), OperadoresFiltros.Igual, New TValue(TTipo_Suc.CEDI))
                        If A.Open Then
                            _Eof = A.RowCount <= 0
                            Clear()
                            _Data.Tables.Add(A.Data)
                            _MsgError = ""
                            _Cols.Initialize()
                        Else
                            Save_Msg(Me, A.MSG_Error, "List_x_Tipo")
                            _MsgError = A.MSG_Error
                            Return False
                        End If
                End Select

                Return True
            Else
                _MsgError = "La sucursal no existe"
            End If
            Return False
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Joins Sucursal (A) to Seg_Sucursal_x_Usuario (B) on Emp_Id and Suc_Id, keeping only rows for
    ''' the current user. The result is mapped to TRegSucursal with Suc_Id, Nombre and Cedi.
    ''' </summary>
    Public Function ListSucCedi(ByVal Param As ParamFilter) As List(Of TRegSucursal)
        Try
            Dim A As New TQuery(_Transaccion.Conexion)
            Dim Lst As New List(Of TRegSucursal)

            A.Selected(New TField("A", "Suc_Id", "Id"))
            A.Selected(New TField("A", "Suc_Nombre", "Nombre"))
            A.Selected(New TField("A", "Suc_Cedi", "SucCedi"))
            A.From(New TFrom("Sucursal", "A", True))
            A.From(New TFrom("Seg_Sucursal_x_Usuario", "B", True))
            A.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            A.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Diferente, New TValue(0))
            A.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            A.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            A.Where(New TField("B", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Usuario.Usuario_Id))

            ' TParam.ID narrows to one branch, and TParam.Nombre uses a Parecido match on the
            ' name. Any other TipoFiltro applies no extra filter and lists all the user's branches
            ' in the company.
            If Param.TipoFiltro = TParam.ID Then
                A.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.Nombre Then
                A.Where(New TField("A", "Suc_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If
            A.OrdenBy(New TField("A", "Suc_Nombre"), TipoOrden.Ascendente)

            If A.Open Then
                ' Columns are read by their select aliases (Id, Nombre, SucCedi), so the aliases
                ' above and these keys must stay in step.
                Lst = (From Fila In A.Data.Rows Select New TRegSucursal With {.Suc_Id = Fila("Id"), .Nombre = Fila("Nombre"), .Cedi = Fila("SucCedi")}).ToList
            Else
                ' Open failure is rethrown so it reaches the same Catch as mapping errors.
                Throw New Exception(A.MSG_Error)
            End If

            Return Lst
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            ' Nothing marks an error, while an empty list means no matching branches. Callers must
            ' check for Nothing before using the result.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same as ListSucCedi, with a third join on Sucursal_x_Cedi (C). Only branches linked both to
    ''' the current user and to Param.CEDI are returned.
    ''' </summary>
    Public Function ListSucCediCliente(ByVal Param As ParamFilter) As List(Of TRegSucursal)
        Try
            Dim A As New TQuery(_Transaccion.Conexion)
            Dim Lst As New List(Of TRegSucursal)

            A.Selected(New TField("A", "Suc_Id", "Id"))
            A.Selected(New TField("A", "Suc_Nombre", "Nombre"))
            A.Selected(New TField("A", "Suc_Cedi", "SucCedi"))
            A.From(New TFrom("Sucursal", "A", True))
            A.From(New TFrom("Seg_Sucursal_x_Usuario", "B", True))
            A.From(New TFrom("Sucursal_x_Cedi", "C", True))
            A.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            A.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Diferente, New TValue(0))
            A.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            A.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            A.Where(New TField("B", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Usuario.Usuario_Id))

            A.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            A.Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            ' Param.CEDI is always applied. C is joined on Emp_Id and Suc_Id like B, so a branch
            ' missing from Sucursal_x_Cedi for that CEDI is dropped.
            A.Where(New TField("C", "Cedi_Id"), OperadoresFiltros.Igual, New TValue(Param.CEDI))

            If Param.TipoFiltro = TParam.ID Then
                A.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.Nombre Then
                A.Where(New TField("A", "Suc_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If
            A.OrdenBy(New TField("A", "Suc_Nombre"), TipoOrden.Ascendente)

            If A.Open Then
                Lst = (From Fila In A.Data.Rows Select New TRegSucursal With {.Suc_Id = Fila("Id"), .Nombre = Fila("Nombre"), .Cedi = Fila("SucCedi")}).ToList
            Else
                Throw New Exception(A.MSG_Error)
            End If

            Return Lst
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Loads every branch of Param.Empresa into this object, with no user or CEDI restriction.
    ''' Param.TipoFiltro, Id and Nombre are not used.
    ''' </summary>
    Public Function ListSucCedi_Inicial(ByVal Param As ParamFilter) As Boolean
        Try
            Dim A As New TQuery(_Transaccion.Conexion)

            A.Selected(New TField("A", "Suc_Id", "Id"))
            A.Selected(New TField("A", "Suc_Nombre", "Nombre"))
            A.From(New TFrom("Sucursal", "A", True))
            A.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            A.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Diferente, New TValue(0))
            A.OrdenBy(New TField("A", "Suc_Nombre"), TipoOrden.Ascendente)

            If A.Open Then
                ' Same loading sequence as List_x_Tipo: _Eof from the row count, then Clear, then
                ' the query table added to _Data, and the columns reset.
                _Eof = A.RowCount <= 0
                Clear()
                _Data.Tables.Add(A.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, A.MSG_Error, "ListSucCedi")
                _MsgError = A.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

End Class
