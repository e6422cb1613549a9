' Builds the survey report from Factura_Encuesta for the selected company, branches and date
' range. It lists each branch with a survey question, an answer and a count of answers, ordered by
' branch name, question and answer. LlenarDataSet names the returned table FacturaEncuesta and
' adds that same table to _Datos.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos

Public Class TRepFact_VentasXEncuesta
    Inherits TReporteBase
    Public Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    Protected Overrides Sub Generar_Query()
        With _Query

            '======================================================================================
            ' Select
            '======================================================================================
            .Selected(New TField("S", "Suc_Id", "Suc_Id"))
            .Selected(New TField("S", "Suc_Nombre", "Suc_Nombre"))
            .Selected(New TField("E", "Detalle_Pregunta", "Detalle_Pregunta"))
            .Selected(New TField("E", "Detalle_Respuesta", "Detalle_Respuesta"))
            ' COUNT over Detalle_Respuesta skips rows whose answer is NULL, so unanswered
            ' questions add nothing to Cantidad.
            .Selected(New TCount(New TField("E", "Detalle_Respuesta"), "Cantidad"))

            ''==============================
            '' From
            ''==============================
            .From(New TFrom("Sucursal", "S", True))
            .From(New TFrom("Factura_Encuesta", "E", True))

            '==============================
            ' Where
            '==============================
            .Where(New TField("S", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("S", "Suc_id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TField("E", "Emp_id"), OperadoresFiltros.Igual, New TField("S", "Emp_ID"))
            ' Only survey rows whose document type is above zero are counted.
            .Where(New TField("E", "TipoDoc_id"), OperadoresFiltros.Mayor, New TValue(0))
            .Where(New TField("E", "Suc_ID"), OperadoresFiltros.Igual, New TField("S", "Suc_ID"))
            ' The answer date is compared as yyyyMMdd text with the start and end parameters, and
            ' both bounds are inclusive.
            .Where(New TDateTOString(New TField("E", "Detalle_Fecha"), FormatoFechas.yyyyMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("E", "Detalle_Fecha"), FormatoFechas.yyyyMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))

            ''==============================
            '' Order BY
            ''==============================
            .OrdenBy("S", "Suc_Nombre", TipoOrden.Ascendente)
            .OrdenBy("E", "Detalle_Pregunta", TipoOrden.Ascendente)
            .OrdenBy("E", "Detalle_Respuesta", TipoOrden.Ascendente)
        End With
    End Sub

    Protected Overrides Sub LlenarDataSet(Dt As System.Data.DataTable)
        If Not IsNothing(Dt) Then
            ' Dt itself is renamed and added without a copy, so the caller's table becomes the one
            ' held by _Datos.
            Dt.TableName = "FacturaEncuesta"
            _Datos.Tables.Add(Dt)
        End If

    End Sub
End Class
