' Exposes inventory, dispatch, catalog and security operations to handheld clients as a WCF
' service whose requests and replies are flat strings. Each operation splits its request on "|",
' and multi-record detail on "~". It loads the fields into WELVAVEX record objects, filters or ad
' hoc DataSets and calls one method of TInventario, TCatalogo or TSeguridad. The result is
' flattened back into "|"-separated fields, with list records each ended by "~". The only
' class-level members are two constant separators, and every call creates its own business object.
' Field 0 of a string request is the key or ticket passed on to the business layer.
Imports WELVAVEX

''' <summary>
''' ASP.NET compatibility mode is required, so the hosting configuration must enable
''' aspNetCompatibilityEnabled or WCF refuses to activate the service; in that mode calls run
''' through the ASP.NET pipeline.
''' </summary>
<System.ServiceModel.Activation.AspNetCompatibilityRequirements(RequirementsMode:=System.ServiceModel.Activation.AspNetCompatibilityRequirementsMode.Required)>
Public Class WCFHandheld

    Implements IWCFHandheld

    ''' <summary>
    ''' Field separator inside a record. Most methods use the literal "|" directly rather than this
    ''' constant, so changing the value here alone would make some replies disagree with the
    ''' requests and replies built from the literal.
    ''' </summary>
    Private Const Separador1 As String = "|"
    ''' <summary>
    ''' Record separator: every list reply ends each record with this, including the last, so a
    ''' client splitting on "~" gets an empty final element. The detail parsers use the literal "~"
    ''' for the same role when reading requests.
    ''' </summary>
    Private Const Separador2 As String = "~"


    ''' <summary>
    ''' Empty operation that does nothing and returns nothing; it only satisfies the contract.
    ''' </summary>
    Public Sub DoWork() Implements IWCFHandheld.DoWork

    End Sub

    ''' <summary>
    ''' Creates a guide from a header string and a detail string. pCadena must hold 11 "|" fields in
    ''' the order key, company, guide, truck, route, driver, branch, warehouse, seal, comment, user;
    ''' for example "K|1|0|5|2|9|3|4|M|obs|7" gives key "K", company 1, guide 0, truck 5, route 2,
    ''' driver 9, branch 3, warehouse 4, seal "M", comment "obs" and user 7. Fewer fields raise
    ''' IndexOutOfRangeException and non-numeric ids make CInt throw; neither is caught, so both
    ''' leave the operation as a fault.
    ''' </summary>
    Public Function Guia_Insert_HandHeld(pCadena As String, pDetalle As String) As String Implements IWCFHandheld.Guia_Insert_HandHeld
        Dim vTInventario As New WELVAVEX.ControlBussness.TInventario
        Dim vRegGuia As AccesoTablas.TRegGuia
        Dim vLlave As String = ""
        Dim vEmp_Id As Integer = 0
        Dim vGuia As Integer = 0
        Dim vCamion As Integer = 0
        Dim vRuta As Integer = 0
        Dim vChofer As Integer = 0
        Dim vSuc As Integer = 0
        Dim vUsuario As Integer = 0
        Dim vBodega As Integer = 0
        Dim vMarchamo As String = ""
        Dim vComentario As String = ""
        Dim vMsg As String = ""


        vLlave = pCadena.Split("|")(0)
        vEmp_Id = CInt(pCadena.Split("|")(1))
        vGuia = CInt(pCadena.Split("|")(2))
        vCamion = CInt(pCadena.Split("|")(3))
        vRuta = CInt(pCadena.Split("|")(4))
        vChofer = CInt(pCadena.Split("|")(5))
        vSuc = CInt(pCadena.Split("|")(6))
        vBodega = CInt(pCadena.Split("|")(7))
        vMarchamo = pCadena.Split("|")(8)
        vComentario = pCadena.Split("|")(9)
        vUsuario = CInt(pCadena.Split("|")(10))

        ' The warehouse from field 7 becomes the guide's Origen here and, below, the Cedi_id of
        ' every detail row, so header and detail carry the same origin.
        vRegGuia = New WELVAVEX.AccesoTablas.TRegGuia
        vRegGuia.Emp_id = vEmp_Id
        vRegGuia.Guia_id = vGuia
        vRegGuia.Camion_id = vCamion
        vRegGuia.Ruta_id = vRuta
        vRegGuia.Chofer_id = vChofer
        vRegGuia.Suc_id = vSuc
        vRegGuia.Origen = vBodega

        ' Creation and applied dates both take the server clock at the moment of the call, and
        ' Estado is fixed to "GU"; none of these three values come from the client.
        vRegGuia.Fec_Crea = Now
        vRegGuia.Estado = "GU"
        vRegGuia.Usuario_Crea = vUsuario
        vRegGuia.Marchamo = vMarchamo
        vRegGuia.Observaciones = vComentario
        vRegGuia.Fec_Aplicada = Now

        ' The detail DataSet has one untyped table whose columns are strings; the order of fields
        ' on the wire differs from the column order declared here, so the mapping is by name in
        ' the loop below.
        Dim vDs As New DataSet
        Dim vDt As New DataTable
        vDt.Columns.Add("Cedi_id")
        vDt.Columns.Add("Suc_id")
        vDt.Columns.Add("Tipo_id")
        vDt.Columns.Add("Documento_id")
        vDt.Columns.Add("SubDocumento_id")
        vDt.Columns.Add("Documento_Bultos")
        vDt.Columns.Add("Orden")
        vDt.Columns.Add("Cliente_Id")

        vDs.Tables.Add(vDt)

        Dim vRow As DataRow = Nothing
        ' Each "~"-separated record needs 7 "|" fields: type, document, subdocument, packages,
        ' order, client, branch. A record "1|100|0|3|2|55|3" becomes Tipo_id 1, Documento_id 100,
        ' SubDocumento_id 0, Documento_Bultos 3, Orden 2, Cliente_Id 55, Suc_id 3. An empty
        ' pDetalle or a trailing "~" yields an empty record, and reading its index 1 raises
        ' IndexOutOfRangeException.
        For Each vRegDetalle As String In pDetalle.Split("~")
            vRow = vDs.Tables(0).NewRow
            vRow("Tipo_id") = vRegDetalle.Split("|")(0)
            vRow("Documento_id") = vRegDetalle.Split("|")(1)
            vRow("SubDocumento_id") = vRegDetalle.Split("|")(2)
            vRow("Documento_Bultos") = vRegDetalle.Split("|")(3)
            vRow("Orden") = vRegDetalle.Split("|")(4)
            vRow("Cliente_Id") = vRegDetalle.Split("|")(5)
            vRow("Cedi_id") = vBodega
            vRow("Suc_id") = vRegDetalle.Split("|")(6)

            vDs.Tables(0).Rows.Add(vRow)

        Next

        vRegGuia.Detalle = vDs

        ' Whatever message string Guia_Insert returns is passed back to the client unchanged as
        ' the reply.
        vMsg = vTInventario.Guia_Insert(vLlave, vRegGuia)

        Return vMsg
    End Function

    ''' <summary>
    ''' Uses the same 11-field request layout as Guia_Insert_HandHeld, but index 4 is not read, so
    ''' Ruta_id is not set on the record, and field 7 is called Cedi here. Fec_Crea, Estado,
    ''' Usuario_Crea and Fec_Aplicada are not set either; only identity, truck, driver, seal,
    ''' comment and the rebuilt detail reach Guia_Update. The request still needs all 11 fields
    ''' because index 10 is read.
    ''' </summary>
    Public Function Guia_Update_HandHeld(pCadena As String, pDetalle As String) As String Implements IWCFHandheld.Guia_Update_HandHeld
        Dim vTInventario As New WELVAVEX.ControlBussness.TInventario
        Dim vRegGuia As AccesoTablas.TRegGuia
        Dim vLlave As String = ""
        Dim vEmp_Id As Integer = 0
        Dim vGuia As Integer = 0
        Dim vCamion As Integer = 0
        Dim vChofer As Integer = 0
        Dim vSuc As Integer = 0
        Dim vUsuario As Integer = 0
        Dim vMarchamo As String = ""
        Dim vComentario As String = ""
        Dim vCedi As Integer = 0

        vLlave = pCadena.Split("|")(0)
        vEmp_Id = CInt(pCadena.Split("|")(1))
        vGuia = CInt(pCadena.Split("|")(2))
        vCamion = CInt(pCadena.Split("|")(3))
        vChofer = CInt(pCadena.Split("|")(5))
        vSuc = CInt(pCadena.Split("|")(6))
        vCedi = CInt(pCadena.Split("|")(7))
        vMarchamo = pCadena.Split("|")(8)
        vComentario = pCadena.Split("|")(9)
        vUsuario = CInt(pCadena.Split("|")(10))

        vRegGuia = New WELVAVEX.AccesoTablas.TRegGuia
        vRegGuia.Emp_id = vEmp_Id
        vRegGuia.Suc_id = vSuc
        vRegGuia.Origen = vCedi
        vRegGuia.Guia_id = vGuia
        vRegGuia.Camion_id = vCamion
        vRegGuia.Chofer_id = vChofer
        vRegGuia.Marchamo = vMarchamo
        vRegGuia.Observaciones = vComentario

        Dim vDs As New DataSet
        Dim vDt As New DataTable
        vDt.Columns.Add("Cedi_id")
        vDt.Columns.Add("Suc_id")
        vDt.Columns.Add("Tipo_id")
        vDt.Columns.Add("Documento_id")
        vDt.Columns.Add("SubDocumento_id")
        vDt.Columns.Add("Documento_Bultos")
        vDt.Columns.Add("Orden")
        vDt.Columns.Add("Cliente_Id")

        vDs.Tables.Add(vDt)

        Dim vRow As DataRow = Nothing

        ' Detail parsing matches the insert: 7 fields per record, with the header's Cedi copied
        ' into every row's Cedi_id; an empty record raises IndexOutOfRangeException.
        For Each vRegDetalle As String In pDetalle.Split("~")
            vRow = vDs.Tables(0).NewRow
            vRow("Tipo_id") = vRegDetalle.Split("|")(0)
            vRow("Documento_id") = vRegDetalle.Split("|")(1)
            vRow("SubDocumento_id") = vRegDetalle.Split("|")(2)
            vRow("Documento_Bultos") = vRegDetalle.Split("|")(3)
            vRow("Orden") = vRegDetalle.Split("|")(4)
            vRow("Cliente_Id") = vRegDetalle.Split("|")(5)
            vRow("Cedi_id") = vCedi
            vRow("Suc_id") = vRegDetalle.Split("|")(6)
            vDs.Tables(0).Rows.Add(vRow)
        Next

        vRegGuia.Detalle = vDs


        Return vTInventario.Guia_Update(vLlave, vRegGuia)

    End Function

    ''' <summary>
    ''' Needs at least 3 fields: key, company and guide id. The company and guide go through CInt,
    ''' and the reply is whatever Guia_Delete returns.
    ''' </summary>
    Public Function Guia_Delete_HandHeld(pCadena As String) As String Implements IWCFHandheld.Guia_Delete_HandHeld
        Dim vTInventario As New WELVAVEX.ControlBussness.TInventario
        Dim vLlave As String = ""
        Dim vEmp_Id As Integer = 0
        Dim vGuia_Id As Integer = 0
        Dim vMsg As String = ""

        vLlave = pCadena.Split("|")(0)
        vEmp_Id = CInt(pCadena.Split("|")(1))
        vGuia_Id = CInt(pCadena.Split("|")(2))

        vMsg = vTInventario.Guia_Delete(vLlave, vEmp_Id, vGuia_Id)

        Return vMsg
    End Function

    ''' <summary>
    ''' Reads one guide and serializes it as a header record followed by one record per detail row,
    ''' all ended by "~". The header has 7 fields: truck, driver, route, seal, observations,
    ''' creation date as yyyyMMdd HHmm, and state. Each detail record has 9: branch, type, branch
    ''' name, document, subdocument, dispatched lines, dispatched quantity, packages and order.
    ''' </summary>
    Public Function Guia_ListKey_HandHeld(pCadena As String) As String Implements IWCFHandheld.Guia_ListKey_HandHeld
        Dim vTInventario As New WELVAVEX.ControlBussness.TInventario
        Dim vLlave As String = ""
        Dim vEmp_Id As Integer = 0
        Dim vGuia_Id As Integer = 0
        Dim vMsg As String = ""

        vLlave = pCadena.Split("|")(0)
        vEmp_Id = CInt(pCadena.Split("|")(1))
        vGuia_Id = CInt(pCadena.Split("|")(2))

        Dim vRegGuia As WELVAVEX.AccesoTablas.TRegGuia
        Dim vDatos As String = ""
        ' The returned record and its Detalle DataSet are used without a Nothing or table-count
        ' check, so a Nothing record or a Detalle without tables raises an exception that leaves
        ' the operation.
        vRegGuia = vTInventario.Guia_ListKey(vLlave, vEmp_Id, vGuia_Id)

        ' Because the header is built first and ends with "~", a client can split the reply on "~"
        ' and read element 0 as the header and the following elements as details, ignoring the
        ' empty last element left by the closing separator.
        vDatos = vRegGuia.Camion_id & "|" & vRegGuia.Chofer_id & "|" & vRegGuia.Ruta_id & "|" & vRegGuia.Marchamo & "|" & vRegGuia.Observaciones & "|" & Format(vRegGuia.Fec_Crea, "yyyyMMdd HHmm") & "|" & vRegGuia.Estado & Separador2

        For Each vRegDet As DataRow In vRegGuia.Detalle.Tables(0).Rows
            ' Only Suc_Nombre is converted with ToString; the other columns are joined with & as
            ' they come from the row.
            vDatos &= vRegDet("Suc_Id") & Separador1 _
                & vRegDet("Tipo_Id") & Separador1 _
                & vRegDet("Suc_Nombre").ToString & Separador1 _
                & vRegDet("Documento_Id") & Separador1 _
                & vRegDet("SubDocumento_id") & Separador1 _
                & vRegDet("Despachado_Lineas") & Separador1 _
                & vRegDet("Despachado_Cantidad") & Separador1 _
                & vRegDet("Documento_Bultos") & Separador1 _
                & vRegDet("Orden") & Separador2


        Next

        Return vDatos


    End Function

    ''' <summary>
    ''' Needs 4 fields: key, company, guide and CEDI. All but the key are converted with CInt, and
    ''' the reply is Guia_Aplicar's message as is.
    ''' </summary>
    Public Function Guia_Aplicar_HandHeld(pCadena As String) As String Implements IWCFHandheld.Guia_Aplicar_HandHeld

        Dim vTInventario As New WELVAVEX.ControlBussness.TInventario
        Dim vLlave As String = ""
        Dim vEmp_Id As Integer = 0
        Dim vGuia_Id As Integer = 0
        Dim vCedi As Integer = 0
        Dim vMsg As String = ""
        vLlave = pCadena.Split("|")(0)
        vEmp_Id = CInt(pCadena.Split("|")(1))
        vGuia_Id = CInt(pCadena.Split("|")(2))
        vCedi = CInt(pCadena.Split("|")(3))

        vMsg = vTInventario.Guia_Aplicar(vLlave, vEmp_Id, vGuia_Id, vCedi)

        Return vMsg
    End Function

    ''' <summary>
    ''' Lists the guides of the last eight days. The client sends only key and company, and the
    ''' window runs from eight days before the server's current time up to now.
    ''' </summary>
    Public Function Guia_Lista_x_Fechas_HandHeld(pCadena As String) As String Implements IWCFHandheld.Guia_Lista_x_Fechas_HandHeld

        Dim vTInventario As New WELVAVEX.ControlBussness.TInventario
        Dim vDatos As String = ""
        Dim vDs As DataSet
        Dim vLlave As String = pCadena.Split("|")(0)
        Dim vEmp_Id As Integer = CInt(pCadena.Split("|")(1))
        Dim vFecha_Ini As Date = Now.AddDays(-8)
        Dim vFecha_Fin As Date = Now
        vDs = vTInventario.Guia_Lista_x_Fechas(vLlave, vEmp_Id, vFecha_Ini, vFecha_Fin)
        ' A Nothing DataSet, a DataSet with no tables and one with no rows all give an empty
        ' reply, so an empty string looks the same whether nothing was found or nothing came back.
        If Not IsNothing(vDs) Then
            If vDs.Tables.Count > 0 AndAlso vDs.Tables(0).Rows.Count > 0 Then
                For Each vRow As DataRow In vDs.Tables(0).Rows
                    ' Fecha is read as text in dd/MM/yyyy and parsed with the invariant culture,
                    ' then reformatted to the yyyyMMdd HHmm shape the other replies use; the
                    ' parsed value carries no time, so the HHmm part is always 0000. Any other
                    ' text in Fecha makes ParseExact throw, which is not caught. Each record is
                    ' guide|date|state~.
                    vDatos &= vRow("Guia").ToString & "|" & Format(Date.ParseExact(vRow("Fecha"), "dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture), "yyyyMMdd HHmm") & "|" & vRow("Estado") & Separador2
                Next
            End If
        End If
        Return vDatos
    End Function


#Region "Despachos"

    ''' <summary>
    ''' Updates one article line of a dispatch. The request needs 10 fields: key, company, CEDI,
    ''' CEDI warehouse, branch, order, sub-order, article, audited quantity and audit flag. Any
    ''' failure, including a short request or a bad number, is caught and its message returned as
    ''' the reply, so callers must tell success from error by the content.
    ''' </summary>
    Public Function Despacho_Update_HandHeld(pCadena As String) As String Implements IWCFHandheld.Despacho_Update_HandHeld

        Dim vRetorno As String = ""

        Try

            Dim vTInventario As WELVAVEX.ControlBussness.TInventario
            Dim vDespacho As WELVAVEX.AccesoTablas.TRegDespacho
            Dim vDs As New DataSet
            Dim vDt As New DataTable

            Dim vLlave As String = ""
            Dim vArticulo As String = ""
            Dim vCantidadAuditada As Decimal = 0

            Dim vAudita As Boolean = False

            vTInventario = New WELVAVEX.ControlBussness.TInventario
            vDespacho = New WELVAVEX.AccesoTablas.TRegDespacho

            vLlave = pCadena.Split("|")(0)
            ' The TRegDespacho properties are assigned straight from strings through VB's implicit
            ' conversion. vAudita uses CBool, which accepts "True" or "False" or a number, where 0
            ' gives False and any other number True.
            vDespacho.Emp_Id = pCadena.Split("|")(1)
            vDespacho.CEDI_Id = pCadena.Split("|")(2)
            vDespacho.Bodega_CEDI = pCadena.Split("|")(3)
            vDespacho.Suc_Id = pCadena.Split("|")(4)
            vDespacho.Pedido_Id = pCadena.Split("|")(5)
            vDespacho.SubPedido_Id = pCadena.Split("|")(6)
            vArticulo = pCadena.Split("|")(7)
            ' The quantity string is converted to Decimal with the server's current culture, so a
            ' decimal separator that culture does not use makes the conversion fail and the
            ' message is returned.
            vCantidadAuditada = pCadena.Split("|")(8)
            vAudita = CBool(pCadena.Split("|")(9))

            ' The single-row table has typed columns, and the Decimal quantity is stored into
            ' Double columns. The row is written as "ID" while the column is named "Id"; DataRow
            ' finds it because column lookup falls back to a case-insensitive match.
            vDt.Columns.Add(New DataColumn("Id", Type.GetType("System.String")))
            vDt.Columns.Add(New DataColumn("Auditada", Type.GetType("System.Double")))
            vDt.Columns.Add(New DataColumn("Bultos", Type.GetType("System.Double")))
            vDt.Columns.Add(New DataColumn("Audita", Type.GetType("System.Boolean")))


            Dim vRow As DataRow
            vRow = vDt.NewRow()

            vRow("ID") = vArticulo
            vRow("Auditada") = vCantidadAuditada
            ' Bultos receives the same audited quantity as Auditada, since the client sends only
            ' one number for both.
            vRow("Bultos") = vCantidadAuditada
            vRow("Audita") = vAudita

            vDt.Rows.Add(vRow)
            vDs.Tables.Add(vDt)

            vRetorno = vTInventario.Despacho_Update_Detalle(vLlave, vDespacho, vDs)


        Catch ex As Exception
            vRetorno = ex.Message
        End Try
        Return vRetorno

    End Function

    ''' <summary>
    ''' Updates the dispatch header from 12 fields: key, company, CEDI, CEDI warehouse, branch,
    ''' order, sub-order, state, comment, counting user, dispatched lines and dispatched quantity.
    ''' Transporte is forced to False, and both Fecha_Conteo and Fecha_Transporte take the server
    ''' clock. Errors are caught and their message returned in place of the business reply.
    ''' </summary>
    Public Function Despacho_Update_Encabezado_HandHeld(pCadena As String) As String Implements IWCFHandheld.Despacho_Update_Encabezado_HandHeld

        Dim vRetorno As String = ""

        Try

            Dim vTInventario As WELVAVEX.ControlBussness.TInventario
            Dim vDespacho As WELVAVEX.AccesoTablas.TRegDespacho
            Dim vDs As New DataSet
            Dim vDt As New DataTable

            Dim vLlave As String = ""
            Dim vArticulo As String = ""
            Dim vCantidadAuditada As Decimal = 0

            Dim vAudita As Boolean = False

            vTInventario = New WELVAVEX.ControlBussness.TInventario
            vDespacho = New WELVAVEX.AccesoTablas.TRegDespacho

            vLlave = pCadena.Split("|")(0)
            vDespacho.Emp_Id = pCadena.Split("|")(1)
            vDespacho.CEDI_Id = pCadena.Split("|")(2)
            vDespacho.Bodega_CEDI = pCadena.Split("|")(3)
            vDespacho.Suc_Id = pCadena.Split("|")(4)
            vDespacho.Pedido_Id = pCadena.Split("|")(5)
            vDespacho.SubPedido_Id = pCadena.Split("|")(6)
            vDespacho.Estado = pCadena.Split("|")(7)
            vDespacho.Comentario = pCadena.Split("|")(8)
            vDespacho.Usuario_Conteo = pCadena.Split("|")(9)
            vDespacho.Despachado_Lineas = pCadena.Split("|")(10)
            vDespacho.Despachado_Cantidad = pCadena.Split("|")(11)
            vDespacho.Transporte = False
            vDespacho.Fecha_Conteo = Now
            vDespacho.Fecha_Transporte = Now

            vRetorno = vTInventario.Despacho_Update_Encabezado(vLlave, vDespacho)


        Catch ex As Exception
            vRetorno = ex.Message
        End Try
        Return vRetorno

    End Function

    ''' <summary>
    ''' Lists dispatches filtered by the company, CEDI, client, state and user in fields 1 to 5,
    ''' with field 0 as the ticket. Each record is branch|branch
    ''' name|order|sub-order|comment|type|client name~.
    ''' </summary>
    Public Function Despacho_Lista_HandHeld(pCadena As String) As String Implements IWCFHandheld.Despacho_Lista_HandHeld


        Dim vTInventario As New WELVAVEX.ControlBussness.TInventario
        Dim vFiltros As New WELVAVEX.AccesoTablas.ParamFilter
        Dim vDs As New System.Data.DataSet
        Dim vDatos As String = ""

        Dim vTicket As String = ""
        Dim vFechaactual, vFechaInicial As String

        vFiltros.Empresa = pCadena.Split("|")(1)
        vFiltros.CEDI = pCadena.Split("|")(2)
        vFiltros.Cliente = pCadena.Split("|")(3)
        vFiltros.Estado = pCadena.Split("|")(4)
        ' Both date bounds come from the literal "19000101" cut into year, month and day.
        ' Substring(0,4) gives "1900", Substring(4,2) gives "01" and Substring(6,2) gives "01",
        ' each converted implicitly for the DateTime constructor. FechaDesde and FechaHasta are
        ' therefore both midnight of the first day of 1900, and no date range comes from the
        ' client.
        vFechaactual = "19000101"
        vFechaInicial = "19000101"
        vFiltros.FechaDesde = New DateTime(vFechaInicial.Substring(0, 4), vFechaInicial.Substring(4, 2), vFechaInicial.Substring(6, 2))
        vFiltros.FechaHasta = New DateTime(vFechaactual.Substring(0, 4), vFechaactual.Substring(4, 2), vFechaactual.Substring(6, 2))
        vFiltros.Usuario = pCadena.Split("|")(5)

        vTicket = pCadena.Split("|")(0)

        ' Only the Datos DataSet of the list result is used, and its first table is read without a
        ' Nothing or table-count check.
        vDs = vTInventario.Despacho_List(vTicket, vFiltros).Datos

        For Each vDr As DataRow In vDs.Tables(0).Rows

            vDatos &= vDr("Suc_Id") & Separador1 _
                    & vDr("Suc_Nombre").ToString & Separador1 _
                    & vDr("Pedido_Id") & Separador1 _
                    & vDr("SubPedido_Id") & Separador1 _
                    & vDr("Desp_Comentario") & Separador1 _
                    & vDr("Desp_Tipo") & Separador1 _
                    & vDr("Cliente_Nombre") & Separador2


        Next
        Return vDatos

    End Function

    ''' <summary>
    ''' Returns the article lines to audit for one dispatch. The request gives key, company, CEDI,
    ''' CEDI warehouse, branch, order and sub-order. Each reply record is id|name|position
    ''' 1|position 2|position 3|unit|ordered|picked~.
    ''' </summary>
    Public Function Despacho_ListKey_Auditoria_HandHeld(pCadena As String) As String Implements IWCFHandheld.Despacho_ListKey_Auditoria_HandHeld

        Dim vTInventario As New WELVAVEX.ControlBussness.TInventario
        Dim vDs As System.Data.DataSet
        Dim vRes As String = ""
        Dim vTicket As String = ""
        ' All six key parts are Integer and are filled by implicit conversion from the split
        ' strings, so a non-numeric part throws before the business call and is not caught.
        Dim vEmpresa, vCedi, vBodegaCedi, vSucursal, vPedido, vSubPedido As Integer

        vTicket = pCadena.Split("|")(0)
        vEmpresa = pCadena.Split("|")(1)
        vCedi = pCadena.Split("|")(2)
        vBodegaCedi = pCadena.Split("|")(3)
        vSucursal = pCadena.Split("|")(4)
        vPedido = pCadena.Split("|")(5)
        vSubPedido = pCadena.Split("|")(6)

        vDs = vTInventario.Despacho_ListKey_Auditoria_HandHeld(vTicket, vEmpresa, vCedi, vSucursal, vPedido, vSubPedido)
        ' The reply is built from the second table (index 1) of the result, so that result must
        ' have at least two tables; the first table is not read here.
        For Each vDr As DataRow In vDs.Tables(1).Rows
            vRes &= vDr("ID") & Separador1 _
                & vDr("Nombre").ToString & Separador1 _
                & vDr("Posicion1") & Separador1 _
                & vDr("Posicion2") & Separador1 _
                & vDr("Posicion3") & Separador1 _
                & vDr("Unidad") & Separador1 _
                & vDr("Pedida") & Separador1 _
                & vDr("Picking") & Separador2

        Next

        Return vRes
    End Function

    ''' <summary>
    ''' Applies a dispatch identified by 7 fields: key, company, CEDI, CEDI warehouse, branch, order
    ''' and sub-order. The ids are passed on as strings, and the two trailing arguments are 0. The
    ''' reply is always the empty string, and an exception from Despacho_Aplicar is not caught, so
    ''' it leaves the operation as a fault.
    ''' </summary>
    Public Function Despacho_Aplicar_HandHeld(pCadena As String) As String Implements IWCFHandheld.Despacho_Aplicar_HandHeld

        Dim vTInventario As New WELVAVEX.ControlBussness.TInventario

        Dim vTicket As String = pCadena.Split("|")(0)
        Dim vEmpresa As String = pCadena.Split("|")(1)
        Dim vCedi_Id As String = pCadena.Split("|")(2)
        Dim vBodegaCedi As String = pCadena.Split("|")(3)
        Dim vSucursal As String = pCadena.Split("|")(4)
        Dim vPedidoId As String = pCadena.Split("|")(5)
        Dim vSubPedidoId As String = pCadena.Split("|")(6)

        Dim vRes As String = ""

        vTInventario.Despacho_Aplicar(vTicket, vEmpresa, vCedi_Id, vSucursal, vPedidoId, vSubPedidoId, 0, 0)

        Return vRes
    End Function

    ''' <summary>
    ''' Lists the dispatches on one route from ticket, company, branch and route. The filter type is
    ''' Ruta and the state is fixed to "AP", so only dispatches in that state are requested. Each
    ''' record is branch|Pedido|id|client name|Lineas|Cantidad|Orden~.
    ''' </summary>
    Public Function DespachoXRuta_HandHeld(pCadena As String) As String Implements IWCFHandheld.DespachoXRuta_HandHeld

        Dim vTInventario As New WELVAVEX.ControlBussness.TInventario
        Dim vTCatalogo As New WELVAVEX.ControlBussness.TCatalogo
        Dim vRes As String = ""
        Dim vFiltros As New WELVAVEX.AccesoTablas.ParamFilter
        vFiltros.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Ruta

        vFiltros.Empresa = pCadena.Split("|")(1)
        vFiltros.Sucursal = pCadena.Split("|")(2)
        vFiltros.Ruta = pCadena.Split("|")(3)
        vFiltros.Estado = "AP"


        Dim vDs As DataSet = vTInventario.DespachoXRuta(pCadena.Split("|")(0), vFiltros)
        For Each vDr As DataRow In vDs.Tables(0).Rows
            vRes &= vDr("Suc_Id") & Separador1 _
                & vDr("Pedido") & Separador1 _
                & vDr("id") & Separador1 _
                & vDr("Cliente_Nombre").ToString & Separador1 _
                & vDr("Lineas") & Separador1 _
                & vDr("Cantidad") & Separador1 _
                & vDr("Orden") & Separador2


        Next

        Return vRes
    End Function

#End Region

#Region "Catalogos"

    ''' <summary>
    ''' The truck, driver and route lists share one shape: the request is ticket|company|CEDI with
    ''' an EnteroI filter, and the reply has one id|name~ record per entry. An empty list gives an
    ''' empty reply; Nombre is converted with ToString, so a Nothing name raises
    ''' NullReferenceException.
    ''' </summary>
    Public Function Camion_List_HandHeld(pCadena As String) As String Implements IWCFHandheld.Camion_List_HandHeld
        Dim vTCatalogo As New WELVAVEX.ControlBussness.TCatalogo
        Dim vParamFilter As New WELVAVEX.AccesoTablas.ParamFilter
        Dim vRes As String = ""
        Dim vTicket As String = ""
        Dim vEmp_Id As String = ""
        vTicket = pCadena.Split("|")(0)
        vParamFilter.TipoFiltro = WELVAVEX.AccesoTablas.TParam.EnteroI
        vParamFilter.Empresa = pCadena.Split("|")(1)
        vParamFilter.CEDI = pCadena.Split("|")(2)
        For Each vReg As WELVAVEX.AccesoTablas.TRegCamion In vTCatalogo.Camion_Lista(vTicket, vParamFilter)
            vRes += vReg.Camion_Id & "|" & vReg.Nombre.ToString() & Separador2
        Next


        Return vRes
    End Function

    ''' <summary>
    ''' Same request and reply shape as Camion_List_HandHeld, but the ids and names come from
    ''' Chofer_Lista.
    ''' </summary>
    Public Function Chofer_List_HandHeld(pCadena As String) As String Implements IWCFHandheld.Chofer_List_HandHeld

        Dim vTCatalogo As New WELVAVEX.ControlBussness.TCatalogo
        Dim vParamFilter As New WELVAVEX.AccesoTablas.ParamFilter
        Dim vRes As String = ""
        Dim vTicket As String = ""
        Dim vEmp_Id As String = ""
        vTicket = pCadena.Split("|")(0)
        vParamFilter.TipoFiltro = WELVAVEX.AccesoTablas.TParam.EnteroI
        vParamFilter.Empresa = pCadena.Split("|")(1)
        vParamFilter.CEDI = pCadena.Split("|")(2)
        For Each vReg As WELVAVEX.AccesoTablas.TRegChofer In vTCatalogo.Chofer_Lista(vTicket, vParamFilter)
            vRes += vReg.Chofer_Id & "|" & vReg.Nombre.ToString() & Separador2
        Next


        Return vRes
    End Function

    ''' <summary>
    ''' Same shape again for routes from Ruta_Lista. The filter type is set before the ticket is
    ''' read; both are plain assignments, so their order does not change the result.
    ''' </summary>
    Public Function Ruta_List_HandHeld(pCadena As String) As String Implements IWCFHandheld.Ruta_List_HandHeld
        Dim vTCatalogo As New WELVAVEX.ControlBussness.TCatalogo
        Dim vParamFilter As New WELVAVEX.AccesoTablas.ParamFilter
        Dim vRes As String = ""
        Dim vTicket As String = ""
        Dim vEmp_Id As String = ""
        vParamFilter.TipoFiltro = WELVAVEX.AccesoTablas.TParam.EnteroI
        vTicket = pCadena.Split("|")(0)
        vParamFilter.Empresa = pCadena.Split("|")(1)
        vParamFilter.CEDI = pCadena.Split("|")(2)
        For Each vReg As WELVAVEX.AccesoTablas.TRegRuta In vTCatalogo.Ruta_Lista(vTicket, vParamFilter)
            vRes += vReg.Ruta_id & "|" & vReg.Nombre.ToString() & Separador2
        Next


        Return vRes
    End Function


    ' Traer Clientes Por Nombre
    Public Function Cliente_Lista_Nombre_HandHeld(pCadena As String) As String Implements IWCFHandheld.Cliente_Lista_Nombre_HandHeld
        ' Searches clients by name: field 1 is the company, field 2 the name text, and field 0 is
        ' passed as the ticket, with TParam.Nombre as the filter type. Split(Separador1) with
        ' GetValue reads the same fields as Split("|")(n) while Separador1 is "|". On an exception
        ' the reply is "0~" followed by the message, a leading record with no "|" that a client
        ' can tell apart from id|name~ records.
        Try
            Dim vDatos As String = ""

            Dim vParamFilter As New WELVAVEX.AccesoTablas.ParamFilter
            Dim vTCatalogo As New WELVAVEX.ControlBussness.TCatalogo
            vParamFilter.Empresa = pCadena.Split(Separador1).GetValue(1)
            vParamFilter.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Nombre

            vParamFilter.Nombre = pCadena.Split(Separador1).GetValue(2)

            ' A Nothing DataSet gives an empty reply; a DataSet with no tables would throw on
            ' Tables(0) and be caught above.
            Dim vDs As DataSet = vTCatalogo.Cliente_Lista_Sin_Cadena(pCadena.Split(Separador1).GetValue(0), vParamFilter)
            If Not IsNothing(vDs) Then
                For Each vDr As DataRow In vDs.Tables(0).Rows
                    vDatos &= vDr("Id").ToString & "|" & vDr("Nombre") & Separador2
                Next
            End If

            Return vDatos
        Catch ex As Exception
            Return "0" & Separador2 & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Looks up one article by company and article id, where field 2 stays text. The reply is
    ''' id|name without a closing "~", or the empty string when the lookup returns Nothing. Field 1
    ''' becomes Integer by implicit conversion, outside any Try.
    ''' </summary>
    Public Function Articulo_ListKey_HandHeld(pCadena As String) As String Implements IWCFHandheld.Articulo_ListKey_HandHeld
        Dim vTCatalogo As New WELVAVEX.ControlBussness.TCatalogo
        Dim vTicket As String = pCadena.Split("|")(0)
        Dim vEmp_Id As Integer = pCadena.Split("|")(1)
        Dim vArticulo_Id As String = pCadena.Split("|")(2)
        Dim vDatos As String = ""
        Dim vArticulo As WELVAVEX.AccesoTablas.TRegArticulo

        vArticulo = vTCatalogo.Articulo_ListKey(vTicket, vEmp_Id, vArticulo_Id)
        If Not IsNothing(vArticulo) Then
            vDatos = vArticulo.Articulo_Id & "|" & vArticulo.Nombre
        End If
        Return vDatos

    End Function

    ''' <summary>
    ''' Searches articles by name with the same ticket|company|text request as the client search.
    ''' Each record is ID|name~, and any exception replaces the whole reply with its message.
    ''' </summary>
    Public Function Articulo_List_HandHeld(pCadena As String) As String Implements IWCFHandheld.Articulo_List_HandHeld

        Dim vDatos As String = ""
        Try
            Dim vTCatalogo As New WELVAVEX.ControlBussness.TCatalogo
            Dim vFiltros As New WELVAVEX.AccesoTablas.ParamFilter
            Dim vTicket As String = pCadena.Split("|")(0)
            Dim vDs As System.Data.DataSet

            vFiltros.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Nombre
            vFiltros.Empresa = pCadena.Split("|")(1)
            vFiltros.Nombre = pCadena.Split("|")(2)
            vDs = vTCatalogo.Articulo_List(vTicket, vFiltros)
            For Each vDR As DataRow In vDs.Tables(0).Rows
                vDatos = vDatos & vDR("ID") & "|" & vDR("Nombre").ToString & Separador2

            Next

        Catch ex As Exception
            vDatos = ex.Message
        End Try

        Return vDatos

    End Function

    ''' <summary>
    ''' Supplier search with the same request and reply layout as Articulo_List_HandHeld, but with
    ''' no Try, so errors leave the operation as a fault.
    ''' </summary>
    Public Function Proveedor_List_HandHeld(pCadena As String) As String Implements IWCFHandheld.Proveedor_List_HandHeld
        Dim vTCatalogo As New WELVAVEX.ControlBussness.TCatalogo
        Dim vFiltros As New WELVAVEX.AccesoTablas.ParamFilter
        Dim vTicket As String = pCadena.Split("|")(0)
        Dim vDatos As String = ""
        Dim vDs As System.Data.DataSet

        vFiltros.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Nombre
        vFiltros.Empresa = pCadena.Split("|")(1)
        vFiltros.nombre = pCadena.Split("|")(2)
        vDs = vTCatalogo.Proveedor_List(vTicket, vFiltros)
        For Each vDR As DataRow In vDs.Tables(0).Rows

            vDatos = vDatos & vDR("ID") & "|" & vDR("Nombre").ToString & Separador2

        Next

        Return vDatos
    End Function

    ''' <summary>
    ''' Looks up one supplier branch from ticket, company, supplier id and branch code, where the
    ''' code stays text. The reply is agency id|name with no closing "~".
    ''' </summary>
    Public Function Sucursal_Proveedor_ListKey_HandHeld(pCadena As String) As String Implements IWCFHandheld.Sucursal_Proveedor_ListKey_HandHeld
        Dim vTCatalogo As New WELVAVEX.ControlBussness.TCatalogo
        Dim vSucProveedor As WELVAVEX.AccesoTablas.TRegProveedorAgencia = Nothing
        Dim vTicket As String = pCadena.Split("|")(0)
        Dim vEmpresa As Integer = pCadena.Split("|")(1)
        Dim vProveedor As Integer = pCadena.Split("|")(2)
        Dim vSucProv As String = pCadena.Split("|")(3)
        Dim vDatos As String = ""

        vSucProveedor = vTCatalogo.Sucursal_Proveedor_ListKey(vTicket, vEmpresa, vProveedor, vSucProv)
        vDatos = vSucProveedor.Agencia_Id.ToString & "|" & vSucProveedor.Nombre
        Return vDatos
    End Function

    ''' <summary>
    ''' Looks up an article's data for a branch. The request order is ticket, company, branch,
    ''' article, but AXS_ListKey takes the article before the branch. The reply is article
    ''' id|name|current cost, or empty when nothing is found.
    ''' </summary>
    Public Function AXS_ListKey_HandHeld(pCadena As String) As String Implements IWCFHandheld.AXS_ListKey_HandHeld
        Dim vDatos As String = ""
        Dim vTCatalogo As New WELVAVEX.ControlBussness.TCatalogo
        Dim vTicket As String = pCadena.Split("|")(0)
        Dim vEmpresa As Integer = pCadena.Split("|")(1)
        Dim vSucursal As Integer = pCadena.Split("|")(2)
        Dim vArticulo As String = pCadena.Split("|")(3)

        Dim vArticuloXsucursal As AccesoTablas.TRegArticuloXSucursal

        vArticuloXsucursal = vTCatalogo.AXS_ListKey(vTicket, vEmpresa, vArticulo, vSucursal)
        If Not IsNothing(vArticuloXsucursal) Then
            vDatos = vArticuloXsucursal.Articulo_Id & Separador1 & vArticuloXsucursal.Articulo_Nombre & Separador1 & vArticuloXsucursal.Costo_Actual
        End If


        Return vDatos
    End Function

    ''' <summary>
    ''' Looks up an article in one warehouse from ticket, company, branch, warehouse and article.
    ''' The reply is article id|name|position A1|A2|A3|stock with no closing "~", or empty when the
    ''' lookup returns Nothing.
    ''' </summary>
    Public Function AXB_ListKey_HandHeld(pCadena As String) As String Implements IWCFHandheld.AXB_ListKey_HandHeld
        Dim vDatos As String = ""
        Dim vTCatalogo As New WELVAVEX.ControlBussness.TCatalogo
        Dim vTicket As String = pCadena.Split("|")(0)
        Dim vEmpresa As Integer = pCadena.Split("|")(1)
        Dim vSucursal As Integer = pCadena.Split("|")(2)
        Dim vBodega As Integer = pCadena.Split("|")(3)

        Dim vArticulo As String = pCadena.Split("|")(4)
        Dim vRegAXB As AccesoTablas.TRegArticuloXBodega

        vRegAXB = vTCatalogo.AXB_ListKey(vTicket, vEmpresa, vSucursal, vBodega, vArticulo)

        If Not IsNothing(vRegAXB) Then
            vDatos = vRegAXB.Articulo_Id & Separador1 &
                vRegAXB.Articulo_Nombre & Separador1 &
                vRegAXB.AxB_Posicion_A1 & Separador1 &
                vRegAXB.AxB_Posicion_A2 & Separador1 &
                vRegAXB.AxB_Posicion_A3 & Separador1 &
                vRegAXB.Existencia


        End If
        Return vDatos
    End Function


    ''' <summary>
    ''' Returns only the branch name, or an empty string when the lookup returns Nothing, so an
    ''' empty name and a missing branch give the same reply.
    ''' </summary>
    Public Function Sucursal_ListKey_HandHeld(pCadena As String) As String Implements IWCFHandheld.Sucursal_ListKey_HandHeld
        Dim vTCatalogo As New WELVAVEX.ControlBussness.TCatalogo
        Dim vDatos As String = ""
        Dim vRegSucursal As WELVAVEX.AccesoTablas.TRegSucursal = Nothing
        Dim vTicket As String = pCadena.Split("|")(0)
        Dim vEmp As Integer = pCadena.Split("|")(1)
        Dim vSucursal As Integer = pCadena.Split("|")(2)

        vRegSucursal = vTCatalogo.Sucursal_ListKey(vTicket, vEmp, vSucursal)
        If Not IsNothing(vRegSucursal) Then
            vDatos = vRegSucursal.Nombre
        End If


        Return vDatos
    End Function

    ''' <summary>
    ''' Same pattern as Sucursal_ListKey_HandHeld with the warehouse id as field 3; only the
    ''' warehouse name is returned.
    ''' </summary>
    Public Function Bodega_ListKey_HandHeld(pCadena As String) As String Implements IWCFHandheld.Bodega_ListKey_HandHeld
        Dim vTCatalogo As New WELVAVEX.ControlBussness.TCatalogo
        Dim vDatos As String = ""
        Dim vRegBodega As WELVAVEX.AccesoTablas.TRegBodega = Nothing
        Dim vTicket As String = pCadena.Split("|")(0)
        Dim vEmp As Integer = pCadena.Split("|")(1)
        Dim vSucursal As Integer = pCadena.Split("|")(2)
        Dim vBodega As Integer = pCadena.Split("|")(3)

        vRegBodega = vTCatalogo.Bodega_ListKey(vTicket, vEmp, vSucursal, vBodega)
        If Not IsNothing(vRegBodega) Then
            vDatos = vRegBodega.Nombre
        End If


        Return vDatos

    End Function

    ''' <summary>
    ''' Lists a branch's warehouses with an EnteroI filter on company and branch. Each record is
    ''' id|name|responsible~; a Nothing Nombre or Responsable raises NullReferenceException through
    ''' ToString.
    ''' </summary>
    Public Function Bodega_List_HandHeld(pCadena As String) As String Implements IWCFHandheld.Bodega_List_HandHeld

        Dim vTCatalogo As New WELVAVEX.ControlBussness.TCatalogo
        Dim vparam As New WELVAVEX.AccesoTablas.ParamFilter
        vparam.TipoFiltro = WELVAVEX.AccesoTablas.TParam.EnteroI
        Dim ListaRegBodega As List(Of WELVAVEX.AccesoTablas.TRegBodega)
        Dim vTicket As String = pCadena.Split("|")(0)
        vparam.Empresa = pCadena.Split("|")(1)
        vparam.Sucursal = pCadena.Split("|")(2)

        Dim vDatos As String = ""

        ListaRegBodega = vTCatalogo.Bodega_Lista(vTicket, vparam)
        For Each vReg As WELVAVEX.AccesoTablas.TRegBodega In ListaRegBodega

            vDatos = vDatos & vReg.Bodega_Id & "|" & vReg.Nombre.ToString & "|" & vReg.Responsable.ToString & Separador2
        Next


        Return vDatos

    End Function

    ''' <summary>
    ''' Lists the transports of a company; unlike the other catalog lists there is no branch or CEDI
    ''' field. Each record is id|name~.
    ''' </summary>
    Public Function Transporte_List_HandHeld(pCadena As String) As String Implements IWCFHandheld.Transporte_List_HandHeld
        Dim vTCatalogo As New WELVAVEX.ControlBussness.TCatalogo
        Dim vParamFilter As New WELVAVEX.AccesoTablas.ParamFilter
        Dim vTicket As String = pCadena.Split("|")(0)
        Dim vDatos As String = ""

        vParamFilter.TipoFiltro = WELVAVEX.AccesoTablas.TParam.EnteroI
        vParamFilter.Empresa = pCadena.Split("|")(1)

        For Each vReg As WELVAVEX.AccesoTablas.TRegTransporte In vTCatalogo.Transporte_Lista(vTicket, vParamFilter)
            vDatos = vDatos & vReg.Transporte_Id & "|" & vReg.Nombre.ToString & Separador2
        Next
        Return vDatos
    End Function

    ''' <summary>
    ''' Lists movement types. Field 2 is assigned to TipoFiltro through implicit conversion, so it
    ''' is converted as a number, not looked up by member name. Each record is Id|Nombre|Tipo~, and
    ''' any exception replaces the reply with its message.
    ''' </summary>
    Public Function Tipo_Mov_Inventario_List_TipoSuma_HandHeld(pCadena As String) As String Implements IWCFHandheld.Tipo_Mov_Inventario_List_TipoSuma_HandHeld

        Dim vDatos As String = ""
        Try
            Dim vTCatalogo As New WELVAVEX.ControlBussness.TCatalogo
            Dim vFiltros As New WELVAVEX.AccesoTablas.ParamFilter
            Dim vTicket As String = pCadena.Split("|")(0)
            Dim vDs As System.Data.DataSet

            vFiltros.Empresa = pCadena.Split("|")(1)
            vFiltros.TipoFiltro = pCadena.Split("|")(2)
            vDs = vTCatalogo.Tipo_Mov_Inventario_List_TipoSuma(vTicket, vFiltros)
            For Each vDR As DataRow In vDs.Tables(0).Rows
                vDatos = vDatos & vDR("Id") & "|" & vDR("Nombre").ToString & "|" & vDR("Tipo") & Separador2

            Next

        Catch ex As Exception
            vDatos = ex.Message
        End Try


        Return vDatos

    End Function

    ''' <summary>
    ''' Lists the CEDIs for a branch as ID|Nombre~ records; a non-numeric company or branch, or any
    ''' other error, is returned as the exception message.
    ''' </summary>
    Public Function Sucursal_Obtener_Cedis_X_Sucursal_HandHeld(pCadena As String) As String Implements IWCFHandheld.Sucursal_Obtener_Cedis_X_Sucursal_HandHeld

        Dim vDatos As String = ""
        Try
            Dim vTCatalogo As New WELVAVEX.ControlBussness.TCatalogo

            Dim vTicket As String = pCadena.Split("|")(0)
            Dim vEmpresa As Integer = pCadena.Split("|")(1)
            Dim vSucursal As Integer = pCadena.Split("|")(2)

            Dim vDs As System.Data.DataSet
            vDs = vTCatalogo.Sucursal_Obtener_Cedis_X_Sucursal(vTicket, vEmpresa, vSucursal)
            For Each vDr As DataRow In vDs.Tables(0).Rows
                vDatos = vDatos & vDr("ID") & "|" & vDr("Nombre").ToString & Separador2
            Next
        Catch ex As Exception
            vDatos = ex.Message

        End Try

        Return vDatos
    End Function

    ''' <summary>
    ''' Returns five branch settings in one record without a closing "~": billing warehouse,
    ''' goods-receiving warehouse, damaged-goods warehouse, and the two picking flags, whose
    ''' ToString gives "True" or "False".
    ''' </summary>
    Public Function ParametroSucursal_List_HandHeld(pCadena As String) As String Implements IWCFHandheld.ParametroSucursal_List_HandHeld
        Dim vDatos As String = ""
        Try
            Dim vTCatalogo As New WELVAVEX.ControlBussness.TCatalogo
            Dim vTicket As String = pCadena.Split("|")(0)
            Dim vEmpresa As Integer = pCadena.Split("|")(1)
            Dim vSucursal As Integer = pCadena.Split("|")(2)
            Dim vParamSucursal As AccesoTablas.TRegParamSucursal
            vParamSucursal = vTCatalogo.ParametroSucursal_List(vTicket, vEmpresa, vSucursal)

            vDatos = vParamSucursal.Bodega_Facturacion & "|" &
                   vParamSucursal.Bodega_Recepcion_Mercaderia & "|" &
                   vParamSucursal.Bodega_Danado & "|" &
                   vParamSucursal.Picking_Hand_Held.ToString & "|" &
                   vParamSucursal.Picking_Audita.ToString

        Catch ex As Exception
            vDatos = ex.Message
        End Try
        Return vDatos
    End Function

    ''' <summary>
    ''' Returns the client linked to a CEDI and branch as the ToString of whatever
    ''' Sucursal_Consultar_Cliente_x_Cedi returns. Fields 1 to 3 pass through CInt, so non-numeric
    ''' input throws and is not caught.
    ''' </summary>
    Public Function Sucursal_Consultar_Cliente_x_Cedi_HandHeld(pCadena As String) As String Implements IWCFHandheld.Sucursal_Consultar_Cliente_x_Cedi_HandHeld
        Dim vTicket As String = pCadena.Split("|")(0)
        Dim vEmp As Integer = CInt(pCadena.Split("|")(1))
        Dim vSucursal As String = pCadena.Split("|")(2)
        Dim vCedi As String = pCadena.Split("|")(3)
        Dim vParametros As WELVAVEX.AccesoTablas.ParamFilter = New WELVAVEX.AccesoTablas.ParamFilter
        Dim vCliente As String = ""
        Dim vTCatalogo As New WELVAVEX.ControlBussness.TCatalogo
        vParametros.Empresa = vEmp
        vParametros.Cedi = CInt(vCedi)
        vParametros.Sucursal = CInt(vSucursal)
        vCliente = vTCatalogo.Sucursal_Consultar_Cliente_x_Cedi(vTicket, vParametros).ToString

        Return vCliente
    End Function

    ''' <summary>
    ''' Fields 0 and 3 are packed into a TRegSegUsuario as Llave and Usuario_Id, so the branch list
    ''' is requested with a user record rather than a bare ticket string. Each record is branch
    ''' id|name|CEDI~.
    ''' </summary>
    Public Function Sucursal_ListSucCEDI_HandHeld(pCadena As String) As String Implements IWCFHandheld.Sucursal_ListSucCEDI_HandHeld
        Dim vTCatalogo = New WELVAVEX.ControlBussness.TCatalogo
        Dim vTParam = New WELVAVEX.AccesoTablas.ParamFilter
        Dim VseguridadUsuario = New WELVAVEX.AccesoTablas.TRegSegUsuario
        Dim vDatos As String = ""
        VseguridadUsuario.Llave = pCadena.Split("|")(0)
        Dim vEmpresa As Integer = pCadena.Split("|")(1)
        Dim vCedi As Integer = pCadena.Split("|")(2)
        VseguridadUsuario.Usuario_Id = pCadena.Split("|")(3)

        vTParam.Empresa = vEmpresa
        vTParam.Cedi = vCedi
        vTParam.TipoFiltro = WELVAVEX.AccesoTablas.TParam.EnteroI

        Dim vListaSucursales As List(Of WELVAVEX.AccesoTablas.TRegSucursal) = vTCatalogo.Sucursal_ListaSucCEDICliente(VseguridadUsuario, vTParam)
        For Each RegSuc As WELVAVEX.AccesoTablas.TRegSucursal In vListaSucursales
            vDatos = vDatos & RegSuc.Suc_Id & "|" & RegSuc.Nombre.ToString & "|" & RegSuc.Cedi & Separador2
        Next
        Return vDatos

    End Function

    ''' <summary>
    ''' Field 0 is read twice, once as the ticket text and once through CInt as vLlave, so CInt
    ''' throws unless field 0 is numeric; field 1 is the company. A Nothing DataSet gives an empty
    ''' reply.
    ''' </summary>
    Public Function Sucursal_List_x_Tipo_Traslado_HandHeld(pCadena As String) As String Implements IWCFHandheld.Sucursal_List_x_Tipo_Traslado_HandHeld
        Dim vTCatalogo As New WELVAVEX.ControlBussness.TCatalogo
        Dim vTicket As String = pCadena.Split("|")(0)
        Dim vLlave As Integer = CInt(pCadena.Split("|")(0))
        Dim vEmpresa As Integer = CInt(pCadena.Split("|")(1))

        Dim vDs As System.Data.DataSet
        Dim vDatos As String = ""

        vDs = vTCatalogo.Sucursal_List_x_Tipo_Traslado_HandHeld(vTicket, vLlave, vEmpresa)

        If Not IsNothing(vDs) Then
            For Each vDr As DataRow In vDs.Tables(0).Rows
                vDatos &= vDr("ID") & "|" & vDr("Nombre").ToString & Separador2
            Next
        End If
        Return vDatos
    End Function

    ''' <summary>
    ''' Lists movements of one type for a branch and warehouse over a window from eight days before
    ''' now to one day ahead, so movements stamped later today still fall inside. Each record has 11
    ''' fields: warehouse id, warehouse name, movement id, type, destination branch, destination
    ''' warehouse, adjustment type, date as yyyyMMdd HHmm, subtotal, total and state.
    ''' </summary>
    Public Function Movimiento_ListaXFechas_HandHeld(pCadena As String) As String Implements IWCFHandheld.Movimiento_ListaXFechas_HandHeld
        Dim vTInventario As New WELVAVEX.ControlBussness.TInventario

        Dim vTicket As String = pCadena.Split("|")(0)
        Dim vEmp As String = pCadena.Split("|")(1)
        Dim vSuc As Integer = pCadena.Split("|")(2)
        Dim vBodega As String = pCadena.Split("|")(3)
        Dim vTipoId As Integer = pCadena.Split("|")(4)
        Dim vFechaini As Date = Now.AddDays(-8)
        Dim vFechaFin As Date = Now.AddDays(1)
        Dim vDs As DataSet
        Dim vRes As String = ""

        ' vEmp and vBodega stay text while vSuc and vTipoId are converted to Integer when
        ' declared, so a non-numeric branch or type throws before the call, outside any Try.
        vDs = vTInventario.Movimiento_ListaXFechas(vTicket, vEmp, vSuc, vTipoId, vBodega, vFechaini, vFechaFin)
        ' A DataSet named "Errores" signals a failure from the business layer; its first cell is
        ' returned as the whole reply in place of the list.
        If vDs.DataSetName <> "Errores" Then
            For Each vDr As DataRow In vDs.Tables(0).Rows
                vRes &= vDr("Bodega_Id") & "|" & vDr("Bodega_Nombre") & "|" & vDr("Id") & "|" & vDr("Tipo_Id") &
            "|" & vDr("Suc_Destino") & "|" & vDr("Bodega_Destino") & "|" & vDr("Mov_Tipo_Ajuste") & "|" & Format(vDr("Fecha"), "yyyyMMdd HHmm") _
            & "|" & vDr("Mov_Subtotal") & "|" & vDr("Mov_Total") & "|" & vDr("Mov_Estado") & Separador2
            Next
        Else
            vRes = vDs.Tables(0).Rows(0)(0)
        End If

        Return vRes

    End Function

    ''' <summary>
    ''' Same request and date window as Movimiento_ListaXFechas_HandHeld. Each record starts with
    ''' Suc_Id, giving 12 fields, followed by the same 11 fields in the same order.
    ''' </summary>
    Public Function Movimiento_ListaXFechasRecepcion_HandHeld(pCadena As String) As String Implements IWCFHandheld.Movimiento_ListaXFechasRecepcion_HandHeld

        Dim vTInventario As New WELVAVEX.ControlBussness.TInventario

        Dim vTicket As String = pCadena.Split("|")(0)
        Dim vEmp As String = pCadena.Split("|")(1)
        Dim vSuc As Integer = pCadena.Split("|")(2)
        Dim vBodega As String = pCadena.Split("|")(3)
        Dim vTipoId As Integer = pCadena.Split("|")(4)
        Dim vFechaini As Date = Now.AddDays(-8)
        Dim vFechaFin As Date = Now.AddDays(1)
        Dim vDs As DataSet
        Dim vRes As String = ""

        vDs = vTInventario.Movimiento_ListaXFechasRecepcion(vTicket, vEmp, vSuc, vTipoId, vBodega, vFechaini, vFechaFin)
        For Each vDr As DataRow In vDs.Tables(0).Rows
            vRes &= vDr("Suc_Id") & "|" _
                & vDr("Bodega_Id") & "|" _
                & vDr("Bodega_Nombre") & "|" _
                & vDr("Id") & "|" _
                & vDr("Tipo_Id") & "|" _
                & vDr("Suc_Destino") & "|" _
                & vDr("Bodega_Destino") & "|" _
                & vDr("Mov_Tipo_Ajuste") & "|" _
                & Format(vDr("Fecha"), "yyyyMMdd HHmm") & "|" _
                & vDr("Mov_Subtotal") & "|" _
                & vDr("Mov_Total") & "|" _
                & vDr("Mov_Estado") _
                & Separador2
        Next
        Return vRes

    End Function

#End Region

#Region "Movimientos"

    ''' <summary>
    ''' Builds an Encabezado/Detalle DataSet from the request and hands it to Movimiento_Aplicar in
    ''' one call. The header needs 19 "|" fields: ticket, company, branch, warehouse, movement id,
    ''' type, user, destination branch, destination warehouse, adjustment type, subtotal, total,
    ''' price total, comment, state, used, interwarehouse, consignment and applying user. In
    ''' Movimiento_Insert_HandHeld the same field 18 carries the transport instead.
    ''' </summary>
    Public Function Movimiento_Aplicar_HandHeld(pEncabezado As String, pDetalle As String) As String Implements IWCFHandheld.Movimiento_Aplicar_HandHeld

        Dim vTInventario As New WELVAVEX.ControlBussness.TInventario
        Dim vTicket As String = pEncabezado.Split("|")(0)
        Dim vDs As New DataSet
        ' The tables are reached later through vDs.Tables by these names, so renaming one here
        ' breaks the row inserts below.
        Dim vDt As New DataTable("Encabezado")
        Dim vDtDetalle As New DataTable("Detalle")
        Dim vRow As DataRow

        vDt.Columns.Add("Emp_Id")
        vDt.Columns.Add("Suc_Id")
        vDt.Columns.Add("Bodega_Id")
        vDt.Columns.Add("Mov_Id")
        vDt.Columns.Add("Tipo_Id")
        vDt.Columns.Add("Usuario_Id")
        vDt.Columns.Add("Suc_Destino")
        vDt.Columns.Add("Bodega_Destino")
        vDt.Columns.Add("Mov_Tipo_Ajuste")
        ' Only the two date columns are typed DateTime; every other column is a string column, so
        ' the business layer receives ids and amounts as text.
        vDt.Columns.Add("Mov_Fecha", Type.GetType("System.DateTime"))
        vDt.Columns.Add("Mov_Fecha_Aplicado", Type.GetType("System.DateTime"))
        vDt.Columns.Add("Mov_Fecha_Anulado")
        vDt.Columns.Add("Mov_Fecha_Despachado")
        vDt.Columns.Add("Mov_Fecha_Impreso")
        vDt.Columns.Add("Mov_Fecha_Ingreso")
        vDt.Columns.Add("Mov_Fecha_Recibido")
        vDt.Columns.Add("Mov_Subtotal")
        vDt.Columns.Add("Mov_Total")
        vDt.Columns.Add("Mov_Precio_Total")
        vDt.Columns.Add("Mov_Comentario")
        vDt.Columns.Add("Mov_Estado")
        vDt.Columns.Add("Mov_Utilizado")
        vDt.Columns.Add("Mov_Interbodega")
        vDt.Columns.Add("Mov_Aplicar_Consignacion")
        vDt.Columns.Add("Mov_Usuario_Aplica")
        vDt.Columns.Add("Mov_Usuario_Anula")
        vDt.Columns.Add("Mov_Usuario_Recibe")

        vDs.Tables.Add(vDt)
        vRow = vDt.NewRow

        vRow("Emp_Id") = pEncabezado.Split("|")(1)
        vRow("Suc_Id") = pEncabezado.Split("|")(2)
        vRow("Bodega_Id") = pEncabezado.Split("|")(3)
        vRow("Mov_Id") = pEncabezado.Split("|")(4)
        vRow("Tipo_Id") = pEncabezado.Split("|")(5)
        vRow("Usuario_Id") = pEncabezado.Split("|")(6)
        vRow("Suc_Destino") = pEncabezado.Split("|")(7)
        vRow("Bodega_Destino") = pEncabezado.Split("|")(8)
        vRow("Mov_Tipo_Ajuste") = pEncabezado.Split("|")(9)
        ' Both the movement date and the applied date take the server clock, the other five dates
        ' get the text "19000101", and the cancelling and receiving users are set to 0.
        vRow("Mov_Fecha") = Date.Now
        vRow("Mov_Fecha_Aplicado") = Date.Now
        vRow("Mov_Fecha_Anulado") = "19000101"
        vRow("Mov_Fecha_Despachado") = "19000101"
        vRow("Mov_Fecha_Impreso") = "19000101"
        vRow("Mov_Fecha_Ingreso") = "19000101"
        vRow("Mov_Fecha_Recibido") = "19000101"
        vRow("Mov_Subtotal") = pEncabezado.Split("|")(10)
        vRow("Mov_Total") = pEncabezado.Split("|")(11)
        vRow("Mov_Precio_Total") = pEncabezado.Split("|")(12)
        vRow("Mov_Comentario") = pEncabezado.Split("|")(13)
        vRow("Mov_Estado") = pEncabezado.Split("|")(14)
        vRow("Mov_Utilizado") = pEncabezado.Split("|")(15)
        vRow("Mov_Interbodega") = pEncabezado.Split("|")(16)
        vRow("Mov_Aplicar_Consignacion") = pEncabezado.Split("|")(17)
        vRow("Mov_Usuario_Aplica") = pEncabezado.Split("|")(18)
        vRow("Mov_Usuario_Anula") = 0
        vRow("Mov_Usuario_Recibe") = 0

        vDs.Tables("Encabezado").Rows.Add(vRow)

        vDtDetalle.Columns.Add("Emp_Id")
        vDtDetalle.Columns.Add("Suc_Id")
        vDtDetalle.Columns.Add("Bodega_Id")
        vDtDetalle.Columns.Add("Mov_Id")
        vDtDetalle.Columns.Add("Detalle_Id")
        vDtDetalle.Columns.Add("Articulo_Id")
        vDtDetalle.Columns.Add("Detalle_Fecha", Type.GetType("System.DateTime"))
        vDtDetalle.Columns.Add("Detalle_Bulto")
        vDtDetalle.Columns.Add("Detalle_Cantidad")
        vDtDetalle.Columns.Add("Detalle_Cantidad_Consignacion")
        vDtDetalle.Columns.Add("Detalle_Cantidad_Firme")
        vDtDetalle.Columns.Add("Detalle_Costo_Bruto_Unitario")
        vDtDetalle.Columns.Add("Detalle_Costo_Unitario")
        vDtDetalle.Columns.Add("Detalle_Precio_Unitario")
        vDtDetalle.Columns.Add("Detalle_SubTotal")
        vDtDetalle.Columns.Add("Detalle_Costo_Unitario_Ant")
        vDtDetalle.Columns.Add("Detalle_Costo_Bruto_Anterior")
        vDtDetalle.Columns.Add("Detalle_Estado")
        vDtDetalle.Columns.Add("Detalle_Costo_Unitario_Dolar")
        vDtDetalle.Columns.Add("Detalle_Costo_Unitario_Ant_Dolar")
        vDtDetalle.Columns.Add("Detalle_Tipo_Cambio")

        vDs.Tables.Add(vDtDetalle)

        Dim vRowDetalle As DataRow

        ' Each detail record needs 15 fields: article, packages, quantity, consignment quantity,
        ' firm quantity, gross unit cost, unit cost, unit price, subtotal, previous unit cost,
        ' previous gross cost, state, dollar unit cost, previous dollar unit cost and exchange
        ' rate. Emp_Id, Suc_Id, Bodega_Id, Mov_Id and Detalle_Id are left DBNull in every row. An
        ' empty record, including one from a trailing "~", raises IndexOutOfRangeException.
        For Each vRegDetalle As String In pDetalle.Split("~")
            vRowDetalle = vDtDetalle.NewRow

            vRowDetalle("Articulo_Id") = vRegDetalle.Split("|")(0)
            vRowDetalle("Detalle_Fecha") = Date.Now
            vRowDetalle("Detalle_Bulto") = vRegDetalle.Split("|")(1)
            vRowDetalle("Detalle_Cantidad") = vRegDetalle.Split("|")(2)
            vRowDetalle("Detalle_Cantidad_Consignacion") = vRegDetalle.Split("|")(3)
            vRowDetalle("Detalle_Cantidad_Firme") = vRegDetalle.Split("|")(4)
            vRowDetalle("Detalle_Costo_Bruto_Unitario") = vRegDetalle.Split("|")(5)
            vRowDetalle("Detalle_Costo_Unitario") = vRegDetalle.Split("|")(6)
            vRowDetalle("Detalle_Precio_Unitario") = vRegDetalle.Split("|")(7)
            vRowDetalle("Detalle_SubTotal") = vRegDetalle.Split("|")(8)
            vRowDetalle("Detalle_Costo_Unitario_Ant") = vRegDetalle.Split("|")(9)
            vRowDetalle("Detalle_Costo_Bruto_Anterior") = vRegDetalle.Split("|")(10)
            vRowDetalle("Detalle_Estado") = vRegDetalle.Split("|")(11)
            vRowDetalle("Detalle_Costo_Unitario_Dolar") = vRegDetalle.Split("|")(12)
            vRowDetalle("Detalle_Costo_Unitario_Ant_Dolar") = vRegDetalle.Split("|")(13)
            vRowDetalle("Detalle_Tipo_Cambio") = vRegDetalle.Split("|")(14)

            vDs.Tables("Detalle").Rows.Add(vRowDetalle)

        Next

        Dim vRetorno As String
        ' The whole DataSet, with its "19000101" texts and DBNull ids, goes to Movimiento_Aplicar
        ' in one call, and its string reply is returned unchanged.
        vRetorno = vTInventario.Movimiento_Aplicar(vTicket, vDs)

        Return vRetorno
    End Function

    ''' <summary>
    ''' Receives a transfer. The header has 11 fields: ticket, company, branch, warehouse, movement
    ''' id, type, destination branch, destination warehouse, adjustment type, state and receiving
    ''' user, and the receipt time is the server clock. Each detail record has 4 fields: article,
    ''' quantity, received quantity and unit cost.
    ''' </summary>
    Public Function Movimiento_Recibir_HandHeld(pEncabezado As String, pDetalle As String) As String Implements IWCFHandheld.Movimiento_Recibir_HandHeld
        Dim vTInventario As New WELVAVEX.ControlBussness.TInventario
        Dim vTicket As String = pEncabezado.Split("|")(0)
        Dim vDs As New DataSet
        Dim vDt As New DataTable("Encabezado")
        Dim vDtDetalle As New DataTable("Recibidos")
        Dim vRow As DataRow

        vDt.Columns.Add("Emp_Id")
        vDt.Columns.Add("Suc_Id")
        vDt.Columns.Add("Bodega_Id")
        vDt.Columns.Add("Mov_Id")
        vDt.Columns.Add("Tipo_Id")
        vDt.Columns.Add("Suc_Destino")
        vDt.Columns.Add("Bodega_Destino")
        vDt.Columns.Add("Mov_Tipo_Ajuste")
        vDt.Columns.Add("Mov_Fecha_Recibido", Type.GetType("System.DateTime"))
        vDt.Columns.Add("Mov_Estado")
        vDt.Columns.Add("Mov_Usuario_Recibe")

        vDs.Tables.Add(vDt)
        vRow = vDt.NewRow

        vRow("Emp_Id") = pEncabezado.Split("|")(1)
        vRow("Suc_Id") = pEncabezado.Split("|")(2)
        vRow("Bodega_Id") = pEncabezado.Split("|")(3)
        vRow("Mov_Id") = pEncabezado.Split("|")(4)
        vRow("Tipo_Id") = pEncabezado.Split("|")(5)
        vRow("Suc_Destino") = pEncabezado.Split("|")(6)
        vRow("Bodega_Destino") = pEncabezado.Split("|")(7)
        vRow("Mov_Tipo_Ajuste") = pEncabezado.Split("|")(8)
        vRow("Mov_Fecha_Recibido") = Date.Now
        vRow("Mov_Estado") = pEncabezado.Split("|")(9)
        vRow("Mov_Usuario_Recibe") = pEncabezado.Split("|")(10)

        vDs.Tables("Encabezado").Rows.Add(vRow)

        vDtDetalle.Columns.Add("Articulo_Id")
        vDtDetalle.Columns.Add("Detalle_Cantidad")
        vDtDetalle.Columns.Add("Detalle_Cantidad_Rec")
        vDtDetalle.Columns.Add("Detalle_Costo_Unitario")
        vDs.Tables.Add(vDtDetalle)

        Dim vRowReci As DataRow

        For Each vRegDetalle As String In pDetalle.Split("~")
            vRowReci = vDtDetalle.NewRow

            vRowReci("Articulo_Id") = vRegDetalle.Split("|")(0)
            vRowReci("Detalle_Cantidad") = vRegDetalle.Split("|")(1)
            vRowReci("Detalle_Cantidad_Rec") = vRegDetalle.Split("|")(2)
            vRowReci("Detalle_Costo_Unitario") = vRegDetalle.Split("|")(3)

            ' Rows go into the table named "Recibidos" rather than "Detalle", matching the name
            ' given when vDtDetalle was created.
            vDs.Tables("Recibidos").Rows.Add(vRowReci)
        Next

        Return vTInventario.Movimiento_Recibir(vTicket, vDs)

    End Function

    ''' <summary>
    ''' Creates a movement with the same header and detail layout as Movimiento_Aplicar_HandHeld,
    ''' except that field 18 is the transport id and the applying user is fixed to 0.
    ''' Mov_Fecha_Aplicado is an untyped column here and gets the text "19000101" instead of the
    ''' clock, and the header table gains a Transporte_Id column.
    ''' </summary>
    Public Function Movimiento_Insert_HandHeld(pEncabezado As String, pDetalle As String) As String Implements IWCFHandheld.Movimiento_Insert_HandHeld

        Dim vTInventario As New WELVAVEX.ControlBussness.TInventario

        Dim vTicket As String = pEncabezado.Split("|")(0)

        Dim vDs As New DataSet
        Dim vDt As New DataTable("Encabezado")
        Dim vDtDetalle As New DataTable("Detalle")
        Dim vRow As DataRow

        vDt.Columns.Add("Emp_Id")
        vDt.Columns.Add("Suc_Id")
        vDt.Columns.Add("Bodega_Id")
        vDt.Columns.Add("Mov_Id")
        vDt.Columns.Add("Tipo_Id")
        vDt.Columns.Add("Usuario_Id")
        vDt.Columns.Add("Suc_Destino")
        vDt.Columns.Add("Bodega_Destino")
        vDt.Columns.Add("Mov_Tipo_Ajuste")
        vDt.Columns.Add("Mov_Fecha", Type.GetType("System.DateTime"))
        vDt.Columns.Add("Mov_Fecha_Aplicado")
        vDt.Columns.Add("Mov_Fecha_Anulado")
        vDt.Columns.Add("Mov_Fecha_Despachado")
        vDt.Columns.Add("Mov_Fecha_Impreso")
        vDt.Columns.Add("Mov_Fecha_Ingreso")
        vDt.Columns.Add("Mov_Fecha_Recibido")
        vDt.Columns.Add("Mov_Subtotal")
        vDt.Columns.Add("Mov_Total")
        vDt.Columns.Add("Mov_Precio_Total")
        vDt.Columns.Add("Mov_Comentario")
        vDt.Columns.Add("Mov_Estado")
        vDt.Columns.Add("Mov_Utilizado")
        vDt.Columns.Add("Mov_Interbodega")
        vDt.Columns.Add("Mov_Aplicar_Consignacion")
        vDt.Columns.Add("Mov_Usuario_Aplica")
        vDt.Columns.Add("Mov_Usuario_Anula")
        vDt.Columns.Add("Mov_Usuario_Recibe")
        vDt.Columns.Add("Transporte_Id")

        vDs.Tables.Add(vDt)
        vRow = vDt.NewRow

        vRow("Emp_Id") = pEncabezado.Split("|")(1)
        vRow("Suc_Id") = pEncabezado.Split("|")(2)
        vRow("Bodega_Id") = pEncabezado.Split("|")(3)
        vRow("Mov_Id") = pEncabezado.Split("|")(4)
        vRow("Tipo_Id") = pEncabezado.Split("|")(5)
        vRow("Usuario_Id") = pEncabezado.Split("|")(6)
        vRow("Suc_Destino") = pEncabezado.Split("|")(7)
        vRow("Bodega_Destino") = pEncabezado.Split("|")(8)
        vRow("Mov_Tipo_Ajuste") = pEncabezado.Split("|")(9)
        vRow("Mov_Fecha") = Date.Now
        vRow("Mov_Fecha_Aplicado") = "19000101"
        vRow("Mov_Fecha_Anulado") = "19000101"
        vRow("Mov_Fecha_Despachado") = "19000101"
        vRow("Mov_Fecha_Impreso") = "19000101"
        vRow("Mov_Fecha_Ingreso") = "19000101"
        vRow("Mov_Fecha_Recibido") = "19000101"
        vRow("Mov_Subtotal") = pEncabezado.Split("|")(10)
        vRow("Mov_Total") = pEncabezado.Split("|")(11)
        vRow("Mov_Precio_Total") = pEncabezado.Split("|")(12)
        vRow("Mov_Comentario") = pEncabezado.Split("|")(13)
        vRow("Mov_Estado") = pEncabezado.Split("|")(14)
        vRow("Mov_Utilizado") = pEncabezado.Split("|")(15)
        vRow("Mov_Interbodega") = pEncabezado.Split("|")(16)
        vRow("Mov_Aplicar_Consignacion") = pEncabezado.Split("|")(17)
        vRow("Mov_Usuario_Aplica") = 0
        vRow("Mov_Usuario_Anula") = 0
        vRow("Mov_Usuario_Recibe") = 0
        vRow("Transporte_Id") = pEncabezado.Split("|")(18)

        vDs.Tables("Encabezado").Rows.Add(vRow)

        vDtDetalle.Columns.Add("Emp_Id")
        vDtDetalle.Columns.Add("Suc_Id")
        vDtDetalle.Columns.Add("Bodega_Id")
        vDtDetalle.Columns.Add("Mov_Id")
        vDtDetalle.Columns.Add("Detalle_Id")
        vDtDetalle.Columns.Add("Articulo_Id")
        vDtDetalle.Columns.Add("Detalle_Fecha", Type.GetType("System.DateTime"))
        vDtDetalle.Columns.Add("Detalle_Bulto")
        vDtDetalle.Columns.Add("Detalle_Cantidad")
        vDtDetalle.Columns.Add("Detalle_Cantidad_Consignacion")
        vDtDetalle.Columns.Add("Detalle_Cantidad_Firme")
        vDtDetalle.Columns.Add("Detalle_Costo_Bruto_Unitario")
        vDtDetalle.Columns.Add("Detalle_Costo_Unitario")
        vDtDetalle.Columns.Add("Detalle_Precio_Unitario")
        vDtDetalle.Columns.Add("Detalle_SubTotal")
        vDtDetalle.Columns.Add("Detalle_Costo_Unitario_Ant")
        vDtDetalle.Columns.Add("Detalle_Costo_Bruto_Anterior")
        vDtDetalle.Columns.Add("Detalle_Estado")
        vDtDetalle.Columns.Add("Detalle_Costo_Unitario_Dolar")
        vDtDetalle.Columns.Add("Detalle_Costo_Unitario_Ant_Dolar")
        vDtDetalle.Columns.Add("Detalle_Tipo_Cambio")

        vDs.Tables.Add(vDtDetalle)

        Dim vRowDetalle As DataRow

        For Each vRegDetalle As String In pDetalle.Split("~")
            vRowDetalle = vDtDetalle.NewRow

            vRowDetalle("Articulo_Id") = vRegDetalle.Split("|")(0)
            vRowDetalle("Detalle_Fecha") = Date.Now
            vRowDetalle("Detalle_Bulto") = vRegDetalle.Split("|")(1)
            vRowDetalle("Detalle_Cantidad") = vRegDetalle.Split("|")(2)
            vRowDetalle("Detalle_Cantidad_Consignacion") = vRegDetalle.Split("|")(3)
            vRowDetalle("Detalle_Cantidad_Firme") = vRegDetalle.Split("|")(4)
            vRowDetalle("Detalle_Costo_Bruto_Unitario") = vRegDetalle.Split("|")(5)
            vRowDetalle("Detalle_Costo_Unitario") = vRegDetalle.Split("|")(6)
            vRowDetalle("Detalle_Precio_Unitario") = vRegDetalle.Split("|")(7)
            vRowDetalle("Detalle_SubTotal") = vRegDetalle.Split("|")(8)
            vRowDetalle("Detalle_Costo_Unitario_Ant") = vRegDetalle.Split("|")(9)
            vRowDetalle("Detalle_Costo_Bruto_Anterior") = vRegDetalle.Split("|")(10)
            vRowDetalle("Detalle_Estado") = vRegDetalle.Split("|")(11)
            vRowDetalle("Detalle_Costo_Unitario_Dolar") = vRegDetalle.Split("|")(12)
            vRowDetalle("Detalle_Costo_Unitario_Ant_Dolar") = vRegDetalle.Split("|")(13)
            vRowDetalle("Detalle_Tipo_Cambio") = vRegDetalle.Split("|")(14)
            vDs.Tables("Detalle").Rows.Add(vRowDetalle)

        Next

        Return vTInventario.Movimiento_Insert(vTicket, vDs)

    End Function

    ''' <summary>
    ''' Builds the same DataSet as Movimiento_Insert_HandHeld without the Transporte_Id column. The
    ''' header needs only 18 fields, indexes 0 to 17, so any field 18 the client sends is not read.
    ''' </summary>
    Public Function Movimiento_Update_HandHeld(pEncabezado As String, pDetalle As String) As String Implements IWCFHandheld.Movimiento_Update_HandHeld

        Dim vTInventario As New WELVAVEX.ControlBussness.TInventario
        Dim vTicket As String = pEncabezado.Split("|")(0)

        Dim vDs As New DataSet
        Dim vDt As New DataTable("Encabezado")
        Dim vDtDetalle As New DataTable("Detalle")
        Dim vRow As DataRow

        vDt.Columns.Add("Emp_Id")
        vDt.Columns.Add("Suc_Id")
        vDt.Columns.Add("Bodega_Id")
        vDt.Columns.Add("Mov_Id")
        vDt.Columns.Add("Tipo_Id")
        vDt.Columns.Add("Usuario_Id")
        vDt.Columns.Add("Suc_Destino")
        vDt.Columns.Add("Bodega_Destino")
        vDt.Columns.Add("Mov_Tipo_Ajuste")
        vDt.Columns.Add("Mov_Fecha", Type.GetType("System.DateTime"))
        vDt.Columns.Add("Mov_Fecha_Aplicado")
        vDt.Columns.Add("Mov_Fecha_Anulado")
        vDt.Columns.Add("Mov_Fecha_Despachado")
        vDt.Columns.Add("Mov_Fecha_Impreso")
        vDt.Columns.Add("Mov_Fecha_Ingreso")
        vDt.Columns.Add("Mov_Fecha_Recibido")
        vDt.Columns.Add("Mov_Subtotal")
        vDt.Columns.Add("Mov_Total")
        vDt.Columns.Add("Mov_Precio_Total")
        vDt.Columns.Add("Mov_Comentario")
        vDt.Columns.Add("Mov_Estado")
        vDt.Columns.Add("Mov_Utilizado")
        vDt.Columns.Add("Mov_Interbodega")
        vDt.Columns.Add("Mov_Aplicar_Consignacion")
        vDt.Columns.Add("Mov_Usuario_Aplica")
        vDt.Columns.Add("Mov_Usuario_Anula")
        vDt.Columns.Add("Mov_Usuario_Recibe")

        vDs.Tables.Add(vDt)
        vRow = vDt.NewRow

        vRow("Emp_Id") = pEncabezado.Split("|")(1)
        vRow("Suc_Id") = pEncabezado.Split("|")(2)
        vRow("Bodega_Id") = pEncabezado.Split("|")(3)
        vRow("Mov_Id") = pEncabezado.Split("|")(4)
        vRow("Tipo_Id") = pEncabezado.Split("|")(5)
        vRow("Usuario_Id") = pEncabezado.Split("|")(6)
        vRow("Suc_Destino") = pEncabezado.Split("|")(7)
        vRow("Bodega_Destino") = pEncabezado.Split("|")(8)
        vRow("Mov_Tipo_Ajuste") = pEncabezado.Split("|")(9)
        vRow("Mov_Fecha") = Date.Now
        vRow("Mov_Fecha_Aplicado") = "19000101"
        vRow("Mov_Fecha_Anulado") = "19000101"
        vRow("Mov_Fecha_Despachado") = "19000101"
        vRow("Mov_Fecha_Impreso") = "19000101"
        vRow("Mov_Fecha_Ingreso") = "19000101"
        vRow("Mov_Fecha_Recibido") = "19000101"
        vRow("Mov_Subtotal") = pEncabezado.Split("|")(10)
        vRow("Mov_Total") = pEncabezado.Split("|")(11)
        vRow("Mov_Precio_Total") = pEncabezado.Split("|")(12)
        vRow("Mov_Comentario") = pEncabezado.Split("|")(13)
        vRow("Mov_Estado") = pEncabezado.Split("|")(14)
        vRow("Mov_Utilizado") = pEncabezado.Split("|")(15)
        vRow("Mov_Interbodega") = pEncabezado.Split("|")(16)
        vRow("Mov_Aplicar_Consignacion") = pEncabezado.Split("|")(17)
        vRow("Mov_Usuario_Aplica") = 0
        vRow("Mov_Usuario_Anula") = 0
        vRow("Mov_Usuario_Recibe") = 0

        vDs.Tables("Encabezado").Rows.Add(vRow)

        vDtDetalle.Columns.Add("Emp_Id")
        vDtDetalle.Columns.Add("Suc_Id")
        vDtDetalle.Columns.Add("Bodega_Id")
        vDtDetalle.Columns.Add("Mov_Id")
        vDtDetalle.Columns.Add("Detalle_Id")
        vDtDetalle.Columns.Add("Articulo_Id")
        vDtDetalle.Columns.Add("Detalle_Fecha", Type.GetType("System.DateTime"))
        vDtDetalle.Columns.Add("Detalle_Bulto")
        vDtDetalle.Columns.Add("Detalle_Cantidad")
        vDtDetalle.Columns.Add("Detalle_Cantidad_Consignacion")
        vDtDetalle.Columns.Add("Detalle_Cantidad_Firme")
        vDtDetalle.Columns.Add("Detalle_Costo_Bruto_Unitario")
        vDtDetalle.Columns.Add("Detalle_Costo_Unitario")
        vDtDetalle.Columns.Add("Detalle_Precio_Unitario")
        vDtDetalle.Columns.Add("Detalle_SubTotal")
        vDtDetalle.Columns.Add("Detalle_Costo_Unitario_Ant")
        vDtDetalle.Columns.Add("Detalle_Costo_Bruto_Anterior")
        vDtDetalle.Columns.Add("Detalle_Estado")
        vDtDetalle.Columns.Add("Detalle_Costo_Unitario_Dolar")
        vDtDetalle.Columns.Add("Detalle_Costo_Unitario_Ant_Dolar")
        vDtDetalle.Columns.Add("Detalle_Tipo_Cambio")

        vDs.Tables.Add(vDtDetalle)

        Dim vRowDetalle As DataRow

        For Each vRegDetalle As String In pDetalle.Split("~")
            vRowDetalle = vDtDetalle.NewRow
            vRowDetalle("Articulo_Id") = vRegDetalle.Split("|")(0)
            vRowDetalle("Detalle_Fecha") = Date.Now
            vRowDetalle("Detalle_Bulto") = vRegDetalle.Split("|")(1)
            vRowDetalle("Detalle_Cantidad") = vRegDetalle.Split("|")(2)
            vRowDetalle("Detalle_Cantidad_Consignacion") = vRegDetalle.Split("|")(3)
            vRowDetalle("Detalle_Cantidad_Firme") = vRegDetalle.Split("|")(4)
            vRowDetalle("Detalle_Costo_Bruto_Unitario") = vRegDetalle.Split("|")(5)
            vRowDetalle("Detalle_Costo_Unitario") = vRegDetalle.Split("|")(6)
            vRowDetalle("Detalle_Precio_Unitario") = vRegDetalle.Split("|")(7)
            vRowDetalle("Detalle_SubTotal") = vRegDetalle.Split("|")(8)
            vRowDetalle("Detalle_Costo_Unitario_Ant") = vRegDetalle.Split("|")(9)
            vRowDetalle("Detalle_Costo_Bruto_Anterior") = vRegDetalle.Split("|")(10)
            vRowDetalle("Detalle_Estado") = vRegDetalle.Split("|")(11)
            vRowDetalle("Detalle_Costo_Unitario_Dolar") = vRegDetalle.Split("|")(12)
            vRowDetalle("Detalle_Costo_Unitario_Ant_Dolar") = vRegDetalle.Split("|")(13)
            vRowDetalle("Detalle_Tipo_Cambio") = vRegDetalle.Split("|")(14)
            vDs.Tables("Detalle").Rows.Add(vRowDetalle)

        Next

        Return vTInventario.Movimiento_Update(vTicket, vDs)
    End Function

    ''' <summary>
    ''' Deletes a movement by ticket, company, branch, warehouse and movement id. The four ids are
    ''' kept as text and converted with CInt only at the call, so a non-numeric id throws there,
    ''' uncaught.
    ''' </summary>
    Public Function Movimiento_Delete_HandHeld(pCadena As String) As String Implements IWCFHandheld.Movimiento_Delete_HandHeld
        Dim vTInventario As New WELVAVEX.ControlBussness.TInventario
        Dim vTicket As String = pCadena.Split("|")(0)
        Dim vEmpresa As String = pCadena.Split("|")(1)
        Dim vSucursalId As String = pCadena.Split("|")(2)
        Dim vBodegaId As String = pCadena.Split("|")(3)
        Dim vMovId As String = pCadena.Split("|")(4)
        Dim vRes As String

        vRes = vTInventario.Movimiento_Delete(vTicket, CInt(vEmpresa), CInt(vSucursalId), CInt(vBodegaId), CInt(vMovId))

        Return vRes

    End Function

    ''' <summary>
    ''' Serializes one movement as its header records followed by its detail records, all ended by
    ''' "~". Header records have 13 fields: destination branch, destination warehouse, adjustment
    ''' type, date, applied date, subtotal, total, price total, comment, state, order id, transport
    ''' id and type. Detail records have 12: detail id, article id, main code, article name,
    ''' packages, quantity, firm quantity, unit cost, unit price, subtotal, state and received
    ''' quantity.
    ''' </summary>
    Public Function Movimiento_ListKey_HandHeld(pCadena As String) As String Implements IWCFHandheld.Movimiento_ListKey_HandHeld

        Dim vTInventario As New WELVAVEX.ControlBussness.TInventario
        Dim vTicket As String = pCadena.Split("|")(0)
        Dim vEmpresa As String = pCadena.Split("|")(1)
        Dim vSucursalId As String = pCadena.Split("|")(2)
        Dim vBodegaId As String = pCadena.Split("|")(3)
        Dim vTipoId As String = pCadena.Split("|")(4)
        Dim vMovId As String = pCadena.Split("|")(5)
        Dim vRes As String = ""
        Dim vDsMovimiento As New DataSet

        vDsMovimiento = vTInventario.Movimiento_ListKey(vTicket, vEmpresa, vSucursalId, vBodegaId, vTipoId, vMovId)

        ' Tables are looked up by name, and a missing name gives Nothing, so the result must
        ' contain tables named "Encabezado" and "Detalle" or the loop raises
        ' NullReferenceException.
        For Each vRowEncabezado As DataRow In vDsMovimiento.Tables("Encabezado").Rows

            ' The + operator joins strings here, and every operand is a string from ToString or
            ' Format, so it concatenates just as & does elsewhere.
            vRes = vRes + vRowEncabezado("Suc_Destino").ToString() + "|" +
                        vRowEncabezado("Bodega_Destino").ToString() + "|" +
                        vRowEncabezado("Mov_Tipo_Ajuste").ToString() + "|" +
                        Format(vRowEncabezado("Mov_Fecha"), "yyyyMMdd HHmm") + "|" +
                        Format(vRowEncabezado("Mov_Fecha_Aplicado"), "yyyyMMdd HHmm") + "|" +
                        vRowEncabezado("Mov_Subtotal").ToString() + "|" +
                        vRowEncabezado("Mov_Total").ToString() + "|" +
                        vRowEncabezado("Mov_Precio_Total").ToString() + "|" +
                        vRowEncabezado("Mov_Comentario").ToString() + "|" +
                        vRowEncabezado("Mov_Estado").ToString() + "|" +
                        vRowEncabezado("Orden_Id").ToString() + "|" +
                        vRowEncabezado("Transporte_Id").ToString() + "|" +
                        vRowEncabezado("Tipo_Id").ToString() + "~"

        Next
        For Each vRowDetalle As DataRow In vDsMovimiento.Tables("Detalle").Rows

            vRes = vRes + vRowDetalle("Detalle_Id").ToString() + "|" +
                            vRowDetalle("Articulo_Id").ToString() + "|" +
                            vRowDetalle("Articulo_Codigo_Principal").ToString() + "|" +
                            vRowDetalle("Articulo_Nombre").ToString() + "|" +
                            vRowDetalle("Detalle_Bulto").ToString() + "|" +
                            vRowDetalle("Detalle_Cantidad").ToString() + "|" +
                            vRowDetalle("Detalle_Cantidad_Firme").ToString() + "|" +
                            vRowDetalle("Detalle_Costo_Unitario").ToString() + "|" +
                            vRowDetalle("Detalle_Precio_Unitario").ToString() + "|" +
                            vRowDetalle("Detalle_SubTotal").ToString() + "|" +
                            vRowDetalle("Detalle_Estado").ToString() + "|" +
                            vRowDetalle("Detalle_Cantidad_Recibida").ToString() + "~"

        Next

        Return vRes
    End Function

    ''' <summary>
    ''' Same as Movimiento_ListKey_HandHeld with the destination branch as an extra request field 6.
    ''' Header records drop order id and transport id, leaving 11 fields, while detail records are
    ''' unchanged. Any exception, including a missing table, becomes the reply as its message.
    ''' </summary>
    Public Function Movimiento_ListKeyRecepcion_HandHeld(pCadena As String) As String Implements IWCFHandheld.Movimiento_ListKeyRecepcion_HandHeld
        Try
            Dim vTInventario As New WELVAVEX.ControlBussness.TInventario
            Dim vTicket As String = pCadena.Split("|")(0)
            Dim vEmpresa As String = pCadena.Split("|")(1)
            Dim vSucursalId As String = pCadena.Split("|")(2)
            Dim vBodegaId As String = pCadena.Split("|")(3)
            Dim vTipoId As String = pCadena.Split("|")(4)
            Dim vMovId As String = pCadena.Split("|")(5)
            Dim vSucDestino As String = pCadena.Split("|")(6)
            Dim vRes As String = ""
            Dim vDsMovimiento As New DataSet

            vDsMovimiento = vTInventario.Movimiento_ListKeyRecepcion(vTicket, vEmpresa, vSucursalId, vBodegaId, vTipoId, vMovId, vSucDestino)

            For Each vRowEncabezado As DataRow In vDsMovimiento.Tables("Encabezado").Rows

                vRes = vRes + vRowEncabezado("Suc_Destino").ToString() + "|" +
                            vRowEncabezado("Bodega_Destino").ToString() + "|" +
                            vRowEncabezado("Mov_Tipo_Ajuste").ToString() + "|" +
                            Format(vRowEncabezado("Mov_Fecha"), "yyyyMMdd HHmm") + "|" +
                            Format(vRowEncabezado("Mov_Fecha_Aplicado"), "yyyyMMdd HHmm") + "|" +
                            vRowEncabezado("Mov_Subtotal").ToString() + "|" +
                            vRowEncabezado("Mov_Total").ToString() + "|" +
                            vRowEncabezado("Mov_Precio_Total").ToString() + "|" +
                            vRowEncabezado("Mov_Comentario").ToString() + "|" +
                            vRowEncabezado("Mov_Estado").ToString() + "|" +
                            vRowEncabezado("Tipo_Id").ToString() + "~"

            Next
            For Each vRowDetalle As DataRow In vDsMovimiento.Tables("Detalle").Rows

                vRes = vRes + vRowDetalle("Detalle_Id").ToString() + "|" +
                                vRowDetalle("Articulo_Id").ToString() + "|" +
                                vRowDetalle("Articulo_Codigo_Principal").ToString() + "|" +
                                vRowDetalle("Articulo_Nombre").ToString() + "|" +
                                vRowDetalle("Detalle_Bulto").ToString() + "|" +
                                vRowDetalle("Detalle_Cantidad").ToString() + "|" +
                                vRowDetalle("Detalle_Cantidad_Firme").ToString() + "|" +
                                vRowDetalle("Detalle_Costo_Unitario").ToString() + "|" +
                                vRowDetalle("Detalle_Precio_Unitario").ToString() + "|" +
                                vRowDetalle("Detalle_SubTotal").ToString() + "|" +
                                vRowDetalle("Detalle_Estado").ToString() + "|" +
                                vRowDetalle("Detalle_Cantidad_Recibida").ToString() + "~"

            Next

            Return vRes

        Catch ex As Exception
            Return ex.Message
        End Try

    End Function

#End Region

#Region "Seguridad"

    ''' <summary>
    ''' Signs a user in from key|user|password. On success the reply is name|Llave|user id, and the
    ''' Llave is the same TRegSegUsuario property that Sucursal_ListSucCEDI_HandHeld fills from
    ''' field 0 of its request. A non-empty Mensaje is returned as is, a Nothing result gives
    ''' "Credenciales Incorrectas.", and an exception gives a text starting with " Error
    ''' Consumiendo" followed by the message.
    ''' </summary>
    Public Function Seg_Usuario_Login_HandHeld(pCadena As String) As String Implements IWCFHandheld.Seg_Usuario_Login_HandHeld

        Dim vSegUsuario As WELVAVEX.AccesoTablas.TRegSegUsuario
        Dim vLlave As String = ""
        Dim vUsuario As String = ""
        Dim vPass As String = ""
        Dim vMsg As String = ""
        Dim vRes As String = ""

        Try
            Dim vTSeguridad As New WELVAVEX.ControlBussness.TSeguridad
            vLlave = pCadena.Split("|")(0)

            vUsuario = pCadena.Split("|")(1)
            vPass = pCadena.Split("|")(2)

            vSegUsuario = vTSeguridad.Seg_Usuario_Login(vLlave, vUsuario, vPass)

            If Not IsNothing(vSegUsuario) Then
                ' Mensaje is compared with "" using VB string comparison, where Nothing equals the
                ' empty string, so a Nothing Mensaje also leads to the success reply.
                If vSegUsuario.Mensaje = "" Then
                    vRes = vSegUsuario.Nombre & "|" & vSegUsuario.Llave & "|" & vSegUsuario.Usuario_Id
                Else
                    vRes = vSegUsuario.Mensaje.ToString
                End If
            Else
                vRes = "Credenciales Incorrectas."
            End If
        Catch ex As Exception
            vRes = " Error Consumiendo Seg_Usuario_Login_HandHelp " & ex.Message
        End Try

        Return vRes
    End Function

    ''' <summary>
    ''' Takes the user id directly as an Integer rather than a delimited string, and no key is
    ''' passed; an empty name and any exception both produce the reply "Error".
    ''' </summary>
    Public Function Seg_Usuario_Consultar_Nombre_HandHeld(pUsuario As Integer) As String Implements IWCFHandheld.Seg_Usuario_Consultar_Nombre_HandHeld
        Dim vRes As String = ""
        Try
            Dim vTSeguridad As New WELVAVEX.ControlBussness.TSeguridad
            Dim vNombre As String = ""
            vNombre = vTSeguridad.Seg_Usuario_Consultar_Nombre_HandHeld(pUsuario)
            If vNombre <> "" Then
                vRes = vNombre
            Else
                vRes = "Error"
            End If
        Catch ex As Exception
            vRes = "Error"
        End Try

        Return vRes
    End Function

#End Region

    ''' <summary>
    ''' The four position lists form a cascade: X needs ticket, company, branch and warehouse; Y
    ''' adds an X value; Z adds X and Y; and List_Posicion_Articulo_HandHeld adds Z. The first three
    ''' reply with ID|Nombre~ records.
    ''' </summary>
    Public Function Posicion_X_List_HandHeld(pCadena As String) As String Implements IWCFHandheld.Posicion_X_List_HandHeld
        Dim vTCatalogo As New WELVAVEX.ControlBussness.TCatalogo
        Dim vParamFilter As New WELVAVEX.AccesoTablas.ParamFilter
        Dim vDs As System.Data.DataSet
        Dim vRes As String = ""
        Dim vTicket As String = ""

        vTicket = pCadena.Split("|")(0)

        vParamFilter.Empresa = pCadena.Split("|")(1)
        vParamFilter.Sucursal = pCadena.Split("|")(2)
        vParamFilter.Bodega = pCadena.Split("|")(3)

        vDs = vTCatalogo.Posicion_X_List(vTicket, vParamFilter)
        For Each vDr As DataRow In vDs.Tables(0).Rows
            vRes &= vDr("ID") & "|" & vDr("Nombre").ToString & Separador2
        Next

        Return vRes
    End Function

    ''' <summary>
    ''' Adds PosicionX from field 4, so the value sent is meant to be one of the IDs that
    ''' Posicion_X_List_HandHeld returned for the same warehouse.
    ''' </summary>
    Public Function Posicion_Y_List_HandHeld(pCadena As String) As String Implements IWCFHandheld.Posicion_Y_List_HandHeld
        Dim vTCatalogo As New WELVAVEX.ControlBussness.TCatalogo
        Dim vParamFilter As New WELVAVEX.AccesoTablas.ParamFilter
        Dim vDs As System.Data.DataSet
        Dim vRes As String = ""
        Dim vTicket As String = ""

        vTicket = pCadena.Split("|")(0)

        vParamFilter.Empresa = pCadena.Split("|")(1)
        vParamFilter.Sucursal = pCadena.Split("|")(2)
        vParamFilter.Bodega = pCadena.Split("|")(3)
        vParamFilter.PosicionX = pCadena.Split("|")(4)

        vDs = vTCatalogo.Posicion_Y_List(vTicket, vParamFilter)
        For Each vDr As DataRow In vDs.Tables(0).Rows
            vRes &= vDr("ID") & "|" & vDr("Nombre").ToString & Separador2
        Next

        Return vRes
    End Function

    ''' <summary>
    ''' Adds PosicionY from field 5 on top of the Y request; the reply lists the Z values for that X
    ''' and Y.
    ''' </summary>
    Public Function Posicion_Z_List_HandHeld(pCadena As String) As String Implements IWCFHandheld.Posicion_Z_List_HandHeld
        Dim vTCatalogo As New WELVAVEX.ControlBussness.TCatalogo
        Dim vParamFilter As New WELVAVEX.AccesoTablas.ParamFilter
        Dim vDs As System.Data.DataSet
        Dim vRes As String = ""
        Dim vTicket As String = ""

        vTicket = pCadena.Split("|")(0)

        vParamFilter.Empresa = pCadena.Split("|")(1)
        vParamFilter.Sucursal = pCadena.Split("|")(2)
        vParamFilter.Bodega = pCadena.Split("|")(3)
        vParamFilter.PosicionX = pCadena.Split("|")(4)
        vParamFilter.PosicionY = pCadena.Split("|")(5)

        vDs = vTCatalogo.Posicion_Z_List(vTicket, vParamFilter)
        For Each vDr As DataRow In vDs.Tables(0).Rows
            vRes &= vDr("ID") & "|" & vDr("Nombre").ToString & Separador2
        Next

        Return vRes
    End Function

    ''' <summary>
    ''' Uses all three coordinates from fields 4 to 6 and returns the articles at that position as
    ''' ID|Nombre|Existencia~ records.
    ''' </summary>
    Public Function List_Posicion_Articulo_HandHeld(pCadena As String) As String Implements IWCFHandheld.List_Posicion_Articulo_HandHeld
        Dim vTCatalogo As New WELVAVEX.ControlBussness.TCatalogo
        Dim vParamFilter As New WELVAVEX.AccesoTablas.ParamFilter
        Dim vDs As System.Data.DataSet
        Dim vRes As String = ""
        Dim vTicket As String = ""

        vTicket = pCadena.Split("|")(0)

        vParamFilter.Empresa = pCadena.Split("|")(1)
        vParamFilter.Sucursal = pCadena.Split("|")(2)
        vParamFilter.Bodega = pCadena.Split("|")(3)
        vParamFilter.PosicionX = pCadena.Split("|")(4)
        vParamFilter.PosicionY = pCadena.Split("|")(5)
        vParamFilter.PosicionZ = pCadena.Split("|")(6)

        vDs = vTCatalogo.List_Posicion_Articulo(vTicket, vParamFilter)
        For Each vDr As DataRow In vDs.Tables(0).Rows
            vRes &= vDr("ID") & "|" & vDr("Nombre").ToString & "|" & vDr("Existencia") & Separador2
        Next

        Return vRes
    End Function

End Class
