' Checks that writing the row of one company, member or address leaves the rows of the others
' unchanged. Each test writes through fresh objects made by helpers that call Col.Initialize and
' then set only key and tested fields. Random card, member and name values keep reruns apart,
' while the companies themselves are fixed at 28301-28306. The last two tests write or clear rows
' directly with TInsert and TDelete, then read them through the class under test.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.PlanLealtad
Imports Xunit

''' <summary>Rows of one company, member or address are left as they are when another is written, in companies 28300-28399.</summary>
Public Class SocioYDireccionTests
    Private Shared ReadOnly _Cadena As String = If(Environment.GetEnvironmentVariable("SQLSTANDIN_CONNECTION"),
        "Data Source=127.0.0.1,1433;Initial Catalog=WELVAVEX;User ID=sa;Password=StandIn1;Connect Timeout=5")
    Private Shared ReadOnly _Azar As New Random()

    Private Shared Function Conexion() As Acceso_Generico
        ' Every call opens a new connection chain, so each object below works on its own
        ' connection.
        Return New TTransaction(New Acceso_MSSQLServer(_Cadena, TipoBaseDatos.MSSQL)).Conexion
    End Function

    Private Shared Function Numero() As Integer
        SyncLock _Azar
            ' The lock guards the shared Random; values run from 100000 to 999999998, so adding 1
            ' for a second member stays within Integer.
            Return _Azar.Next(100000, 999999999)
        End SyncLock
    End Function

    <Fact>
    Public Sub CambiarLaboratorioDeUnaEmpresa_NoCambiaElDeOtraEmpresa()
        Dim vTarjeta As String = "T" & Numero()
        ' The same card and laboratory are inserted in both companies, so only the company tells
        ' the two rows apart.
        For Each vEmpresa In {28301, 28302}
            Dim vLaboratorio As New TMonederoTarjetaXLaboratorio(Conexion())
            vLaboratorio.Col.Initialize()
            vLaboratorio.Col.Emp_Id = vEmpresa : vLaboratorio.Col.MonederoTarj_Id = vTarjeta
            vLaboratorio.Col.Laboratorio_Id = 1 : vLaboratorio.Col.MTXL_Tarjeta = "L-" & vEmpresa
            Assert.True(vLaboratorio.Insert(), vLaboratorio.MSG_Error)
        Next

        Dim vCambio As New TMonederoTarjetaXLaboratorio(Conexion())
        vCambio.Col.Initialize()
        vCambio.Col.Emp_Id = 28301 : vCambio.Col.MonederoTarj_Id = vTarjeta
        vCambio.Col.Laboratorio_Id = 1 : vCambio.Col.MTXL_Tarjeta = "NUEVO"
        Assert.True(vCambio.Modify(), vCambio.MSG_Error)

        ' 28301 must show the new value while 28302 keeps the one written for it.
        Assert.Equal("NUEVO", vCambio.Lista(28301, vTarjeta)(0).MTXL_Tarjeta)
        Assert.Equal("L-28302", vCambio.Lista(28302, vTarjeta)(0).MTXL_Tarjeta)
    End Sub

    Private Shared Function Favorito(pSocio As Integer, pReferencia As String, pMes As Integer) As TSocioFrecuenteFavoritos
        Dim vFavorito As New TSocioFrecuenteFavoritos(Conexion())
        vFavorito.Col.Initialize()
        ' Every favourite is in company 28303 with service 1 and day 1; the member, reference and
        ' month vary.
        vFavorito.Col.Emp_Id = 28303 : vFavorito.Col.Socio_Id = pSocio : vFavorito.Col.Servicio_Id = 1
        vFavorito.Col.Favorito_Referencia = pReferencia : vFavorito.Col.Favorito_Mes = pMes : vFavorito.Col.Favorito_Dia = 1
        Return vFavorito
    End Function

    <Fact>
    Public Sub FavoritoDeUnSocio_SeCambiaYBorraSinTocarElDeOtroSocio()
        Dim vSocio As Integer = Numero()
        Dim vReferencia As String = "R" & Numero()
        Assert.True(Favorito(vSocio, vReferencia, 1).Insert())
        ' The neighbouring member shares the reference but has month 2, so the checks below can
        ' tell the rows apart.
        Assert.True(Favorito(vSocio + 1, vReferencia, 2).Insert())

        Assert.True(Favorito(vSocio, vReferencia, 5).Modify())
        ' The object built with zero values only serves to call Lista for a company and member.
        Dim vOtro = Favorito(0, "", 0).Lista(28303, vSocio + 1)
        Assert.Equal(2, Assert.Single(vOtro).Favorito_Mes)
        Assert.Equal(5, Assert.Single(Favorito(0, "", 0).Lista(28303, vSocio)).Favorito_Mes)

        Assert.True(Favorito(vSocio, vReferencia, 0).Remove())
        ' After Remove, vSocio has no favourite left while vSocio + 1 still has exactly one.
        Assert.Empty(Favorito(0, "", 0).Lista(28303, vSocio))
        Assert.Single(Favorito(0, "", 0).Lista(28303, vSocio + 1))
    End Sub

    Private Shared Function Direccion(pEmpresa As Integer, pSocio As Long, pNombre As String) As TUbicacion_PL
        Dim vUbicacion As New TUbicacion_PL(Conexion())
        vUbicacion.Col.Initialize()
        vUbicacion.Col.Emp_id = pEmpresa : vUbicacion.Col.Socio_Id = pSocio
        vUbicacion.Col.Ubicacion_Nombre = pNombre : vUbicacion.Col.Ubicacion_Principal = True
        Return vUbicacion
    End Function

    <Fact>
    Public Sub DireccionPrincipalConNombreRepetido_SeRechazaYLaPrincipalQueda()
        Dim vSocio As Long = Numero()
        Assert.True(Direccion(28304, vSocio, "Casa").Insert())

        Dim vRepetida = Direccion(28304, vSocio, "Casa")
        ' A second main address with the same name for the same member is refused, and MSG_Error
        ' explains why.
        Assert.False(vRepetida.Insert())
        Assert.Contains("ya existe", vRepetida.MSG_Error)

        ' The refused insert must not have added a row or cleared the main flag of the first one.
        Assert.True(Assert.Single(Direccion(28304, vSocio, "").Lista_Por_Socio()).Ubicacion_Principal)
    End Sub

    <Fact>
    Public Sub DireccionesDeLaEmpresa_SeListanConLasQueNoTienenSocio()
        ' An address as the Express part writes it (019 TUbicacion): no member, company, postal code,
        ' main flag or phone.
        Dim vNombre As String = "Express " & Numero()
        Dim vExpress As New TInsert(Conexion())
        vExpress.Table = "Exp_Ubicacion"
        ' CObj on the first pair makes the array's element type (String, Object), so integer and
        ' string values fit together.
        For Each vPar In {("Emp_Id", CObj(28305)), ("Ubicacion_Id", CObj("1")), ("Ubicacion_Nombre", vNombre),
                          ("Nivel1_Id", 1), ("Nivel2_Id", 1), ("Nivel3_Id", 1), ("Ubicacion_Barrio", "Centro")}
            vExpress.Into(vPar.Item1, New TValue(vPar.Item2))
        Next
        Assert.True(vExpress.Execute(), vExpress.MSG_Error)

        Dim vEmpresa = Direccion(28305, 0, "")
        Dim vLista = vEmpresa.Lista()
        Assert.True(vLista IsNot Nothing, vEmpresa.MSG_Error)
        ' The company list must include this row, whose member is 0 and whose main flag is off.
        Dim vSinSocio = Assert.Single(vLista.Where(Function(pReg) pReg.Ubicacion_Nombre = vNombre))
        Assert.Equal(0, vSinSocio.Socio_Id)
        Assert.False(vSinSocio.Ubicacion_Principal)
    End Sub

    <Fact>
    Public Sub CorreoDeRegistro_GuardaLasMayusculasDeLaPlantilla()
        Dim vBorrar As New TDelete(Conexion())
        vBorrar.Table = "EsquemaEmail"
        ' Clearing template type 28306 first lets reruns start from the same two sections.
        vBorrar.Where(New TField("Email_Tipo"), OperadoresFiltros.Igual, New TValue(28306))
        Assert.True(vBorrar.Execute(), vBorrar.MSG_Error)
        For Each vFila In {(1, "<a href=""https://Tienda.example/Registro"">Bienvenido</a>", "", False),
                           (2, "<p>[Mensaje] Gracias</p>", "[Mensaje]", True)}
            Dim vPoner As New TInsert(Conexion())
            vPoner.Table = "EsquemaEmail"
            For Each vPar In {("Email_Tipo", CObj(28306)), ("Email_Seccion", vFila.Item1), ("Email_Posicion", 1), ("Email_Html", vFila.Item2),
                              ("Email_Etiquetas", vFila.Item3), ("Email_Cambiar_Posicion", vFila.Item4)}
                vPoner.Into(vPar.Item1, New TValue(vPar.Item2))
            Next
            Assert.True(vPoner.Execute(), vPoner.MSG_Error)
        Next

        ' The expected mail joins the sections in order, keeps the capitals in the section 1 link
        ' and replaces [Mensaje] with the greeting; the subject argument does not appear in it.
        Assert.Equal("<a href=""https://Tienda.example/Registro"">Bienvenido</a><p>Hola Ana Gracias</p>",
                     New TGeneral(Conexion()).HTML_Correo_Registro(28306, "Hola Ana", "Asunto"))
    End Sub
End Class
