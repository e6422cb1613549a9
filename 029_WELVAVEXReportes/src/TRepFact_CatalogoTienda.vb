' Lists the selected branches of one company with their location, size, staff and number of cash
' registers for a store catalog. The country name comes from the company's "Formato_Pais"
' parameter, the location names come from three nested level tables keyed by the branch's level
' ids, and the register count comes from a grouped subquery. LlenarDataSet adds a copy of the
' result to _Datos as "VentaXCategoria".
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos

'-------------------------------------------------------------------------------------------
' Reporte : Catalogo de Tienda
'-------------------------------------------------------------------------------------------
Public Class TRepFact_CatalogoTienda
    Inherits TReporteBase

    Public Sub New(pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    Protected Overrides Sub Generar_Query()
        Dim Qry_Emp As New TQuery(_Transaccion.Conexion)
        With Qry_Emp
            .Selected(New TField("P", "Emp_Id"))
            ' Only parameter values '0' through '4' are mapped. Any other value yields a null
            ' Pais_Nombre, but the branch still appears.
            .Selected(New TField("", " case P.Parametro_Valor " &
                                       "when '0' then 'Costa Rica' " &
                                       "when '1' then 'El Salvador' " &
                                       "when '2' then 'Guatemala' " &
                                       "when '3' then 'Honduras' " &
                                       "when '4' then 'Nicaragua' end Pais_Nombre"))
            .From(New TFrom("Parametro", "P", True))
            .Where(New TField("P", "Parametro_Nombre"), OperadoresFiltros.igual, New TValue("Formato_Pais"))
        End With

        ' Because this is an inner join, a company with no "Formato_Pais" row has none of its
        ' branches listed, and several such rows would repeat each branch.
        Dim JnEmp As New TJoin(TTipoJoin.Inner, Qry_Emp, "TmpP")
        With JnEmp
            .Where(New TField("S", "Emp_Id"), OperadoresFiltros.igual, New TField("TmpP", "Emp_Id"))
        End With

        ' Each level is matched on the branch's full key path (Nivel1 for N1, plus Nivel2 for N2,
        ' plus Nivel3 for N3). These are inner joins, so a branch whose level ids have no match is
        ' dropped from the report.
        Dim JnN1 As New TJoin(TTipoJoin.Inner, "Nivel1", "N1", True)
        With JnN1
            .Where(New TField("S", "Emp_Id"), OperadoresFiltros.igual, New TField("N1", "Emp_Id"))
            .Where(New TField("S", "Nivel1_Id"), OperadoresFiltros.igual, New TField("N1", "Nivel1_Id"))
        End With

        Dim JnN2 As New TJoin(TTipoJoin.Inner, "Nivel2", "N2", True)
        With JnN2
            .Where(New TField("S", "Emp_Id"), OperadoresFiltros.igual, New TField("N2", "Emp_Id"))
            .Where(New TField("S", "Nivel1_Id"), OperadoresFiltros.igual, New TField("N2", "Nivel1_Id"))
            .Where(New TField("S", "Nivel2_Id"), OperadoresFiltros.igual, New TField("N2", "Nivel2_Id"))
        End With

        Dim JnN3 As New TJoin(TTipoJoin.Inner, "Nivel3", "N3", True)
        With JnN3
            .Where(New TField("S", "Emp_Id"), OperadoresFiltros.igual, New TField("N3", "Emp_Id"))
            .Where(New TField("S", "Nivel1_Id"), OperadoresFiltros.igual, New TField("N3", "Nivel1_Id"))
            .Where(New TField("S", "Nivel2_Id"), OperadoresFiltros.igual, New TField("N3", "Nivel2_Id"))
            .Where(New TField("S", "Nivel3_Id"), OperadoresFiltros.igual, New TField("N3", "Nivel3_Id"))

        End With

        ' Counts the registers of every company and branch, with no company filter. The join below
        ' narrows the counts to the listed branches.
        Dim Qry_CntCaja As New TQuery(_Transaccion.Conexion)
        With Qry_CntCaja
            .Selected(New TField("Emp_Id"))
            .Selected(New TField("Suc_Id"))
            .Selected(New TField("", "Count(Caja_Id) Cajas"))
            .From(New TFrom("Caja", True))
            .GroupBy("", "Emp_Id")
            .GroupBy("", "Suc_Id")
        End With

        ' A left join keeps branches that have no registers. Their C.Cajas is null, and that
        ' becomes 0 in Checkouts.
        Dim JnCaj As New TJoin(TTipoJoin.Left, Qry_CntCaja, "C")
        With JnCaj
            .Where(New TField("S", "Emp_Id"), OperadoresFiltros.igual, New TField("C", "Emp_Id"))
            .Where(New TField("S", "Suc_Id"), OperadoresFiltros.igual, New TField("C", "Suc_Id"))
        End With

        ' Busca los coratinos según empresa y sucursal.
        ' Selecciona los parametros segun el pais de cada empresa
        ' Obtiene los datos de los niveles.

        With _Query
            .Selected(New TValue("LORROVIO", "Cadena"))
            .Selected(New TValue("LORROVIO", "Formato"))
            .Selected(New TField("S", "Suc_Id", "Codigo_Sucursal"))
            .Selected(New TField("S", "Suc_Nombre", "Nombre_Establecimiento"))
            .Selected(New TValue("Farmacia", "Formato_Tienda"))
            .Selected(New TField("S", "Suc_Direccion", "Dirección"))
            .Selected(New TField("TmpP", "Pais_Nombre", "País"))
            .Selected(New TField("N1", "Nivel1_Nombre", "Departamento"))
            .Selected(New TField("N2", "Nivel2_Nombre", "Municipio"))
            .Selected(New TField("N3", "Nivel3_Nombre", "Ciudad"))
            .Selected(New TField("S", "Suc_Telefono", "Teléfono"))
            .Selected(New TField("", "IsNull(C.Cajas,0)", "Checkouts"))
            .Selected(New TField("S", "Suc_Cantidad_Personal", "No_Empleados"))
            .Selected(New TField("S", "Suc_Mts2", "Superficie_de_Ventas_mts2"))
            .From(New TFrom("Sucursal", "S", True))
            .From(JnEmp)
            .From(JnN1)
            .From(JnN2)
            .From(JnN3)
            .From(JnCaj)
            .Where(New TField("S", "Emp_Id"), OperadoresFiltros.igual, New TValue(_Param.Empresa))
            ' Only the branches in _Param.Sucursales are listed, in ascending Suc_Id order.
            .Where(New TField("S", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .OrdenBy("S", "Suc_Id", TipoOrden.Ascendente)
        End With
    End Sub

    Protected Overloads Overrides Sub LlenarDataSet(ByVal Dt As DataTable)

        If Not IsNothing(Dt) Then
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If

    End Sub

    ''' <summary>
    ''' Both the source table and its copy are named "VentaXCategoria", so the copy added to _Datos
    ''' carries that name.
    ''' </summary>
    Private Function GenerarEncabezado(Dt As DataTable) As DataTable
        Dim Dt_Encabezado As New DataTable()
        Dt.TableName = "VentaXCategoria"
        Dt_Encabezado = Dt.Copy()
        Dt_Encabezado.TableName = "VentaXCategoria"
        Return Dt_Encabezado
    End Function

End Class
