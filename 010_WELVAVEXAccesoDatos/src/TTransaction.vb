' Picks a connection string for a named system, wraps it in an SQL Server or Oracle access object
' kept open, and forwards transaction begin, commit and rollback to it. The string constructor
' first looks for a known name in the application settings, or takes the passed string for the two
' interface names. If that leaves nothing but blanks, it falls back to the registry, where a
' per-system key gives both the string and the engine type. The other constructors take an
' existing access object or one from Rutinas.CrearObjetoConexion.
Imports Microsoft.Win32
''' <summary>
''' Members are used by their name text: the constructor compares pSystem against ToString of eleven
''' of the first fifteen, so LDCISC, LDSINC, LDSINCRONIZA and LDRECURSOS go to the registry like the
''' rest.
''' </summary>
Public Enum GalvoVel
    LDGENERAL = 0
    LDOPERACION = 1
    LDFAS = 2
    LDCISC = 3
    LDSINC = 4
    LDSINCRONIZA = 5
    LDRECURSOS = 6
    LDFASCATALOGO = 7
    LDLEALTAD = 8
    LDECOMMERCE = 9
    LDDASHBOARD = 10
    LDFACTURAELECTRONICA = 11
    LDCHATBOT = 12
    LDINTERFAZCEDI = 13
    LDINTERFAZCEDI_ORACLE = 14
    ' Other systems the callers name; each is looked up in the registry by its own text.
    Interface_JDE = 15
    CuentasXCobrar = 16
    AF = 17
    CB = 18
    Contabilidad = 19
    Planillas = 20
    CXC = 21
    ldCobrosPagosCxC = 22
    ldCobrosPagosCxP = 23
    LDSeguridad = 24
    LDGenerales = 25
    Generales = 26
    RH = 27
    Planilla = 28
    Oficina = 29
    Seguridad = 30
    General = 31
    Bancos = 32
    ERP = 33
    INVENTARIOS = 34
    LDSistemaFE = 35
    Compras = 36
    Comunicacion = 37
    SincronizaAdmin = 38
    Facturacion = 39
    LD_Dashboard = 40
    Ecommerce = 41
    LDCOM = 42
    FacturacionElectronica = 43
    Express = 44
    Facturacion_Electronica = 45
    LD = 46
    LDFE = 47
    LD_Facturacion = 48
    INVENTARIO = 49
    Otros = 50
    PlanLealtad = 51
    PrecioVB = 52
    Prevendedor = 53
    Recurso = 54
    LDPartner = 55
    SAP = 56
    Maestro = 57
    Replicacion = 58
    Punto_Venta = 59
    LD_ChatBot = 60
    bdFacturacionElectronica = 61
    bdSistema = 62
    Basedatos = 63
    Dashboard = 64
    SegLiquidacion = 65
    Galvovel = 66
    Interfaz_CEDI = 67
    InterfazCedi = 68
End Enum
Public Class TTransaction
    Protected _Conexion As Acceso_Generico
    Protected _TypeBD As TipoBaseDatos

    Protected _ConexionStr As String

    Public ReadOnly Property Conexion() As Acceso_Generico
        Get
            Return Me._Conexion
        End Get
    End Property

    ''' <summary>
    ''' The Select has no Case Else, so an unlisted name leaves _ConexionStr Nothing, and Trim turns
    ''' that into "". A listed setting that is blank, or LDINTERFAZCEDI given no pConexionStr, also
    ''' takes the registry path under its own name.
    ''' </summary>
    Sub New(ByVal pSystem As String, Optional pConexionStr As String = "")
        Select Case pSystem
            Case GalvoVel.LDOPERACION.ToString
                Me._ConexionStr = My.Settings.LDOPERACION
            Case GalvoVel.LDGENERAL.ToString
                Me._ConexionStr = My.Settings.LDGENERAL
            Case GalvoVel.LDFAS.ToString
                Me._ConexionStr = My.Settings.LDFAS
            Case GalvoVel.LDFASCATALOGO.ToString
                Me._ConexionStr = My.Settings.LDFASCATALOGO
            Case GalvoVel.LDECOMMERCE.ToString
                Me._ConexionStr = My.Settings.LDECOMMERCE
            Case GalvoVel.LDLEALTAD.ToString
                Me._ConexionStr = My.Settings.LDLEALTAD
            Case GalvoVel.LDDASHBOARD.ToString
                Me._ConexionStr = My.Settings.LDDASHBOARD
            Case GalvoVel.LDFACTURAELECTRONICA.ToString
                Me._ConexionStr = My.Settings.LDFACTURAELECTRONICA
            Case GalvoVel.LDCHATBOT.ToString
                Me._ConexionStr = My.Settings.LDCHATBOT
            Case GalvoVel.LDINTERFAZCEDI.ToString
                Me._ConexionStr = pConexionStr
            Case GalvoVel.LDINTERFAZCEDI_ORACLE.ToString
                Me._ConexionStr = pConexionStr
        End Select

        If Trim(Me._ConexionStr) <> String.Empty Then

            ' On this path only the Oracle interface name gets Oracle; every string from the
            ' settings is opened as SQL Server.
            If pSystem = GalvoVel.LDINTERFAZCEDI_ORACLE.ToString Then
                Me._TypeBD = TipoBaseDatos.ORACLE
                Me._Conexion = New Acceso_ORACLE(_ConexionStr, _TypeBD)
            Else

                Me._TypeBD = TipoBaseDatos.MSSQL
                Me._Conexion = New Acceso_MSSQLServer(_ConexionStr, _TypeBD)
            End If

            Me._Conexion.MantenerConexionAbierta = True
        Else
            Me.CargarConnRegEdit(pSystem)
        End If
    End Sub

    Public Sub CargarConnRegEdit(ByVal pSystem As String)
        Dim _key As RegistryKey = Registry.LocalMachine

        ' OpenSubKey returns Nothing for an absent key, so any missing level throws
        ' NullReferenceException on its next use.
        _key = _key.OpenSubKey("Software")
        Dim _parent As RegistryKey = _key
        _key = _parent.OpenSubKey("CyvoDor")
        ' Each parent is closed as soon as its child is opened, so only the final per-system key
        ' stays open, until its two values are read.
        _parent.Close()
        _parent = _key
        _key = _parent.OpenSubKey("Config")
        _parent.Close()
        _parent = _key
        _key = _parent.OpenSubKey(pSystem)
        _parent.Close()

        Me._ConexionStr = CStr(_key.GetValue("Conexion"))
        Dim _tipo As Object = _key.GetValue("Tipo")
        _key.Close()
        ' Tipo is compared to "MSSQL" ignoring case; any other text, for example "Oracle" or
        ' "SQL", selects Oracle. A missing Tipo value makes GetValue return Nothing, and ToString
        ' then throws.
        If _tipo.ToString.ToUpper = TipoBaseDatos.MSSQL.ToString.ToUpper Then
            Me._TypeBD = TipoBaseDatos.MSSQL
            Me._Conexion = New Acceso_MSSQLServer(_ConexionStr, _TypeBD)
        Else
            Me._TypeBD = TipoBaseDatos.ORACLE
            Me._Conexion = New Acceso_ORACLE(_ConexionStr, _TypeBD)
        End If

        Me._Conexion.MantenerConexionAbierta = True
    End Sub

    ''' <summary>
    ''' Shares the caller's access object instead of creating one, so setting
    ''' MantenerConexionAbierta here also changes it for every other holder.
    ''' </summary>
    Sub New(ByVal pConexion As Acceso_Generico)
        Me._Conexion = pConexion
        Me._Conexion.MantenerConexionAbierta = True
    End Sub

    Sub New()
        Me._Conexion = Rutinas.CrearObjetoConexion
        Me._Conexion.MantenerConexionAbierta = True
    End Sub

    ''' <summary>
    ''' Begin, Commit and RollBack pass straight to the access object; pairing them correctly is
    ''' left to the caller and that object.
    ''' </summary>
    Public Sub BeginTransaction()
        Me._Conexion.BeginTransaction()
    End Sub

    Public Sub Commit()
        Me._Conexion.Commit()
    End Sub

    Public Sub RollBack()
        Me._Conexion.RollBack()
    End Sub
End Class
