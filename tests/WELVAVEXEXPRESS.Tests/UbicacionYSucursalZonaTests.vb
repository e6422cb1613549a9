' Database-backed tests for delivery locations and branch-to-zone rows, using Base's
' Empresa_Nueva, Conexion, Escalar, CallCenter_Nuevo and Zona_Nueva from this project. One test
' seeds a location with a non-numeric id, inserts two more through TUbicacion, then lists them by
' company and reads one back by key. The other test inserts a branch-zone row, changes its order
' with Modify and reads it back by its full key.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.EXPRESS
Imports Xunit

''' <summary>Delivery locations and branch zones of part 019.</summary>
Public Class UbicacionYSucursalZonaTests

    <Fact>
    Public Sub Ubicacion_Alta_NumeraTrasLasUbicacionesDeLaEmpresa_YSeLista()
        Dim vEmpresa = Empresa_Nueva()
        ' The location of an e-commerce order, as 019 TExpOrden writes it.
        Escalar("INSERT INTO Exp_Ubicacion (Emp_Id, Ubicacion_Id, Ubicacion_Nombre) VALUES (@p0, 'EC0000000000733', 'Casa')", vEmpresa)

        Dim vIds As New List(Of String)
        For Each vNombre In {"Oficina", "Bodega"}
            Dim vUbicacion As New TUbicacion(Conexion())
            vUbicacion.Col.Emp_id = vEmpresa
            vUbicacion.Col.Ubicacion_Nombre = vNombre
            vUbicacion.Col.Ubicacion_Ultima_Orden = Today
            Assert.True(vUbicacion.Insert(), vUbicacion.MSG_Error)
            vIds.Add(vUbicacion.Col.Ubicacion_Id)
        Next
        ' The seeded EC id does not shift numbering: the inserted locations get the strings "1"
        ' and "2", while the company listing counts all three rows.
        Assert.Equal({"1", "2"}, vIds.ToArray())

        Dim vLista As New TUbicacion(Conexion())
        Assert.True(vLista.List(New ParamFilter With {.Empresa = vEmpresa, .TipoFiltro = TParam.Empresa}), vLista.MSG_Error)
        Assert.Equal(3, vLista.Data.Tables(0).Rows.Count)

        Dim vLectura As New TUbicacion(Conexion())
        vLectura.Col.Emp_id = vEmpresa
        vLectura.Col.Ubicacion_Id = "2"
        Assert.True(vLectura.ListKey(), vLectura.MSG_Error)
        Assert.Equal("Bodega", vLectura.Col.Ubicacion_Nombre)
    End Sub

    <Fact>
    Public Sub SucursalZona_Modificar_GuardaElOrden()
        Dim vEmpresa = Empresa_Nueva()
        Dim vCC = CallCenter_Nuevo(vEmpresa, "Oeste").Col.CC_id
        Dim vZona = Zona_Nueva(vEmpresa, vCC).Col.Zona_id

        Dim vSucursalZona As New TSucursalZona(Conexion())
        With vSucursalZona.Col
            .Emp_id = vEmpresa
            .CC_Id = vCC
            .Zona_id = vZona
            .Suc_id = 4
            .Zona_Orden = 1
        End With
        Assert.True(vSucursalZona.Insert(), vSucursalZona.MSG_Error)
        vSucursalZona.Col.Zona_Orden = 7
        ' Modify rewrites Zona_Orden on the row keyed by company, call center, zone and branch, so
        ' a ListKey with that same key reads back 7.
        Assert.True(vSucursalZona.Modify(), vSucursalZona.MSG_Error)

        Dim vLectura As New TSucursalZona(Conexion())
        With vLectura.Col
            .Emp_id = vEmpresa
            .CC_Id = vCC
            .Zona_id = vZona
            .Suc_id = 4
        End With
        Assert.True(vLectura.ListKey(), vLectura.MSG_Error)
        Assert.Equal(7L, vLectura.Col.Zona_Orden)
    End Sub
End Class
