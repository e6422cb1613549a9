Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

''' <summary>
''' Complaint notes for a single order, taken from the complaint header, detail and type tables,
''' with the order's location and call center.
''' </summary>
Public Class TRepExp_Observacion
    Inherits TReporteBase
#Region "Constructor"
    Public Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub
#End Region

#Region "Query"
    Protected Overrides Sub Generar_Query()
        With _Query
            .Selected(New TField("E", "Ubicacion_Id"))
            .Selected(New TField("U", "Ubicacion_Nombre"))
            .Selected(New TField("T", "CC_Id"))
            .Selected(New TField("T", "CC_Nombre"))

            .From(New TFrom("Exp_Reclamo_Encabezado", "A", True))
            .From(New TFrom("Exp_Reclamo_Detalle", "B", True))
            .From(New TFrom("Exp_Tipo_Reclamo", "C", True))
            ' The order (E), its location (U) and its call center (T) give the selected columns.
            .From(New TFrom("Exp_Orden_Encabezado", "E", True))
            .From(New TFrom("Exp_Ubicacion", "U", True))
            .From(New TFrom("Exp_CallCenter", "T", True))

            ' Header and detail are matched on company, complaint and call center; the header's
            ' order on company, call center and order.
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            .Where(New TField("A", "Reclamo_Id"), OperadoresFiltros.Igual, New TField("B", "Reclamo_Id"))
            .Where(New TField("A", "CC_Id"), OperadoresFiltros.Igual, New TField("B", "CC_Id"))
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            .Where(New TField("A", "CC_Id"), OperadoresFiltros.Igual, New TField("E", "CC_Id"))
            .Where(New TField("A", "Orden_Id"), OperadoresFiltros.Igual, New TField("E", "Orden_Id"))

            .Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("U", "Emp_Id"))
            .Where(New TField("E", "CC_Id"), OperadoresFiltros.Igual, New TField("U", "CC_Id"))
            .Where(New TField("E", "Ubicacion_Id"), OperadoresFiltros.Igual, New TField("U", "Ubicacion_Id"))

            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("T", "Emp_Id"))
            .Where(New TField("A", "CC_Id"), OperadoresFiltros.Igual, New TField("T", "CC_Id"))

            ' Complaint type is matched per company as well as by type id.
            .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            .Where(New TField("B", "Tipo_Id"), OperadoresFiltros.Igual, New TField("C", "Tipo_Id"))

            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("A", "CC_Id"), OperadoresFiltros.Igual, New TValue(_Param.CallCenter))
            ' Restricts the result to the one order given in the parameters.
            .Where(New TField("A", "Orden_Id"), OperadoresFiltros.Igual, New TValue(_Param.Orden))

        End With
    End Sub
#End Region

#Region "DataSet"
    Protected Overrides Sub LlenarDataSet(ByVal Dt As System.Data.DataTable)
        If Not IsNothing(Dt) Then
            ' This name is the table the report reads; Copy carries it over.
            Dt.TableName = "Observacion"
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub

    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        Dim Resultado As New DataTable("Observacion")
        Resultado = Dt.Copy
        Return Resultado
    End Function
#End Region
End Class
