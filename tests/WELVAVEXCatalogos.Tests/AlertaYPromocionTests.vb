' Checks catalog classes from WELVAVEX.Catalogos against the database, taking company ids from
' Empresa_Nueva and treating two calls as two different companies. Escalar runs raw SQL with its
' extra arguments bound as @p0, @p1 in order, both to set up rows and to read results back.
' Conexion supplies the connection for the classes under test. The tests cover deletes scoped to
' one company, inserts that must not be refused as duplicates, and a Modify that must persist a
' flag.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports Xunit

Public Class AlertaYPromocionTests

    <Fact>
    Public Sub Noticias_SalvarLocalizaciones_NoBorraLasDeOtraEmpresa()
        Dim vEmpresa = Empresa_Nueva()
        Dim vOtra = Empresa_Nueva()
        ' A news row for the other company at branch 5 must survive saving locations for vEmpresa.
        Escalar("Insert Into Noticias_x_Sucursal (Emp_Id, Suc_Id, Noticias_Id, NxS_Fec_Actualizacion) Values (@p0, 5, 1, GetDate())", vOtra)
        Dim vDatos As New DataSet
        vDatos.Tables.Add(New DataTable)
        vDatos.Tables(0).Columns.Add("Noticias_Id", GetType(Long))
        vDatos.Tables(0).Columns.Add("Emp_Id", GetType(Integer))
        vDatos.Tables(0).Columns.Add("Suc_Id", GetType(Integer))
        ' The single row links news 1 to vEmpresa at branch 2.
        vDatos.Tables(0).Rows.Add(1, vEmpresa, 2)
        Dim vNoticias As New TNoticias(Conexion())
        vNoticias.Data = vDatos
        Assert.True(vNoticias.Salvar_Localizaciones(), vNoticias.MSG_Error)
        ' One row still present for the other company shows Salvar_Localizaciones removed nothing
        ' outside vEmpresa.
        Assert.Equal(1, CInt(Escalar("Select Count(*) From Noticias_x_Sucursal Where Emp_Id = @p0 And Noticias_Id = 1", vOtra)))
    End Sub

    <Fact>
    Public Sub TipoAlerta_MismaPrioridadEnOtraEmpresa_SeInserta()
        Dim vOtro As New TPVTipoAlerta(Conexion())
        ' Same name and priority 1 in two companies; the second insert passing shows priority is
        ' checked per company.
        vOtro.Col = New TRegPVTipoAlerta With {.Emp_Id = Empresa_Nueva(), .Nombre = "Vencimiento", .Prioridad = 1, .Activa = True}
        Assert.True(vOtro.Insert(), vOtro.MSG_Error)
        Dim vTipo As New TPVTipoAlerta(Conexion())
        vTipo.Col = New TRegPVTipoAlerta With {.Emp_Id = Empresa_Nueva(), .Nombre = "Vencimiento", .Prioridad = 1, .Activa = True}
        Assert.True(vTipo.Insert(), vTipo.MSG_Error)
    End Sub

    <Fact>
    Public Sub PromocionPatrocinador_TrasOtraYaTerminada_SeInserta()
        Dim vEmpresa = Empresa_Nueva()
        Dim vEnero As New TPromocionPatrocinador(Conexion())
        ' January and March do not overlap, so the second promotion for the same company must be
        ' accepted.
        vEnero.Col = New TRegPromocionPatrocinador With {.Emp_Id = vEmpresa, .Nombre = "Enero", .Fecha_Inicio = #1/1/2025#, .Fecha_Final = #1/31/2025#}
        Assert.True(vEnero.Insert(), vEnero.MSG_Error)
        Dim vMarzo As New TPromocionPatrocinador(Conexion())
        vMarzo.Col = New TRegPromocionPatrocinador With {.Emp_Id = vEmpresa, .Nombre = "Marzo", .Fecha_Inicio = #3/1/2025#, .Fecha_Final = #3/31/2025#}
        Assert.True(vMarzo.Insert(), vMarzo.MSG_Error)
    End Sub

    <Fact>
    Public Sub ObservacionesXGrupo_List_MuestraLasNoAsociadas()
        Dim vTipo = "T" & Guid.NewGuid().ToString("N").Substring(0, 12)
        ' The next free Observ_Id is the maximum plus one, or 1 on an empty table.
        Dim vObservacion = CInt(Escalar("Select IsNull(Max(Observ_Id), 0) + 1 From Factura_Observacion"))
        ' The random type makes this observation the only match for the filter, and it is linked
        ' to no group.
        Escalar("Insert Into Factura_Observacion (Observ_Id, Observ_Nombre, Observ_Tipo, Observ_Orden) Values (@p0, 'Sin sal', @p1, 1)", vObservacion, vTipo)
        Dim vGrupos As New TObservacionXGrupos(Conexion())
        ' With Id 1 and Filtro set to the type, the one observation comes back with Asociado 0.
        Assert.True(vGrupos.List(New ParamFilter With {.Empresa = Empresa_Nueva(), .Id = 1, .Filtro = vTipo}), vGrupos.MSG_Error)
        Assert.Equal(1, vGrupos.Data.Tables(0).Rows.Count)
        Assert.Equal(0, CInt(vGrupos.Data.Tables(0).Rows(0)("Asociado")))
    End Sub


    <Fact>
    Public Sub PromocionVolumenTipoCliente_Modify_GuardaElActivo()
        Dim vEmpresa = Empresa_Nueva()
        ' Clears the company's rows first so the final read finds only this link.
        Escalar("Delete From Promocion_Volumen_Tipo_Cliente Where Emp_Id = @p0", vEmpresa)
        Dim vEnlace As New TPromocionVolumenTipoCliente(Conexion())
        vEnlace.Col = New TRegPromocionVolumenTipoCliente With {.Emp_Id = vEmpresa, .Promocion_Id = 1, .Tipo_Cliente = 2, .Activo = True}
        Assert.True(vEnlace.Insert(), vEnlace.MSG_Error)
        ' Flipping Activo and calling Modify must store Promocion_Activo as false.
        vEnlace.Col.Activo = False
        Assert.True(vEnlace.Modify(), vEnlace.MSG_Error)
        Assert.False(CBool(Escalar("Select Promocion_Activo From Promocion_Volumen_Tipo_Cliente Where Emp_Id = @p0", vEmpresa)))
    End Sub
End Class
