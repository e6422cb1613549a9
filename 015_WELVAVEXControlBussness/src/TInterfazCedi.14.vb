' Copies one article's tax rows from a result dataset into the boleta dataset, and reads a single
' inventory record by company, branch, warehouse and article key. The two private functions share
' no state.
Imports System.Data
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.ASIENTOSLD
Imports WELVAVEX.Catalogos
Imports WELVAVEX.CentroDistribucion
Imports WELVAVEX.Comunicacion
Imports WELVAVEX.Compras
Imports WELVAVEX.Facturacion
Imports WELVAVEX.Inventario


Partial Public Class TInterfazCedi
    Inherits TControlBusiness

#Region "Métodos Privados Presupuestos"
    ''' <summary>
    ''' Filters the result's "Impuestos" table to one article and appends one boleta tax row per
    ''' match, numbering Detalle_Id from 1 again on each call. Any exception returns False, and rows
    ''' added before the failure stay in pDsBoleta.
    ''' </summary>
    Private Function Cargar_Impuestos_Orden(
    pDsResult As DataSet,
    ByRef pDsBoleta As DataSet,
    pArt_Id As String) As Boolean
        Try

            Dim vDv_Dt_Ij As New DataView(pDsResult.Tables("Impuestos"))
            ' With pArt_Id "A1" the filter is Articulo_Id = 'A1'.
            vDv_Dt_Ij.RowFilter = "Articulo_Id = '" & pArt_Id & "'"

            Dim vI As Integer = 1

            For Each vFr_Ij As DataRow In vDv_Dt_Ij.ToTable.Copy.Rows

                Dim vDrB_Detail_Ij As DataRow
                vDrB_Detail_Ij = pDsBoleta.Tables("Impuestos").NewRow
                vDrB_Detail_Ij("Detalle_Id") = vI

                vDrB_Detail_Ij("Articulo_Id") = vFr_Ij("Articulo_Id")
                vDrB_Detail_Ij("Impuesto_id") = vFr_Ij("Id")


                vDrB_Detail_Ij("Detalle_CostoConDesc") = vFr_Ij("Detalle_CostoConDesc")
                vDrB_Detail_Ij("Detalle_Impuesto_Porc") = vFr_Ij("Detalle_Impuesto_Porc")
                vDrB_Detail_Ij("Detalle_Impuesto_Monto") = vFr_Ij("Detalle_Impuesto_Monto")


                pDsBoleta.Tables("Impuestos").Rows.Add(vDrB_Detail_Ij)

                vI += 1
            Next

            Return True

        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the filled Col record when ListKey reports success, otherwise Nothing.
    ''' </summary>
    Private Function Articulo_ListKey(pParam As ParamFilter) As TRegAXBXS
        Dim vRes As TRegAXBXS = Nothing
        Dim vInventario As New TAXBXS(_Transaccion.Conexion)

        vInventario.Col.Emp_Id = pParam.Empresa
        vInventario.Col.Suc_Id = pParam.Sucursal
        vInventario.Col.Bodega_Id = pParam.Bodega
        vInventario.Col.Articulo_Id = pParam.Articulo

        If vInventario.ListKey Then
            vRes = vInventario.Col
        End If

        Return vRes
    End Function
#End Region

End Class
