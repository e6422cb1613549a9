' Gets detailed sales by branch from the stored procedure Rep_Ventas_x_Sucursal_Detallado.
' Generar_Query clears _Query and _Union and sets the procedure with four inputs: company,
' branches, start date and end date. LlenarDataSet names the result Ventas and stores a copy of it
' in the DsReportes2 data set.
Option Explicit On
Option Strict On
Option Infer On

Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TRepFact_VentasXSucursalDetallado

    Inherits TReporteBase

#Region "Constructores"
    Public Sub New(pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes2")
    End Sub
#End Region

#Region "Metodos"

    Protected Overrides Sub Generar_Query()
        _Query = Nothing
        _Union = Nothing

        _Store_Procedure.ResultData = True

        _Store_Procedure.SpName = "Rep_Ventas_x_Sucursal_Detallado"

        _Store_Procedure.Param(New TValue(_Param.Empresa), TTipoParamSP.Input)

        _Store_Procedure.Param(New TConjuntoString(_Param.Sucursales), TTipoParamSP.Input)

        _Store_Procedure.Param(New TValue(_Param.Fecha_Inicio), TTipoParamSP.Input)

        _Store_Procedure.Param(New TValue(_Param.Fecha_Fin), TTipoParamSP.Input)

    End Sub

    Protected Overrides Sub LlenarDataSet(Dt As DataTable)
        If Not IsNothing(Dt) Then
            Dt.TableName = "Ventas"
            _Datos.Tables.Add(GenerarEncabezado(Dt))

        End If
    End Sub

    ''' <summary>
    ''' The new DataTable named Ventas is discarded at once. The function returns Dt.Copy, which
    ''' carries Dt's rows, columns and the name Ventas set by LlenarDataSet.
    ''' </summary>
    Private Function GenerarEncabezado(Dt As DataTable) As DataTable
        Dim DtTemp As New DataTable("Ventas")

        DtTemp = Dt.Copy

        Return DtTemp

    End Function


#End Region


End Class
