' Adds queries to the TBoletaLocal partial class that load boleta data from the database into the
' object's shared _Data DataSet and keep _Eof, _MsgError and _Cols in step with the result.
' Listar_Boletas_Factura combines the current and history tables to list other boletas, not in
' state "AN", that carry a given invoice number. The two history searches read one header row into
' a table named "Encabezado" and then call detail loaders. BuscarEnHistorico continues through
' LlenarFacturasBoletaLocal, which appends "Facturas" and then discounts and taxes. Failures are
' logged through Metodos.Save_Msg, copied to _MsgError and reported by returning False.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Parametros
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Comunicacion

Partial Public Class TBoletaLocal
    Inherits TManagerTable


#Region " Atributos "

#End Region

#Region " Metodos "

    ''' <summary>
    ''' Returns distinct pairs of invoice number and Boleta_Id for the company and provider whose
    ''' detail lines carry pNum_Factura, skipping boletas in state "AN". The history half also
    ''' filters on branch pSuc_Id; the current half does not. A pBoleta of 0 excludes nothing; any
    ''' other value leaves that boleta out, so passing 15 lists only the other boletas that share
    ''' the invoice. A query that runs but finds no rows still returns True, with _Eof set.
    ''' </summary>
    Public Function Listar_Boletas_Factura(pProv_Id As Integer, pEmp_Id As Integer, pSuc_Id As Integer, pNum_Factura As String, pBoleta As Integer) As Boolean
        Try

            Dim Consulta As New TUnion(_Transaccion.Conexion)
            Dim Qnohist As New TQuery(_Transaccion.Conexion)
            Dim Qhist As New TQuery(_Transaccion.Conexion)
            ' A header joined to its detail lines yields one row per line, and Distinct collapses
            ' those to one row per boleta and invoice number.
            Qnohist.Distinct = True
            Qnohist.Selected(New TField("B", "Detalle_Num_Factura"))
            Qnohist.Selected(New TField("A", "Boleta_Id"))
            Qnohist.From(New TFrom("Boleta_Local_Encabezado", "A", True))
            Qnohist.From(New TFrom("Boleta_Local_Detalle", "B", True))
            Qnohist.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            Qnohist.Where(New TField("A", "Prov_Id"), OperadoresFiltros.Igual, New TValue(pProv_Id))
            Qnohist.Where(New TField("B", "Detalle_Num_Factura"), OperadoresFiltros.Igual, New TValue(pNum_Factura))
            Qnohist.Where(New TField("A", "Boleta_Estado"), OperadoresFiltros.Diferente, New TValue("AN"))
            If pBoleta <> 0 Then
                Qnohist.Where(New TField("A", "Boleta_Id"), OperadoresFiltros.Diferente, New TValue(pBoleta))
            End If
            ' These equalities act as the join between header A and detail B, so only detail lines
            ' of the same boleta are matched.
            Qnohist.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            Qnohist.Where(New TField("A", "Boleta_Id"), OperadoresFiltros.Igual, New TField("B", "Boleta_Id"))

            Qhist.Distinct = True
            Qhist.Selected(New TField("B", "Detalle_Num_Factura"))
            Qhist.Selected(New TField("A", "Boleta_Id"))
            Qhist.From(New TFrom("Boleta_Local_Encabezado_Hist", "A", True))
            Qhist.From(New TFrom("Boleta_Local_Detalle_Hist", "B", True))
            Qhist.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            Qhist.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
            Qhist.Where(New TField("A", "Prov_Id"), OperadoresFiltros.Igual, New TValue(pProv_Id))
            Qhist.Where(New TField("B", "Detalle_Num_Factura"), OperadoresFiltros.Igual, New TValue(pNum_Factura))
            Qhist.Where(New TField("A", "Boleta_Estado"), OperadoresFiltros.Diferente, New TValue("AN"))
            If pBoleta <> 0 Then
                Qhist.Where(New TField("A", "Boleta_Id"), OperadoresFiltros.Diferente, New TValue(pBoleta))
            End If
            Qhist.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            ' The history join also matches on Suc_Id, in addition to the company and boleta keys.
            Qhist.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
            Qhist.Where(New TField("A", "Boleta_Id"), OperadoresFiltros.Igual, New TField("B", "Boleta_Id"))
            ' The flag is set to False, so the two halves are not combined in the ALL form of the
            ' union.
            Consulta.Aplicar_Union_All = False
            Consulta.AddSql(Qnohist)
            Consulta.AddSql(Qhist)

            If Consulta.Open Then
                ' Callers tell "nothing found" apart from a query failure through _Eof, since both
                ' results return from here with True.
                _Eof = Consulta.RowCount <= 0
                Me.Clear()
                ' The union's table is added without setting TableName, unlike the header and
                ' invoice loaders, which name their tables.
                Me._Data.Tables.Add(Consulta.Data)
                Me._MsgError = ""
                Me._Cols.Initialize()
                Return True
            Else
                Metodos.Save_Msg(Me, Consulta.MSG_Error, "Listar_Todos_Estados")
                Me._MsgError = Consulta.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the history header of the boleta whose Emp_Id, Suc_Id, Bodega_Id and Boleta_Id are
    ''' already in _Cols, so those keys must be set before the call. It adds the provider name and
    ''' the order's creation date and consignment flag. There is no Try here, so an exception from
    ''' the query reaches the caller.
    ''' </summary>
    Private Function BuscarEnHistorico() As Boolean
        Dim Qry As New TQuery(_Transaccion.Conexion)
        Qry.Selected(New TField("A", "Emp_Id"))
        Qry.Selected(New TField("A", "Suc_Id"))
        Qry.Selected(New TField("A", "Bodega_Id"))
        Qry.Selected(New TField("A", "Boleta_Id"))
        Qry.Selected(New TField("A", "Orden_Id"))
        Qry.Selected(New TField("C", "Orden_Fecha_Crea"))
        Qry.Selected(New TField("C", "Orden_Consignacion"))
        Qry.Selected(New TField("A", "Prov_Id"))
        Qry.Selected(New TField("B", "Prov_Nombre"))
        Qry.Selected(New TField("A", "Agencia_Id"))
        Qry.Selected(New TField("A", "Usuario_Id"))
        Qry.Selected(New TField("A", "Boleta_Fecha"))
        Qry.Selected(New TField("A", "Boleta_Subtotal"))
        Qry.Selected(New TField("A", "Boleta_Descuento"))
        Qry.Selected(New TField("A", "Boleta_Impuesto"))
        Qry.Selected(New TField("A", "Boleta_Gasto"))
        Qry.Selected(New TField("A", "Boleta_Gasto_Externo"))
        Qry.Selected(New TField("A", "Boleta_Gasto_Externo_Prorrateo"))
        Qry.Selected(New TField("A", "Boleta_Total"))
        Qry.Selected(New TField("A", "Boleta_Bonificacion_Monto"))
        Qry.Selected(New TField("A", "Boleta_Estado"))
        Qry.Selected(New TField("A", "Boleta_Fecha_Aplica"))
        Qry.Selected(New TField("A", "Boleta_Usuario_Aplica"))
        Qry.Selected(New TField("A", "Boleta_Fecha_Calculo"))
        Qry.Selected(New TField("A", "Boleta_Usuario_Calculo"))
        Qry.Selected(New TField("A", "Prov_Distribuye"))
        ' Provider and order rows are joined through the Where clauses below, so a boleta whose
        ' provider or order row is absent returns no row and is reported as "No hay datos".
        Qry.From(New TFrom("Boleta_Local_Encabezado_Hist", "A", True))
        Qry.From(New TFrom("Proveedor", "B", True))
        Qry.From(New TFrom("Orden_Local_Encabezado", "C", True))
        Qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        Qry.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
        Qry.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
        Qry.Where(New TField("A", "Boleta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Boleta_Id))
        Qry.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
        Qry.Where(New TField("B", "Prov_Id"), OperadoresFiltros.Igual, New TField("A", "Prov_Id"))
        Qry.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
        Qry.Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
        Qry.Where(New TField("C", "Orden_Id"), OperadoresFiltros.Igual, New TField("A", "Orden_Id"))

        If Qry.Open() Then
            If Qry.RowCount > 0 Then
                _Eof = False
                ' Clearing first leaves the DataSet holding only this boleta's tables, with the
                ' header under the name "Encabezado".
                Me.Clear()
                Qry.Data.TableName = "Encabezado"
                Me._Data.Tables.Add(Qry.Data)
                ' The detail, lot and invoice loaders run in order, each with True for the history
                ' flag. If the detail or lot loader returns False, no Return runs and the function
                ' ends with False, the default value of a Boolean.
                If Me.LlenarDetalleBoletaLocal(True) Then
                    If Me.LlenarDetalleBoletaLocalLote(True) Then
                        Return Me.LlenarFacturasBoletaLocal(True)
                    End If
                End If
            Else
                _Eof = True
                _MsgError = "No hay datos"
                ' Resetting _Cols discards the search keys, so a caller must set them again before
                ' another search.
                _Cols.Initialize()
                Return False
            End If
        Else
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Qry.MSG_Error, "BuscarEnHistorico")
            _MsgError = Qry.MSG_Error
            Return False
        End If
    End Function

    ''' <summary>
    ''' Runs the same header query as BuscarEnHistorico but then loads only the detail lines. Lots,
    ''' invoices, discounts and taxes are not loaded, and True is returned as soon as the header is
    ''' found.
    ''' </summary>
    Private Function Buscar_Boleta_Local_Historico() As Boolean
        Dim Qry As New TQuery(_Transaccion.Conexion)
        Qry.Selected(New TField("A", "Emp_Id"))
        Qry.Selected(New TField("A", "Suc_Id"))
        Qry.Selected(New TField("A", "Bodega_Id"))
        Qry.Selected(New TField("A", "Boleta_Id"))
        Qry.Selected(New TField("A", "Orden_Id"))
        Qry.Selected(New TField("C", "Orden_Fecha_Crea"))
        Qry.Selected(New TField("C", "Orden_Consignacion"))
        Qry.Selected(New TField("A", "Prov_Id"))
        Qry.Selected(New TField("B", "Prov_Nombre"))
        Qry.Selected(New TField("A", "Agencia_Id"))
        Qry.Selected(New TField("A", "Usuario_Id"))
        Qry.Selected(New TField("A", "Boleta_Fecha"))
        Qry.Selected(New TField("A", "Boleta_Subtotal"))
        Qry.Selected(New TField("A", "Boleta_Descuento"))
        Qry.Selected(New TField("A", "Boleta_Impuesto"))
        Qry.Selected(New TField("A", "Boleta_Gasto"))
        Qry.Selected(New TField("A", "Boleta_Gasto_Externo"))
        Qry.Selected(New TField("A", "Boleta_Gasto_Externo_Prorrateo"))
        Qry.Selected(New TField("A", "Boleta_Total"))
        Qry.Selected(New TField("A", "Boleta_Bonificacion_Monto"))
        Qry.Selected(New TField("A", "Boleta_Estado"))
        Qry.Selected(New TField("A", "Boleta_Fecha_Aplica"))
        Qry.Selected(New TField("A", "Boleta_Usuario_Aplica"))
        Qry.Selected(New TField("A", "Boleta_Fecha_Calculo"))
        Qry.Selected(New TField("A", "Boleta_Usuario_Calculo"))
        Qry.Selected(New TField("A", "Prov_Distribuye"))
        Qry.From(New TFrom("Boleta_Local_Encabezado_Hist", "A", True))
        Qry.From(New TFrom("Proveedor", "B", True))
        Qry.From(New TFrom("Orden_Local_Encabezado", "C", True))
        Qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        Qry.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
        Qry.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
        Qry.Where(New TField("A", "Boleta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Boleta_Id))
        Qry.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
        Qry.Where(New TField("B", "Prov_Id"), OperadoresFiltros.Igual, New TField("A", "Prov_Id"))
        Qry.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
        Qry.Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
        Qry.Where(New TField("C", "Orden_Id"), OperadoresFiltros.Igual, New TField("A", "Orden_Id"))

        If Qry.Open() Then
            If Qry.RowCount > 0 Then
                _Eof = False
                Me.Clear()
                Qry.Data.TableName = "Encabezado"
                Me._Data.Tables.Add(Qry.Data)
                ' The detail loader's result is not checked, so a failure there still ends with
                ' True.
                Me.Llenar_Boleta_Local_Detalle(True)
                Return True
            Else
                _Eof = True
                _MsgError = "No hay datos"
                _Cols.Initialize()
                Return False
            End If
        Else
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Qry.MSG_Error, "BuscarEnHistorico")
            _MsgError = Qry.MSG_Error
            Return False
        End If
    End Function

    ''' <summary>
    ''' Maps an article code to its base article by looking pArt_id up as Equivalente_Id in
    ''' Articulo_Equivalente. For example, if "A-20" is registered as an equivalent of "A-10",
    ''' passing "A-20" returns "A-10", while a code with no row comes back unchanged. Query failures
    ''' and exceptions also return the input, so only _MsgError shows that the lookup failed.
    ''' </summary>
    Public Function Determina_Equivalente(pEmp_id As Integer, pArt_id As String) As String
        Try
            Dim Qry As New TQuery(_Transaccion.Conexion)
            Qry.Selected(New TField("A", "Articulo_Id"))
            Qry.From(New TFrom("Articulo_Equivalente", "A", True))
            ' The column is unqualified, which works because the query reads from a single table.
            Qry.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
            Qry.Where(New TField("A", "Equivalente_Id"), OperadoresFiltros.Igual, New TValue(pArt_id))
            If Qry.Open() Then
                If Qry.RowCount > 0 Then
                    ' Only the first row's Articulo_Id is used, and the query sets no ordering for
                    ' the case of several matches.
                    Return CStr(Qry.Data.Rows(0).Item("Articulo_Id"))
                Else
                    Return pArt_id
                End If
            Else
                ' Unlike the catch block, an open failure here sets _MsgError without calling
                ' Save_Msg.
                _MsgError = Qry.MSG_Error
                Return pArt_id
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return pArt_id
        End Try
    End Function

    ''' <summary>
    ''' Appends a "Facturas" table of invoice headers for the boleta keyed by _Cols and then loads
    ''' its discounts and taxes. It does not clear _Data, so it must run after the header has been
    ''' loaded. The query reads Boleta_Local_Fact_Enc whatever pEsHist holds; the flag is only
    ''' passed on to the next two loaders.
    ''' </summary>
    Private Function LlenarFacturasBoletaLocal(pEsHist As Boolean) As Boolean
        Try
            Dim Qry As New TQuery(_Transaccion.Conexion)
            Qry.Selected(New TField("A", "Emp_Id"))
            Qry.Selected(New TField("A", "Suc_Id"))
            Qry.Selected(New TField("A", "Bodega_Id"))
            Qry.Selected(New TField("A", "Boleta_Id"))
            Qry.Selected(New TField("A", "Factura_Id"))
            Qry.Selected(New TField("A", "Prov_Id"))
            Qry.Selected(New TField("A", "Agencia_Id"))
            Qry.Selected(New TField("A", "Factura_Fecha"))
            Qry.Selected(New TField("A", "Factura_Fecha_Desc_Financiero"))
            Qry.Selected(New TField("A", "Factura_Porc_Desc_Financiero"))
            Qry.Selected(New TField("A", "Factura_Fecha_Vencimiento"))
            Qry.Selected(New TField("A", "Factura_Subtotal"))
            Qry.Selected(New TField("A", "Factura_Descuento"))
            Qry.Selected(New TField("A", "Factura_Impuesto"))
            Qry.Selected(New TField("A", "Factura_Gasto"))
            Qry.Selected(New TField("A", "Factura_Total"))
            Qry.From(New TFrom("Boleta_Local_Fact_Enc", "A", True))
            Qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Qry.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Qry.Where(New TField("A", "Boleta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Boleta_Id))
            Qry.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
            If Qry.Open() Then
                Qry.Data.TableName = "Facturas"
                Me._Data.Tables.Add(Qry.Data)
                ' The discount and tax loaders' results are ignored, so True is returned once the
                ' invoice query opens, even when it finds no invoices.
                Me.LlenarDescuentosBoletaLocal("", pEsHist)
                Me.LlenarImpuestosBoletaLocal("", pEsHist)
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Qry.MSG_Error, "LlenarFacturasBoletaLocal")
                _MsgError = Qry.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

End Class
