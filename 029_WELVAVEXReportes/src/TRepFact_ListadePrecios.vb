' Lists, for each selected price list, the clients assigned to it, without article detail, so each
' row is one list and client pair with the list's name, dates and state. Its filters match the
' article report: company, an inclusive client id range, chosen lists and a date window.
' LlenarDataSet adds a copy of a DataTable that is not Nothing to _Datos under the name
' ArticuloporListadePrecios.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TRepFact_ListadePrecios
    Inherits TReporteBase

    Public Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes2")
    End Sub

    Protected Overrides Sub Generar_Query()
        With _Query

            .Selected(New TField("lpe", "Emp_id", "Emp_id"))
            .Selected(New TField("lpc", "Cliente_id", "Cliente_id"))
            .Selected(New TField("C", "Cliente_Nombre", "Cliente_Nombre"))
            .Selected(New TField("lpe", "ListaP_id", "Lista_id"))
            .Selected(New TField("LPE", "ListaP_Nombre", "Lista_Descripcion"))
            .Selected(New TField("lpe", "ListaP_Desde", "Desde"))
            .Selected(New TField("lpe", "ListaP_Hasta", "Hasta"))
            .Selected(New TField("lpe", "ListaP_Activa", "Estado"))

            .From(New TFrom("Cliente", "C", True))
            .From(New TFrom("pv_lista_precios_encabezado", "lpe", True))
            .From(New TFrom("PV_Lista_Precios_Clientes", "lpc", True))

            .Where(New TField("lpe", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("lpc", "Cliente_id"), OperadoresFiltros.MayorOIgual, New TConjunto(_Param.Valor_Minimo))
            .Where(New TField("lpc", "Cliente_id"), OperadoresFiltros.MenorOIgual, New TConjunto(_Param.Valor_Maximo))

            .Where(New TField("lpe", "ListaP_id"), OperadoresFiltros.En, New TConjunto(_Param.Lista_Precios))

            ' Dates are compared as year-month-day text, so a list qualifies only when it starts
            ' on or after Fecha_Inicio and ends on or before Fecha_Fin.
            .Where(New TDateTOString(New TField("lpe", "ListaP_Desde"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("lpe", "ListaP_Hasta"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))

            ' The header links to client assignments, then assignments link to clients, each by
            ' company id plus the shared key.
            .Where(New TField("LPE", "Emp_Id"), OperadoresFiltros.Igual, New TField("LPC", "Emp_Id"))
            .Where(New TField("LPE", "ListaP_Id"), OperadoresFiltros.Igual, New TField("LPC", "ListaP_Id"))

            .Where(New TField("LPC", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            .Where(New TField("LPC", "Cliente_Id"), OperadoresFiltros.Igual, New TField("C", "Cliente_Id"))


            ' Clients are grouped under their list by sorting on list id first.
            .OrdenBy("lpe", "ListaP_id", TipoOrden.Ascendente)
            .OrdenBy("lpc", "Cliente_id", TipoOrden.Ascendente)

        End With

    End Sub

    Protected Overrides Sub LlenarDataSet(ByVal Dt As DataTable)
        If Not IsNothing(Dt) Then
            ' Set before copying because Copy carries this name into the added table.
            Dt.TableName = "ArticuloporListadePrecios"
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub

    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        Dim _Dt As New DataTable("ArticuloporListadePrecios")
        _Dt = Dt.Copy
        Return _Dt
    End Function


End Class
