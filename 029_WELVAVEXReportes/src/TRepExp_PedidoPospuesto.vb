' Lists individual orders from Exp_Orden_Encabezado_Par, giving id, registration start and total,
' for one company and call center. The status is taken from the parameters, and registration start
' must fall within an inclusive date range. The query has no sums or sort order, and LlenarDataSet
' stores a copy of the result in _Datos as PedidoPospuesto.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TRepExp_PedidoPospuesto
    Inherits TReporteBase
#Region "Constructor"
    Public Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub
#End Region

#Region "Query"
    Protected Overrides Sub Generar_Query()
        With _Query

            .Selected(New TField("A", "Orden_Id"))
            .Selected(New TField("A", "Orden_Inicio_Registro"))
            .Selected(New TField("A", "Orden_Total"))

            .From(New TFrom("Exp_Orden_Encabezado_Par", "A", True))

            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("A", "CC_Id"), OperadoresFiltros.Igual, New TValue(_Param.CallCenter))
            ' Unlike the other reports, which fix the status to 'T', this one uses the Estado
            ' parameter, so the caller chooses which status is listed.
            .Where(New TField("A", "Estatus_Id"), OperadoresFiltros.Igual, New TValue(_Param.Estado))
            .Where(New TField("A", "Orden_Inicio_Registro"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TField("A", "Orden_Inicio_Registro"), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))
        End With
    End Sub
#End Region

#Region "DataSet"
    ''' <summary>
    ''' A Nothing table adds nothing; otherwise the copy keeps the name PedidoPospuesto.
    ''' </summary>
    Protected Overrides Sub LlenarDataSet(ByVal Dt As System.Data.DataTable)
        If Not IsNothing(Dt) Then
            Dt.TableName = "PedidoPospuesto"
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub

    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        Dim Resultado As New DataTable("PedidoPospuesto")
        Resultado = Dt.Copy
        Return Resultado
    End Function
#End Region
End Class
