' Builds a report of committed inventory, listing each saved movement line per branch, warehouse
' and article next to that article's committed and on-hand stock in the warehouse. Generar_Query
' fills the inherited _Query with selected columns, seven tables joined only through Where
' equalities, filters from _Param and a sort order. LlenarDataSet then takes the resulting
' DataTable, names it and adds a copy of it to the inherited _Datos set.
Option Strict Off
Option Explicit On

Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos

Public Class TRepInv_ArticulosComprometidos : Inherits TReporteBase

  Public Sub New(ByVal pParamRep As TParamRep)
    ' The parameter object and the dataset name "DsReportes" go to the base report.
    MyBase.New(pParamRep,"DsReportes")
  End Sub

  Protected Overrides Sub Generar_Query()    

    With _Query
      'Campos que se van a obtener
      '****************************
      .Selected(New TField("S","Suc_Id","Suc_Id"))
      .Selected(New TField("S","Suc_Nombre","Suc_Nombre"))
      .Selected(New TField("B","Bodega_Id","Bodega_Id"))
      .Selected(New TField("B","Bodega_Nombre","Bodega_Nombre"))
      ' The article's principal code is returned under the alias Articulo_Id, while the filter and
      ' joins below use the table's own Articulo_Id column.
      .Selected(New TField("A","Articulo_Codigo_Principal","Articulo_Id"))
      .Selected(New TField("A","Articulo_Nombre","Articulo_Nombre"))
      .Selected(New TField("E","Mov_Id","Mov_Id"))
      .Selected(New TField("E","Mov_Fecha","Mov_Fecha"))
      .Selected(New TField("AXB","AXB_Comprometido","AXB_Comprometido"))
      .Selected(New TField("D","Detalle_Cantidad","Detalle_Cantidad"))
      .Selected(New TField("AXB","AxB_Existencia","AxB_Existencia"))

      'Tablas donde se va a obtener los registros
      '*******************************************
      .From(New TFrom("Sucursal","S"))
      .From(New TFrom("Bodega","B"))
      .From(New TFrom("Articulo_X_Bodega","AXB"))
      .From(New TFrom("Articulo_Info","A"))
      .From(New TFrom("Tipo_Mov_Inventario","T"))
      .From(New TFrom("Mov_Inventario_Encabezado","E"))
      .From(New TFrom("Mov_Inventario_Detalle","D"))

      'Criterios que deben cumplir los registros
      '******************************************
      .Where(New TField("S","Emp_Id"),OperadoresFiltros.Igual,New TValue(_Param.Empresa))
      .Where(New TField("S","Suc_Id"),OperadoresFiltros.En,New TValue(_Param.Sucursal))
      .Where(New TField("B","Bodega_Id"),OperadoresFiltros.En,New TValue(_Param.Bodega))
      .Where(New TField("B","Emp_ID"),OperadoresFiltros.Igual,New TField("S","Emp_ID"))
      .Where(New TField("B","Suc_ID"),OperadoresFiltros.Igual,New TField("S","Suc_ID"))
      .Where(New TField("AXB","Emp_ID"),OperadoresFiltros.Igual,New TField("B","Emp_ID"))
      .Where(New TField("AXB","Suc_Id"),OperadoresFiltros.Igual,New TField("B","Suc_Id"))
      .Where(New TField("AXB","Bodega_Id"),OperadoresFiltros.Igual,New TField("B","Bodega_Id"))
      If(_Param.TodosArticulos = False)Then
        .Where(New TField("A","Articulo_Id"),OperadoresFiltros.En ,New TConjunto(_Param.Articulos))
      End If
      .Where(New TField("A","Emp_Id"),OperadoresFiltros.Igual,New TField("AXB","Emp_Id"))
      .Where(New TField("A","Articulo_Id"),OperadoresFiltros.Igual,New TField("AXB","Articulo_Id"))
      .Where(New TField("E","Mov_Estado"),OperadoresFiltros.Igual,New TValue("GU"))
      ' Dates are compared as YYYYMMdd text, so Fecha_Inicio and Fecha_Fin must use that same
      ' format for the text order to match date order.
      .Where(New TDateTOString(New TField("E","Mov_Fecha"),FormatoFechas.YYYYMMdd),OperadoresFiltros.MayorOIgual,New TValue(_Param.Fecha_Inicio))
      .Where(New TDateTOString(New TField("E","Mov_Fecha"),FormatoFechas.YYYYMMdd),OperadoresFiltros.MenorOIgual,New TValue(_Param.Fecha_Fin))
      ' Each detail line is tied to its header through company, branch, warehouse and movement id.
      .Where(New TField("E","Emp_Id"),OperadoresFiltros.Igual,New TField("D","Emp_Id"))
      .Where(New TField("E","Suc_Id"),OperadoresFiltros.Igual,New TField("D","Suc_Id"))
      .Where(New TField("E","Bodega_Id"),OperadoresFiltros.Igual,New TField("D","Bodega_Id"))
      .Where(New TField("E","Mov_Id"),OperadoresFiltros.Igual,New TField("D","Mov_Id"))
      .Where(New TField("E","Emp_Id"),OperadoresFiltros.Igual,New TField("T","Emp_Id"))
      .Where(New TField("E","Tipo_Id"),OperadoresFiltros.Igual,New TField("T","Tipo_Id"))
      ' Tying the detail line to the AXB row repeats the same committed and on-hand figures on
      ' every movement row of one article in one warehouse.
      .Where(New TField("D","Emp_Id"),OperadoresFiltros.Igual,New TField("AXB","Emp_Id"))
      .Where(New TField("D","Suc_Id"),OperadoresFiltros.Igual,New TField("AXB","Suc_Id"))
      .Where(New TField("D","Bodega_Id"),OperadoresFiltros.Igual,New TField("AXB","Bodega_Id"))
      .Where(New TField("D","Articulo_Id"),OperadoresFiltros.Igual,New TField("AXB","Articulo_Id"))
      ' Only movements whose type has the Ninguno classification are kept.
      .Where(New TField("T","Tipo_Tipo_Movimiento"),OperadoresFiltros.Igual,New TValue(Tipo_Mov_Clasificacion.Ninguno))

      'Ordenamiento con el que el DataTable retornará los registros
      '*************************************************************
      .OrdenBy("S","Suc_Nombre")
      .OrdenBy("B","Bodega_Nombre")
      .OrdenBy("A","Articulo_Nombre")
      .OrdenBy("E","Mov_Id")

    End With

  End Sub

  Protected Overrides Sub LlenarDataSet(ByVal Dt As DataTable)

    ' A Nothing table adds nothing to _Datos.
    If(Not IsNothing(Dt))Then
      ' The name is set before copying, so the copy added to _Datos carries it.
      Dt.TableName = "ArtículosComprometidos"
      _Datos.Tables.Add(GenerarEncabezado(Dt))
    End If
    
  End Sub

  Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
    
    Dim Dt_Encabezado As New DataTable("ArtículosComprometidos")

    'Transfiere los datos al DataTable
    '**********************************
    Dt_Encabezado = Dt.Copy

    ' The returned table is a copy of Dt, holding its structure, rows and table name.
    Return Dt_Encabezado

  End Function

End Class
