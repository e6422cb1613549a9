' Lists articles whose delivered quantity is still below the invoiced quantity on pending-delivery
' invoice lines, for the chosen company and branches, with the outstanding amount summed under
' Pendiente. Generar_Query builds the join and filters on _Query. LlenarDataSet takes a result
' table and stores a copy of it in _Datos with an extra Titulo column.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.PilaDeMensajes
Imports System.Windows.Forms

Public Class TRepINV_ArticuloEnValePendiente
  Inherits TReporteBase

  Sub New(pParamRep As TParamRep)
    MyBase.New(pParamRep, "DsReportes")
  End Sub

  Protected Overrides Sub Generar_Query()
    With _Query
      .Selected(New TField("A", "Emp_Id"))
      .Selected(New TField("B", "Suc_Id"))
      .Selected(New TField("B", "Suc_Nombre"))
      .Selected(New TField("C", "Articulo_id"))
      .Selected(New TField("C", "Articulo_Nombre"))
      ' Pending per line is quantity minus delivered: 10 invoiced and 4 delivered contribute 6 to
      ' Pendiente.
      .Selected(New TSum(New TField("", "(A.Detalle_Cantidad - A.Detalle_Entregado)"), "Pendiente"))

      .From(New TFrom("Factura_Detalle_Pendiente_Entrega", "A", True))
      .From(New TFrom("Sucursal", "B", True))
      .From(New TFrom("Articulo", "C", True))

      .Where(New TField("A", "Emp_Id"), OperadoresFiltros.igual, New TField("C", "Emp_Id"))
      .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.igual, New TField("C", "Articulo_Id"))
      .Where(New TField("A", "Emp_Id"), OperadoresFiltros.igual, New TField("B", "Emp_Id"))
      .Where(New TField("A", "Suc_id"), OperadoresFiltros.igual, New TField("B", "Suc_id"))
      ' Keeps only lines with something left to deliver, so fully delivered lines never reach the
      ' sum.
      .Where(New TField("A", "Detalle_Entregado"), OperadoresFiltros.Menor, New TField("A", "Detalle_Cantidad"))

      .Where(New TField("A", "Emp_id"), OperadoresFiltros.igual, New TValue(_Param.Empresa))
      .Where(New TField("A", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))

      .OrdenBy("A", "Emp_Id", TipoOrden.Ascendente)
      .OrdenBy("B", "Suc_Id", TipoOrden.Ascendente)
    End With
  End Sub

  Protected Overrides Sub LlenarDataSet(Dt As DataTable)
    ' A Nothing table leaves _Datos unchanged.
    If IsNothing(Dt) = False Then
      Dt.TableName = "ArticuloEnValePendiente"
      _Datos.Tables.Add(GenerarEncabezado(Dt))
    End If
  End Sub

  Private Function GenerarEncabezado(Dt As DataTable) As DataTable
    Dim Enc As New DataTable("ArticuloEnValePendiente")
    ' Copy replaces the table created above, so the result keeps Dt's name, columns and rows;
    ' Titulo is then added empty for every row.
    Enc = Dt.Copy
    Enc.Columns.Add("Titulo")

    Return Enc
  End Function

End Class
