' Builds a report of article cost changes for a company between two dates, keeping only changes at
' or above a variation percentage. Generar_Query picks one of two query shapes with
' Costo_x_Sucursal. When it is set, the query filters by the chosen branches and labels each row
' with its branch. When it is not set, an inner query ignores branches and an outer grouping query
' merges identical rows. LlenarDataSet then stores a copy of the result as the "Variacion" table
' in _Datos.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TRep_Inv_VariacionCostos
    Inherits TReporteBase

    Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    Protected Overrides Sub Generar_Query()
        If _Param.Costo_x_Sucursal Then
            With _Query
                ' Builds the branch label from the id converted to text and the branch name,
                ' joined by " - ".
                .Selected(New TConcat(New TConvertToString(New TField("B", "Suc_Id")), New TField("S", "Suc_Nombre"), "Sucursal", " - "))
                .Selected(New TField("B", "Articulo_Id"))
                .Selected(New TField("A", "Articulo_Nombre"))
                .Selected(New TField("B", "Bit_Fecha", "Fecha"))
                .Selected(New TField("B", "Bit_Costo_Actual", "Costo_Anterior"))
                .Selected(New TField("B", "Bit_Nuevo_Costo", "Nuevo_Costo"))
                ' The variation amount is new cost minus previous cost, so 12.50 after 10.00 gives
                ' 2.50, and a price drop gives a negative value.
                .Selected(New TExpOperation(New TField("B", "Bit_Nuevo_Costo"), OperacionExp.Resta, New TField("B", "Bit_Costo_Actual"), "Monto_Variacion"))
                .Selected(New TField("B", "Bit_Porc_Variacion", "Porc_Variacion"))
                .From(New TFrom("Inv_Bitacora_Ent_Cambio_Costo", "B", True))
                .From(New TFrom("Articulo_Info", "A", True))
                .From(New TFrom("Sucursal", "S", True))
                .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
                ' Only this per-branch shape limits rows to the selected branches; the other shape
                ' reads every branch of the company.
                .Where(New TField("B", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
                .Where(New TField("B", "Bit_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
                ' Because the comparison is strictly less than the day after Fecha_Fin, a
                ' time-free end date keeps every entry made during that final day.
                .Where(New TField("B", "Bit_Fecha"), OperadoresFiltros.Menor, New TValue(_Param.Fecha_Fin.AddDays(1)))
                ' A threshold of 5 keeps a stored variation of 7.2 and drops 4.9.
                .Where(New TField("B", "Bit_Porc_Variacion"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Porcentaje_Variacion))
                ' These four conditions join the log to the article and branch tables on company
                ' and id.
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))
                .Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                .Where(New TField("S", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
                .OrdenBy(New TField("B", "Bit_Fecha"), TipoOrden.Ascendente)
            End With
        Else
            ' Inner query on the same connection as the report transaction, wrapped below as
            ' derived table X.
            Dim _Qy1 As New TQuery(_Transaccion.Conexion)
            With _Qy1
                ' A constant Sucursal column keeps the column names equal to the per-branch shape.
                .Selected(New TValue("", "Sucursal"))
                .Selected(New TField("B", "Articulo_Id"))
                .Selected(New TField("A", "Articulo_Nombre"))
                ' The date becomes year-month-day text, so entries on the same day compare equal
                ' when grouped. Text in that form still sorts in date order.
                .Selected(New TDateTOString(New TField("B", "Bit_Fecha"), FormatoFechas.YYYYMMdd, "Fecha"))
                .Selected(New TField("B", "Bit_Costo_Actual", "Costo_Anterior"))
                .Selected(New TField("B", "Bit_Nuevo_Costo", "Nuevo_Costo"))
                .Selected(New TExpOperation(New TField("B", "Bit_Nuevo_Costo"), OperacionExp.Resta, New TField("B", "Bit_Costo_Actual"), "Monto_Variacion"))
                .Selected(New TField("B", "Bit_Porc_Variacion", "Porc_Variacion"))
                .From(New TFrom("Inv_Bitacora_Ent_Cambio_Costo", "B", True))
                .From(New TFrom("Articulo_Info", "A", True))
                .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
                .Where(New TField("B", "Bit_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
                .Where(New TField("B", "Bit_Fecha"), OperadoresFiltros.Menor, New TValue(_Param.Fecha_Fin.AddDays(1)))
                .Where(New TField("B", "Bit_Porc_Variacion"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Porcentaje_Variacion))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))
            End With

            ' Grouping on every column leaves one row per distinct combination. The same article
            ' with the same costs on the same day, logged in several branches, appears once.
            With _Query
                .Selected(New TField("X", "Sucursal"))
                .Selected(New TField("X", "Articulo_Id"))
                .Selected(New TField("X", "Articulo_Nombre"))
                .Selected(New TField("X", "Fecha"))
                .Selected(New TField("X", "Costo_Anterior"))
                .Selected(New TField("X", "Nuevo_Costo"))
                .Selected(New TField("X", "Monto_Variacion"))
                .Selected(New TField("X", "Porc_Variacion"))
                .From(New TFrom(_Qy1, "X"))
                .GroupBy("X", "Sucursal")
                .GroupBy("X", "Articulo_Id")
                .GroupBy("X", "Articulo_Nombre")
                .GroupBy("X", "Fecha")
                .GroupBy("X", "Costo_Anterior")
                .GroupBy("X", "Nuevo_Costo")
                .GroupBy("X", "Monto_Variacion")
                .GroupBy("X", "Porc_Variacion")
                .OrdenBy(New TField("X", "Fecha"), TipoOrden.Ascendente)
            End With
        End If
    End Sub

    Protected Overrides Sub LlenarDataSet(ByVal Dt As System.Data.DataTable)
        If IsNothing(Dt) Then Exit Sub

        ' The name set here carries into the copy that is added below.
        Dt.TableName = "Variacion"

        _Datos.Tables.Add(GenerarEncabezado(Dt))

    End Sub

    ''' <summary>
    ''' Returns Dt.Copy(), a separate table with Dt's columns, rows and name, so _Datos holds the
    ''' copy rather than Dt itself.
    ''' </summary>
    Private Function GenerarEncabezado(ByVal Dt As System.Data.DataTable) As DataTable
        Dim _Dt As New System.Data.DataTable("Variacion")

        _Dt = Dt.Copy()
        Return _Dt

    End Function

End Class
