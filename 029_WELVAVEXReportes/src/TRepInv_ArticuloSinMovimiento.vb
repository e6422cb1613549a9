' Runs a stored procedure that lists articles without movement for the chosen company and
' branches. Generar_Query only sets up the procedure call. LlenarDataSet then puts the returned
' table straight into the report dataset as Artics_Sin_Mov.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos

Public Class TRepInv_ArticuloSinMovimiento
    Inherits TReporteBase

#Region "CONSTRUCTOR"

    Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

#End Region

#Region "METODOS"

    Protected Overrides Sub Generar_Query()
        Me._Query = Nothing
        Me._Union = Nothing

        Me._Store_Procedure.ResultData = True

        Dim SP As New TStoreProcedure(Me._Transaccion.Conexion)

        Me._Store_Procedure.SpName = "Rep_Inv_Articulo_Sin_Movimiento"
        ' Param is called without parameter names, so the order of these four calls is what lines
        ' each value up with the procedure's arguments.
        Me._Store_Procedure.Param(New TValue(Me._Param.Empresa), TTipoParamSP.INPUT)
        Me._Store_Procedure.Param(New TValue(Me._Param.DiasAntiguedad), TTipoParamSP.INPUT)
        Me._Store_Procedure.Param(New TValue(Me._Param.PorcVentas), TTipoParamSP.INPUT)
        Me._Store_Procedure.Param(New TConjuntoString(Me._Param.Sucursales), TTipoParamSP.INPUT)

    End Sub


    Protected Overrides Sub LlenarDataSet(ByVal Dt As System.Data.DataTable)
        ' A Nothing table adds nothing, so the dataset then has no Artics_Sin_Mov table.
        If IsNothing(Dt) = False Then
            Dt.TableName = "Artics_Sin_Mov"
            Me._Datos.Tables.Add(Dt)
        End If
    End Sub

#End Region

End Class
