Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos

''' <summary>
''' Reporte de efectividad por artículo
''' </summary>
''' <remarks></remarks>
Public Class TRepCom_EfectividadxArticulo
    Inherits TReporteBase


    ''' <summary>
    ''' Constructor de la clase
    ''' </summary>
    ''' <param name="pParamRep">Es el Objeto que contiene los parametros necesarios para la generacion del reporte</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub



    ''' <summary>
    ''' proceso de generacion del Query del reporte
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub Generar_Query()
        With _Query

            .Selected(New TField("S", "Suc_Id", "Suc_Id"))
            .Selected(New TField("S", "Suc_Nombre", "Suc_Nombre"))
            .Selected(New TField("P", "Prov_Id", "Prov_Id"))
            .Selected(New TField("P", "Prov_Nombre", "Prov_Nombre"))
            ' The principal article code is exported under the alias Articulo_Id. Anything reading
            ' Articulo_Id gets the code, not the internal id.
            .Selected(New TField("A", "Articulo_Codigo_Principal", "Articulo_Id"))
            .Selected(New TField("A", "Articulo_Nombre", "Articulo_Nombre"))
            .Selected(New TSum(New TField("OD", "Detalle_Cantidad"), "Detalle_Cantidad"))
            .Selected(New TSum(New TField("OD", "Detalle_Cancelado"), "Detalle_Cancelado"))
            .Selected(New TSum(New TField("OD", "Detalle_Recibido"), "Detalle_Recibido"))

            .From(New TFrom("Sucursal", "S", True))
            .From(New TFrom("Proveedor", "P", True))
            .From(New TFrom("Articulo_Info", "A", True))
            .From(New TFrom("Orden_Local_Encabezado", "OE", True))
            .From(New TFrom("Orden_Local_Detalle", "OD", True))

            ' Only orders in state AP are counted.
            .Where(New TField("OE", "Orden_Estado"), OperadoresFiltros.Igual, New TValue("AP"))
            .Where(New TField("OE", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("OE", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            ' Both days are inclusive: the creation date is compared as a date, from midnight of
            ' Fecha_Inicio to before midnight of the day after Fecha_Fin, whatever time they carry.
            .Where(New TField("OE", "Orden_Fecha_Crea"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio.Date))
            .Where(New TField("OE", "Orden_Fecha_Crea"), OperadoresFiltros.Menor, New TValue(_Param.Fecha_Fin.Date.AddDays(1)))

            .Where(New TField("OE", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
            .Where(New TField("OE", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))

            .Where(New TField("OE", "Emp_Id"), OperadoresFiltros.Igual, New TField("P", "Emp_Id"))
            ' The supplier comes from the order header. These inner joins drop orders whose
            ' branch, supplier or article has no matching row.
            .Where(New TField("OE", "Prov_Id"), OperadoresFiltros.Igual, New TField("P", "Prov_Id"))

            .Where(New TField("OD", "Emp_Id"), OperadoresFiltros.Igual, New TField("OE", "Emp_Id"))
            .Where(New TField("OD", "Suc_Id"), OperadoresFiltros.Igual, New TField("OE", "Suc_Id"))
            ' Detail lines match on company, branch and order id together. Lines from an order
            ' with the same id at another branch are not mixed in.
            .Where(New TField("OD", "Orden_Id"), OperadoresFiltros.Igual, New TField("OE", "Orden_Id"))

            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("OD", "Emp_Id"))
            .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("OD", "Articulo_Id"))

            ' Rows come sorted by supplier name, then by branch name.
            .OrdenBy("P", "Prov_Nombre", TipoOrden.Ascendente)
            .OrdenBy("S", "Suc_Nombre", TipoOrden.Ascendente)

        End With
    End Sub

    ''' <summary>
    ''' Llena el Dataset con toda la información que se pide armar
    ''' </summary>
    ''' <param name="Dt"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub LlenarDataSet(ByVal Dt As DataTable)
        'LLena el DS
        If Not IsNothing(Dt) Then
            ' The name is set before copying because Copy carries it into the table added to
            ' _Datos.
            Dt.TableName = "Efectividad"
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If


    End Sub
    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        Dim Dtx As New DataTable("Efectividad")
        Dtx = Dt.Copy
        Return Dtx
    End Function
End Class
