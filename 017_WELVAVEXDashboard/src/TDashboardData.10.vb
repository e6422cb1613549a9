' Loads dashboard rows for Ventas, Metas, Mermas and TicketPromedio from stored procedures whose
' names end in _detbug, and turns each row into a typed record. Every method follows the same
' path: it calls the inherited LoadDataTable with a procedure name and three lambdas, gets back a
' List(Of Object), and casts that into a strongly typed list. The full loaders fill every mapped
' column and give the record itself as the second lambda's result. The Fechas loaders fill only
' Emp_Id, Suc_Id and FechaGeneracion, and give FechaGeneracion instead. None of the methods reads
' or writes a field of this class.
Partial Public Class TDashboardData
    Inherits WELVAVEX.AccesoTablas.TManagerTable

#Region "Ventas Detbug"
    ''' <summary>
    ''' Builds one TRegVentasDashboard for each row of gsp_dashboard_LoadVentasDashboard_detbug,
    ''' filling 17 properties. Periodo comes from Venta_Periodo and FechaGeneracion comes from
    ''' Venta_Fecha_Generacion.
    ''' </summary>
    Public Function LoadAllVentasDashboard() As System.Collections.Generic.List(Of WELVAVEX.AccesoTablas.TRegVentasDashboard)
        Dim oList As System.Collections.Generic.List(Of WELVAVEX.AccesoTablas.TRegVentasDashboard)
        ' Holds LoadDataTable's untyped result, which is only read through the cast below.
        Dim oListReg As System.Collections.Generic.List(Of Object)

        ' DataReaderArgs is typed Object, so each DataReaderArgs("column") lookup is late-bound,
        ' and each value is converted implicitly to the property's type with no DBNull check. The
        ' third lambda is the only place a null is handled. IIf evaluates both branches, but CInt
        ' receives only the chosen value, so a DBNull suc_id gives 0 and a suc_id of 12 gives 12.
        oListReg = LoadDataTable("gsp_dashboard_LoadVentasDashboard_detbug", Function(DataReaderArgs As Object) New WELVAVEX.AccesoTablas.TRegVentasDashboard With _
                       {.Emp_Id = DataReaderArgs("Emp_id"),
                        .Suc_Id = DataReaderArgs("Suc_Id"),
                        .Periodo = DataReaderArgs("Venta_Periodo"),
                        .Suc_Nombre = DataReaderArgs("Suc_Nombre"),
                        .Suc_Direccion = DataReaderArgs("Suc_Direccion"),
                        .Tipo_Sucursal_Id = DataReaderArgs("Tipo_Sucursal_Id"),
                        .Tipo_Sucursal_Nombre = DataReaderArgs("Tipo_Sucursal_Nombre"),
                        .Zona_Id = DataReaderArgs("Zona_Id"),
                        .Zona_Nombre = DataReaderArgs("Zona_Nombre"),
                        .Nivel1_Nombre = DataReaderArgs("Nivel1_Nombre"),
                        .Nivel2_Nombre = DataReaderArgs("Nivel2_Nombre"),
                        .Nivel3_Nombre = DataReaderArgs("Nivel3_Nombre"),
                        .Exento = DataReaderArgs("Venta_Exento"),
                        .Descuento = DataReaderArgs("Venta_Descuento"),
                        .Gravado = DataReaderArgs("Venta_Gravado"),
                        .Impuesto = DataReaderArgs("Venta_Impuesto"),
                        .FechaGeneracion = DataReaderArgs("Venta_Fecha_Generacion")
                       },
                       Function(oReg As WELVAVEX.AccesoTablas.TRegVentasDashboard) oReg,
                       Function(DataReaderArgs As Object) CInt(IIf(IsDBNull(DataReaderArgs("suc_id")), 0, DataReaderArgs("suc_id")))
        )

        ' Cast checks each element as ToList enumerates it and throws InvalidCastException if any
        ' element is not a TRegVentasDashboard. ToList copies the elements into a new list, so an
        ' empty result comes back as an empty list rather than Nothing.
        oList = System.Linq.Enumerable.ToList(System.Linq.Enumerable.Cast(Of WELVAVEX.AccesoTablas.TRegVentasDashboard)(oListReg))

        ' The returned list is a separate instance from the one LoadDataTable produced, so callers
        ' can change it freely.
        Return oList
    End Function

    ''' <summary>
    ''' Runs the Fechas procedure and yields records that carry only Emp_Id, Suc_Id and
    ''' FechaGeneracion. Every other property keeps the default the record type gives it.
    ''' </summary>
    Public Function LoadAllFechasVentasDashboard() As System.Collections.Generic.List(Of WELVAVEX.AccesoTablas.TRegVentasDashboard)
        Dim oList As System.Collections.Generic.List(Of WELVAVEX.AccesoTablas.TRegVentasDashboard)
        Dim oListReg As System.Collections.Generic.List(Of Object)

        ' Apart from the procedure name and the shorter column set, the only difference from
        ' LoadAllVentasDashboard is the second lambda, which returns oReg.FechaGeneracion instead
        ' of oReg.
        oListReg = LoadDataTable("gsp_dashboard_LoadFechasVentasDashboard_detbug", Function(DataReaderArgs As Object) New WELVAVEX.AccesoTablas.TRegVentasDashboard With _
                       {.Emp_Id = DataReaderArgs("Emp_id"),
                        .Suc_Id = DataReaderArgs("Suc_Id"),
                        .FechaGeneracion = DataReaderArgs("Venta_Fecha_Generacion")
                       },
                       Function(oReg As WELVAVEX.AccesoTablas.TRegVentasDashboard) oReg.FechaGeneracion,
                       Function(DataReaderArgs As Object) CInt(IIf(IsDBNull(DataReaderArgs("suc_id")), 0, DataReaderArgs("suc_id")))
        )

        ' Applies the same cast and copy as LoadAllVentasDashboard, so an element of another type
        ' throws here.
        oList = System.Linq.Enumerable.ToList(System.Linq.Enumerable.Cast(Of WELVAVEX.AccesoTablas.TRegVentasDashboard)(oListReg))

        Return oList
    End Function

#End Region

#Region "Metas Detbug"
    ''' <summary>
    ''' Metas records carry the same 16 columns as the Ventas loader, including the Venta_ amount
    ''' columns. They add Meta_Dias_Habiles, Meta_Dias_Transacurridos and Meta_Monto, and take
    ''' FechaGeneracion from Meta_Fecha_Generacion rather than Venta_Fecha_Generacion.
    ''' </summary>
    Public Function LoadAllMetasDashboard() As System.Collections.Generic.List(Of WELVAVEX.AccesoTablas.TRegMetasDashboard)
        Dim oList As System.Collections.Generic.List(Of WELVAVEX.AccesoTablas.TRegMetasDashboard)
        Dim oListReg As System.Collections.Generic.List(Of Object)

        ' Each column string must match the name the procedure returns, spelling included, such as
        ' Meta_Dias_Transacurridos. The property names are checked at compile time, but the column
        ' strings are looked up only at run time.
        oListReg = LoadDataTable("gsp_dashboard_LoadMetasDashboard_detbug", Function(DataReaderArgs As Object) New WELVAVEX.AccesoTablas.TRegMetasDashboard With _
                       {.Emp_Id = DataReaderArgs("Emp_id"),
                        .Suc_Id = DataReaderArgs("Suc_Id"),
                        .Periodo = DataReaderArgs("Venta_Periodo"),
                        .Suc_Nombre = DataReaderArgs("Suc_Nombre"),
                        .Suc_Direccion = DataReaderArgs("Suc_Direccion"),
                        .Tipo_Sucursal_Id = DataReaderArgs("Tipo_Sucursal_Id"),
                        .Tipo_Sucursal_Nombre = DataReaderArgs("Tipo_Sucursal_Nombre"),
                        .Zona_Id = DataReaderArgs("Zona_Id"),
                        .Zona_Nombre = DataReaderArgs("Zona_Nombre"),
                        .Nivel1_Nombre = DataReaderArgs("Nivel1_Nombre"),
                        .Nivel2_Nombre = DataReaderArgs("Nivel2_Nombre"),
                        .Nivel3_Nombre = DataReaderArgs("Nivel3_Nombre"),
                        .Exento = DataReaderArgs("Venta_Exento"),
                        .Descuento = DataReaderArgs("Venta_Descuento"),
                        .Gravado = DataReaderArgs("Venta_Gravado"),
                        .Impuesto = DataReaderArgs("Venta_Impuesto"),
                        .Meta_Dias_Habiles = DataReaderArgs("Meta_Dias_Habiles"),
                        .Meta_Dias_Transacurridos = DataReaderArgs("Meta_Dias_Transacurridos"),
                        .Meta_Monto = DataReaderArgs("Meta_Monto"),
                        .FechaGeneracion = DataReaderArgs("Meta_Fecha_Generacion")
                       },
                       Function(oReg As WELVAVEX.AccesoTablas.TRegMetasDashboard) oReg,
                       Function(DataReaderArgs As Object) CInt(IIf(IsDBNull(DataReaderArgs("suc_id")), 0, DataReaderArgs("suc_id")))
        )

        ' Converts the untyped rows into TRegMetasDashboard. An empty result gives an empty list.
        oList = System.Linq.Enumerable.ToList(System.Linq.Enumerable.Cast(Of WELVAVEX.AccesoTablas.TRegMetasDashboard)(oListReg))

        Return oList
    End Function


    ''' <summary>
    ''' Returns Metas records holding only Emp_Id, Suc_Id and FechaGeneracion, for use where the
    ''' dates matter and the amounts do not.
    ''' </summary>
    Public Function LoadAllFechasMetasDashboard() As System.Collections.Generic.List(Of WELVAVEX.AccesoTablas.TRegMetasDashboard)
        Dim oList As System.Collections.Generic.List(Of WELVAVEX.AccesoTablas.TRegMetasDashboard)
        Dim oListReg As System.Collections.Generic.List(Of Object)

        ' FechaGeneracion is read from Meta_Fecha_Generacion, the same column the full Metas
        ' loader uses. The second lambda therefore returns a value with the same meaning in both
        ' loaders.
        oListReg = LoadDataTable("gsp_dashboard_LoadFechasMetasDashboard_detbug", Function(DataReaderArgs As Object) New WELVAVEX.AccesoTablas.TRegMetasDashboard With _
                       {.Emp_Id = DataReaderArgs("Emp_id"),
                        .Suc_Id = DataReaderArgs("Suc_Id"),
                        .FechaGeneracion = DataReaderArgs("Meta_Fecha_Generacion")
                       },
                       Function(oReg As WELVAVEX.AccesoTablas.TRegMetasDashboard) oReg.FechaGeneracion,
                       Function(DataReaderArgs As Object) CInt(IIf(IsDBNull(DataReaderArgs("suc_id")), 0, DataReaderArgs("suc_id")))
        )

        ' Applies the same cast and copy as the other loaders.
        oList = System.Linq.Enumerable.ToList(System.Linq.Enumerable.Cast(Of WELVAVEX.AccesoTablas.TRegMetasDashboard)(oListReg))

        Return oList
    End Function
#End Region

#Region "Mermas Detbug"

    ''' <summary>
    ''' Mermas records are the widest of the four, with 22 properties. They carry the Venta_ and
    ''' Meta_ columns of the Metas loader plus Meta_Porc and Ajuste_Inv, and take FechaGeneracion
    ''' from Merma_Fecha_Generacion.
    ''' </summary>
    Public Function LoadAllMermasDashboard() As System.Collections.Generic.List(Of WELVAVEX.AccesoTablas.TRegMermasDashboard)
        Dim oList As System.Collections.Generic.List(Of WELVAVEX.AccesoTablas.TRegMermasDashboard)
        Dim oListReg As System.Collections.Generic.List(Of Object)

        ' The third lambda reads suc_id separately from the Suc_Id column mapped above. It maps
        ' DBNull to 0, while the Suc_Id property receives the raw value unchecked.
        oListReg = LoadDataTable("gsp_dashboard_LoadMermasDashboard_detbug", Function(DataReaderArgs As Object) New WELVAVEX.AccesoTablas.TRegMermasDashboard With _
                       {.Emp_Id = DataReaderArgs("Emp_Id"),
                        .Suc_Id = DataReaderArgs("Suc_Id"),
                        .Periodo = DataReaderArgs("Venta_Periodo"),
                        .Suc_Nombre = DataReaderArgs("Suc_Nombre"),
                        .Suc_Direccion = DataReaderArgs("Suc_Direccion"),
                        .Tipo_Sucursal_Id = DataReaderArgs("Tipo_Sucursal_Id"),
                        .Tipo_Sucursal_Nombre = DataReaderArgs("Tipo_Sucursal_Nombre"),
                        .Zona_Id = DataReaderArgs("Zona_Id"),
                        .Zona_Nombre = DataReaderArgs("Zona_Nombre"),
                        .Nivel1_Nombre = DataReaderArgs("Nivel1_Nombre"),
                        .Nivel2_Nombre = DataReaderArgs("Nivel2_Nombre"),
                        .Nivel3_Nombre = DataReaderArgs("Nivel3_Nombre"),
                        .Exento = DataReaderArgs("Venta_Exento"),
                        .Descuento = DataReaderArgs("Venta_Descuento"),
                        .Gravado = DataReaderArgs("Venta_Gravado"),
                        .Impuesto = DataReaderArgs("Venta_Impuesto"),
                        .Meta_Dias_Habiles = DataReaderArgs("Meta_Dias_Habiles"),
                        .Meta_Dias_Transacurridos = DataReaderArgs("Meta_Dias_Transacurridos"),
                        .Meta_Monto = DataReaderArgs("Meta_Monto"),
                        .Meta_Porc = DataReaderArgs("Meta_Porc"),
                        .Ajuste_Inv = DataReaderArgs("Ajuste_Inv"),
                        .FechaGeneracion = DataReaderArgs("Merma_Fecha_Generacion")
                       },
                       Function(oReg As WELVAVEX.AccesoTablas.TRegMermasDashboard) oReg,
                       Function(DataReaderArgs As Object) CInt(IIf(IsDBNull(DataReaderArgs("suc_id")), 0, DataReaderArgs("suc_id")))
        )

        ' Casts to TRegMermasDashboard. Any element of another type makes this throw instead of
        ' being skipped.
        oList = System.Linq.Enumerable.ToList(System.Linq.Enumerable.Cast(Of WELVAVEX.AccesoTablas.TRegMermasDashboard)(oListReg))

        Return oList
    End Function


    ''' <summary>
    ''' This is the Fechas form of the Mermas loader. Only Emp_Id, Suc_Id and FechaGeneracion are
    ''' set, and FechaGeneracion comes from Merma_Fecha_Generacion.
    ''' </summary>
    Public Function LoadAllFechasMermasDashboard() As System.Collections.Generic.List(Of WELVAVEX.AccesoTablas.TRegMermasDashboard)
        Dim oList As System.Collections.Generic.List(Of WELVAVEX.AccesoTablas.TRegMermasDashboard)
        Dim oListReg As System.Collections.Generic.List(Of Object)

        ' The second lambda returns the generation date rather than the record, matching the other
        ' Fechas loaders.
        oListReg = LoadDataTable("gsp_dashboard_LoadFechasMermasDashboard_detbug", Function(DataReaderArgs As Object) New WELVAVEX.AccesoTablas.TRegMermasDashboard With _
                       {.Emp_Id = DataReaderArgs("Emp_id"),
                        .Suc_Id = DataReaderArgs("Suc_Id"),
                        .FechaGeneracion = DataReaderArgs("Merma_Fecha_Generacion")
                       },
                       Function(oReg As WELVAVEX.AccesoTablas.TRegMermasDashboard) oReg.FechaGeneracion,
                       Function(DataReaderArgs As Object) CInt(IIf(IsDBNull(DataReaderArgs("suc_id")), 0, DataReaderArgs("suc_id")))
        )

        ' Applies the same cast and copy as the other loaders.
        oList = System.Linq.Enumerable.ToList(System.Linq.Enumerable.Cast(Of WELVAVEX.AccesoTablas.TRegMermasDashboard)(oListReg))

        Return oList
    End Function

#End Region

#Region "TicketPromedio Detbug"

    ''' <summary>
    ''' TicketPromedio records share the 16 common columns of the Ventas loader. Instead of the
    ''' Meta_ columns they add five TicketPromedio_ columns, which are stored without the prefix,
    ''' for example Dias_Habiles and TicketProm. FechaGeneracion comes from
    ''' TicketPromedio_Fecha_Generacion.
    ''' </summary>
    Public Function LoadAllTicketPromedioDashboard() As System.Collections.Generic.List(Of WELVAVEX.AccesoTablas.TRegTicketPromedioDashboard)
        Dim oList As System.Collections.Generic.List(Of WELVAVEX.AccesoTablas.TRegTicketPromedioDashboard)
        Dim oListReg As System.Collections.Generic.List(Of Object)

        ' Apart from the record type and the TicketPromedio_ columns, the arguments match
        ' LoadAllVentasDashboard. This includes the second lambda returning oReg and the suc_id
        ' lambda mapping DBNull to 0.
        oListReg = LoadDataTable("gsp_dashboard_LoadTicketPromedioDashboard_detbug", Function(DataReaderArgs As Object) New WELVAVEX.AccesoTablas.TRegTicketPromedioDashboard With _
                       {.Emp_Id = DataReaderArgs("Emp_id"),
                        .Suc_Id = DataReaderArgs("Suc_Id"),
                        .Periodo = DataReaderArgs("Venta_Periodo"),
                        .Suc_Nombre = DataReaderArgs("Suc_Nombre"),
                        .Suc_Direccion = DataReaderArgs("Suc_Direccion"),
                        .Tipo_Sucursal_Id = DataReaderArgs("Tipo_Sucursal_Id"),
                        .Tipo_Sucursal_Nombre = DataReaderArgs("Tipo_Sucursal_Nombre"),
                        .Zona_Id = DataReaderArgs("Zona_Id"),
                        .Zona_Nombre = DataReaderArgs("Zona_Nombre"),
                        .Nivel1_Nombre = DataReaderArgs("Nivel1_Nombre"),
                        .Nivel2_Nombre = DataReaderArgs("Nivel2_Nombre"),
                        .Nivel3_Nombre = DataReaderArgs("Nivel3_Nombre"),
                        .Exento = DataReaderArgs("Venta_Exento"),
                        .Descuento = DataReaderArgs("Venta_Descuento"),
                        .Gravado = DataReaderArgs("Venta_Gravado"),
                        .Impuesto = DataReaderArgs("Venta_Impuesto"),
                        .Dias_Habiles = DataReaderArgs("TicketPromedio_Dias_Habiles"),
                        .Dias_Transacurridos = DataReaderArgs("TicketPromedio_Dias_Transacurridos"),
                        .Monto = DataReaderArgs("TicketPromedio_Monto"),
                        .TicketProm = DataReaderArgs("TicketPromedio_TicketProm"),
                        .CantidadClientes = DataReaderArgs("TicketPromedio_CantidadClientes"),
                        .FechaGeneracion = DataReaderArgs("TicketPromedio_Fecha_Generacion")
                       },
                       Function(oReg As WELVAVEX.AccesoTablas.TRegTicketPromedioDashboard) oReg,
                       Function(DataReaderArgs As Object) CInt(IIf(IsDBNull(DataReaderArgs("suc_id")), 0, DataReaderArgs("suc_id")))
        )

        ' Casts to TRegTicketPromedioDashboard. An empty result gives an empty list.
        oList = System.Linq.Enumerable.ToList(System.Linq.Enumerable.Cast(Of WELVAVEX.AccesoTablas.TRegTicketPromedioDashboard)(oListReg))

        ' As with the other loaders, each call runs the procedure again and returns a fresh list.
        Return oList
    End Function

#End Region


End Class
