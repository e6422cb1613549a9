' Builds a SQL query over the committed-stock history table, joined to branch, warehouse and
' article info. It is limited to one company, the chosen branches and warehouses, a date range
' and, optionally, a list of articles. Generar_Query fills the inherited _Query, and unlike the
' stored-procedure reports it does not reset _Query or _Union. LlenarDataSet names the returned
' table MovComprometidos, copies it and adds a Titulo column before putting it in the report
' dataset.
Imports WELVAVEX.AccesoDatos

Public Class TRepInv_MovComprometidos
    Inherits TReporteBase

#Region "CONSTRUCTOR"

    Sub New(ByVal pParamRep As AccesoTablas.TParamRep)
        MyBase.New(pParamRep, "DsReportes")
        ' A fresh TUnion bound to this report's transaction connection is set once for each report
        ' object.
        Me._Union = New TUnion(Me.Transaccion.Conexion)
    End Sub

#End Region

#Region "METODOS"

    Protected Overrides Sub Generar_Query()

        With Me._Query
            .Selected(New TField("C", "Suc_Id"))
            .Selected(New TField("S", "Suc_Nombre"))
            .Selected(New TField("C", "Bodega_Id"))
            .Selected(New TField("B", "Bodega_Nombre"))
            .Selected(New TField("C", "Articulo_Id"))
            .Selected(New TField("A", "Articulo_Nombre"))
            .Selected(New TField("C", "Documento_Tipo"))
            .Selected(New TField("C", "Documento_Id"))
            .Selected(New TField("C", "Cola_Inicial"))
            .Selected(New TField("C", "Cola_Cantidad"))
            .Selected(New TField("C", "Cola_Final"))
            .Selected(New TField("C", "Cola_Fecha"))

            ' The tables listed in From are joined through the equality conditions below, so a
            ' history row with no matching branch, warehouse or article is left out.
            .From(New TFrom("Inv_Cola_Comprometido_Histo", "C", True))
            .From(New TFrom("Sucursal", "S", True))
            .From(New TFrom("Bodega", "B", True))
            .From(New TFrom("Articulo_Info", "A", True))

            .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Param.Empresa))

            .Where(New TField("C", "Suc_Id"), OperadoresFiltros.En,
                   New TConjunto(Me._Param.Sucursales))

            .Where(New TField("C", "Bodega_Id"), OperadoresFiltros.En,
                   New TConjunto(Me._Param.Bodegas))

            ' Cola_Fecha is turned into yyyyMMdd text before the comparison. This drops the time
            ' of day, so a row late on Fecha_Fin still passes the MenorOIgual bound, and text in
            ' that format sorts in the same order as the dates.
            .Where(New TDateTOString(New TField("C", "Cola_Fecha"), FormatoFechas.yyyyMMdd),
                   OperadoresFiltros.MayorOIgual, New TValue(Me._Param.Fecha_Inicio))

            .Where(New TDateTOString(New TField("C", "Cola_Fecha"), FormatoFechas.yyyyMMdd),
                   OperadoresFiltros.MenorOIgual, New TValue(Me._Param.Fecha_Fin))

            ' An empty Articulos string adds no filter, so every article in the chosen warehouses
            ' is listed.
            If Me._Param.Articulos <> "" Then
                .Where(New TField("C", "Articulo_Id"), OperadoresFiltros.En,
                   New TConjunto(Me._Param.Articulos))
            End If

            .Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            .Where(New TField("S", "Suc_Id"), OperadoresFiltros.Igual, New TField("C", "Suc_Id"))

            ' The warehouse join matches company, branch and warehouse id together, not the
            ' warehouse id alone.
            .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            .Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("C", "Suc_Id"))
            .Where(New TField("B", "Bodega_Id"), OperadoresFiltros.Igual, New TField("C", "Bodega_Id"))

            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("C", "Articulo_Id"))

            .OrdenBy("C", "Cola_Fecha", TipoOrden.Ascendente)
            .OrdenBy("S", "Suc_Nombre", TipoOrden.Ascendente)
            .OrdenBy("B", "Bodega_Nombre", TipoOrden.Ascendente)
            .OrdenBy("A", "Articulo_Id", TipoOrden.Ascendente)
        End With

    End Sub

    Protected Overrides Sub LlenarDataSet(ByVal Dt As System.Data.DataTable)

        If IsNothing(Dt) = False Then

            Dt.TableName = "MovComprometidos"
            Me._Datos.Tables.Add(Me.GenerarEncabezado(Dt))

        End If

    End Sub

    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        Dim TMP As New DataTable("MovComprometidos")

        TMP = Dt.Copy

        ' Titulo is added to the copy, not to Dt, as a string column that starts null in every
        ' row.
        TMP.Columns.Add("Titulo")

        Return TMP
    End Function

#End Region

End Class
