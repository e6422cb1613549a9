' Builds a price-bulletin report by having the base report call the stored procedure
' Rep_Inv_Boletin_Precio instead of a generated query. Generar_Query sets up the call with the
' company, the branch and supplier sets, the minimum and maximum values, the prices and the date
' range. LlenarDataSet renames the returned table and adds a copy of it to the report's data set.
Imports System.Data
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos

Public Class TRepInv_BoletinPrecio
    Inherits TReporteBase
    Public Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    Protected Overrides Sub Generar_Query()
        ' Query and union are both cleared so that the stored-procedure call is the only data
        ' source set up for this report.
        _Query = Nothing
        _Union = Nothing
        _Store_Procedure.ResultData = True
        _Store_Procedure.SpName = "Rep_Inv_Boletin_Precio"

        ' The parameters carry no names, so the order in which they are added must follow the
        ' procedure's parameter order.
        _Store_Procedure.Param(New TValue(_Param.Empresa), TTipoParamSP.Input)
        '@Sucursal List(Of Long)
        _Store_Procedure.Param(New TConjuntoString(_Param.Sucursales), TTipoParamSP.Input)
        '@Proveedor List(Of Long)
        _Store_Procedure.Param(New TConjuntoString(_Param.Proveedores), TTipoParamSP.Input)

        '@Marca varchar(max)
        _Store_Procedure.Param(New TValue(_Param.Valor_Minimo), TTipoParamSP.Input)
        '@NomPro varchar(max)
        _Store_Procedure.Param(New TValue(_Param.Valor_Maximo), TTipoParamSP.Input)
        '@Cad
        _Store_Procedure.Param(New TValue(_Param.Precios), TTipoParamSP.Input)
        '@Fecha_Inicio DateTime
        _Store_Procedure.Param(New TValue(_Param.Fecha_Inicio), TTipoParamSP.Input)
        '@Fecha_Fin
        _Store_Procedure.Param(New TValue(_Param.Fecha_Fin), TTipoParamSP.Input)
    End Sub


    Protected Overrides Sub LlenarDataSet(Dt As DataTable)
        ' When no table comes back, nothing is added and the data set keeps whatever it already
        ' held.
        If Not IsNothing(Dt) Then
            Dt.TableName = "Inv_Boletin_Precio"
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub

    Private Function GenerarEncabezado(Dt As DataTable) As DataTable
        Dim dtEncabezado As New DataTable("Inv_Boletin_Precio")
        ' DataTable.Copy duplicates both the schema and the rows, including the name set just
        ' before the call. _Datos gets this copy, so Dt itself stays out of it.
        dtEncabezado = Dt.Copy
        Return dtEncabezado
    End Function
End Class
