' Lists one company's price policies updated within a date range, with their start and end dates,
' formula type and the user recorded on the policy. The result is added to the report dataset as
' Politica_Modifica.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos

Public Class TRepPre_PoliticaModifica
    Inherits TReporteBase
    Public Sub New(pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub
    Protected Overrides Sub Generar_Query()
        With _Query
            .Selected(New TField("A", "Politica_Id"))
            .Selected(New TField("A", "Politica_Nombre"))
            .Selected(New TField("A", "Politica_Fecha_Inicio"))
            .Selected(New TField("A", "Politica_Fecha_Final"))
            .Selected(New TField("C", "Precio_Tipo_Formula_Nombre"))
            .Selected(New TField("A", "Politica_Fec_Actualizacion"))
            .Selected(New TField("B", "Usuario_Nombre"))

            .From(New TFrom("Precio_Politica", "A", True))
            .From(New TFrom("Seg_Usuario", "B", True))
            .From(New TFrom("Precio_Tipo_Formula", "C", True))

            ' Users are matched on the id in Politica_Usuario alone; a policy whose user id finds
            ' no row in Seg_Usuario is left out.
            .Where(New TField("A", "Politica_Usuario"), OperadoresFiltros.Igual, New TField("B", "Usuario_Id"))
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            .Where(New TField("A", "Precio_Tipo_Formula_Id"), OperadoresFiltros.Igual, New TField("C", "Precio_Tipo_Formula_Id"))

            .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            ' The update stamp is turned into yyyyMMdd text and compared as text, so both ends are
            ' inclusive whole days and any time on the last day still matches. Fecha_Inicio and
            ' Fecha_Fin must be in that same format.
            .Where(New TDateTOString(New TField("A", "Politica_Fec_Actualizacion"), FormatoFechas.yyyyMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("A", "Politica_Fec_Actualizacion"), FormatoFechas.yyyyMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))
        End With
    End Sub
    Protected Overrides Sub LlenarDataSet(ByVal Dt As System.Data.DataTable)
        If Not IsNothing(Dt) Then
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub
    Private Function GenerarEncabezado(ByVal Dt As Data.DataTable) As Data.DataTable
        Dim wDt As New Data.DataTable("Politica_Modifica")
        Dt.TableName = "Politica_Modifica"
        wDt = Dt.Copy
        Return wDt
    End Function
End Class
