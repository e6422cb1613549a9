' Builds a line-level report of local purchase orders. Each order header is joined to its detail
' lines, the provider, the article and the branch, and it is left-joined to the user recorded as
' having applied the order. Rows are limited by company, branch set, an inclusive order-number
' range, a provider set and an inclusive creation-date range. The query is written into the
' inherited _Query. The resulting table is then renamed, copied through GenerarEncabezado and
' added to _Datos.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TRepOrdenLocal_Resumido
    Inherits TReporteBase

    Public Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    Protected Overrides Sub Generar_Query()
        ' A left join keeps orders whose Orden_Usuario_Aplica has no matching user, such as orders
        ' not yet applied.
        Dim mUsuario As New TJoin(TTipoJoin.Left, "Seg_Usuario", "U", True)
        mUsuario.Where(New TField("U", "Usuario_ID"), OperadoresFiltros.Igual, New TField("A", "Orden_Usuario_Aplica"))

        With _Query
            .Selected(New TField("C", "Prov_id"))
            .Selected(New TField("C", "Prov_Nombre"))
            .Selected(New TField("E", "Suc_Id"))
            .Selected(New TField("E", "Suc_Nombre"))
            .Selected(New TField("B", "Detalle_ID"))
            .Selected(New TField("D", "Articulo_Id"))
            .Selected(New TField("D", "Articulo_Nombre"))
            .Selected(New TField("B", "Detalle_Existencia"))
            .Selected(New TField("B", "Detalle_Cantidad"))
            .Selected(New TField("B", "Detalle_Bonifica"))
            .Selected(New TField("B", "Detalle_Costo_Bruto"))
            .Selected(New TField("B", "Detalle_Descuento"))
            .Selected(New TField("B", "Detalle_Impuesto"))
            .Selected(New TField("B", "Detalle_Total"))
            .Selected(New TField("A", "Orden_id"))
            .Selected(New TField("A", "Orden_Observacion"))
            .Selected(New TField("A", "Orden_Estado"))
            .Selected(New TField("A", "Orden_Fecha_Crea"))
            .Selected(New TField("A", "Orden_Usuario_Aplica"))
            ' Replaces a missing user name from the left join with an empty string, keeping the
            ' column name Usuario_Name.
            .Selected(New TIsNull(New TField("U", "Usuario_Nombre"), New TValue(""), "Usuario_Nombre"))


            .From(New TFrom("Orden_Local_Detalle", "B", True))
            .From(New TFrom("Proveedor", "C", True))
            .From(New TFrom("Articulo", "D", True))
            .From(New TFrom("Sucursal", "E", True))
            .From(New TFrom("Orden_Local_Encabezado", "A", True))

            .From(mUsuario)

            ' These equalities act as inner joins. A detail line whose article, provider or branch
            ' has no match is left out.
            .Where(New TField("A", "Emp_ID"), OperadoresFiltros.Igual, New TField("B", "Emp_ID"))
            .Where(New TField("A", "Suc_ID"), OperadoresFiltros.Igual, New TField("B", "Suc_ID"))
            .Where(New TField("A", "Orden_Id"), OperadoresFiltros.Igual, New TField("B", "Orden_Id"))
            .Where(New TField("A", "Emp_ID"), OperadoresFiltros.Igual, New TField("C", "Emp_ID"))
            .Where(New TField("A", "Prov_Id"), OperadoresFiltros.Igual, New TField("C", "Prov_Id"))
            .Where(New TField("B", "Emp_ID"), OperadoresFiltros.Igual, New TField("D", "Emp_ID"))
            .Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("D", "Articulo_Id"))
            .Where(New TField("E", "Emp_ID"), OperadoresFiltros.Igual, New TField("A", "Emp_ID"))
            .Where(New TField("E", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))

            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))

            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            ' Inclusive order-number range. For example, Valor_Minimo 100 and Valor_Maximo 120
            ' keep orders 100 through 120.
            .Where(New TField("A", "Orden_Id"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Valor_Minimo))
            .Where(New TField("A", "Orden_Id"), OperadoresFiltros.MenorOIgual, New TValue(_Param.Valor_Maximo))
            .Where(New TField("A", "Prov_Id"), OperadoresFiltros.En, New TConjunto(_Param.Proveedores))
            ' Orden_Fecha_Crea is compared as a raw column here, not formatted to text first as in
            ' the goods-entry report.
            .Where(New TField("A", "Orden_Fecha_Crea"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TField("A", "Orden_Fecha_Crea"), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))
        End With

    End Sub

    ''' <summary>
    ''' Names the table Orden_Local_RE before it is copied, so the copy keeps that name.
    ''' </summary>
    Protected Overrides Sub LlenarDataSet(ByVal Dt As DataTable)
        If Not IsNothing(Dt) Then
            Dt.TableName = "Orden_Local_RE"
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If

    End Sub

    ''' <summary>
    ''' The table built with the name Orden_Local_Encabezado is replaced at once by Dt.Copy. The
    ''' result is a fresh table with Dt's schema, rows and name, so it is still Orden_Local_RE.
    ''' </summary>
    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        Dim Dt_Result As New DataTable("Orden_Local_Encabezado")
        Dt_Result = Dt.Copy
        Return Dt_Result
    End Function

End Class
