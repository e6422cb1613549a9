' Builds the suggested-articles report. Generar_Query fills the inherited _Query with a join of
' the branch, purchasing center, suggestion header and detail, article and provider tables. The
' rows are filtered by company and creation-date range, and optionally by a set of articles. Two
' CASE columns turn the stored state and type codes into readable labels. LlenarDataSet then names
' the resulting DataTable ArticuloSugerido and adds a copy of it to the inherited _Datos.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Public Class TRepCom_ArticulosSugeridos
     Inherits TReporteBase

#Region "Query"
    Protected Overloads Overrides Sub Generar_Query()
        'Columnas que se quiere filtrar
        Dim Ca As TCase = New TCase(New TField("E", "Sugerido_Estado"), Nothing, "Sugerido_Estado")

        With Ca
            ' Each AddWhen pairs a stored code with its label, so a row whose Sugerido_Estado is
            ' CA shows CALCULADO under the column name Sugerido_Estado.
            .AddWhen(New TValue("GE"), New TValue("GENERADO"))
            .AddWhen(New TValue("CA"), New TValue("CALCULADO"))
            .AddWhen(New TValue("EN"), New TValue("ENVIADO"))
            .AddWhen(New TValue("AP"), New TValue("APLICADO"))
            .AddWhen(New TValue("AN"), New TValue("ANULADO"))

        End With

        Dim CaTipo As TCase = New TCase(New TField("E", "Sugerido_Tipo"), Nothing, "Sugerido_Tipo")

        With CaTipo
            ' The type codes are compared as the text values 1, 2 and 3, so type 2 is shown as
            ' Proveedor Local.
            .AddWhen(New TValue("1"), New TValue("CEDI"))
            .AddWhen(New TValue("2"), New TValue("Proveedor Local"))
            .AddWhen(New TValue("3"), New TValue("Proveedor Exterior"))

        End With

        With _Query

            ' Distinct travels in the alias text of the first selected column, so it stays tied to
            ' whichever column is selected first.
            .Selected(New TField("Distinct S", "Suc_Id", "Suc_Id"))
            .Selected(New TField("S", "Suc_Nombre", "Suc_Nombre"))
            .Selected(New TField("E", "Sugerido_Id", "Sugerido_Id"))
            .Selected(New TField("E", "Sugerido_Fecha_Crea", "Sugerido_Fecha"))
            .Selected(Ca)
            .Selected(CaTipo)
            .Selected(New TField("CC", "CC_ID", "CC_ID"))
            .Selected(New TField("CC", "CC_Nombre", "CC_Nombre"))

            ' The value shown as Articulo_Id is the article's main code from Articulo_Info, not
            ' D.Articulo_Id, which is the column the article filter and join use.
            .Selected(New TField("A", "Articulo_Codigo_Principal", "Articulo_Id"))
            .Selected(New TField("A", "Articulo_Nombre", "Articulo_Nombre"))

            .Selected(New TField("D", "Proveedor_ID", "Proveedor_ID"))
            .Selected(New TField("P", "Prov_Nombre", "Proveedor_Nombre"))
            .Selected(New TField("D", "Cantidad", "Cantidad"))

            .Selected(New TField("D", "Sugerido", "Sugerido"))
            .Selected(New TField("D", "Costo", "Costo"))
            .Selected(New TField("D", "Descuento", "Descuento"))
            .Selected(New TField("D", "ProntoPago", "ProntoPago"))

            .From(New TFrom("Sucursal", "S", True))
            .From(New TFrom("CentroCompras_Encabezado", "CC", True))
            .From(New TFrom("Sugerido_Encabezado", "E", True))
            .From(New TFrom("Sugerido_Detalle", "D", True))
            .From(New TFrom("Articulo_Info", "A", True))
            .From(New TFrom("Proveedor", "P", True))


            'filtros
            .Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))

            ' The creation date is turned into YYYYMMDD text and compared with both parameters
            ' inclusively, so the time of day is ignored and rows from the end day still pass.
            .Where(New TDateTOString(New TField("E", "Sugerido_Fecha_Crea"), FormatoFechas.YYYYMMDD), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("E", "Sugerido_Fecha_Crea"), FormatoFechas.YYYYMMDD), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))
            If _Param.TodosArticulos = False Then
                .Where(New TField("D", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(_Param.Articulos))
            End If

            ' The remaining conditions are the joins, and each one matches Emp_Id as well as its
            ' key, so rows from different companies never combine.
            .Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("CC", "Emp_Id"))

            .Where(New TField("E", "Centro_Compras"), OperadoresFiltros.Igual, New TField("CC", "CC_Id"))

            .Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))

            .Where(New TField("D", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))

            .Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))

            .Where(New TField("D", "Sugerido_Id"), OperadoresFiltros.Igual, New TField("E", "Sugerido_Id"))

            .Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("P", "Emp_Id"))

            .Where(New TField("D", "Proveedor_ID"), OperadoresFiltros.Igual, New TField("P", "Prov_Id"))

            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))

            .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("D", "Articulo_Id"))

            ' Rows are sorted by purchasing center name and then by suggestion number.
            .OrdenBy("CC", "CC_Nombre", TipoOrden.Ascendente)
            .OrdenBy("E", "Sugerido_Id", TipoOrden.Ascendente)

        End With
    End Sub

#End Region

#Region "DATASET y Hoja"

#Region "Arma el DS"
    ''' <summary>
    ''' llena el DS con las tablas
    ''' </summary>
    Protected Overloads Overrides Sub LlenarDataSet(ByVal Dt As DataTable)
        If Not IsNothing(Dt) Then

            ' Copy keeps this name, so the added table is called ArticuloSugerido; when Dt is
            ' Nothing, no table is added.
            Dt.TableName = "ArticuloSugerido"
            _Datos.Tables.Add(GenerarEncabezado(Dt))

        End If
    End Sub

    ''' <summary>
    ''' Arma la tabla
    ''' </summary>
    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        Dim dtb As New DataTable("ArticuloSugerido")
        dtb = Dt.Copy
        Return dtb
    End Function
#End Region


#End Region

    Public Sub New(pParamRep As TParamRep)
        ' Passes the report parameters and the dataset name DsReportes to TReporteBase.
        MyBase.New(pParamRep, "DsReportes")
    End Sub

End Class
