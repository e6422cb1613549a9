' Builds the report of orders generated from suggestions. Generar_Query joins the branch,
' purchasing center, suggestion header and order detail tables, filtered by company, a
' suggestion-number range and the states AP and EN. CASE columns label the header state and the
' detail's document type. LlenarDataSet names the result OrdenSugeridosGenerados and adds a copy
' to the inherited _Datos.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Public Class TRepCom_OrdenesGeneradas
    Inherits TReporteBase

#Region "Query"
    Protected Overloads Overrides Sub Generar_Query()
        'Columnas que se quiere filtrar
        Dim Ca As TCase = New TCase(New TField("E", "Sugerido_Estado"), Nothing, "Sugerido_Estado")

        With Ca
            .AddWhen(New TValue("GU"), New TValue("GENERADO"))
            .AddWhen(New TValue("CA"), New TValue("CALCULADO"))
            .AddWhen(New TValue("EN"), New TValue("ENVIADO"))
            .AddWhen(New TValue("AP"), New TValue("APLICADO"))
            .AddWhen(New TValue("AN"), New TValue("ANULADO"))

        End With

        ' The type label comes from each detail row's Tipo_Doc rather than from the header, and
        ' the raw Tipo_Doc is selected as well.
        Dim CaTipo As TCase = New TCase(New TField("SP", "Tipo_Doc"), Nothing, "Sugerido_Tipo")

        With CaTipo
            .AddWhen(New TValue("PED"), New TValue("Pedido (CEDI)"))
            .AddWhen(New TValue("LOC"), New TValue("Proveedor Local"))
            .AddWhen(New TValue("EXT"), New TValue("Proveedor Exterior"))

        End With

        With _Query

            .Selected(New TField("S", "Suc_Id", "Suc_Id"))
            .Selected(New TField("S", "Suc_Nombre", "Suc_Nombre"))
            .Selected(New TField("E", "Sugerido_Id", "Sugerido_Id"))
            .Selected(New TField("E", "Sugerido_Fecha_Crea", "Sugerido_Fecha"))
            .Selected(Ca)
            .Selected(CaTipo)

            .Selected(New TField("CC", "CC_ID", "CC_ID"))
            .Selected(New TField("CC", "CC_Nombre", "CC_Nombre"))

            .Selected(New TField("SP", "Documento_ID", "Documento_ID"))
            .Selected(New TField("SP", "Tipo_Doc", "Tipo_Doc"))

            .From(New TFrom("Sucursal", "S", True))
            .From(New TFrom("CentroCompras_Encabezado", "CC", True))
            .From(New TFrom("Sugerido_Encabezado", "E", True))
            .From(New TFrom("Sugerido_Pedido_Orden_Detalle", "SP", True))

            'filtros
            .Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))

            ' Both bounds are inclusive: with Valor_Minimo 100 and Valor_Maximo 120, suggestions
            ' 100 through 120 are listed.
            .Where(New TField("E", "Sugerido_Id"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Valor_Minimo))
            .Where(New TField("E", "Sugerido_Id"), OperadoresFiltros.MenorOIgual, New TValue(_Param.Valor_Maximo))

            ' This overwrites whatever the caller put in _Param.Estado, so only AP (APLICADO) and
            ' EN (ENVIADO) suggestions are listed; the value is written as a ready-quoted list for
            ' the IN set.
            _Param.Estado = "'AP','EN'"
            .Where(New TField("E", "Sugerido_Estado"), OperadoresFiltros.En, New TConjunto(_Param.Estado))


            ' The joins match Emp_Id as well as each key, keeping every row within one company.
            .Where(New TField("SP", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))

            .Where(New TField("SP", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))

            .Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("CC", "Emp_Id"))

            .Where(New TField("E", "Centro_Compras"), OperadoresFiltros.Igual, New TField("CC", "CC_Id"))
            .Where(New TField("SP", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))

            .Where(New TField("SP", "Sugerido_Id"), OperadoresFiltros.Igual, New TField("E", "Sugerido_Id"))


            .OrdenBy("CC", "CC_Nombre", TipoOrden.Ascendente)
            ' Ordering by SP.Sugerido_Id gives the same order as E.Sugerido_Id, because the two
            ' are joined as equal.
            .OrdenBy("SP", "Sugerido_Id", TipoOrden.Ascendente)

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

            ' Copy keeps this name, so the table added to _Datos is OrdenSugeridosGenerados; when
            ' Dt is Nothing, nothing is added.
            Dt.TableName = "OrdenSugeridosGenerados"
            _Datos.Tables.Add(GenerarEncabezado(Dt))

        End If
    End Sub

    ''' <summary>
    ''' Arma la tabla
    ''' </summary>
    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        Dim dtb As New DataTable("OrdenSugeridosGenerados")
        dtb = Dt.Copy
        Return dtb
    End Function
#End Region


#End Region

    Public Sub New(pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

End Class
