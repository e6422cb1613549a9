' Adds listing queries and a counter lookup to the partial TPreventa table manager. The three list
' functions build the same join of Sucursal, PV_Preventa_Encabezado and Subdocumento, limited to
' one company and branch. Each then narrows by Estado and by one of three search modes, and orders
' newest first. When rows come back, the object's data set is replaced by the single result table.
' List_Preventas_Tipificadas adds label columns for the type codes, and List_PreventasXTipo adds a
' filter on document type. ContadorSucursal_Sig runs a stored procedure on the shared
' transaction's connection and rolls that transaction back on any failure; none of the four
' methods let exceptions escape.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Inventario
Imports WELVAVEX.Seguridad
Imports InterfazAPI
Imports WELVAVEX.ASIENTOSLDCOM
Imports WELVAVEX.Parametros
Imports WELVAVEX.MENSAJES

Partial Public Class TPreventa
    Inherits WELVAVEX.AccesoTablas.TManagerTable

#Region "Metodos adicionales"

    ''' <summary>
    ''' Returns True only when the query yields at least one row. In that case the data set is
    ''' cleared and then holds just the result table. With zero rows or an error it returns False
    ''' and leaves the previous tables in place.
    ''' </summary>
    Public Function List_Preventas_Tipificadas(ByVal Param As ParamFilter) As Boolean
        '@Descripción: Obtine las preventas sin tomar en cuenta el tipo de documento, 
        '@Fecha: 07/06/2016
        Try
            ' TC1 becomes the Tipo_Preventa column: Preventa_Tipo 0 reads "Preventa", 1 reads
            ' "Proforma", and the "INDEFINIDO" value given to the constructor serves as the label
            ' for any other code.
            Dim TC1 As New TCase(New TField("A", "Preventa_Tipo"), New TValue("INDEFINIDO"), "Tipo_Preventa")
            TC1.AddWhen(New TValue(0), New TValue("Preventa"))
            TC1.AddWhen(New TValue(1), New TValue("Proforma"))
            ' TC2 becomes the Tipo_Documento column, labelling the Contado, Credito and Regalia
            ' values of TTipoDoc and using "INDEFINIDO" for anything else.
            Dim TC2 As New TCase(New TField("A", "TipoDoc_id"), New TValue("INDEFINIDO"), "Tipo_Documento")
            TC2.AddWhen(New TValue(TTipoDoc.Contado), New TValue("Contado"))
            TC2.AddWhen(New TValue(TTipoDoc.Credito), New TValue("Crédito"))
            TC2.AddWhen(New TValue(TTipoDoc.Regalia), New TValue("Regalía"))

            Dim Q1 As New TQuery(_Transaccion.Conexion)
            Dim Q2 As New TQuery(_Transaccion.Conexion)
            Dim U1 As New TUnion(_Transaccion.Conexion)

            ' The aliases (Sucursal, Preventa, Fecha, Cliente, Monto, Vendedor) are the column
            ' names callers read back. The raw Preventa_Tipo and TipoDoc_id codes are returned
            ' next to their label columns.
            Q1.Selected(New TField("S", "Suc_Id", "Sucursal"))
            Q1.Selected(New TField("S", "Suc_Nombre", "Sucursal_Nombre"))
            Q1.Selected(New TField("A", "TipoDoc_id"))
            Q1.Selected(TC1)
            Q1.Selected(New TField("A", "Preventa_Tipo"))
            Q1.Selected(TC2)
            Q1.Selected(New TField("A", "Preventa_Id", "Preventa"))
            Q1.Selected(New TField("A", "Preventa_Fecha", "Fecha"))
            Q1.Selected(New TField("A", "Preventa_Cliente", "Cliente"))
            Q1.Selected(New TField("A", "Preventa_Total", "Monto"))
            Q1.Selected(New TField("A", "Cliente_Id"))
            Q1.Selected(New TField("A", "Afiliado_Id"))
            Q1.Selected(New TField("A", "Vendedor_Id", "Vendedor"))
            Q1.Selected(New TField("A", "Preventa_Proforma_Fecha_Vence"))
            Q1.Selected(New TField("A", "Estado"))
            Q1.Selected(New TField("A", "SubDoc_id"))
            Q1.Selected(New TField("B", "SubDoc_Nombre"))
            Q1.Selected(New TField("A", "Identificacion_Id"))
            Q1.Selected(New TField("A", "MonederoTarj_id"))
            Q1.Selected(New TField("A", "Monedero_WS_Consecutivo"))

            ' No join clause is given here; the three tables are linked only by the equality
            ' conditions added through Where below.
            Q1.From(New TFrom("Sucursal", "S", True))
            Q1.From(New TFrom("PV_Preventa_Encabezado", "A", True))
            Q1.From(New TFrom("Subdocumento", "B", True))

            ' These first two conditions pick the branch from Param. The equalities after them tie
            ' each header to that branch and to its Subdocumento row by company, document type and
            ' subdocument. A header with no matching Subdocumento row is therefore left out of the
            ' result.
            Q1.Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Q1.Where(New TField("S", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))

            Q1.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
            Q1.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))
            Q1.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Q1.Where(New TField("B", "Doc_Id"), OperadoresFiltros.Igual, New TField("A", "TipoDoc_id"))
            Q1.Where(New TField("B", "SubDoc_Id"), OperadoresFiltros.Igual, New TField("A", "SubDoc_id"))


            ' Activo selects Estado 2 or 4; otherwise only Estado 0 is listed, so headers in any
            ' other state never appear.
            If Param.Activo Then
                Q1.Where(New TField("A", "Estado"), OperadoresFiltros.En, New TConjunto("2,4"))
            Else
                Q1.Where(New TField("A", "Estado"), OperadoresFiltros.Igual, New TValue(0))
            End If

            ' TipoFiltro chooses exactly one search. TParam.No matches Preventa_Id exactly, and
            ' TParam.Si matches the client name with the Parecido operator. Any other value
            ' matches a single day: Preventa_Fecha is formatted as year, month, day and compared
            ' to Param.FechaDesde, which must already be in that same form.
            If Param.TipoFiltro = TParam.No Then
                Q1.Where(New TField("A", "Preventa_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.Si Then
                Q1.Where(New TField("A", "Preventa_Cliente"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            Else
                Q1.Where(New TDateTOString(New TField("A", "Preventa_Fecha"), FormatoFechas.YYYYMMdd, ""), OperadoresFiltros.Igual, New TValue(Param.FechaDesde))

            End If

            ' Descending date puts the most recent preventas first.
            Q1.OrdenBy(New TField("A", "Preventa_Fecha"), TipoOrden.Descendente)

            ' On a failed open, the error is logged under this method's name and copied to
            ' _MsgError. The current data set is not touched.
            If Not Q1.Open Then
                Metodos.Save_Msg(Me, Q1.MSG_Error, "List_Preventas_Tipificadas")
                _MsgError = Q1.MSG_Error
                Return False
            End If

            ' _Eof is set inside the branch that requires rows, so here it is always False.
            If Q1.RowCount > 0 Then
                _Eof = Q1.RowCount <= 0
                ' Clear runs before Add so the query result is the only table. _Cols.Initialize
                ' comes after the Add, once the new table is in place.
                Me.Clear()
                Me._Data.Tables.Add(Q1.Data)
                _MsgError = ""
                _Cols.Initialize()

                Return True
            Else
                ' An empty result adds an empty "Errores" table to the existing data set without
                ' clearing it. If that instance already holds an "Errores" table, Add raises a
                ' duplicate-name exception, which the Catch below turns into False.
                Dim Errores = New DataTable("Errores")
                _Data.Tables.Add(Errores)
            End If

            Return False
        Catch ex As Exception
            ' Any exception is logged with its source and reported through _MsgError and a False
            ' result.
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same filters, ordering and result handling as List_Preventas_Tipificadas, but it returns
    ''' only raw columns without the Tipo_Preventa and Tipo_Documento labels.
    ''' </summary>
    Public Function List_Preventas(ByVal Param As ParamFilter) As Boolean
        '@Fecha: 31/05/2016
        Try
            Dim Q1 As New TQuery(_Transaccion.Conexion)
            Dim Q2 As New TQuery(_Transaccion.Conexion)
            Dim U1 As New TUnion(_Transaccion.Conexion)

            ' Callers read this column set; the monedero and identification columns at the end are
            ' not returned by List_PreventasXTipo.
            Q1.Selected(New TField("S", "Suc_Id", "Sucursal"))
            Q1.Selected(New TField("S", "Suc_Nombre", "Sucursal_Nombre"))
            Q1.Selected(New TField("A", "TipoDoc_id"))

            Q1.Selected(New TField("A", "Preventa_Id", "Preventa"))
            Q1.Selected(New TField("A", "Preventa_Fecha", "Fecha"))
            Q1.Selected(New TField("A", "Preventa_Cliente", "Cliente"))
            Q1.Selected(New TField("A", "Preventa_Total", "Monto"))
            Q1.Selected(New TField("A", "Cliente_Id"))
            Q1.Selected(New TField("A", "Afiliado_Id"))
            Q1.Selected(New TField("A", "Vendedor_Id", "Vendedor"))
            Q1.Selected(New TField("A", "Preventa_Tipo"))
            Q1.Selected(New TField("A", "Estado"))
            Q1.Selected(New TField("A", "SubDoc_id"))
            Q1.Selected(New TField("B", "SubDoc_Nombre"))
            Q1.Selected(New TField("A", "Preventa_Proforma_Fecha_Vence"))
            Q1.Selected(New TField("A", "Estado"))
            Q1.Selected(New TField("A", "Identificacion_Id"))
            Q1.Selected(New TField("A", "MonederoTarj_id"))
            Q1.Selected(New TField("A", "Monedero_WS_Consecutivo"))

            Q1.From(New TFrom("Sucursal", "S", True))
            Q1.From(New TFrom("PV_Preventa_Encabezado", "A", True))
            Q1.From(New TFrom("Subdocumento", "B", True))

            Q1.Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Q1.Where(New TField("S", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))

            Q1.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
            Q1.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))
            Q1.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Q1.Where(New TField("B", "Doc_Id"), OperadoresFiltros.Igual, New TField("A", "TipoDoc_id"))
            Q1.Where(New TField("B", "SubDoc_Id"), OperadoresFiltros.Igual, New TField("A", "SubDoc_id"))


            ' The Estado choice is the same as in the other list methods: 2 or 4 when Activo, else
            ' 0.
            If Param.Activo Then
                Q1.Where(New TField("A", "Estado"), OperadoresFiltros.En, New TConjunto("2,4"))
            Else
                Q1.Where(New TField("A", "Estado"), OperadoresFiltros.Igual, New TValue(0))
            End If

            ' Param.Id, Param.Nombre or Param.FechaDesde is read depending on TipoFiltro; the
            ' other two are ignored.
            If Param.TipoFiltro = TParam.No Then
                Q1.Where(New TField("A", "Preventa_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.Si Then
                Q1.Where(New TField("A", "Preventa_Cliente"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            Else
                Q1.Where(New TDateTOString(New TField("A", "Preventa_Fecha"), FormatoFechas.YYYYMMdd, ""), OperadoresFiltros.Igual, New TValue(Param.FechaDesde))

            End If

            Q1.OrdenBy(New TField("A", "Preventa_Fecha"), TipoOrden.Descendente)

            If Not Q1.Open Then
                Metodos.Save_Msg(Me, Q1.MSG_Error, "List_Preventas")
                _MsgError = Q1.MSG_Error
                Return False
            End If

            If Q1.RowCount > 0 Then
                _Eof = Q1.RowCount <= 0
                Me.Clear()
                Me._Data.Tables.Add(Q1.Data)
                _MsgError = ""
                _Cols.Initialize()

                Return True
            Else
                Dim Errores = New DataTable("Errores")
                _Data.Tables.Add(Errores)
            End If

            Return False
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Applies the same branch, Estado and search filters as List_Preventas, plus a restriction to
    ''' the document type in Param.TipoDoc. Its column list stops at Estado.
    ''' </summary>
    Public Function List_PreventasXTipo(ByVal Param As ParamFilter) As Boolean
        '@Descripción: Obtine las preventas o proformas dependiendo del tipo de documento, 
        '@Fecha: 31/05/2016
        Try

            Dim Q1 As New TQuery(_Transaccion.Conexion)
            Dim Q2 As New TQuery(_Transaccion.Conexion)
            Dim U1 As New TUnion(_Transaccion.Conexion)

            Q1.Selected(New TField("S", "Suc_Id", "Sucursal"))
            Q1.Selected(New TField("S", "Suc_Nombre", "Sucursal_Nombre"))
            Q1.Selected(New TField("A", "TipoDoc_id"))

            Q1.Selected(New TField("A", "Preventa_Id", "Preventa"))
            Q1.Selected(New TField("A", "Preventa_Fecha", "Fecha"))
            Q1.Selected(New TField("A", "Preventa_Cliente", "Cliente"))
            Q1.Selected(New TField("A", "Preventa_Total", "Monto"))
            Q1.Selected(New TField("A", "Cliente_Id"))
            Q1.Selected(New TField("A", "Afiliado_Id"))
            Q1.Selected(New TField("A", "Vendedor_Id", "Vendedor"))
            Q1.Selected(New TField("A", "Preventa_Tipo"))
            Q1.Selected(New TField("A", "Estado"))
            Q1.Selected(New TField("A", "SubDoc_id"))
            Q1.Selected(New TField("B", "SubDoc_Nombre"))
            Q1.Selected(New TField("A", "Preventa_Proforma_Fecha_Vence"))
            Q1.Selected(New TField("A", "Estado"))

            Q1.From(New TFrom("Sucursal", "S", True))
            Q1.From(New TFrom("PV_Preventa_Encabezado", "A", True))
            Q1.From(New TFrom("Subdocumento", "B", True))

            Q1.Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Q1.Where(New TField("S", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))

            Q1.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
            Q1.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))
            Q1.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Q1.Where(New TField("B", "Doc_Id"), OperadoresFiltros.Igual, New TField("A", "TipoDoc_id"))
            Q1.Where(New TField("B", "SubDoc_Id"), OperadoresFiltros.Igual, New TField("A", "SubDoc_id"))


            ' This is the extra condition: only headers whose TipoDoc_id equals the text of
            ' Param.TipoDoc are kept.
            Q1.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TField(CStr(Param.TipoDoc)))
            If Param.Activo Then
                Q1.Where(New TField("A", "Estado"), OperadoresFiltros.En, New TConjunto("2,4"))
            Else
                Q1.Where(New TField("A", "Estado"), OperadoresFiltros.Igual, New TValue(0))
            End If

            If Param.TipoFiltro = TParam.No Then
                Q1.Where(New TField("A", "Preventa_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.Si Then
                Q1.Where(New TField("A", "Preventa_Cliente"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            Else
                Q1.Where(New TDateTOString(New TField("A", "Preventa_Fecha"), FormatoFechas.YYYYMMdd, ""), OperadoresFiltros.Igual, New TValue(Param.FechaDesde))

            End If


            Q1.OrdenBy(New TField("A", "Preventa_Fecha"), TipoOrden.Descendente)

            If Not Q1.Open Then
                Metodos.Save_Msg(Me, Q1.MSG_Error, "List_Preventas")
                _MsgError = Q1.MSG_Error
                Return False
            End If

            ' Row handling matches the other list methods: rows replace the data set and return
            ' True, while zero rows add "Errores" and return False.
            If Q1.RowCount > 0 Then
                _Eof = Q1.RowCount <= 0
                Me.Clear()
                Me._Data.Tables.Add(Q1.Data)
                _MsgError = ""
                _Cols.Initialize()

                Return True
            Else
                Dim Errores = New DataTable("Errores")
                _Data.Tables.Add(Errores)
            End If

            Return False
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Returns the next counter value for pLlave in the given company and branch, or -1 on any
    ''' failure. Because a failure also rolls back _Transaccion, work already done in that
    ''' transaction by the caller is undone too.
    ''' </summary>
    Public Function ContadorSucursal_Sig(ByVal pEmpresa As Integer, ByVal pSucursal As Integer, ByVal pLlave As String) As Integer
        Try

            '@Descripcion:  Obtiene el siguiente Correlativo de una Serie en la Tabla de Control de Series, haciendo la denegación total
            '@Fecha:        03/04/2016
            Dim RollBack As Boolean = False
            ' The procedure runs on the transaction's connection, so the counter read belongs to
            ' the same transaction that a failure rolls back.
            Dim SP = New TStoreProcedure(_Transaccion.Conexion)

            ' ResultData is switched on so the rows returned by the procedure are available in
            ' SP.Data.
            SP.ResultData = True

            SP.SpName = "PV_Contador_Sucursal_Control"
            ' Parameters are passed positionally as company, branch and key; this order has to
            ' match the procedure's.
            SP.Param(New TValue(pEmpresa), TTipoParamSP.Input)
            SP.Param(New TValue(pSucursal), TTipoParamSP.Input)
            SP.Param(New TValue(pLlave), TTipoParamSP.Input)

            ' Turning a failed execute into an exception sends it through the Catch, so the
            ' rollback and the -1 result also apply here.
            If Not SP.Execute Then
                Throw New Exception(SP.MSG_Error)
            End If
            ' The previous "Cosecutivo" table is removed before adding the new one. Without that,
            ' a second call on the same instance would hit a duplicate table name in Add.
            SP.Data.TableName = "Cosecutivo"
            If _Data.Tables.Contains("Cosecutivo") Then _Data.Tables.Remove("Cosecutivo")
            _Data.Tables.Add(SP.Data)

            ' The value comes from column Valor of the first row. If the procedure returns no
            ' rows, or a value that cannot be converted, the resulting exception yields -1 with a
            ' rollback.
            Return CInt(SP.Data.Rows(0)("Valor"))
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            ' The rollback is on the shared transaction, not just the procedure call, so the
            ' caller must not continue using that transaction's earlier changes after a -1.
            _Transaccion.RollBack()
            Return -1
        End Try
    End Function

#End Region

End Class
