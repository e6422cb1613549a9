' Builds the demand-history report. It joins each demand record to its branch and article, and
' keeps one company, a set of branches and an inclusive date range. The resulting table is copied
' into the report's dataset under the name Demanda.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos

Public Class TRepCom_Demanda
    Inherits TReporteBase

    Public Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub



    Protected Overrides Sub Generar_Query()

        With _Query
            'Seleccionando los Campos del Reporte de Demanda
            .Selected(New TField("B", "Emp_Id", "Emp_Id"))
            .Selected(New TField("B", "Suc_Id", "Suc_Id"))
            .Selected(New TField("C", "Articulo_Id", "Articulo_Id"))
            .Selected(New TField("C", "Articulo_Nombre", "Articulo_Nombre"))
            .Selected(New TField("A", "Demanda_Fecha", "Demanda_Fecha"))
            .Selected(New TField("A", "Demanda_Cantidad", "Demanda_Cantidad"))

            .From(New TFrom("INV_Demanda_Histo", "A", True))
            .From(New TFrom("Sucursal", "B", True))
            .From(New TFrom("Articulo", "C", True))

            ' Each demand row is matched to its branch by company and branch id, and to its
            ' article by company and article id.
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_id"))
            .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("C", "Articulo_Id"))

            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("B", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            ' Both date bounds are inclusive, so rows dated exactly Fecha_Inicio or Fecha_Fin are
            ' kept.
            .Where(New TField("A", "Demanda_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TField("A", "Demanda_Fecha"), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))

        End With

    End Sub

    Protected Overrides Sub LlenarDataSet(ByVal Dt As System.Data.DataTable)
        ' A null result adds no table, so the dataset then has no Demanda table.
        If (Not IsNothing(Dt)) Then
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub

    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        Dim Dt_Enc As New DataTable

        Dt.TableName = "Demanda"
        ' Copy takes both schema and rows. The copy is added instead of Dt because a DataTable
        ' cannot belong to two DataSets at once.
        Dt_Enc = Dt.Copy()
        Dt_Enc.TableName = "Demanda"

        'Retornando Informacion 
        Return Dt_Enc

    End Function

End Class
