' Reads dashboard data for one company: the last-write times of dashboard XML files in a
' configured folder, the latest generation dates stored in the DSB_General and DSB_Venta tables,
' and the DSB_Venta sales rows for a period. The sales methods first ask TSegUsuario, on a
' separate TTransaction built from Constantes.GalvoVel, for the branches tied to the role and
' user. They keep only rows from those branches. The dashboard tables themselves are read through
' the inherited _Transaccion connection. Each data method catches its own errors, logs them
' through Metodos.Save_Msg, copies the message to _MsgError and returns False or a default date
' instead of throwing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.Seguridad
Imports System.IO
Imports System.Xml
Imports System.Configuration

Partial Public Class TDashboardData
    Inherits WELVAVEX.AccesoTablas.TManagerTable
    ''' <summary>
    ''' Record exposed through Col; the constructor creates an empty one, so Col is not Nothing
    ''' unless a caller assigns Nothing through the setter.
    ''' </summary>
    Dim _Cols As TRegDashboard
    ''' <summary>
    ''' The connection goes to the base constructor; the queries below use the inherited
    ''' _Transaccion and its Conexion, not this argument directly.
    ''' </summary>
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        _Cols = New TRegDashboard
    End Sub

    ''' <summary>
    ''' Always reports failure and writes nothing, so callers that check the result treat every
    ''' insert as failed.
    ''' </summary>
    Public Overloads Overrides Function Insert() As Boolean
        Try
            Return False
        Catch exc As Exception
            Metodos.Save_Msg(Me, exc.Message, exc.Source)
            Me._MsgError = exc.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reports success without touching any table, so a True result does not mean a row was
    ''' changed.
    ''' </summary>
    Public Overloads Overrides Function Modify() As Boolean
        Try
            Return True
        Catch exc As Exception
            Metodos.Save_Msg(Me, exc.Message, exc.Source)
            Me._MsgError = exc.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True unconditionally, like Modify; no row is deleted.
    ''' </summary>
    Public Overloads Overrides Function Remove() As Boolean
        Try

            Return True
        Catch exc As Exception
            Metodos.Save_Msg(Me, exc.Message, exc.Source)
            Me._MsgError = exc.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs no query and returns False.
    ''' </summary>
    Public Overloads Overrides Function ListKey() As Boolean
        Try

        Catch exc As Exception
            Metodos.Save_Msg(Me, exc.Message, exc.Source)
            Me._MsgError = exc.Message
            Return False
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Param is not read; the result is always False.
    ''' </summary>
    Public Overloads Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try

        Catch exc As Exception
            Metodos.Save_Msg(Me, exc.Message, exc.Source)
            Me._MsgError = exc.Message
            Return False
        End Try
        Return False
    End Function

    Public Property Col() As TRegDashboard
        Get
            Return Me._Cols
        End Get
        Set(ByVal Value As TRegDashboard)
            Me._Cols = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the file's last-write time, not its creation time. The name is matched
    ''' case-insensitively: "Ventas" becomes "VENTAS" and resolves to ventas.xml, while "ticket"
    ''' maps to the plural tickets.xml. Any other name keeps the 1900-01-01 default. A Nothing name
    ''' throws inside the Try, which also returns the default after logging.
    ''' </summary>
    Public Function Consulta_Fecha_Creacion_Archivo(ByVal pNombreArchivo As String) As Date
        Dim fec As Date = "1900-01-01"

        Try

            ' The folder comes from the DashboardRutaFolderXML app setting and passes through
            ' VerificarRuta before a backslash and the file name are appended.
            Dim LRutaRaiz As String = ConfigurationManager.AppSettings("DashboardRutaFolderXML")
            LRutaRaiz = VerificarRuta(LRutaRaiz)
            Select Case pNombreArchivo.ToUpper
                Case "ventas".ToUpper
                    ' File.GetLastWriteTime does not throw for a missing file; it returns midnight
                    ' 1 January 1601 UTC converted to local time, so callers see that value rather
                    ' than the default.
                    fec = IO.File.GetLastWriteTime(LRutaRaiz & "\ventas.xml")
                Case "metas".ToUpper
                    fec = IO.File.GetLastWriteTime(LRutaRaiz & "\metas.xml")
                Case "mermas".ToUpper
                    fec = IO.File.GetLastWriteTime(LRutaRaiz & "\mermas.xml")
                Case "ticket".ToUpper
                    fec = IO.File.GetLastWriteTime(LRutaRaiz & "\tickets.xml")
            End Select
        Catch ex As Exception

            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
        End Try


        Return fec

    End Function

    ''' <summary>
    ''' The result depends only on pEmp_Id and the DSB_General contents; no branch filter is
    ''' applied, unlike Consulta_Fecha_Ventas.
    ''' </summary>
    Public Function Consulta_Fecha_General(ByVal pEmp_Id As Integer, pRol_Id As Integer, pUsuario_Id As Integer) As Date
        Dim lstGeneral As List(Of TRegGeneralDashboard)

        Dim Fecha As Date = "1900-01-01"

        Dim listSucursales As New List(Of Integer)
        Try
            Dim TN_General As TTransaction = New TTransaction(Constantes.GalvoVel.ToString, "")
            Dim UsuariosLocalizacion As New TSegUsuario(TN_General.Conexion)
            ' When the table does not exist, the default date is returned without logging
            ' anything.
            If Me._Transaccion.ExisteTabla("DSB_General") Then

                Dim queryO As New TQuery(Me._Transaccion.Conexion)
                queryO.Selected(New TField("A", "General_Fec_Generacion"))
                queryO.Selected(New TField("A", "Emp_Id"))
                queryO.From(New TFrom("DSB_General", "A", True))
                queryO.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Parecido, New TValue(pEmp_Id))
                If queryO.Open Then
                    lstGeneral = (From A In queryO.Data.Rows _
                               Select New TRegGeneralDashboard With { _
                                          .Emp_Id = A("Emp_id"),
                                          .FechaGeneracion = A("General_Fec_Generacion")
                                          }).ToList
                    If lstGeneral.Count >= 1 Then
                        ' Like converts both sides to strings, and digits carry no wildcards, so
                        ' this is exact text equality: Emp_Id 13 does not match pEmp_Id 3. If rows
                        ' exist but none match, Max on the empty sequence throws
                        ' InvalidOperationException, and the Catch returns the default after
                        ' logging.
                        Fecha = (From L In lstGeneral Where L.Emp_Id Like pEmp_Id Select L.FechaGeneracion).Max
                    End If
                End If
            End If

            Return Fecha
        Catch exc As Exception
            Metodos.Save_Msg(Me, exc.Message, exc.Source)
            Me._MsgError = exc.Message
            Return Fecha
        End Try

    End Function
    ''' <summary>
    ''' Reads DSB_Venta directly, not an XML file. Returns True whenever the query opens, even if
    ''' the filtered list is empty. listaRetorno is assigned only in that case, so after a False
    ''' result the caller's list is unchanged.
    ''' </summary>
    Public Function Lista_Ventas_XML(ByRef listaRetorno As List(Of TRegVentasDashboard), ByVal pPeriodo As String, ByVal pEmp_Id As Integer, pRol_Id As Integer, pUsuario_Id As Integer) As Boolean
        Dim listVentas As List(Of TRegVentasDashboard)

        Dim listSucursales As New List(Of Integer)
        Try

            Dim TN_General As TTransaction = New TTransaction(Constantes.GalvoVel.ToString, "")
            Dim UsuariosLocalizacion As New TSegUsuario(TN_General.Conexion)
            ' Branch ids come from the "Asociadas" table of the lookup result, and a null suc_id
            ' becomes 0. If the lookup fails, the list stays empty and every sales row is filtered
            ' out below.
            If UsuariosLocalizacion.Obtener_Localizacion(pRol_Id, pUsuario_Id) Then
                listSucursales = (From a In UsuariosLocalizacion.Data.Tables("Asociadas").Rows Select CInt(IIf(IsDBNull(a("suc_id")), 0, a("suc_id")))).ToList()
            End If

            Dim queryO2 As New TQuery(Me._Transaccion.Conexion)
            queryO2.Selected(New TField("A", "Emp_Id"))
            queryO2.Selected(New TField("A", "Suc_Id"))
            queryO2.Selected(New TField("A", "Venta_Periodo"))
            queryO2.Selected(New TField("A", "Suc_Nombre"))
            queryO2.Selected(New TField("A", "Suc_Direccion"))
            queryO2.Selected(New TField("A", "Tipo_Sucursal_Id"))
            queryO2.Selected(New TField("A", "Tipo_Sucursal_Nombre"))
            queryO2.Selected(New TField("A", "Zona_Id"))
            queryO2.Selected(New TField("A", "Zona_Nombre"))
            queryO2.Selected(New TField("A", "Nivel1_Nombre"))
            queryO2.Selected(New TField("A", "Nivel2_Nombre"))
            queryO2.Selected(New TField("A", "Nivel3_Nombre"))
            queryO2.Selected(New TField("A", "Venta_Exento"))
            queryO2.Selected(New TField("A", "Venta_Descuento"))
            queryO2.Selected(New TField("A", "Venta_Gravado"))
            queryO2.Selected(New TField("A", "Venta_Impuesto"))
            queryO2.Selected(New TField("A", "Venta_Fecha_Generacion"))
            queryO2.From(New TFrom("DSB_Venta", "A", True))
            ' Rows are narrowed by both company and period in the query; the branch filter is
            ' applied afterwards in memory.
            queryO2.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Parecido, New TValue(pEmp_Id))
            queryO2.Where(New TField("A", "Venta_Periodo"), OperadoresFiltros.Parecido, New TValue(pPeriodo))
            If queryO2.Open Then
                listVentas = (From A In queryO2.Data.Rows _
                             Select New TRegVentasDashboard With { _
                                          .Emp_Id = A("Emp_id"),
                                          .Suc_Id = A("Suc_Id"),
                                          .Periodo = A("Venta_Periodo"),
                                          .Suc_Nombre = A("Suc_Nombre"),
                                          .Suc_Direccion = A("Suc_Direccion"),
                                          .Tipo_Sucursal_Id = A("Tipo_Sucursal_Id"),
                                          .Tipo_Sucursal_Nombre = A("Tipo_Sucursal_Nombre"),
                                          .Zona_Id = A("Zona_Id"),
                                          .Zona_Nombre = A("Zona_Nombre"),
                                          .Nivel1_Nombre = A("Nivel1_Nombre"),
                                          .Nivel2_Nombre = A("Nivel2_Nombre"),
                                          .Nivel3_Nombre = A("Nivel3_Nombre"),
                                          .Exento = A("Venta_Exento"),
                                          .Descuento = A("Venta_Descuento"),
                                          .Gravado = A("Venta_Gravado"),
                                          .Impuesto = A("Venta_Impuesto"),
                                          .FechaGeneracion = A("Venta_Fecha_Generacion")
                                          }).ToList
                ' For example, rows for branches 1, 2 and 5 with visible branches [1, 5] keep only
                ' branches 1 and 5. The identity projection on the next line builds a new list
                ' from the filtered one.
                listVentas = (From a In listVentas Where listSucursales.Contains(a.Suc_Id)).ToList
                listVentas = (From L In listVentas Select L).ToList
                listaRetorno = listVentas
                Return True
            End If
            Return False
        Catch exc As Exception
            Metodos.Save_Msg(Me, exc.Message, exc.Source)
            Me._MsgError = exc.Message
            Return False

        End Try

    End Function


    ''' <summary>
    ''' Returns the latest Venta_Fecha_Generacion for the company among the user's visible branches.
    ''' For example, with visible branch 1 and rows for branch 1 on day 3 and branch 2 on day 9, day
    ''' 3 is returned.
    ''' </summary>
    Public Function Consulta_Fecha_Ventas(pEmp_Id As Integer, pRol_Id As Integer, pUsuario_Id As Integer) As Date
        Dim lstVentas As List(Of TRegVentasDashboard)

        Dim Fecha As Date = "1900-01-01"

        Dim listSucursales As New List(Of Integer)
        Try
            Dim TN_General As TTransaction = New TTransaction(Constantes.GalvoVel.ToString, "")
            Dim UsuariosLocalizacion As New TSegUsuario(TN_General.Conexion)
            ' Same branch lookup as Lista_Ventas_XML; if it fails, the empty list leaves the
            ' default date as the result.
            If UsuariosLocalizacion.Obtener_Localizacion(pRol_Id, pUsuario_Id) Then
                listSucursales = (From a In UsuariosLocalizacion.Data.Tables("Asociadas").Rows Select CInt(IIf(IsDBNull(a("suc_id")), 0, a("suc_id")))).ToList()
            End If

            ' When DSB_Venta is missing, the default date is returned without logging.
            If Me._Transaccion.ExisteTabla("DSB_Venta") Then
                Dim query As New TQuery(Me._Transaccion.Conexion)
                query.Selected(New TField("A", "Venta_Fecha_Generacion"))
                query.Selected(New TField("A", "Emp_Id"))
                query.Selected(New TField("A", "Suc_Id"))
                query.From(New TFrom("DSB_Venta", "A", True))
                query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Parecido, New TValue(pEmp_Id))
                If query.Open Then
                    lstVentas = (From A In query.Data.Rows Select New TRegVentasDashboard With {.Emp_Id = A("Emp_id"), .Suc_Id = A("Suc_Id"), .FechaGeneracion = A("Venta_Fecha_Generacion")}).ToList
                    If lstVentas.Count >= 1 Then
                        ' If rows exist but none belong to a visible branch, the 1900-01-01
                        ' default is kept.
                        Fecha = (From L In lstVentas Where (listSucursales.Contains(L.Suc_Id) AndAlso L.Emp_Id Like pEmp_Id) Select L.FechaGeneracion).DefaultIfEmpty(Fecha).Max
                    End If
                End If
            End If
            Return Fecha
        Catch exc As Exception
            ' Any failure, such as a null Suc_Id or date in a row, still yields the default date
            ' after logging.
            Metodos.Save_Msg(Me, exc.Message, exc.Source)
            Me._MsgError = exc.Message
            Return Fecha
        End Try


    End Function
End Class
