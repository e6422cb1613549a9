' Joins clients, the price lists assigned to them, each list's header and detail lines and the
' articles, filtered by company, an inclusive client id range, chosen lists, a date window and
' optionally chosen articles. Generar_Query only fills the inherited _Query, and LlenarDataSet
' takes a DataTable and, when it is not Nothing, names it and adds a copy to the inherited _Datos.
' Rows are ordered by list id, then article id.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TRepFact_ArticulosListadePrecios
    Inherits WELVAVEX.Reportes.TReporteBase

    Public Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    Protected Overrides Sub Generar_Query()
        With _Query

            .Selected(New TField("PC", "Emp_id", "Emp_id"))
            .Selected(New TField("PC", "Cliente_id", "Cliente_id"))
            .Selected(New TField("C", "Cliente_Nombre", "Cliente_Nombre"))
            .Selected(New TField("PE", "ListaP_id", "Lista_id"))
            .Selected(New TField("PE", "ListaP_Nombre", "Lista_Descripcion"))
            .Selected(New TField("PE", "ListaP_Desde", "Desde"))
            .Selected(New TField("PE", "ListaP_Hasta", "Hasta"))
            .Selected(New TField("PE", "ListaP_Activa", "Estado"))

            .Selected(New TField("A", "Articulo_Id", "Articulo_Id"))
            .Selected(New TField("A", "Articulo_Nombre", "Articulo_Nombre"))
            .Selected(New TField("PD", "Detalle_Codigo_EAN", "Cod_EAN"))
            .Selected(New TField("PD", "Detalle_Desc_Alterna", "Desc_Alterna"))
            .Selected(New TField("PD", "Detalle_Precio", "Precio"))

            ' The five sources are related only by the field-to-field Where equalities below, each
            ' pairing company ids and then the key shared by two aliases.
            .From(New TFrom("Cliente", "C", True))
            .From(New TFrom("PV_Lista_Precios_Clientes", "PC", True))
            .From(New TFrom("PV_Lista_Precios_Encabezado", "PE", True))
            .From(New TFrom("PV_Lista_Precios_Detalle", "PD", True))
            .From(New TFrom("Articulo", "A", True))

            .Where(New TField("PC", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))

            .Where(New TField("PC", "Cliente_id"), OperadoresFiltros.MayorOIgual, New TConjunto(_Param.Valor_Minimo))
            .Where(New TField("PC", "Cliente_id"), OperadoresFiltros.MenorOIgual, New TConjunto(_Param.Valor_Maximo))

            .Where(New TField("PE", "ListaP_id"), OperadoresFiltros.En, New TConjunto(_Param.Lista_Precios))

            ' Both dates become year-month-day text, whose text order matches calendar order, so a
            ' list passes only if it starts on or after Fecha_Inicio and ends on or before
            ' Fecha_Fin.
            .Where(New TDateTOString(New TField("PE", "ListaP_Desde"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("PE", "ListaP_Hasta"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))

            .Where(New TField("C", "Emp_id"), OperadoresFiltros.Igual, New TField("PC", "Emp_Id"))
            .Where(New TField("C", "Cliente_Id"), OperadoresFiltros.Igual, New TField("PC", "Cliente_Id"))

            .Where(New TField("PC", "Emp_id"), OperadoresFiltros.Igual, New TField("PE", "Emp_Id"))
            .Where(New TField("PC", "ListaP_id"), OperadoresFiltros.Igual, New TField("PE", "ListaP_id"))

            .Where(New TField("PE", "Emp_id"), OperadoresFiltros.Igual, New TField("PD", "Emp_Id"))
            .Where(New TField("PE", "ListaP_id"), OperadoresFiltros.Igual, New TField("PD", "ListaP_id"))

            .Where(New TField("PD", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            .Where(New TField("PD", "Articulo_Id"), OperadoresFiltros.En, New TField("A", "Articulo_Id"))

            If (_Param.TodosArticulos = False) Then
                .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(_Param.Articulos))
            End If

            .OrdenBy("PE", "ListaP_id", TipoOrden.Ascendente)
            .OrdenBy("A", "Articulo_Id", TipoOrden.Ascendente)

        End With

    End Sub

    ''' <summary>
    ''' The name is set before copying because Copy carries Dt's name into the table that is added.
    ''' </summary>
    Protected Overrides Sub LlenarDataSet(ByVal Dt As DataTable)
        If Not IsNothing(Dt) Then
            Dt.TableName = "ArticuloporListadePrecios"
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub

    ''' <summary>
    ''' The copy holds Dt's columns and rows, and adding it fails if _Datos already has a table of
    ''' that name.
    ''' </summary>
    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        Dim _Dt As New DataTable("ArticuloporListadePrecios")
        _Dt = Dt.Copy
        Return _Dt
    End Function


End Class
