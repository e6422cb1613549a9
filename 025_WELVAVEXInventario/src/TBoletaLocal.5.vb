' Adds two operations to a boleta-local manager: recalculating a boleta and resolving a scanned
' article code. Calcular takes the key from the first "Encabezado" row of _Data, saves through
' Modify, runs INV_Boleta_Local_Calcular on the transaction's connection, stores its result in
' _Data as "Duplicadas", then calls Modificar_Facturas. Scaneo maps the code to its principal
' article, looks for it first in the local order's detail, then in the catalog for the boleta's
' provider and agency, and hands the rows to a fill routine for each case. Both read and write the
' shared _Data, _Cols, _ColsDetalle and _Transaccion state, and on failure return False with the
' text in _MsgError after logging it through Save_Msg.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.Seguridad
Imports ld.Parametros
Imports System.Data

Partial Public Class TBoletaLocal
    Inherits TManagerTable

#Region "Variables Glogales"

#End Region

#Region " Cabecera "
  ''' <summary>
  ''' Only the four key columns are refreshed from the header row; Orden_Id, Prov_Id, Agencia_Id and
  ''' Usuario_Calculo are passed with whatever _Cols already holds.
  ''' </summary>
  Public Function Calcular() As Boolean
    Try
      Dim R As DataRow

      ' Needs an "Encabezado" table with at least one row; if it is missing or empty the exception
      ' is caught below and False is returned.
      R = _Data.Tables("Encabezado").Rows(0)
      _Cols.Emp_Id = R("Emp_Id")
      _Cols.Suc_Id = R("Suc_Id")
      _Cols.Bodega_Id = R("Bodega_Id")
      _Cols.Boleta_Id = R("Boleta_Id")

      ' Set before Modify is called and never reset in this method, so it is still True when
      ' Calcular returns.
      _Modificar_x_Calculo = True

      If Not Modify() Then
        Return False
      End If

      ' Built on the transaction's own connection, so the procedure runs alongside the header
      ' change saved by Modify.
      Dim Calculo As New TStoreProcedure(_Transaccion.Conexion)

      Calculo.ResultData = True
      Calculo.SpName = "INV_Boleta_Local_Calcular"
      ' The nine parameters are positional; their order here must match the procedure's parameter
      ' list.
      Calculo.Param(New TValue(_Cols.Emp_Id))
      Calculo.Param(New TValue(_Cols.Suc_Id))
      Calculo.Param(New TValue(_Cols.Bodega_Id))
      Calculo.Param(New TValue(_Cols.Boleta_Id))
      Calculo.Param(New TValue(_Cols.Orden_Id))
      Calculo.Param(New TValue(_Cols.Prov_Id))
      Calculo.Param(New TValue(_Cols.Agencia_Id))
      ' The difference type comes from the manager's field, not from the header columns.
      Calculo.Param(New TValue(_TipoDiferencia))
      Calculo.Param(New TValue(_Cols.Usuario_Calculo))

      If Calculo.Execute Then
        ' The result is named so later code can find it by name; calling Calcular again on the
        ' same _Data adds a second "Duplicadas" table, which DataTableCollection rejects, and that
        ' exception makes the method return False.
        Calculo.Data.TableName = "Duplicadas"
        _Data.Tables.Add(Calculo.Data)
      Else
        Save_Msg(Me, Calculo.MSG_Error, "Calcular")
        _MsgError = Calculo.MSG_Error
        Return False
      End If

      ' A failure here is turned into an exception so the Catch block logs it; the message is the
      ' _MsgError text, written back unchanged.
      If Not Modificar_Facturas() Then
        Throw New Exception(_MsgError)
      End If

      Return True
    Catch ex As Exception
      Save_Msg(Me, ex.Message, ex.Source)
      _MsgError = ex.Message
      Return False
    End Try
  End Function
#End Region

#Region " Detalle "
  ''' <summary>
  ''' Returns True when the article is found in the order, in the catalog, or not at all; False only
  ''' when a query fails or an exception is raised.
  ''' </summary>
  Public Function Scaneo() As Boolean
    Try
      'primer cambia el codigo del articulo al principal
      _ColsDetalle.Articulo_Id = Determina_Equivalente(_Cols.Emp_Id, _ColsDetalle.Articulo_Id)

      'segundo revisa si el articulo [Alfa, Numerio] esta en el detalle del documento orden local 
      Dim Q1 As New TQuery(_Transaccion.Conexion)

      ' The first query joins order detail A, order header C (for Bodega_Id) and article B,
      ' limited to the boleta's company, branch and order.
      Q1.Selected(New TField("A", "Emp_Id"))
      Q1.Selected(New TField("A", "Suc_Id"))
      Q1.Selected(New TField("C", "Bodega_Id"))
      Q1.Selected(New TField("A", "Orden_Id"))
      Q1.Selected(New TField("A", "Detalle_Id"))
      Q1.Selected(New TField("A", "Articulo_Id"))
      Q1.Selected(New TField("B", "Articulo_Nombre"))
      Q1.Selected(New TField("A", "Detalle_Transito"))
      Q1.Selected(New TField("A", "Detalle_Fecha"))
      Q1.Selected(New TField("A", "Detalle_Bulto"))
      Q1.Selected(New TField("A", "Detalle_Cantidad"))
      Q1.Selected(New TField("A", "Detalle_Cancelado"))
      Q1.Selected(New TField("A", "Detalle_Recibido"))
      Q1.Selected(New TField("A", "Detalle_Sugerido"))
      Q1.Selected(New TField("A", "Detalle_Bonifica"))
      Q1.Selected(New TField("A", "Detalle_Factor_Unitario"))
      Q1.Selected(New TField("A", "Detalle_Costo_Bruto"))
      Q1.Selected(New TField("A", "Detalle_Porc_Descuento"))
      Q1.Selected(New TField("A", "Detalle_Descuento"))
      Q1.Selected(New TField("A", "Detalle_Porc_ProntoPago"))
      Q1.Selected(New TField("A", "Detalle_ProntoPago"))
      Q1.Selected(New TField("A", "Detalle_Costo_Neto"))
      Q1.Selected(New TField("A", "Detalle_Porc_Impuesto"))
      Q1.Selected(New TField("A", "Detalle_Impuesto"))
      Q1.Selected(New TField("A", "Detalle_SubTotal_Bruto"))
      Q1.Selected(New TField("A", "Detalle_SubTotal_Neto"))
      Q1.Selected(New TField("A", "Detalle_Gasto"))
      Q1.Selected(New TField("A", "Detalle_Total"))
      Q1.Selected(New TField("A", "Detalle_Bonificacion_Monto"))
      Q1.Selected(New TField("A", "Detalle_Estado"))
      Q1.Selected(New TField("A", "Detalle_Pedido_Esp"))
      Q1.Selected(New TField("B", "Articulo_Costo_Actual"))
      Q1.Selected(New TField("B", "Articulo_Ultimo_costo"))
      Q1.Selected(New TField("B", "Articulo_Decimales"))
      ' The unit factor is selected a second time under the alias Detalle_Factor_Unidades.
      Q1.Selected(New TField("A", "Detalle_Factor_Unitario", "Detalle_Factor_Unidades"))
      Q1.Selected(New TField("A", "Detalle_Bonifica_CalcIV"))
      Q1.Selected(New TField("A", "Detalle_Impuesto_Bonifica"))
      Q1.Selected(New TField("B", "Articulo_Aplica_Lote"))
      Q1.Selected(New TField("B", "Articulo_Vence"))
      Q1.Selected(New TField("B", "Articulo_Dias_Vence"))
      Q1.Selected(New TField("B", "Articulo_Codigo_Principal"))
      Q1.Selected(New TField("B", "Articulo_Servicio_Externo"))
      Q1.From(New TFrom("Orden_Local_Detalle", "A", True))
      Q1.From(New TFrom("Orden_Local_Encabezado", "C", True))
      Q1.From(New TFrom("Articulo", "B", True))
      Q1.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
      Q1.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
      Q1.Where(New TField("A", "Orden_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Orden_Id))
      ' The scanned code is tested with Parecido against the article name joined to the detail's
      ' article id, not against the id alone.
      Q1.Where(New TField("B", "Articulo_Nombre + A.Articulo_Id"), OperadoresFiltros.Parecido, New TConjunto(_ColsDetalle.Articulo_Id))
      Q1.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
      Q1.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
      Q1.Where(New TField("C", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
      Q1.Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
      Q1.Where(New TField("C", "Orden_Id"), OperadoresFiltros.Igual, New TField("A", "Orden_Id"))

      If Q1.Open Then
        If Q1.RowCount > 0 Then
          ' The rows are added to _Data before the fill call, which works from _Data.
          _Data.Tables.Add(Q1.Data)
          LlenarArticuloEnOrdenLocal()
          Return True
        Else
          ' Clear resets the query object so it can be rebuilt for the catalog search.
          Q1.Clear()
          ' The fallback joins article info, provider-agency terms, warehouse and branch data; the
          ' aliases Costo, ProntoPago, Des, Factor and MontoBono rename the provider columns.
          Q1.Selected(New TField("APA", "Emp_id"))
          Q1.Selected(New TField("AXS", "Suc_Id"))
          Q1.Selected(New TField("AB", "Bodega_Id"))
          Q1.Selected(New TField("APA", "Prov_Id"))
          Q1.Selected(New TField("APA", "Agencia_Id"))
          Q1.Selected(New TField("APA", "Articulo_id"))
          Q1.Selected(New TField("A", "Articulo_Nombre"))
          Q1.Selected(New TField("APA", "AxPA_costo", "Costo"))
          Q1.Selected(New TField("APA", "AxPA_Desc_Financiero", "ProntoPago"))
          Q1.Selected(New TField("APA", "AxPA_Desc_Comercial", "Des"))
          Q1.Selected(New TField("APA", "AxPA_Factor_Empaque", "Factor"))
          Q1.Selected(New TField("APA", "AxPA_Bonificacion_Monto", "MontoBono"))
          Q1.Selected(New TField("A", "Articulo_Aplica_Lote"))
          Q1.Selected(New TField("A", "Articulo_Vence"))
          Q1.Selected(New TField("A", "Articulo_Dias_Vence"))
          Q1.Selected(New TField("A", "Articulo_Codigo_Principal"))
          Q1.Selected(New TField("A", "Articulo_Decimales"))
          Q1.Selected(New TField("A", "Articulo_Servicio_Externo"))
          Q1.From(New TFrom("Articulo_Info", "A", True))
          Q1.From(New TFrom("Articulo_x_Proveedor_Agencia", "APA", True))
          Q1.From(New TFrom("Articulo_x_Bodega", "AB", True))
          Q1.From(New TFrom("Articulo_x_Sucursal", "AXS", True))
          Q1.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
          Q1.Where(New TField("A", "Articulo_Nombre + A.Articulo_Id"), OperadoresFiltros.Parecido, New TConjunto(_ColsDetalle.Articulo_Id))
          Q1.Where(New TField("APA", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
          Q1.Where(New TField("APA", "Articulo_id"), OperadoresFiltros.Igual, New TField("A", "Articulo_id"))
          ' Only terms for the boleta's own provider and agency are returned.
          Q1.Where(New TField("APA", "Prov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Prov_Id))
          Q1.Where(New TField("APA", "Agencia_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Agencia_Id))
          Q1.Where(New TField("AB", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
          Q1.Where(New TField("AB", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
          ' The warehouse table is filtered by branch only, not by Bodega_Id, so a branch with
          ' several warehouses for the article yields one row per warehouse.
          Q1.Where(New TField("AB", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
          Q1.Where(New TField("AXS", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
          Q1.Where(New TField("AXS", "Suc_Id"), OperadoresFiltros.Igual, New TField("AB", "Suc_Id"))
          Q1.Where(New TField("AXS", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

          If Q1.Open Then
            If Q1.RowCount > 0 Then
              _Eof = False
              ' Clear runs before the catalog rows are added, so it cannot remove them.
              Me.Clear()
              _Data.Tables.Add(Q1.Data)
              LlenarArticuloEnCatalogo()
            Else
              ' An article found nowhere is still a success.
              LlenarArticulosNoEncontrados()
              Return True
            End If
            Return True
          Else
            ' A failed catalog query is logged under the "Scaneo" name and reported through
            ' _MsgError.
            Save_Msg(Me, Q1.MSG_Error, "Scaneo")
            _MsgError = Q1.MSG_Error
            Return False
          End If
        End If
      Else
        Save_Msg(Me, Q1.MSG_Error, "Scaneo")
        _MsgError = Q1.MSG_Error
        Return False
      End If
    Catch ex As Exception
      Save_Msg(Me, ex.Message, ex.Source)
      _MsgError = ex.Message
      Return False
    End Try
  End Function
#End Region

End Class
