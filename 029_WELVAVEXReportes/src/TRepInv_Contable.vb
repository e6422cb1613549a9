' Calls a stored procedure for a summarized accounting view of inventory for one company, a set of
' branches and a period. A copy of the result is added to the dataset as the Contable table.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Catalogos

Public Class TRepInv_Contable
    Inherits TReporteBase

#Region "CONSTRUCTOR"

    Sub New(ByVal pParamRep As AccesoTablas.TParamRep)
        MyBase.New(pParamRep, "DsReportes2")
    End Sub

#End Region

#Region "METODOS"

    Protected Overrides Sub Generar_Query()

        Me._Query = Nothing
        Me._Union = Nothing

        With Me._Store_Procedure
            .ResultData = True
            .SpName = "Rpt_Inv_Contable_Resumido"
            .Param(New TValue(Me._Param.Empresa), TTipoParamSP.INPUT)
            .Param(New TConjuntoString(Me._Param.Sucursales), TTipoParamSP.INPUT)
            .Param(New TValue(Me._Param.Periodo), TTipoParamSP.INPUT)
        End With

    End Sub

    Protected Overrides Sub LlenarDataSet(ByVal Dt As System.Data.DataTable)
        If IsNothing(Dt) = False Then
            Dt.TableName = "Contable"
            Me._Datos.Tables.Add(Me.GenerarEncabezado(Dt))
        End If
    End Sub

    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        Dim TMP As New DataTable("Contable")

        ' Copy takes the schema, the rows and the name Contable given to Dt before this call, and
        ' it replaces the empty table from the line above.
        TMP = Dt.Copy

        Return TMP
    End Function

#End Region

End Class
