' Adds article lookups and one stored-procedure call to the article manager, all run on the
' connection held by the shared _Transaccion field. Determina_Equivalente turns a code into an
' article id by checking Articulo_Equivalente first and Dum14 only when that finds nothing, and
' falls back to the input code. The existence checks each query one table filtered by company and
' code, and use _Eof to tell an empty result from a found row. Failures are mostly logged through
' Save_Msg and copied to _MsgError rather than thrown, so callers read _MsgError to tell a failed
' query from a missing row.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Partial Public Class TArticulo
    Inherits TManagerTable

    ''' <summary>
    ''' Always returns a code. For example, "X" with no match in either table comes back as "X", and
    ''' so does "X" when a query fails, so only _MsgError shows the difference.
    ''' </summary>
    Public Function Determina_Equivalente(ByVal pEmp_id As Integer, ByVal pArt_id As String) As String
        Dim Cmd As TQuery
        Dim dato As String
        Try
            Cmd = New TQuery(_Transaccion.Conexion)
            Cmd.Selected(New TField("A", "Articulo_Id"))
            Cmd.From(New TFrom("Articulo_Equivalente", "A", True))
            Cmd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
            Cmd.Where(New TField("A", "Equivalente_Id"), OperadoresFiltros.Igual, New TValue(pArt_id))

            ' If this first query fails to open, the Dum14 lookup is never tried.
            If Cmd.Open Then
                If Cmd.RowCount > 0 Then
                    ' Only the first row is read, so when several articles share one equivalent
                    ' code for the company, the row order picks the result.
                    dato = Cmd.Data.Rows(0)("Articulo_Id")
                Else
                    ' The query object is cleared and rebuilt so that the Dum14 lookup does not
                    ' carry over the clauses of the first query.
                    Cmd.Clear()
                    Cmd.Selected(New TField("A", "Articulo_Id"))
                    Cmd.From(New TFrom("Dum14", "A", True))
                    Cmd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
                    Cmd.Where(New TField("A", "Dum_Id"), OperadoresFiltros.Igual, New TValue(pArt_id))
                    If Cmd.Open Then
                        If Cmd.RowCount > 0 Then
                            dato = Cmd.Data.Rows(0)("Articulo_Id")
                        Else
                            dato = pArt_id 'Si no existe equivalente Entonces se pasa el mismo Codigo
                        End If
                    Else
                        ' Save_Msg and _MsgError are set here, which is the only sign that the
                        ' fallback below came from a failure.
                        Save_Msg(Me, Cmd.MSG_Error, "Determina_Equivalente")
                        _MsgError = Cmd.MSG_Error
                        dato = pArt_id
                    End If
                End If
            Else
                Save_Msg(Me, Cmd.MSG_Error, "Determina_Equivalente")
                _MsgError = Cmd.MSG_Error
                dato = pArt_id
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            dato = pArt_id
        End Try
        Return dato
    End Function

    ''' <summary>
    ''' Runs CU_Asociar_Articulos_Variables with the five arguments as inputs and returns True only
    ''' when Execute succeeds.
    ''' </summary>
    Public Function CrearRelaciones_ArticuloVariable(ByVal pEmpresa As Integer,
                                                     ByVal pArticuloBaseId As String,
                                                     ByVal pArticuloVariableId As String,
                                                     ByVal pCaracteristica As Boolean,
                                                     ByVal pFrecuentes As Boolean) As Boolean
        Try
            Dim result As Boolean = False
            Dim spExec As TStoreProcedure
            spExec = New TStoreProcedure(_Transaccion.Conexion)
            spExec.SpName = "CU_Asociar_Articulos_Variables"
            ' Parameters are added in the same order as the method arguments: company, base
            ' article, variable article, characteristic flag, frequent flag.
            spExec.Param(New TValue(pEmpresa), TTipoParamSP.Input)
            spExec.Param(New TValue(pArticuloBaseId), TTipoParamSP.Input)
            spExec.Param(New TValue(pArticuloVariableId), TTipoParamSP.Input)
            spExec.Param(New TValue(pCaracteristica), TTipoParamSP.Input)
            spExec.Param(New TValue(pFrecuentes), TTipoParamSP.Input)
            ' A failed Execute is turned into an exception so that the single Catch logs
            ' spExec.MSG_Error and returns False.
            If spExec.Execute Then Else Throw New Exception(spExec.MSG_Error)
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Takes company and article from Me.Col, so the current record must be loaded before calling;
    ''' returns True when at least one branch row exists.
    ''' </summary>
    Public Function Existe_RelacionArticuloSucursal() As Boolean
        Try
            Dim respuesta As Boolean
            Dim Consulta As TQuery
            Consulta = New TQuery(Me._Transaccion.Conexion)
            Consulta.Selected(New TField("A", "Suc_Id", "Id"))
            Consulta.From(New TFrom("Articulo_x_Sucursal", "A", True))
            Consulta.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Me.Col.Emp_Id))
            Consulta.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(Me.Col.Articulo_Id))
            If Consulta.Open Then
                If Consulta.RowCount > 0 Then
                    respuesta = True
                End If
            Else
                ' A query that fails to open returns False without logging, the same as finding no
                ' rows.
                respuesta = False
            End If
            Return respuesta
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Devuelve True si el codigobarra busacdo es un codigo de barra normal de "Articulo"
    ''' </summary>
    ''' <param name="pCodigoBarras">Codigo Normal</param>
    ''' <param name="pEmpresa">Id de la Empres</param>
    ''' <returns>True</returns>
    Public Function EsCodigoNormal(ByVal pCodigoBarras As String, ByVal pEmpresa As Integer) As Boolean
        ' Compares the barcode directly with Articulo_Id, so a code counts as normal only when it
        ' is itself an article key of that company.
        Dim Sel As TQuery
        Try
            Sel = New TQuery(_Transaccion.Conexion)
            Sel.Selected(New TField("A", "Articulo_Id"))
            Sel.From(New TFrom("Articulo", "A", True))
            Sel.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpresa))
            Sel.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(pCodigoBarras))


            If Sel.Open Then
                If Sel.RowCount > 0 Then
                    ' _Eof is False when a row was found and True when the query ran with no rows;
                    ' a failed query leaves _Eof unchanged.
                    _Eof = False
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    Return False
                End If
            Else
                Save_Msg(Me, Sel.MSG_Error, "ListKey")
                _MsgError = Sel.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Matches Equivalente_Id, the same column Determina_Equivalente checks first, so True means
    ''' that method will resolve the code from Articulo_Equivalente.
    ''' </summary>
    Public Function ExisteCodigoEquivalente(ByVal pCodigoBarras As String, ByVal pEmpresa As Integer) As Boolean
        Dim Sel As TQuery
        Try
            Sel = New TQuery(_Transaccion.Conexion)
            Sel.Selected(New TField("A", "Equivalente_Id"))
            Sel.From(New TFrom("Articulo_Equivalente", "A", True))
            Sel.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpresa))
            Sel.Where(New TField("Equivalente_Id"), OperadoresFiltros.Igual, New TValue(pCodigoBarras))


            If Sel.Open Then
                If Sel.RowCount > 0 Then
                    _Eof = False
                    Return True
                Else
                    ' An empty result also sets _MsgError to "No hay datos", so _MsgError being
                    ' set does not by itself mean the query failed.
                    _Eof = True
                    _MsgError = "No hay datos"
                    Return False
                End If
            Else
                Save_Msg(Me, Sel.MSG_Error, "ListKey")
                _MsgError = Sel.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Runs the same query as EsCodigoNormal, with company and code given in the opposite argument
    ''' order.
    ''' </summary>
    Public Function ExisteCodigoArticulo(ByVal pEmpresa As Integer, ByVal pCodigo As String) As Boolean
        Dim Sel As TQuery
        Try
            Sel = New TQuery(_Transaccion.Conexion)
            Sel.Selected(New TField("A", "Articulo_Id"))
            Sel.From(New TFrom("Articulo", "A", True))
            Sel.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpresa))
            Sel.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(pCodigo))
            If Sel.Open Then
                If Sel.RowCount > 0 Then
                    _Eof = False
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    Return False
                End If
            Else
                ' The error is logged under the "ListKey" label, as in the two methods above.
                Save_Msg(Me, Sel.MSG_Error, "ListKey")
                _MsgError = Sel.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
End Class
