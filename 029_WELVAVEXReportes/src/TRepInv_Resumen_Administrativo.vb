' Builds an administrative summary report from the Rep_Resumen_Administrativo stored procedure,
' sending company, branch, start date and user as inputs. The table that LlenarDataSet receives is
' renamed and stored in the report's dataset.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TRepInv_Resumen_Administrativo
    Inherits TReporteBase

    Public Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    Protected Overrides Sub Generar_Query()

        ' Both are cleared so that only the stored procedure below describes the data.
        Me._Query = Nothing
        Me._Union = Nothing

        ' Parameters carry no names, so keep them in the procedure's order. Only Fecha_Inicio is
        ' sent, with no end date.
        WITH Me._Store_Procedure
            .ResultData = True
            .SpName =  "Rep_Resumen_Administrativo"
            .Param(New TValue(Me._Param.Empresa), TTipoParamSP.Input)
            .Param(New TValue(Me._Param.Sucursal), TTipoParamSP.Input)
            .Param(New TValue(Me._Param.Fecha_Inicio), TTipoParamSP.Input)
            .Param(New TValue(Me._Param.Usuario), TTipoParamSP.Input)
        END With

    End Sub

    Protected Overrides Sub LlenarDataSet(ByVal Dt As System.Data.DataTable)
        ' A Nothing table is skipped, leaving _Datos without a ResumenAdministrativo table.
        If Not IsNothing(Dt) Then
            Dt.TableName = "ResumenAdministrativo"
            Me._Datos.Tables.Add(Dt)
        End If
    End Sub

End Class
