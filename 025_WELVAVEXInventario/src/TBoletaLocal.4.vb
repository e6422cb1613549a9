' Reads a boleta's invoice amounts and the purchase taxes into the shared _Data DataSet, fetches
' order discounts, and applies the boleta, either through a stored procedure or by marking it
' "PD". Every query, update and procedure call runs on _Transaccion.Conexion and filters on key
' values already held in _Cols, so callers must fill those before calling. All methods except
' ObtenerDescuentos catch failures, log them through Save_Msg, keep the text in _MsgError and
' return False. Only AplicarPendienteDistribucion opens, commits and rolls back its own
' transaction.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Partial Public Class TBoletaLocal
  Inherits TManagerTable

  ''' <summary>
  ''' Builds four SELECTs over the same Boleta_Local_Fact_Enc rows and joins them with UNION ALL, so
  ''' each invoice of the boleta can yield up to four rows, one per Tipo. The joined result is added
  ''' to _Data as table "Facturas". The filters need Emp_Id, Suc_Id, Boleta_Id and Bodega_Id in
  ''' _Cols.
  ''' </summary>
  Public Function ObtenerFacturasBoletaLocalEntradaInventario() As Boolean
    Try
      Dim Consulta As New TUnion(_Transaccion.Conexion)

      Dim Sql As New TQuery(_Transaccion.Conexion)

      Dim Dtll As New TQuery(_Transaccion.Conexion)
      Dim DCB As New TQuery(_Transaccion.Conexion)
      Dim NTD As New TQuery(_Transaccion.Conexion)

      ' Total_Factura is Factura_Total minus Nota_Total minus Factura_Bonificacion_Monto. For
      ' example 1000 - 100 - 50 gives 850. The expression is reused by the Tipo 3 query below.
      Dim NETO As New TExpOperation(New TField("A", "Factura_Total"), OperacionExp.Resta, New TField("A", "Nota_Total"))
      Dim Total As New TExpOperation(NETO, OperacionExp.Resta, New TField("A", "Factura_Bonificacion_Monto"), "Total_Factura")

      ' Tipo 0 rows carry the invoice amounts. Every branch of the union must list the same number
      ' of columns in the same order, because rows are matched by position and take their column
      ' names from this first query.
      Sql.Selected(New TValue(0, "Tipo"))
      Sql.Selected(New TField("A", "Emp_Id"))
      Sql.Selected(New TField("A", "Suc_Id"))
      Sql.Selected(New TField("A", "Boleta_Id"))
      Sql.Selected(New TField("A", "Bodega_Id"))
      Sql.Selected(New TField("A", "Factura_Id"))
      Sql.Selected(New TField("A", "Prov_Id"))
      Sql.Selected(New TField("A", "Factura_Fecha"))
      Sql.Selected(New TField("A", "Factura_Fecha_Vencimiento"))

      Sql.Selected(New TField("A", "Factura_Subtotal_Gravado", "St_Grv"))
      Sql.Selected(New TField("A", "Factura_Subtotal_Exento", "St_Ext"))

      Sql.Selected(New TField("A", "Factura_Descuento_Gravado", "Dsc_Grv"))
      Sql.Selected(New TField("A", "Factura_Descuento_Exento", "Dsc_Ext"))
      Sql.Selected(New TField("A", "Factura_Impuesto", "Imp"))
      Sql.Selected(New TField("A", "Factura_Total", "Total"))
      Sql.Selected(Total)


      Sql.From(New TFrom("Boleta_Local_Fact_Enc", "A", True))

      Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
      Sql.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
      Sql.Where(New TField("A", "Boleta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Boleta_Id))
      Sql.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))

      ' Tipo 1 rows put the Nota_ amounts under the same St_Grv, Dsc_Grv, Imp and Total aliases,
      ' so consumers can read every Tipo the same way.
      DCB.Selected(New TValue(1, "Tipo"))
      DCB.Selected(New TField("A", "Emp_Id"))
      DCB.Selected(New TField("A", "Suc_Id"))
      DCB.Selected(New TField("A", "Boleta_Id"))
      DCB.Selected(New TField("A", "Bodega_Id"))
      DCB.Selected(New TField("A", "Factura_Id"))
      DCB.Selected(New TField("A", "Prov_Id"))
      DCB.Selected(New TField("A", "Factura_Fecha"))
      DCB.Selected(New TField("A", "Factura_Fecha_Vencimiento"))

      DCB.Selected(New TField("A", "Nota_Subtotal_Gravado", "St_Grv"))
      DCB.Selected(New TField("A", "Nota_Subtotal_Exento", "St_Ext"))

      DCB.Selected(New TField("A", "Nota_Descuento_Gravado", "Dsc_Grv"))
      DCB.Selected(New TField("A", "Nota_Descuento_Exento", "Dsc_Ext"))
      DCB.Selected(New TField("A", "Nota_Impuesto", "Imp"))
      DCB.Selected(New TField("A", "Nota_Total", "Total"))
      ' The unnamed 0 fills the Total_Factura position of the first query, so only Tipo 0 and Tipo
      ' 3 rows carry a computed net total.
      DCB.Selected(New TValue(0))

      DCB.From(New TFrom("Boleta_Local_Fact_Enc", "A", True))

      DCB.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
      DCB.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
      DCB.Where(New TField("A", "Boleta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Boleta_Id))
      DCB.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))


      ' Tipo 2 rows carry only the bonus amounts. Discount and tax are fixed at 0, and
      ' Factura_Bonificacion_Monto goes into Total.
      NTD.Selected(New TValue(2, "Tipo"))

      NTD.Selected(New TField("A", "Emp_Id"))
      NTD.Selected(New TField("A", "Suc_Id"))
      NTD.Selected(New TField("A", "Boleta_Id"))
      NTD.Selected(New TField("A", "Bodega_Id"))
      NTD.Selected(New TField("A", "Factura_Id"))
      NTD.Selected(New TField("A", "Prov_Id"))
      NTD.Selected(New TField("A", "Factura_Fecha"))
      NTD.Selected(New TField("A", "Factura_Fecha_Vencimiento"))

      NTD.Selected(New TField("A", "Factura_Bonificacion_Monto_Grv", "St_Grv"))
      NTD.Selected(New TField("A", "Factura_Bonificacion_Monto_Ext", "St_Ext"))
      NTD.Selected(New TValue(0, "Dsc_Grv"))
      NTD.Selected(New TValue(0, "Dsc_Ext"))
      NTD.Selected(New TValue(0, "Imp"))
      NTD.Selected(New TField("A", "Factura_Bonificacion_Monto", "Total"))
      NTD.Selected(New TValue(0))

      NTD.From(New TFrom("Boleta_Local_Fact_Enc", "A", True))

      NTD.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
      NTD.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
      NTD.Where(New TField("A", "Boleta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Boleta_Id))
      NTD.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))


      ' Tipo 3 rows take the Prov_ amounts and repeat the same Total_Factura expression as Tipo 0.
      Dtll.Selected(New TValue(3, "Tipo"))

      Dtll.Selected(New TField("A", "Emp_Id"))
      Dtll.Selected(New TField("A", "Suc_Id"))
      Dtll.Selected(New TField("A", "Boleta_Id"))
      Dtll.Selected(New TField("A", "Bodega_Id"))
      Dtll.Selected(New TField("A", "Factura_Id"))
      Dtll.Selected(New TField("A", "Prov_Id"))
      ' Prov_Fecha is aliased to Factura_Fecha so the date column keeps one name across the union.
      Dtll.Selected(New TField("A", "Prov_Fecha", "Factura_Fecha"))
      Dtll.Selected(New TField("A", "Factura_Fecha_Vencimiento"))

      Dtll.Selected(New TField("A", "Prov_Subtotal_Gravado", "St_Grv"))
      Dtll.Selected(New TField("A", "Prov_Subtotal_Exento", "St_Ext"))

      Dtll.Selected(New TField("A", "Prov_Descuento_Gravado", "Dsc_Grv"))
      Dtll.Selected(New TField("A", "Prov_Descuento_Exento", "Dsc_Ext"))
      Dtll.Selected(New TField("A", "Prov_Impuesto", "Imp"))
      Dtll.Selected(New TField("A", "Prov_Total", "Total"))
      Dtll.Selected(Total)

      Dtll.From(New TFrom("Boleta_Local_Fact_Enc", "A", True))

      Dtll.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
      Dtll.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
      Dtll.Where(New TField("A", "Boleta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Boleta_Id))
      Dtll.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))

      ' The sort uses an empty table alias and result column names, placing the four Tipo rows of
      ' each invoice together in 0 to 3 order.
      Dtll.OrdenBy("", "Factura_Id", TipoOrden.Ascendente)
      Dtll.OrdenBy("", "Tipo", TipoOrden.Ascendente)


      ' UNION ALL keeps identical rows; a plain UNION could merge rows whose values happen to
      ' match.
      Consulta.Aplicar_Union_All = True
      Consulta.AddSql(Sql)
      Consulta.AddSql(DCB)
      Consulta.AddSql(NTD)
      Consulta.AddSql(Dtll)

      If Consulta.Open Then
        ' Callers find the result under the name "Facturas". Calling this twice on the same _Data
        ' would add a second table with that name.
        Consulta.Data.TableName = "Facturas"
        _Data.Tables.Add(Consulta.Data)
        Return True
      Else
        Save_Msg(Me, Consulta.MSG_Error, "ObtenerFacturasBoletaLocal")
        _MsgError = Consulta.MSG_Error
        Return False
      End If

    Catch ex As Exception
      Save_Msg(Me, ex.Message, ex.Source)
      _MsgError = ex.Message
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Loads the company's taxes flagged as applying to purchases into _Data as table "Impuestos".
  ''' Only _Cols.Emp_Id is used as a filter.
  ''' </summary>
  Public Function ObtenerListaImpuestos() As Boolean
    Try
      Dim Sql As New TQuery(_Transaccion.Conexion)

      Sql.Selected(New TField("A", "Emp_Id"))
      Sql.Selected(New TField("A", "Impuesto_Id"))
      Sql.Selected(New TField("A", "Impuesto_Nombre"))
      Sql.Selected(New TField("A", "Impuesto_Porcentaje"))

      Sql.From(New TFrom("Impuesto", "A", True))

      Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
      Sql.Where(New TField("A", "Impuesto_Aplica_Compra"), OperadoresFiltros.Igual, New TValue(1))

      If Sql.Open Then
        Sql.Data.TableName = "Impuestos"
        _Data.Tables.Add(Sql.Data)
        Return True
      Else
        Save_Msg(Me, Sql.MSG_Error, "ObtenerListaImpuestos")
        _MsgError = Sql.MSG_Error
        Return False
      End If

    Catch ex As Exception
      Save_Msg(Me, ex.Message, ex.Source)
      _MsgError = ex.Message
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Hands the lookup to TOrdenLocal with the company, branch and order ids from _Cols, so Orden_Id
  ''' must be set first. Returns that object's DataSet, or Nothing when its fill fails; there is no
  ''' Try here, so exceptions reach the caller.
  ''' </summary>
  Public Function ObtenerDescuentos(ByVal pArticulo As String) As DataSet
    Dim Cfg As New TOrdenLocal(_Transaccion.Conexion)
    Cfg.Col.Emp_Id = _Cols.Emp_Id
    Cfg.Col.Suc_Id = _Cols.Suc_Id
    Cfg.Col.Orden_Id = _Cols.Orden_Id

    If Cfg.LlenarDescuentosOrdenLocal2(pArticulo) Then
      Return Cfg.Data
    Else
      Return Nothing
    End If
  End Function

  Public Function Aplicar(pMantenerTransito As Boolean) As Boolean
    Try
      ' The key values come from the first row of the "Encabezado" table. A missing table or an
      ' empty one raises an exception, which the Catch below turns into False.
      Dim Row As DataRow = _Data.Tables("Encabezado").Rows(0)

      _Cols.Emp_Id = Row("Emp_Id")
      _Cols.Suc_Id = Row("Suc_Id")
      _Cols.Bodega_Id = Row("Bodega_Id")
      _Cols.Boleta_Id = Row("Boleta_Id")

      ' Each validator returns an empty string when the state is acceptable. Any other text is
      ' thrown so it ends up in _MsgError through the Catch.
      Dim Valida As String = ValidaEstadoBoleta()
      If Valida <> "" Then
        Throw New Exception(Valida)
      End If

      Valida = ValidaEstadoOrden()
      If Valida <> "" Then
        Throw New Exception(Valida)
      End If

      Dim objCambiosMoneda As New WELVAVEX.Catalogos.TMonedaCambio(_Transaccion.Conexion)

      ' Orden_Id, Prov_Id, Agencia_Id and Usuario_Aplica are read from _Cols as already set, not
      ' from the header row. The nine parameters are added in a fixed order that the procedure
      ' call depends on.
      Dim SpAplicarBoletaLocal As New TStoreProcedure(_Transaccion.Conexion)
      SpAplicarBoletaLocal.SpName = "Inv_Boleta_Local_Aplicar"

      SpAplicarBoletaLocal.Param(New TValue(_Cols.Emp_Id), TTipoParamSP.Output)
      SpAplicarBoletaLocal.Param(New TValue(_Cols.Suc_Id), TTipoParamSP.Output)
      SpAplicarBoletaLocal.Param(New TValue(_Cols.Bodega_Id), TTipoParamSP.Output)
      SpAplicarBoletaLocal.Param(New TValue(_Cols.Boleta_Id), TTipoParamSP.Output)
      SpAplicarBoletaLocal.Param(New TValue(_Cols.Orden_Id), TTipoParamSP.Output)
      SpAplicarBoletaLocal.Param(New TValue(_Cols.Prov_Id), TTipoParamSP.Output)
      SpAplicarBoletaLocal.Param(New TValue(_Cols.Agencia_Id), TTipoParamSP.Output)
      SpAplicarBoletaLocal.Param(New TValue(_Cols.Usuario_Aplica), TTipoParamSP.Output)
      SpAplicarBoletaLocal.Param(New TValue(pMantenerTransito), TTipoParamSP.Output)

      If Not SpAplicarBoletaLocal.Execute Then
        Save_Msg(Me, SpAplicarBoletaLocal.MSG_Error, "Aplicar")
        _MsgError = SpAplicarBoletaLocal.MSG_Error
        Return False
      Else
        Return True
      End If


    Catch ex As Exception
      Save_Msg(Me, ex.Message, ex.Source)
      _MsgError = ex.Message
      Return False
    End Try
  End Function


  ''' <summary>
  ''' Marks the boleta as "PD" with the current time and user, then increments its order's
  ''' Orden_Contador. Both updates run in one transaction, so a failure in either rolls back both.
  ''' </summary>
  Public Function AplicarPendienteDistribucion() As Boolean
    Try
      _Transaccion.BeginTransaction()

      Dim UpdateBoletaLocal As New TUpdate(_Transaccion.Conexion)

      With UpdateBoletaLocal
        .Table = "Boleta_Local_Encabezado"

        .SetValue("Boleta_estado", New TValue("PD"))
        .SetValue("Boleta_Fecha_Aplica", New TValue(Now))
        .SetValue("Boleta_Usuario_Aplica", New TValue(_Cols.Usuario_Aplica))

        .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
        .Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
        .Where(New TField("Boleta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Boleta_Id))

        If Not .Execute() Then
          Throw New Exception(.MSG_Error)
        End If
      End With

      'UpdateOrdenLocalEncabezado
      UpdateBoletaLocal.Clear()

      ' Clear runs first so the boleta's SetValue and Where entries do not carry over into this
      ' update of the order header.
      With UpdateBoletaLocal
        .Table = "Orden_Local_Encabezado"

        ' The increment is sent as an SQL expression, so the database adds 1 to its stored value
        ' instead of writing back a value read earlier.
        .SetValue("Orden_Contador", New TExpOperation(New TField("Orden_Contador"), OperacionExp.Suma, New TValue(1)))

        .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
        .Where(New TField("Orden_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Orden_Id))

        If Not .Execute() Then
          Throw New Exception(.MSG_Error)
        End If
      End With

      _Transaccion.Commit()

      Return True

    Catch ex As Exception
      ' Any thrown error, including a failed Execute, undoes the status change together with the
      ' counter increment.
      _Transaccion.RollBack()
      Save_Msg(Me, ex.Message, ex.Source)
      _MsgError = ex.Message
      Return False
    End Try

  End Function

  Public Function Anular() As Boolean
    Return True
  End Function
End Class
