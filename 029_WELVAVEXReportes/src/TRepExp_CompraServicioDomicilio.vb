' Builds a report of call-center orders with status 'T' completed within a date range, grouped by
' delivery location and its three-level geographic hierarchy, with billed quantities and amounts
' summed from the order's detail lines. Generar_Query fills the inherited _Query with columns,
' tables, join and filter conditions and sort order. LlenarDataSet takes a result table, names it
' CompraServicioDomicilio and adds a copy to the inherited _Datos dataset.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports System.Data

Public Class TRepExp_CompraServicioDomicilio
    Inherits TReporteBase
#Region "Constructor"
    ''' <summary>
    ''' Passes the report parameters and the dataset name "DsReportes" to the base constructor, as
    ''' every report here does.
    ''' </summary>
    Public Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub
#End Region

#Region "Query"
    Protected Overrides Sub Generar_Query()
        ' Per-line amount is billed quantity times unit price; for example 3 units at 2.50 give
        ' 7.50, and these line amounts are summed as Monto below.
        Dim fSubTotal = New TExpOperation(New TField("D", "Detalle_Facturar"), OperacionExp.Mult, New TField("D", "Detalle_Precio_Unit"))
        With _Query
            .Selected(New TField("E", "Ubicacion_Id"))
            .Selected(New TField("U", "Ubicacion_Nombre"))
            .Selected(New TField("T", "CC_Id"))
            .Selected(New TField("T", "CC_Nombre"))
            ' Each geographic level is shown as its id, converted to text, combined with its name
            ' using a "-" separator under the aliases Provincia, Canton and Distrito, which the
            ' sort at the end refers to.
            .Selected(New TConcat(New TConvertToString(New TField("U", "Nivel1_Id")), New TField("P", "Nivel1_Nombre"), "Provincia", "-"))
            .Selected(New TConcat(New TConvertToString(New TField("U", "Nivel2_Id")), New TField("C", "Nivel2_Nombre"), "Canton", "-"))
            .Selected(New TConcat(New TConvertToString(New TField("U", "Nivel3_Id")), New TField("Dt", "Nivel3_Nombre"), "Distrito", "-"))
            .Selected(New TField("U", "Ubicacion_Barrio"))
            ' Articulos adds up billed quantities and Monto adds up the fSubTotal line amounts.
            .Selected(New TSum(New TField("D", "Detalle_Facturar"), "Articulos"))
            .Selected(New TSum(fSubTotal, "Monto"))
            .Selected(New TField("E", "Orden_Fec_Terminada"))
            .Selected(New TField("E", "Orden_Id"))
            ' All seven tables are listed here and related only through the equality conditions in
            ' the Where calls below.
            .From(New TFrom("Exp_Orden_Encabezado", "E", True))
            .From(New TFrom("Exp_Suborden_Detalle", "D", True))
            .From(New TFrom("Exp_CallCenter", "T", True))
            .From(New TFrom("Exp_Ubicacion", "U", True))
            .From(New TFrom("Nivel1", "P", True))
            .From(New TFrom("Nivel2", "C", True))
            .From(New TFrom("Nivel3", "Dt", True))
            .Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("E", "CC_Id"), OperadoresFiltros.Igual, New TValue(_Param.CallCenter))
            ' The quotes are part of the string, so the value carries its own quoting; the two
            ' date conditions that follow make the completion-date range inclusive at both ends.
            .Where(New TField("E", "Estatus_Id"), OperadoresFiltros.Igual, New TValue("'T'"))
            .Where(New TField("E", "Orden_Fec_Terminada"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TField("E", "Orden_Fec_Terminada"), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))
            ' Detail lines match the header on company, call center and order id; lines with
            ' Suc_Id 0 or an empty Articulo_Id are left out of the sums.
            .Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            .Where(New TField("E", "CC_Id"), OperadoresFiltros.Igual, New TField("D", "CC_Id"))
            .Where(New TField("E", "Orden_Id"), OperadoresFiltros.Igual, New TField("D", "Orden_Id"))
            .Where(New TField("D", "Suc_Id"), OperadoresFiltros.Diferente, New TValue(0))
            .Where(New TField("D", "Articulo_Id"), OperadoresFiltros.Diferente, New TValue("''"))

            .Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("T", "Emp_Id"))
            .Where(New TField("E", "CC_Id"), OperadoresFiltros.Igual, New TField("T", "CC_Id"))

            .Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("U", "Emp_Id"))
            .Where(New TField("E", "CC_Id"), OperadoresFiltros.Igual, New TField("U", "CC_Id"))
            .Where(New TField("E", "Ubicacion_Id"), OperadoresFiltros.Igual, New TField("U", "Ubicacion_Id"))

            ' Each geography table is matched on company plus every level id down to its own, so a
            ' Nivel3 row must agree on Nivel1, Nivel2 and Nivel3.
            .Where(New TField("U", "Emp_Id"), OperadoresFiltros.Igual, New TField("P", "Emp_Id"))
            .Where(New TField("U", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("P", "Nivel1_Id"))

            .Where(New TField("U", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            .Where(New TField("U", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("C", "Nivel1_Id"))
            .Where(New TField("U", "Nivel2_Id"), OperadoresFiltros.Igual, New TField("C", "Nivel2_Id"))

            .Where(New TField("U", "Emp_Id"), OperadoresFiltros.Igual, New TField("Dt", "Emp_Id"))
            .Where(New TField("U", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("Dt", "Nivel1_Id"))
            .Where(New TField("U", "Nivel2_Id"), OperadoresFiltros.Igual, New TField("Dt", "Nivel2_Id"))
            .Where(New TField("U", "Nivel3_Id"), OperadoresFiltros.Igual, New TField("Dt", "Nivel3_Id"))

            ' An empty table prefix sorts by the output aliases, so rows follow the combined
            ' id-and-name text of each level, then the location name.
            .OrdenBy("", "Provincia")
            .OrdenBy("", "Canton")
            .OrdenBy("", "Distrito")
            .OrdenBy("", "Ubicacion_Nombre")

        End With
    End Sub
#End Region

#Region "DataSet"
    ''' <summary>
    ''' A Nothing table adds nothing to _Datos; otherwise it is renamed before being copied.
    ''' </summary>
    Protected Overrides Sub LlenarDataSet(ByVal Dt As System.Data.DataTable)
        If Not IsNothing(Dt) Then
            Dt.TableName = "CompraServicioDomicilio"
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub

    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        Dim Resultado As New DataTable("CompraServicioDomicilio")
        ' DataTable.Copy keeps the name set in LlenarDataSet along with structure and rows, and
        ' _Datos receives this new table rather than the one passed in.
        Resultado = Dt.Copy
        Return Resultado
    End Function
#End Region
End Class
