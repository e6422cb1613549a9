''' <summary>
''' Runs Rep_Ventas_x_Proveedor for the company, provider, article and branch sets and a date range,
''' and adds the result to _Datos as Ventas_x_Proveedor. _Store_Procedure is not cleared here before
''' its parameters are appended.
''' </summary>
Public Class TRepFactVentasPorProveedor
    Inherits TReporteBase

    Public Sub New(ByVal pParamRep As AccesoTablas.TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    Protected Overrides Sub Generar_Query()
        _Query = Nothing
        _Union = Nothing

        _Store_Procedure.ResultData = True

        Dim StoreProcedure As New AccesoDatos.TStoreProcedure(_Transaccion.Conexion)
        ' Strips single quotes from _Param.Articulos itself, so "'A1','B2'" becomes "A1,B2" before
        ' the set is built, and later readers of _Param see the stripped value.
        _Param.Articulos = Replace(_Param.Articulos, "'", "")

        _Store_Procedure.SpName = "Rep_Ventas_x_Proveedor"
        _Store_Procedure.Param(New AccesoDatos.TValue(_Param.Empresa))
        _Store_Procedure.Param(New AccesoDatos.TConjuntoString(_Param.Proveedores))
        _Store_Procedure.Param(New AccesoDatos.TConjuntoString(_Param.Articulos))
        _Store_Procedure.Param(New AccesoDatos.TValue(_Param.Fecha_Inicio))
        ' Fecha_Fin is passed unchanged, without a one-day shift.
        _Store_Procedure.Param(New AccesoDatos.TValue(_Param.Fecha_Fin))
        _Store_Procedure.Param(New AccesoDatos.TConjuntoString(_Param.Sucursales))
    End Sub

    Protected Overrides Sub LlenarDataSet(ByVal Dt As DataTable)
        If Not IsNothing(Dt) Then
            Dt.TableName = "Ventas_x_Proveedor"
            _Datos.Tables.Add(Dt)
        End If
    End Sub

End Class
