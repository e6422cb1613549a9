' Sets up a stored procedure that returns comments on inventory movements, filtered by company,
' branches, date range, movement types and movement states. A copy of the returned table is stored
' in the report dataset as ComentariosxMovimientos.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos

Public Class TRepInv_ComentariosMovimientos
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

        With Me._Store_Procedure
            .ResultData = True
            .SpName = "Rpt_Comentarios_por_Movimientos"

            .Param(New TValue(Me._Param.Empresa), TTipoParamSP.INPUT)
            .Param(New TConjuntoString(Me._Param.Sucursales), TTipoParamSP.INPUT)
            .Param(New TValue(Me._Param.Fecha_Inicio), TTipoParamSP.INPUT)
            ' The day after Fecha_Fin is sent, so a range ending on the 15th reaches the procedure
            ' as the 16th, and any time within the last chosen day falls before that bound.
            .Param(New TValue(Me._Param.Fecha_Fin.AddDays(1)), TTipoParamSP.INPUT)
            .Param(New TConjuntoString(Me._Param.TiposMovimientosInv), TTipoParamSP.INPUT)
            .Param(New TConjuntoString(Me._Param.EstadosMovimientosInv), TTipoParamSP.INPUT)
        End With

    End Sub

    Protected Overrides Sub LlenarDataSet(ByVal Dt As System.Data.DataTable)
        If IsNothing(Dt) = False Then
            Dt.TableName = "ComentariosxMovimientos"
            Me._Datos.Tables.Add(Me.GenerarEncabezado(Dt))
        End If
    End Sub

    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        Dim TMP As New DataTable("ComentariosxMovimientos")

        ' The table built on the line above is discarded. The result is a copy of Dt, which
        ' already has the name ComentariosxMovimientos set in LlenarDataSet.
        TMP = Dt.Copy

        Return TMP
    End Function

#End Region

End Class
