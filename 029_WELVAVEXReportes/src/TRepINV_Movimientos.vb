' Builds an inventory movements report from two row sets, production adjustments and inventory
' movements, both filtered by company, branches, warehouses and date range. The constructor
' creates `_Union`, and `Generar` must run `Generar_Query` before `_Union.Open`, because that is
' where the two queries are added to it. After opening, `LlenarDataSet` copies the rows into a
' table named Movimientos_Detalle with an extra Titulo column and adds it to `_Datos`.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos

Public Class TRepInv_Movimientos
    Inherits TReporteBase

#Region "Constructor"

    Public Sub New(pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")

        ' The union is bound to the transaction's connection, so both queries run on it.
        _Union = New TUnion(Transaccion.Conexion)
    End Sub


#End Region

#Region "Metodos"
    Public Overrides Function Generar() As Boolean
        Try
            Generar_Query()

            ' When Open fails, the error is stored in `_Msg_error` and no table is added to the
            ' dataset.
            If _Union.Open Then
                LlenarDataSet(_Union.Data)
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _Query.MSG_Error, "Generar")
                _Msg_error = _Union.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _Msg_error = ex.Message
            Return False
        End Try
    End Function

    Protected Overrides Sub Generar_Query()
        Dim Sql1 As New TQuery(_Transaccion.Conexion)
        Dim Sql2 As New TQuery(_Transaccion.Conexion)

        With Sql1
            .Selected(New TField("AP", "Emp_ID", "Emp_ID"))
            .Selected(New TField("AP", "Suc_ID", "Suc_ID"))
            .Selected(New TField("AP", "Bodega_ID", "Bodega_ID"))
            ' The fixed "Ajuste" label fills Tipo, so both queries yield the same six columns in
            ' the same order.
            .Selected(New TValue("Ajuste", "Tipo"))
            .Selected(New TField("AP", "Ajuste_Fecha ", "Fecha"))
            .Selected(New TField("AP", "Usuario_Id", "Usuario_Id"))
            .From(New TFrom("Ajuste_Produccion_Encabezado", "AP", True))
            .Where(New TField("AP", "Emp_Id"), OperadoresFiltros.IGUAL, New TValue(_Param.Empresa))
            .Where(New TField("AP", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TField("AP", "Bodega_Id"), OperadoresFiltros.En, New TConjunto(_Param.Bodegas))
            ' Dates are compared as yyyyMMdd strings, so any time of day on the start day still
            ' matches.
            .Where(New TDateTOString(New TField("AP", "Ajuste_Fecha"), FormatoFechas.YYYYMMDD), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio.ToString("yyyyMMdd")))
            ' The end bound is the end day's string plus " 23:59:59.999"; any row dated that day
            ' gives the bare eight-character string, which is a prefix of the bound and sorts
            ' below it, so the whole end day is included.
            .Where(New TDateTOString(New TField("AP", "Ajuste_Fecha"), FormatoFechas.YYYYMMDD), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin.ToString("yyyyMMdd") & " 23:59:59.999"))
        End With

        With Sql2
            ' Tipo is "Traslado" when the movement type's Tipo_Tipo_Movimiento matches the
            ' Traslado classification and "Movimiento" otherwise.
            Dim CaseTipo As New TCase(New TField("T", "Tipo_Tipo_Movimiento"), New TValue("Movimiento"), "Tipo")
            CaseTipo.AddWhen(New TValue(Tipo_Mov_Clasificacion.Traslado), New TValue("Traslado"))

            .Selected(New TField("M", "Emp_ID", "Emp_ID"))
            .Selected(New TField("M", "Suc_ID", "Suc_ID"))
            .Selected(New TField("M", "Bodega_ID", "Bodega_ID"))

            .Selected(CaseTipo)
            .Selected(New TField("M", "Mov_Fecha", "Fecha"))
            .Selected(New TField("M", "Usuario_Id", "Usuario_Id"))
            .From(New TFrom("Mov_Inventario_Encabezado", "M", True))
            .From(New TFrom("Tipo_Mov_Inventario", "T", True))
            .Where(New TField("M", "Emp_Id"), OperadoresFiltros.IGUAL, New TValue(_Param.Empresa))
            .Where(New TField("M", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TField("M", "Bodega_Id"), OperadoresFiltros.En, New TConjunto(_Param.Bodegas))
            .Where(New TDateTOString(New TField("M", "Mov_Fecha"), FormatoFechas.YYYYMMDD), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio.ToString("yyyyMMdd")))
            .Where(New TDateTOString(New TField("M", "Mov_Fecha"), FormatoFechas.YYYYMMDD), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin.ToString("yyyyMMdd") & " 23:59:59.999"))

            ' These two conditions join each movement to its type row by company and type id.
            .Where(New TField("T", "Emp_Id"), OperadoresFiltros.IGUAL, New TField("M", "Emp_Id"))
            .Where(New TField("T", "Tipo_Id"), OperadoresFiltros.IGUAL, New TField("M", "Tipo_Id"))
            ' Sorts by the output aliases, first Fecha and then Tipo.
            .OrdenBy("", "Fecha", TipoOrden.Ascendente)
            .OrdenBy("", "Tipo", TipoOrden.Ascendente)
        End With

        With _Union
            .AddSql(Sql1)
            .AddSql(Sql2)
        End With
    End Sub

    Protected Overrides Sub LlenarDataSet(Dt As DataTable)
        ' A missing table leaves `_Datos` unchanged.
        If Not IsNothing(Dt) Then
            Dt.TableName = "Movimientos_Detalle"

            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub

    Private Function GenerarEncabezado(Dt As DataTable) As DataTable
        Dim Dt_Reporte As New DataTable("Movimientos_Detalle")

        ' The copy replaces the new empty table, so its name comes from `Dt`, which was set just
        ' before.
        Dt_Reporte = Dt.Copy()

        ' The added Titulo column is a string column, and its value is DBNull in every copied row.
        Dt_Reporte.Columns.Add("Titulo")

        Return Dt_Reporte
    End Function

#End Region

End Class
