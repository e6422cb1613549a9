Imports System.Data.SqlClient
Imports WELVAVEX.AccesoTablas
Imports Xunit
Imports ServiciosWCF

''' <summary>
''' Contabilidad cost centres, PlanLealtad general params and ConsultaArticulo initial params,
''' through the service classes as the site creates them, over the stand-in. These jobs read the
''' shared Parametro_Generales: each test puts back what it changes. Companies 25600-25699 are
''' these tests' own.
''' </summary>
Public Class ServiciosParametrosTests
    Implements IClassFixture(Of RegistroSistemas)

    Private Shared Function Token() As String
        Return New WCFSeguridad().Seg_Usuario_Login(1, "admin", "Welvavex1", 0).Llave
    End Function

    Private Shared Function Leer(pSql As String, ParamArray pValores() As Object) As DataTable
        Using vConexion As New SqlConnection(RegistroMaestro.Cadena)
            vConexion.Open()
            Dim vComando As New SqlCommand(pSql, vConexion)
            For i As Integer = 0 To pValores.Length - 1
                vComando.Parameters.AddWithValue("@p" & i, pValores(i))
            Next
            Dim vTabla As New DataTable
            vTabla.Load(vComando.ExecuteReader())
            Return vTabla
        End Using
    End Function

    ''' <summary>Runs pPrueba with the given rows in Parametro_Generales and puts the previous rows back.</summary>
    Private Shared Sub ConParametros(pParametros As Dictionary(Of String, String), pPrueba As Action)
        Dim vAntes = Leer("Select Parametro_Nombre, Parametro_Valor From Parametro_Generales")
        Try
            For Each vParametro In pParametros
                Leer("Delete From Parametro_Generales Where Parametro_Nombre = @p0", vParametro.Key)
                Leer("Insert Into Parametro_Generales (Parametro_Nombre, Parametro_Valor) Values (@p0, @p1)", vParametro.Key, vParametro.Value)
            Next
            pPrueba()
        Finally
            Leer("Delete From Parametro_Generales")
            For Each vFila As DataRow In vAntes.Rows
                Leer("Insert Into Parametro_Generales (Parametro_Nombre, Parametro_Valor) Values (@p0, @p1)", vFila("Parametro_Nombre"), vFila("Parametro_Valor"))
            Next
        End Try
    End Sub

    ' Cost centres: the financial interface picks the catalogue, SAP_Catalogo_Centro_Costo of the
    ' chain and dimension for SAP, the local Catalogo_Centro_Costo (parent read from Padres) for SIIGO.
    <Fact>
    Public Sub Contabilidad_CentrosDeCosto_SeLeenDelCatalogoDeLaInterfaz()
        Leer("Delete From SAP_Catalogo_Centro_Costo Where Emp_Id = 25600")
        Leer("Delete From Catalogo_Centro_Costo Where Empresa = 25600")
        Leer("Insert Into SAP_Catalogo_Centro_Costo (Emp_Id, Cadena_Id, ID, Centro_Costo, Nombre, Padres, Nivel, Dimension_ID, Dimension_Nombre, Estado) " &
             "Values (25600, 1, 'CC10', 'CC10', 'Ventas', '', 2, 1, 'Centro Costo', 1), (25600, 1, 'CC20', 'CC20', 'Bodega', '', 2, 1, 'Centro Costo', 0)")
        Leer("Insert Into Catalogo_Centro_Costo (Empresa, ID, Centro_Costo, Nombre, Padres, Nivel, Estado, Fecha_Actualizacion) " &
             "Values (25600, 1, '100', 'Administracion', '000000', 1, '1', '2024-01-01'), (25600, 2, '110', 'Contabilidad', '000001', 2, '1', '2024-01-01')")
        Dim s = New WCFContabilidad()

        ConParametros(New Dictionary(Of String, String) From {{"Interfaz_Financiera", TTipoInterfaz.SAP.ToString}},
            Sub()
                Assert.Equal("Ventas", s.CentroCostoConta_ListKey(Token(), "CC10", 25600, 1, 1).Nombre)
                Assert.Null(s.CentroCostoConta_ListKey(Token(), "CC10", 25600, 1, 2))
                Dim vNiveles = s.CentroCostoConta_List_Niveles(Token(), New ParamFilter With {.Empresa = 25600, .Cadena = 1, .Id = 1}).Tables(0)
                Assert.Equal({"CC10"}, vNiveles.Rows.Cast(Of DataRow).Select(Function(f) CStr(f("Centro_Costo"))).ToArray())
            End Sub)
        ConParametros(New Dictionary(Of String, String) From {{"Interfaz_Financiera", TTipoInterfaz.SIIGO.ToString}},
            Sub()
                Assert.Equal("Contabilidad", s.CentroCostoConta_ListKey(Token(), "110", 25600, 25600, 0).Nombre)
                Dim vNiveles = s.CentroCostoConta_List_Niveles(Token(), New ParamFilter With {.Empresa = 25600}).Tables(0)
                Assert.Equal({"100 Administracion 0", "110 Contabilidad 1"},
                             vNiveles.Rows.Cast(Of DataRow).Select(Function(f) f("Centro_Costo").ToString & " " & CStr(f("Nombre")) & " " & f("Padre").ToString).ToArray())
            End Sub)
    End Sub

    ' Loyalty general params: Save rewrites the settings table and List reads the values back; a
    ' wrong key saves nothing.
    <Fact>
    Public Sub PlanLealtad_LosParametrosGuardadosSeListan()
        ConParametros(New Dictionary(Of String, String),
            Sub()
                Dim s = New WCFPlanLealtad()
                Dim vDatos = s.ParametroGeneral_List(Token())
                vDatos.Monedero_Nombre = "Monedero 25601"
                vDatos.MailPort = 2560
                vDatos.MailRequiereSSL = True
                Assert.Equal("", s.ParametroGeneral_Save(Token(), vDatos))

                Dim vLeidos = s.ParametroGeneral_List(Token())
                Assert.Equal("Monedero 25601", vLeidos.Monedero_Nombre)
                Assert.Equal(2560, vLeidos.MailPort)
                Assert.True(vLeidos.MailRequiereSSL)

                vDatos.Monedero_Nombre = "Otro"
                Assert.Equal("Conexion invalid!", s.ParametroGeneral_Save("no-es-una-llave", vDatos))
                Assert.Equal("Monedero 25601", s.ParametroGeneral_List(Token()).Monedero_Nombre)
            End Sub)
    End Sub

    ' Article lookup start-up: the initial params are read with no key, from the settings table.
    <Fact>
    Public Sub ConsultaArticulo_LosParametrosInicialesSeLeenSinLlave()
        ConParametros(New Dictionary(Of String, String) From {{"Tiempo_Consulta_Art", "25"}, {"Nivel1_Name", "Region 25602"}},
            Sub()
                Dim vParametros = New WCFConsultaArticulo().ParametroGeneral_List_Inicial()
                Assert.Equal(25.0, vParametros.Tiempo_Consulta_Art)
                Assert.Equal("Region 25602", vParametros.Nivel1_Name)
            End Sub)
    End Sub
End Class
