' Builds a report of prefacturas grouped by the user who entered them, within one company, a set
' of branches, a range of user ids and a range of dates. Generar_Query fills the inherited _Query
' with the selected columns, four sources and the filter and link conditions. LlenarDataSet then
' stores the returned table in _Datos under the name PrefacturasXUsuario. Both are overrides of
' TReporteBase, which receives the parameters and the dataset name from the constructor.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Public Class TRepPrefactXUsuario
    Inherits TReporteBase

    ''' <summary>
    ''' The parameters reach the query through the inherited _Param, and "DsReportes" is handed to
    ''' the base together with them.
    ''' </summary>
    Sub New(ByVal pParamRep As TParamRep)
        MyBase.new(pParamRep, "DsReportes")
    End Sub

    ''' <summary>
    ''' Alias A is the prefactura header and supplies most columns, B the user, C the seller and S
    ''' the branch.
    ''' </summary>
    Protected Overrides Sub Generar_Query()
        _Query.Selected(New TField("A", "Emp_Id"))
        _Query.Selected(New TField("A", "Suc_Id"))
        _Query.Selected(New TField("A", "Prefactura_Id"))
        _Query.Selected(New TField("A", "Proforma_Id"))
        _Query.Selected(New TField("A", "Cliente_Id"))
        _Query.Selected(New TField("A", "Prefactura_Cliente"))
        _Query.Selected(New TField("A", "Prefactura_Fecha"))
        _Query.Selected(New TField("A", "Prefactura_Fecha_Vencimiento"))
        _Query.Selected(New TField("A", "Prefactura_Observacion"))
        _Query.Selected(New TField("A", "Prefactura_Nota_Encabezado"))
        _Query.Selected(New TField("A", "Prefactura_Nota_Pie"))
        _Query.Selected(New TField("A", "Prefactura_Credito"))
        _Query.Selected(New TField("A", "Prefactura_Articulos"))
        _Query.Selected(New TField("A", "Prefactura_Costo"))
        _Query.Selected(New TField("A", "Prefactura_Porc_Descuento"))
        _Query.Selected(New TField("A", "Prefactura_Exento"))
        _Query.Selected(New TField("A", "Prefactura_Gravado"))
        _Query.Selected(New TField("A", "Prefactura_Subtotal"))
        _Query.Selected(New TField("A", "Prefactura_Descuento"))
        _Query.Selected(New TField("A", "Prefactura_Impuesto"))
        _Query.Selected(New TField("A", "Prefactura_Total"))
        _Query.Selected(New TField("A", "Prefactura_Estado"))
        _Query.Selected(New TField("A", "Prefactura_Servicios"))
        _Query.Selected(New TField("A", "Prefactura_Gasto"))
        _Query.Selected(New TField("A", "Prefactura_Costo_Bonificacion"))
        _Query.Selected(New TField("A", "Prefactura_Transporte"))
        _Query.Selected(New TField("A", "Prefactura_Transporte_Fecha"))
        _Query.Selected(New TField("B", "Usuario_Id"))
        _Query.Selected(New TField("B", "Usuario_Nombre"))
        _Query.Selected(New TField("C", "Vendedor_Id"))
        ' The branch name is exposed as Sucursal_Nombre rather than under its own column name.
        _Query.Selected(New TField("S", "Suc_Nombre", "Sucursal_Nombre"))
        ' Vendedor_Id is converted to text so it can be joined with Vendedor_Nombre using "-" as
        ' separator, and the result reuses the name Vendedor_Nombre.
        _Query.Selected(New TConcat(New TConvertToString(New TField("C", "Vendedor_Id")), New TField("C", "Vendedor_Nombre"), "Vendedor_Nombre", "-"))

        ' The four sources are linked only by the equality conditions further down, so a row
        ' survives only when all of those links hold.
        _Query.From(New TFrom("PV_Prefactura_Encabezado", "A", True))
        _Query.From(New TFrom("Seg_Usuario", "B", True))
        _Query.From(New TFrom("Vendedor", "C", True))
        _Query.From(New TFrom("Sucursal", "S", True))

        _Query.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
        _Query.Where(New TField("A", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
        ' Both user bounds are inclusive, so with Valor_Minimo 3 and Valor_Maximo 7 the report
        ' holds prefacturas of users 3, 4, 5, 6 and 7.
        _Query.Where(New TField("A", "Usuario_Id"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Valor_Minimo))
        _Query.Where(New TField("A", "Usuario_Id"), OperadoresFiltros.MenorOIgual, New TValue(_Param.Valor_Maximo))

        ' The date is compared as yyyyMMdd text, where zero-padded year, month and day make text
        ' order match date order, and the time of day drops out. This relies on Fecha_Inicio and
        ' Fecha_Fin being given in that same format.
        _Query.Where(New TDateTOString(New TField("A", "Prefactura_Fecha"), FormatoFechas.yyyyMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
        _Query.Where(New TDateTOString(New TField("A", "Prefactura_Fecha"), FormatoFechas.yyyyMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))


        ' Seller and branch are matched on the company and on their own key, because a seller or
        ' branch id alone does not pick a single row across companies.
        _Query.Where(New TField("B", "Usuario_Id"), OperadoresFiltros.Igual, New TField("A", "Usuario_Id"))
        _Query.Where(New TField("C", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
        _Query.Where(New TField("C", "Vendedor_Id"), OperadoresFiltros.Igual, New TField("A", "Vendedor_Id"))
        _Query.Where(New TField("S", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
        _Query.Where(New TField("S", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))

        ' Sorting by user and then by date lists each user's prefacturas in date order.
        _Query.OrdenBy(New TField("B", "Usuario_Id"))
        _Query.OrdenBy(New TField("A", "Prefactura_Fecha"))
    End Sub

    ''' <summary>
    ''' When Dt is Nothing no table is added. A DataTable can belong to only one DataSet, so a
    ''' renamed copy is added instead of Dt itself.
    ''' </summary>
    Protected Overrides Sub LlenarDataSet(ByVal Dt As System.Data.DataTable)
        If IsNothing(Dt) = False Then
            Dt.TableName = "PrefacturasXUsuario"
            _Datos.Tables.Add(Dt.Copy)
        End If
    End Sub

End Class
