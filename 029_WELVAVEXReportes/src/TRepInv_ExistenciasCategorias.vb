' Builds a stock report for one company, broken down by branch, warehouse, category and article,
' with each article's branch price and its summed warehouse stock, then reshapes the result into a
' table with fixed column types. Generar_Query first loads the company and branch parameter
' records, because they decide which price column is read. It then adds the joins, the branch,
' warehouse and category filters taken from _Param, and an optional HAVING on total stock selected
' by Cantidad_Existencia. LlenarDataSet copies every result row into the typed table from
' GenerarEncabezado and adds that table to _Datos.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.PilaDeMensajes
Imports System.Windows.Forms

Public Class TRepInv_ExistenciasCategorias
  Inherits TReporteBase

  Sub New(pParamRep As TParamRep)
    MyBase.New(pParamRep, "DsReportes")
  End Sub

  Protected Overrides Sub Generar_Query()
    Dim Aux_reg As WELVAVEX.AccesoTablas.TRegParamEmpresa = Nothing
    Dim Par_e As New Welvavex.Parametros.TParametrosEmpresa(_Transaccion.Conexion)
    ' If the load fails, Aux_reg stays Nothing and the price falls back to AxS_Precio1.
    If Par_e.Load(_Param.Empresa) Then Aux_reg = Par_e.Param

    Dim Aux_regSuc As WELVAVEX.AccesoTablas.TRegParamSucursal = Nothing
    Dim Par As New Welvavex.Parametros.TParametrosSucursal(_Transaccion.Conexion)
    ' The price column is chosen from the single branch in _Param.Sucursal, yet it is applied to
    ' every branch in _Param.Sucursales.
    If Par.Load(_Param.Empresa, _Param.Sucursal) Then Aux_regSuc = Par.Param


    With _Query

      .Selected(New TField("E", "Emp_ID", "Emp_ID"))
      .Selected(New TField("E", "Emp_Nombre", "Emp_Nombre"))

      .Selected(New TField("S", "Suc_Id", "Suc_Id"))
      .Selected(New TField("S", "Suc_Nombre", "Suc_Nombre"))

      .Selected(New TField("AXB", "Bodega_ID", "Bodega_ID"))
      .Selected(New TField("B", "Bodega_Nombre", "Bodega_Nombre"))

      .Selected(New TField("C", "Categoria_ID", "Categoria_Id"))
      .Selected(New TField("C", "Categoria_Nombre", "Categoria_Nombre"))

      ' The article's main code, not the Articulo_Id used in the joins, is what the report exposes
      ' as Articulo_Id.
      .Selected(New TField("A", "Articulo_Codigo_Principal", "Articulo_Id"))
      .Selected(New TField("A", "Articulo_Nombre", "Articulo_Nombre"))

      ' Both records must have loaded and the company flag must be set; a branch
      ' Tipo_Precio_Sucursal of 3 then reads AxS_Precio3.
      If Aux_reg IsNot Nothing AndAlso Aux_reg.Tipo_Precio_Sucursal AndAlso Aux_regSuc IsNot Nothing Then
        .Selected(New TField("AXS", "AxS_Precio" & Aux_regSuc.Tipo_Precio_Sucursal, "Precio"))
      Else
        .Selected(New TField("AXS", "AxS_Precio1", "Precio"))
      End If


      .Selected(New TSum(New TField("AXB", "AXB_Existencia"), "AXB_Existencia"))

      .From(New TFrom("Empresa", "E", True))
      .From(New TFrom("Sucursal", "S", True))
      .From(New TFrom("Bodega", "B", True))
      .From(New TFrom("Articulo_x_Bodega", "AXB", True))
      .From(New TFrom("Articulo_x_Sucursal", "AXS", True))
      .From(New TFrom("Articulo_Info", "A", True))
      .From(New TFrom("Categoria_Articulo", "C", True))

      .Where(New TField("E", "Emp_id"), OperadoresFiltros.igual, New TValue(_Param.Empresa))

      .Where(New TField("S", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))

      .Where(New TField("AXB", "Bodega_ID"), OperadoresFiltros.En, New TConjunto(_Param.Bodegas))

      .Where(New TField("C", "Categoria_ID"), OperadoresFiltros.En, New TConjunto(_Param.Categorias))

      ' The joins chain Empresa to Sucursal to Bodega to Articulo_x_Bodega on company, branch and
      ' warehouse.
      .Where(New TField("S", "Emp_ID"), OperadoresFiltros.Igual, New TField("E", "Emp_ID"))

      .Where(New TField("B", "Emp_ID"), OperadoresFiltros.Igual, New TField("S", "Emp_ID"))

      .Where(New TField("B", "Suc_ID"), OperadoresFiltros.Igual, New TField("S", "Suc_ID"))

      .Where(New TField("AXB", "Emp_ID"), OperadoresFiltros.Igual, New TField("B", "Emp_ID"))

      .Where(New TField("AXB", "Suc_ID"), OperadoresFiltros.Igual, New TField("B", "Suc_ID"))

      .Where(New TField("AXB", "Bodega_ID"), OperadoresFiltros.Igual, New TField("B", "Bodega_ID"))

      ' Tying Articulo_x_Sucursal to the stock row on company, branch and article makes the price
      ' come from the branch that owns the warehouse.
      .Where(New TField("AXB", "Emp_ID"), OperadoresFiltros.Igual, New TField("AXS", "Emp_ID"))

      .Where(New TField("AXB", "Suc_ID"), OperadoresFiltros.Igual, New TField("AXS", "Suc_ID"))

      .Where(New TField("AXB", "Articulo_Id"), OperadoresFiltros.igual, New TField("AXS", "Articulo_Id"))


      ' 0 keeps a negative total, 1 keeps zero or more, 2 keeps more than zero, 3 keeps zero or
      ' less, 4 keeps exactly zero and 5 keeps anything but zero; 6, and any other value, adds no
      ' HAVING, so all rows stay.
      Select Case _Param.Cantidad_Existencia
        Case 0
          .Having(New TSum(New TField("AXB", "AXB_Existencia"), "AXB_Existencia"), OperadoresFiltros.Menor, New TValue(0))
        Case 1 'CANTIDAD EXISTENCIA X BODEGA  IGUAL O MAYOR A 0"
          .Having(New TSum(New TField("AXB", "AXB_Existencia"), "AXB_Existencia"), OperadoresFiltros.MayorOIgual, New TValue(0))
        Case 2 'CANTIDAD EXISTENCIA X BODEGA MAYOR QUE 0"
          .Having(New TSum(New TField("AXB", "AXB_Existencia"), "AXB_Existencia"), OperadoresFiltros.Mayor, New TValue(0))
        Case 3
          .Having(New TSum(New TField("AXB", "AXB_Existencia"), "AXB_Existencia"), OperadoresFiltros.MenorOIgual, New TValue(0))
        Case 4
          .Having(New TSum(New TField("AXB", "AXB_Existencia"), "AXB_Existencia"), OperadoresFiltros.igual, New TValue(0))
        Case 5
          .Having(New TSum(New TField("AXB", "AXB_Existencia"), "AXB_Existencia"), OperadoresFiltros.Diferente, New TValue(0))
        Case 6 'TODOS'
      End Select

      ' Article info is matched to its category and to both per-article tables on company and
      ' article id.
      .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("C", "Emp_id"))

      .Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TField("C", "Categoria_Id"))


      .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("AXB", "Emp_id"))

      .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("AXB", "Articulo_Id"))

      .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("AXS", "Emp_id"))

      .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("AXS", "Articulo_Id"))

      ' Rows are sorted by names rather than ids: branch, then warehouse, category and article.
      .OrdenBy("S", "Suc_Nombre", TipoOrden.Ascendente)
      .OrdenBy("B", "Bodega_Nombre", TipoOrden.Ascendente)
      .OrdenBy("C", "Categoria_Nombre", TipoOrden.Ascendente)
      .OrdenBy("A", "Articulo_Nombre", TipoOrden.Ascendente)
    End With
  End Sub

  Protected Overrides Sub LlenarDataSet(Dt As DataTable)
    If IsNothing(Dt) = False Then
      ' The name set here is also used for the table that GenerarEncabezado builds.
      Dt.TableName = "LocalizacionDeArticulos"
      _Datos.Tables.Add(GenerarEncabezado(Dt))
    End If
  End Sub

  Private Function GenerarEncabezado(Dt As DataTable) As DataTable
    Dim Enc As DataTable
    Dim NewRow As DataRow
    Dim OldRow As DataRow

    Enc = New DataTable("LocalizacionDeArticulos")
    ' The columns are typed: Articulo_Id is a string because it holds the main article code, stock
    ' is Int32 and price is Decimal.
    Enc.Columns.Add(New DataColumn("Emp_Id", Type.GetType("System.Int32")))
    Enc.Columns.Add(New DataColumn("Emp_Nombre", Type.GetType("System.String")))
    Enc.Columns.Add(New DataColumn("Suc_Id", Type.GetType("System.Int32")))
    Enc.Columns.Add(New DataColumn("Suc_Nombre", Type.GetType("System.String")))
    Enc.Columns.Add(New DataColumn("Bodega_Id", Type.GetType("System.Int32")))
    Enc.Columns.Add(New DataColumn("Bodega_Nombre", Type.GetType("System.String")))
    Enc.Columns.Add(New DataColumn("Categoria_Id", Type.GetType("System.Int32")))
    Enc.Columns.Add(New DataColumn("Categoria_Nombre", Type.GetType("System.String")))
    Enc.Columns.Add(New DataColumn("Articulo_Id", Type.GetType("System.String")))
    Enc.Columns.Add(New DataColumn("Articulo_Nombre", Type.GetType("System.String")))
    Enc.Columns.Add(New DataColumn("AXB_Existencia", Type.GetType("System.Int32")))
    Enc.Columns.Add(New DataColumn("Precio", Type.GetType("System.Decimal")))

    If IsNothing(Dt) = False Then
      ' Each source row becomes one new row. Some source names differ from the target names only
      ' in case, such as Emp_ID and Suc_ID, and DataRow lookup by name accepts that.
      For Each OldRow In Dt.Rows
        NewRow = Enc.NewRow
        NewRow("Emp_Id") = OldRow("Emp_ID")
        NewRow("Emp_Nombre") = OldRow("Emp_Nombre")
        NewRow("Suc_Id") = OldRow("Suc_ID")
        NewRow("Suc_Nombre") = OldRow("Suc_Nombre")
        NewRow("Bodega_Id") = OldRow("Bodega_ID")
        NewRow("Bodega_Nombre") = OldRow("Bodega_Nombre")
        NewRow("Articulo_Id") = OldRow("Articulo_ID")
        NewRow("Articulo_Nombre") = OldRow("Articulo_Nombre")
        NewRow("AXB_Existencia") = OldRow("AXB_Existencia")
        NewRow("Precio") = OldRow("Precio")
        NewRow("Categoria_Id") = OldRow("Categoria_Id")
        NewRow("Categoria_Nombre") = OldRow("Categoria_Nombre")

        Enc.Rows.Add(NewRow)
      Next
    End If

    Return Enc
  End Function

End Class
