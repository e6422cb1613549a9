' Lists a company's clients with their type, contact and credit columns, limited to an inclusive
' client id range and the chosen client types. Generar_Query fills the inherited _Query, and
' LlenarDataSet adds a copy of a DataTable that is not Nothing, named Cliente, to _Datos. Rows are
' sorted by type name, then client name.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TRepFact_ListaClientes
    Inherits WELVAVEX.Reportes.TReporteBase

    Public Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    Protected Overrides Sub Generar_Query()
        With _Query

            .Selected(New TField("E", "Emp_id", "Empresa_ID"))
            .Selected(New TField("E", "Emp_Nombre", "Empresa_Nombre"))

            .Selected(New TField("C", "Tipo_id", "Tipo_id"))
            .Selected(New TField("T", "Tipo_Nombre", "Tipo_Nombre"))

            .Selected(New TField("C", "Cliente_Id", "ID"))
            .Selected(New TField("C", "Cliente_Nombre", "Nombre"))
            .Selected(New TField("C", "Cliente_Identificacion", "Cedula"))
            .Selected(New TField("C", "Cliente_Telefono", "Telefono"))
            .Selected(New TField("C", "Cliente_Credito_Limite", "Cliente_Credito_Limite"))
            .Selected(New TField("C", "Cliente_Credito_Saldo", "Cliente_Credito_Saldo"))
            .Selected(New TField("C", "Cliente_Celular", "Celular"))
            .Selected(New TField("C", "Cliente_Direccion", "Direccion"))
            .Selected(New TField("C", "Cliente_Email", "Email"))

            ' Adds a constant column Titulo that carries the report name, with the same value on
            ' every row.
            .Selected(New TValue(_Param.Reporte_Nombre, "Titulo"))

            .From(New TFrom("Empresa", "E", True))
            .From(New TFrom("Tipo_Cliente", "T", True))
            .From(New TFrom("Cliente", "C", True))

            .Where(New TField("E", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("C", "Cliente_ID"), OperadoresFiltros.MayorOIgual, New TConjunto(_Param.Valor_Minimo))
            .Where(New TField("C", "Cliente_ID"), OperadoresFiltros.MenorOIgual, New TConjunto(_Param.Valor_Maximo))

            .Where(New TField("C", "Tipo_id"), OperadoresFiltros.En, New TConjunto(_Param.TiposDeCliente))

            .Where(New TField("C", "Tipo_id"), OperadoresFiltros.En, New TConjunto(_Param.TiposDeCliente))

            ' Type rows are tied to the company, and clients to both company and type, so a client
            ' shows only with its own type's name.
            .Where(New TField("T", "Emp_id"), OperadoresFiltros.Igual, New TField("E", "Emp_id"))
            .Where(New TField("C", "Emp_id"), OperadoresFiltros.Igual, New TField("T", "Emp_id"))
            .Where(New TField("C", "Tipo_id"), OperadoresFiltros.Igual, New TField("T", "Tipo_id"))

            .OrdenBy(New TField("T", "Tipo_Nombre"), TipoOrden.Ascendente)
            .OrdenBy(New TField("C", "Cliente_Nombre"), TipoOrden.Ascendente)

        End With
    End Sub

    ''' <summary>
    ''' A Nothing table leaves _Datos unchanged.
    ''' </summary>
    Protected Overrides Sub LlenarDataSet(ByVal Dt As DataTable)
        If Not IsNothing(Dt) Then
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub

    ''' <summary>
    ''' Renames the caller's Dt to Cliente before copying, since Copy keeps the source name. The
    ''' returned copy holds Dt's columns and rows, and adding it fails if _Datos already has a
    ''' Cliente table.
    ''' </summary>
    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        Dim _Dt As New DataTable("Cliente")
        Dt.TableName = "Cliente"
        _Dt = Dt.Copy
        Return _Dt
    End Function


End Class
