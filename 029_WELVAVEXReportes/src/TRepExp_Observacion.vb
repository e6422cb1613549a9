' Defines the Observacion report, which relates claim headers, claim details and claim types for
' one order of a given company and call center. Generar_Query sets the inherited _Query, and
' LlenarDataSet stores a copy of the result table in _Datos under the name Observacion.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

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

            ' Claim header, detail and type tables are related only through the equality
            ' conditions below: details on company, claim id and call center, and types on company
            ' and type id.
            .From(New TFrom("Exp_Reclamo_Encabezado", "A", True))
            .From(New TFrom("Exp_Reclamo_Detalle", "B", True))
            .From(New TFrom("Exp_Tipo_Reclamo", "C", True))

            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            .Where(New TField("A", "Reclamo_Id"), OperadoresFiltros.Igual, New TField("B", "Reclamo_Id"))
            .Where(New TField("A", "CC_Id"), OperadoresFiltros.Igual, New TField("B", "CC_Id"))
            .Where(New TField("A", "Orden_Id"), OperadoresFiltros.Igual, New TField("A", "Orden_Id"))

            .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            .Where(New TField("B", "Tipo_Id"), OperadoresFiltros.Igual, New TField("C", "Tipo_Id"))

            ' The parameter filters narrow the rows to a single company, call center and order
            ' number.
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("A", "CC_Id"), OperadoresFiltros.Igual, New TValue(_Param.CallCenter))
            .Where(New TField("A", "Orden_Id"), OperadoresFiltros.Igual, New TValue(_Param.Orden))

        End With
    End Sub
#End Region

#Region "DataSet"
    Protected Overrides Sub LlenarDataSet(ByVal Dt As System.Data.DataTable)
        If Not IsNothing(Dt) Then
            Dt.TableName = "Observacion"
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub

    ''' <summary>
    ''' The returned copy keeps the name Observacion set by LlenarDataSet, since DataTable.Copy
    ''' carries the table name.
    ''' </summary>
    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        Dim Resultado As New DataTable("Observacion")
        Resultado = Dt.Copy
        Return Resultado
    End Function
#End Region
End Class
