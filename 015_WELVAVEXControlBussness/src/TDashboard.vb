' Exposes dashboard reads, plus catalog and security writes, as one façade over the data
' connection held in _Transaccion. Each public method builds a new worker on
' _Transaccion.Conexion: a TDashboardData for the dates and lists, or a TDash… class for inserts
' and key lookups. Most methods first pass a caller-supplied key to ValidarConexion. Every method
' closes the connection in its Finally block. Exceptions raised in a method body are caught and
' turned into a 1900-01-01 date, an empty list, Nothing, an error DataSet or a message string,
' depending on the return type. Seg_Usuario_Login, Seg_Usuario_Generar_Menu and the single-record
' Ventas_Insert run without the key check.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Dashboard

''' <summary>
''' All members share the one _Transaccion.Conexion of an instance, and each call closes it on the
''' way out. A call on one instance therefore closes the connection under any other call still
''' running on that same instance.
''' </summary>
Public Class TDashboard
    Inherits TControlBusiness
    Sub New()
        ' Binds this instance to GalvoVel.LD_Dashboard through TControlBusiness, which supplies
        ' ValidarConexion and _Transaccion.
        MyBase.New(GalvoVel.LD_Dashboard)
    End Sub

    ''' <summary>
    ''' Asks TDashboardData for the creation date stored for pNombreArchivo and returns it as text
    ''' rather than as a DateTime. If the key is rejected or the query throws, the result is the
    ''' 1900-01-01 sentinel, rendered through the same format.
    ''' </summary>
    Public Function ConsultaFechaCreacionArchivo(pConexion As String, pNombreArchivo As String) As String
        ' The string literal is converted implicitly to DateTime at midnight. Every date method in
        ' the class uses this same value to mean "no date obtained".
        Dim vResultado As DateTime = "1900-01-01"

        Try
            ' If ValidarConexion returns False, no query runs and vResultado keeps the sentinel. A
            ' rejected key and an empty result therefore look the same to the caller.
            If (ValidarConexion(pConexion)) Then
                vResultado = (New TDashboardData(_Transaccion.Conexion)).Consulta_Fecha_Creacion_Archivo(pNombreArchivo)
            End If
        Catch ex As Exception
            vResultado = "1900-01-01"
        Finally
            ' Close runs on success, on a rejected key and after an exception, so no path leaves
            ' the connection open for the next call.
            _Transaccion.Conexion.Close()
        End Try

        ' The sentinel comes out as "01/01/1900 00:00:00". A value of 5 March 2024 at 14:07:09
        ' gives "05/03/2024 14:07:09". In .NET custom formats, "/" and ":" are replaced by the
        ' current culture's separators, so the output can differ on other cultures.
        Return Format(vResultado, "dd/MM/yyyy HH:mm:ss")
    End Function

    ''' <summary>
    ''' Same gate-query-close pattern as the file-date lookup, but returns the raw DateTime. The
    ''' company, role and user ids are passed through unchanged in that order, so the caller must
    ''' test for 1900-01-01 itself.
    ''' </summary>
    Public Function Consulta_Fecha_General(pConexion As String, pEmp_Id As Integer, pRol_Id As Integer, pUsuario_Id As Integer) As DateTime
        Dim vResultado As DateTime = "1900-01-01"

        Try
            If (ValidarConexion(pConexion)) Then
                vResultado = (New TDashboardData(_Transaccion.Conexion)).Consulta_Fecha_General(pEmp_Id, pRol_Id, pUsuario_Id)
            End If
        Catch ex As Exception
            vResultado = "1900-01-01"
        Finally
            _Transaccion.Conexion.Close()
        End Try

        ' An exception and a rejected key both reach here with 1900-01-01. Only a value from
        ' Consulta_Fecha_General differs from it.
        Return vResultado
    End Function

    ''' <summary>
    ''' Bulk insert of sales rows through TDashVenta.Venta_Insert. Returns "" when the batch is
    ''' accepted. Otherwise it returns TDashVenta's MSG_Error, "Conexion invalid!" for a rejected
    ''' key, or the exception text. Every list insert below follows this four-outcome contract.
    ''' </summary>
    Public Function Ventas_Insert(pConexion As String, pDatos As List(Of TRegVentasDashboard)) As String
        Dim vResultado As String = ""

        Try
            ' The worker is built inside the Try, so a failure in its constructor is caught as
            ' well and reported through ex.Message.
            Dim vControl As New TDashVenta(_Transaccion.Conexion)
            If ValidarConexion(pConexion) Then
                ' A False from the worker means its own error text is passed back verbatim. An
                ' empty MSG_Error on that path would be indistinguishable from success.
                If Not vControl.Venta_Insert(pDatos) Then vResultado = vControl.MSG_Error
            Else
                ' The same literal is returned by every key-checked insert, so a caller can match
                ' on this one string for a rejected key.
                vResultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            ' Any exception, including one thrown while inserting part of the list, is reduced to
            ' its message; the stack trace is not kept.
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResultado
    End Function

    ''' <summary>
    ''' One sales record (WCFDashboard's Regitros), added to those kept; it takes no key, so it runs
    ''' on the façade's own connection without ValidarConexion. "" when recorded.
    ''' </summary>
    Public Function Ventas_Insert(pDato As TRegVentasDashboard) As String
        Dim vResultado As String = ""

        Try
            Dim vControl As New TDashVenta(_Transaccion.Conexion)
            ' Insert acts on the record held in Col, so the incoming record must be assigned
            ' before Insert is called.
            vControl.Col = pDato
            ' On False the worker's MSG_Error is returned. On True vResultado stays "".
            If Not vControl.Insert() Then vResultado = vControl.MSG_Error
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResultado
    End Function

    ''' <summary>
    ''' Fills a list of sales rows for the period, company, role and user through Lista_Ventas_XML.
    ''' There are three outcomes: the filled list on success, an empty list when the key is rejected
    ''' or the query reports False, and Nothing after an exception. Callers must handle Nothing as
    ''' well as an empty list.
    ''' </summary>
    Public Function ConsultaVentasXML(pConexion As String, pPeriodo As String, pEmp_Id As Integer, pRol_Id As Integer, pUsuario_Id As Integer) As List(Of TRegVentasDashboard)
        Dim vResultado As New List(Of TRegVentasDashboard)

        Try
            If (ValidarConexion(pConexion)) Then
                Dim vControl As New TDashboardData(_Transaccion.Conexion)
                ' A separate list is filled so that rows added before Lista_Ventas_XML reports
                ' False are thrown away; vResultado only takes vList on True.
                Dim vList As New List(Of TRegVentasDashboard)

                If vControl.Lista_Ventas_XML(vList, pPeriodo, pEmp_Id, pRol_Id, pUsuario_Id) Then vResultado = vList
            End If
        Catch ex As Exception
            ' Replaces the initial empty list with Nothing, so the exception case is the only one
            ' returning no list object.
            vResultado = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResultado
    End Function

    ''' <summary>
    ''' Last date for the sales data of this company, role and user, or 1900-01-01 when the key is
    ''' rejected or the query throws.
    ''' </summary>
    Public Function ConsultaFechaVentas(pConexion As String, pEmp_Id As Integer, pRol_Id As Integer, pUsuario_Id As Integer) As DateTime
        Dim vResultado As DateTime = "1900-01-01"

        Try
            If (ValidarConexion(pConexion)) Then
                vResultado = (New TDashboardData(_Transaccion.Conexion)).Consulta_Fecha_Ventas(pEmp_Id, pRol_Id, pUsuario_Id)
            End If
        Catch ex As Exception
            vResultado = "1900-01-01"
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResultado
    End Function

    ''' <summary>
    ''' Bulk insert of goal rows through TDashMeta.Metas_Insert, with the same "" / MSG_Error /
    ''' "Conexion invalid!" / exception-text outcomes as the sales insert.
    ''' </summary>
    Public Function Metas_Insert(pConexion As String, pDatos As List(Of TRegMetasDashboard)) As String
        Dim vResultado As String = ""

        Try
            Dim vControl As New TDashMeta(_Transaccion.Conexion)
            If ValidarConexion(pConexion) Then
                If Not vControl.Metas_Insert(pDatos) Then vResultado = vControl.MSG_Error
            Else
                vResultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResultado
    End Function

    ''' <summary>
    ''' Goal rows for a period, via Lista_Metas_XML. Returns the filled list, an empty list on a
    ''' rejected key or False, or Nothing on an exception.
    ''' </summary>
    Public Function ConsultaMetasXML(pConexion As String, pPeriodo As String, pEmp_Id As Integer, pRol_Id As Integer, pUsuario_Id As Integer) As List(Of TRegMetasDashboard)
        Dim vResultado As New List(Of TRegMetasDashboard)

        Try
            If (ValidarConexion(pConexion)) Then
                Dim vControl As New TDashboardData(_Transaccion.Conexion)
                Dim vList As New List(Of TRegMetasDashboard)

                If vControl.Lista_Metas_XML(vList, pPeriodo, pEmp_Id, pRol_Id, pUsuario_Id) Then vResultado = vList
            End If
        Catch ex As Exception
            vResultado = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResultado
    End Function

    ''' <summary>
    ''' Date lookup for goals through Consulta_Fecha_Metas, with 1900-01-01 for a rejected key or an
    ''' exception.
    ''' </summary>
    Public Function ConsultaFechaMetas(pConexion As String, pEmp_Id As Integer, pRol_Id As Integer, pUsuario_Id As Integer) As DateTime
        Dim vResultado As DateTime = "1900-01-01"

        Try
            If (ValidarConexion(pConexion)) Then
                vResultado = (New TDashboardData(_Transaccion.Conexion)).Consulta_Fecha_Metas(pEmp_Id, pRol_Id, pUsuario_Id)
            End If
        Catch ex As Exception
            vResultado = "1900-01-01"
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResultado
    End Function

    ''' <summary>
    ''' Bulk insert of shrinkage rows through TDashMerma.Mermas_Insert; returns "" on success,
    ''' otherwise the error text.
    ''' </summary>
    Public Function Mermas_Insert(pConexion As String, pDatos As List(Of TRegMermasDashboard)) As String
        Dim vResultado As String = ""

        Try
            Dim vControl As New TDashMerma(_Transaccion.Conexion)
            If ValidarConexion(pConexion) Then
                If Not vControl.Mermas_Insert(pDatos) Then vResultado = vControl.MSG_Error
            Else
                vResultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResultado
    End Function

    ''' <summary>
    ''' Shrinkage rows for a period through Lista_Mermas_XML, with the same filled, empty or Nothing
    ''' outcomes as the other list reads.
    ''' </summary>
    Public Function ConsultaMermasXML(pConexion As String, pPeriodo As String, pEmp_Id As Integer, pRol_Id As Integer, pUsuario_Id As Integer) As List(Of TRegMermasDashboard)
        Dim vResultado As New List(Of TRegMermasDashboard)

        Try
            If (ValidarConexion(pConexion)) Then
                Dim vControl As New TDashboardData(_Transaccion.Conexion)
                Dim vList As New List(Of TRegMermasDashboard)

                If vControl.Lista_Mermas_XML(vList, pPeriodo, pEmp_Id, pRol_Id, pUsuario_Id) Then vResultado = vList
            End If
        Catch ex As Exception
            vResultado = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResultado
    End Function

    ''' <summary>
    ''' Date lookup for shrinkage data through Consulta_Fecha_Mermas, defaulting to 1900-01-01.
    ''' </summary>
    Public Function ConsultaFechaMermas(pConexion As String, pEmp_Id As Integer, pRol_Id As Integer, pUsuario_Id As Integer) As DateTime
        Dim vResultado As DateTime = "1900-01-01"

        Try
            If (ValidarConexion(pConexion)) Then
                vResultado = (New TDashboardData(_Transaccion.Conexion)).Consulta_Fecha_Mermas(pEmp_Id, pRol_Id, pUsuario_Id)
            End If
        Catch ex As Exception
            vResultado = "1900-01-01"
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResultado
    End Function

    ''' <summary>
    ''' Bulk insert of average-ticket rows; the worker method is named TicketPromedio_Insert,
    ''' without the underscore used in this façade's name.
    ''' </summary>
    Public Function Ticket_Promedio_Insert(pConexion As String, pDatos As List(Of TRegTicketPromedioDashboard)) As String
        Dim vResultado As String = ""

        Try
            Dim vControl As New TDashTicketPromedio(_Transaccion.Conexion)
            If ValidarConexion(pConexion) Then
                If Not vControl.TicketPromedio_Insert(pDatos) Then vResultado = vControl.MSG_Error
            Else
                vResultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResultado
    End Function

    ''' <summary>
    ''' Average-ticket rows for a period via Lista_Ticket_Promedio_XML. The list is kept only when
    ''' that call returns True.
    ''' </summary>
    Public Function ConsultaTicketPromedioXML(pConexion As String, pPeriodo As String, pEmp_Id As Integer, pRol_Id As Integer, pUsuario_Id As Integer) As List(Of TRegTicketPromedioDashboard)
        Dim vResultado As New List(Of TRegTicketPromedioDashboard)

        Try
            If (ValidarConexion(pConexion)) Then
                Dim vControl As New TDashboardData(_Transaccion.Conexion)
                Dim vList As New List(Of TRegTicketPromedioDashboard)

                If vControl.Lista_Ticket_Promedio_XML(vList, pPeriodo, pEmp_Id, pRol_Id, pUsuario_Id) Then vResultado = vList
            End If
        Catch ex As Exception
            vResultado = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResultado
    End Function

    ''' <summary>
    ''' Date lookup for average-ticket data through Consulta_Fecha_Ticket, with 1900-01-01 for a
    ''' rejected key or an exception.
    ''' </summary>
    Public Function ConsultaFechaTicket(pConexion As String, pEmp_Id As Integer, pRol_Id As Integer, pUsuario_Id As Integer) As DateTime
        Dim vResultado As DateTime = "1900-01-01"

        Try
            If (ValidarConexion(pConexion)) Then
                vResultado = (New TDashboardData(_Transaccion.Conexion)).Consulta_Fecha_Ticket(pEmp_Id, pRol_Id, pUsuario_Id)
            End If
        Catch ex As Exception
            vResultado = "1900-01-01"
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResultado
    End Function

    ''' <summary>
    ''' Bulk insert of daily rows through TDashDiario.Diario_Insert; returns "" when accepted.
    ''' </summary>
    Public Function Diario_Insert(pConexion As String, pDatos As List(Of TRegDiarioDashboard)) As String
        Dim vResultado As String = ""

        Try
            Dim vControl As New TDashDiario(_Transaccion.Conexion)
            If ValidarConexion(pConexion) Then
                If Not vControl.Diario_Insert(pDatos) Then vResultado = vControl.MSG_Error
            Else
                vResultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResultado
    End Function

    ''' <summary>
    ''' Daily rows for a period via Lista_Diario_XML: the filled list, an empty list, or Nothing
    ''' after an exception.
    ''' </summary>
    Public Function ConsultaDiarioXML(pConexion As String, pPeriodo As String, pEmp_Id As Integer, pRol_Id As Integer, pUsuario_Id As Integer) As List(Of TRegDiarioDashboard)
        Dim vResultado As New List(Of TRegDiarioDashboard)

        Try
            If (ValidarConexion(pConexion)) Then
                Dim vControl As New TDashboardData(_Transaccion.Conexion)
                Dim vList As New List(Of TRegDiarioDashboard)

                If vControl.Lista_Diario_XML(vList, pPeriodo, pEmp_Id, pRol_Id, pUsuario_Id) Then vResultado = vList
            End If
        Catch ex As Exception
            vResultado = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResultado
    End Function

    ''' <summary>
    ''' Date lookup for daily data through Consulta_Fecha_Diario, defaulting to 1900-01-01.
    ''' </summary>
    Public Function ConsultaFechaDiario(pConexion As String, pEmp_Id As Integer, pRol_Id As Integer, pUsuario_Id As Integer) As DateTime
        Dim vResultado As DateTime = "1900-01-01"

        Try
            If (ValidarConexion(pConexion)) Then
                vResultado = (New TDashboardData(_Transaccion.Conexion)).Consulta_Fecha_Diario(pEmp_Id, pRol_Id, pUsuario_Id)
            End If
        Catch ex As Exception
            vResultado = "1900-01-01"
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResultado
    End Function

    ''' <summary>
    ''' Inventory rows for a period. It calls Lista_Inventarios, not an _XML variant, but keeps the
    ''' same empty-list and Nothing outcomes.
    ''' </summary>
    Public Function ConsultaInventario(pConexion As String, pPeriodo As String, pEmp_Id As Integer, pRol_Id As Integer, pUsuario_Id As Integer) As List(Of TRegInventarioDashboard)
        Dim vResultado As New List(Of TRegInventarioDashboard)

        Try
            If (ValidarConexion(pConexion)) Then
                Dim vControl As New TDashboardData(_Transaccion.Conexion)
                Dim vList As New List(Of TRegInventarioDashboard)
                ' As in the other reads, vList replaces the empty default only when
                ' Lista_Inventarios returns True.
                If vControl.Lista_Inventarios(vList, pPeriodo, pEmp_Id, pRol_Id, pUsuario_Id) Then vResultado = vList
            End If
        Catch ex As Exception
            vResultado = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResultado
    End Function

    ''' <summary>
    ''' Date lookup for inventory through Consulta_Fecha_Inventario, with 1900-01-01 when no date is
    ''' obtained.
    ''' </summary>
    Public Function ConsultaFechaInventario(pConexion As String, pEmp_Id As Integer, pRol_Id As Integer, pUsuario_Id As Integer) As DateTime
        Dim vResultado As DateTime = "1900-01-01"

        Try
            If (ValidarConexion(pConexion)) Then
                vResultado = (New TDashboardData(_Transaccion.Conexion)).Consulta_Fecha_Inventario(pEmp_Id, pRol_Id, pUsuario_Id)
            End If
        Catch ex As Exception
            vResultado = "1900-01-01"
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResultado
    End Function

    ''' <summary>
    ''' Purchase rows for a period through Lista_Compras. The result is empty when the key is
    ''' rejected or the call returns False, and Nothing after an exception.
    ''' </summary>
    Public Function ConsultaCompra(pConexion As String, pPeriodo As String, pEmp_Id As Integer, pRol_Id As Integer, pUsuario_Id As Integer) As List(Of TRegCompraDashboard)
        Dim vResultado As New List(Of TRegCompraDashboard)

        Try
            If (ValidarConexion(pConexion)) Then
                Dim vControl As New TDashboardData(_Transaccion.Conexion)
                Dim vList As New List(Of TRegCompraDashboard)

                If vControl.Lista_Compras(vList, pPeriodo, pEmp_Id, pRol_Id, pUsuario_Id) Then
                    vResultado = vList
                End If
            End If
        Catch ex As Exception
            vResultado = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResultado
    End Function

    ''' <summary>
    ''' Date lookup for purchases through Consulta_Fecha_Compra, defaulting to 1900-01-01.
    ''' </summary>
    Public Function ConsultaFechaCompra(pConexion As String, pEmp_Id As Integer, pRol_Id As Integer, pUsuario_Id As Integer) As DateTime
        Dim vResultado As DateTime = "1900-01-01"

        Try
            If (ValidarConexion(pConexion)) Then
                vResultado = (New TDashboardData(_Transaccion.Conexion)).Consulta_Fecha_Compra(pEmp_Id, pRol_Id, pUsuario_Id)
            End If
        Catch ex As Exception
            vResultado = "1900-01-01"
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResultado
    End Function

    ''' <summary>
    ''' Surplus rows for a period through Lista_Excedentes, with the usual filled, empty or Nothing
    ''' outcomes.
    ''' </summary>
    Public Function ConsultaExcedente(pConexion As String, pPeriodo As String, pEmp_Id As Integer, pRol_Id As Integer, pUsuario_Id As Integer) As List(Of TRegExcedenteDashboard)
        Dim vResultado As New List(Of TRegExcedenteDashboard)

        Try
            If (ValidarConexion(pConexion)) Then
                Dim vControl As New TDashboardData(_Transaccion.Conexion)
                Dim vList As New List(Of TRegExcedenteDashboard)

                If vControl.Lista_Excedentes(vList, pPeriodo, pEmp_Id, pRol_Id, pUsuario_Id) Then
                    vResultado = vList
                End If
            End If
        Catch ex As Exception
            vResultado = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResultado
    End Function

    ''' <summary>
    ''' Date lookup for surplus data through Consulta_Fecha_Excedente, with the 1900-01-01 fallback.
    ''' </summary>
    Public Function ConsultaFechaExcedente(pConexion As String, pEmp_Id As Integer, pRol_Id As Integer, pUsuario_Id As Integer) As DateTime
        Dim vResultado As DateTime = "1900-01-01"

        Try
            If (ValidarConexion(pConexion)) Then
                vResultado = (New TDashboardData(_Transaccion.Conexion)).Consulta_Fecha_Excedente(pEmp_Id, pRol_Id, pUsuario_Id)
            End If
        Catch ex As Exception
            vResultado = "1900-01-01"
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResultado
    End Function

    ''' <summary>
    ''' Daily-sales rows for a period through Lista_VentaDiarias. Only a True result replaces the
    ''' empty default list.
    ''' </summary>
    Public Function ConsultaVentaDiaria(pConexion As String, pPeriodo As String, pEmp_Id As Integer, pRol_Id As Integer, pUsuario_Id As Integer) As List(Of TRegVentaDiariaDashboard)
        Dim vResultado As New List(Of TRegVentaDiariaDashboard)

        Try
            If (ValidarConexion(pConexion)) Then
                Dim vControl As New TDashboardData(_Transaccion.Conexion)
                Dim vList As New List(Of TRegVentaDiariaDashboard)

                If vControl.Lista_VentaDiarias(vList, pPeriodo, pEmp_Id, pRol_Id, pUsuario_Id) Then
                    vResultado = vList
                End If
            End If
        Catch ex As Exception
            vResultado = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResultado
    End Function

    ''' <summary>
    ''' Date lookup for daily sales through Consulta_Fecha_VentaDiaria, with 1900-01-01 on a
    ''' rejected key or an exception.
    ''' </summary>
    Public Function ConsultaFechaVentaDiaria(pConexion As String, pEmp_Id As Integer, pRol_Id As Integer, pUsuario_Id As Integer) As DateTime
        Dim vResultado As DateTime = "1900-01-01"

        Try
            If (ValidarConexion(pConexion)) Then
                vResultado = (New TDashboardData(_Transaccion.Conexion)).Consulta_Fecha_VentaDiaria(pEmp_Id, pRol_Id, pUsuario_Id)
            End If
        Catch ex As Exception
            vResultado = "1900-01-01"
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResultado
    End Function

    ''' <summary>
    ''' E-commerce rows for a period through Lista_Ecommerce: the filled list, an empty list, or
    ''' Nothing after an exception.
    ''' </summary>
    Public Function ConsultaEcommerce(pConexion As String, pPeriodo As String, pEmp_Id As Integer, pRol_Id As Integer, pUsuario_Id As Integer) As List(Of TRegEcommerceDashboard)
        Dim vResultado As New List(Of TRegEcommerceDashboard)

        Try
            If (ValidarConexion(pConexion)) Then
                Dim vControl As New TDashboardData(_Transaccion.Conexion)
                Dim vList As New List(Of TRegEcommerceDashboard)

                If vControl.Lista_Ecommerce(vList, pPeriodo, pEmp_Id, pRol_Id, pUsuario_Id) Then
                    vResultado = vList
                End If
            End If
        Catch ex As Exception
            vResultado = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResultado
    End Function

    ''' <summary>
    ''' Date lookup for e-commerce data through Consulta_Fecha_Ecommerce, defaulting to 1900-01-01.
    ''' </summary>
    Public Function ConsultaFechaEcommerce(pConexion As String, pEmp_Id As Integer, pRol_Id As Integer, pUsuario_Id As Integer) As DateTime
        Dim vResultado As DateTime = "1900-01-01"

        Try
            If (ValidarConexion(pConexion)) Then
                vResultado = (New TDashboardData(_Transaccion.Conexion)).Consulta_Fecha_Ecommerce(pEmp_Id, pRol_Id, pUsuario_Id)
            End If
        Catch ex As Exception
            vResultado = "1900-01-01"
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResultado
    End Function

    ''' <summary>
    ''' Loyalty rows for a period through Lista_Lealtad, with the same three outcomes as every list
    ''' read in this class.
    ''' </summary>
    Public Function ConsultaLealtad(pConexion As String, pPeriodo As String, pEmp_Id As Integer, pRol_Id As Integer, pUsuario_Id As Integer) As List(Of TRegLealtadDashboard)
        Dim vResultado As New List(Of TRegLealtadDashboard)

        Try
            If (ValidarConexion(pConexion)) Then
                Dim vControl As New TDashboardData(_Transaccion.Conexion)
                Dim vList As New List(Of TRegLealtadDashboard)

                If vControl.Lista_Lealtad(vList, pPeriodo, pEmp_Id, pRol_Id, pUsuario_Id) Then
                    vResultado = vList
                End If
            End If
        Catch ex As Exception
            vResultado = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResultado
    End Function

    ''' <summary>
    ''' Date lookup for loyalty data through Consulta_Fecha_Lealtad, with the 1900-01-01 fallback.
    ''' </summary>
    Public Function ConsultaFechaLealtad(pConexion As String, pEmp_Id As Integer, pRol_Id As Integer, pUsuario_Id As Integer) As DateTime
        Dim vResultado As DateTime = "1900-01-01"

        Try
            If (ValidarConexion(pConexion)) Then
                vResultado = (New TDashboardData(_Transaccion.Conexion)).Consulta_Fecha_Lealtad(pEmp_Id, pRol_Id, pUsuario_Id)
            End If
        Catch ex As Exception
            vResultado = "1900-01-01"
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResultado
    End Function

    ''' <summary>
    ''' Bulk insert of company rows through TDashEmpresa.Empresa_Inserta; returns "" on success,
    ''' otherwise MSG_Error, "Conexion invalid!" or the exception text.
    ''' </summary>
    Public Function Empresa_Inserta(pConexion As String, pDatos As List(Of TRegEmpresaDash)) As String
        Dim vResultado As String = ""

        Try
            Dim vControl As New TDashEmpresa(_Transaccion.Conexion)
            If ValidarConexion(pConexion) Then
                If Not vControl.Empresa_Inserta(pDatos) Then vResultado = vControl.MSG_Error
            Else
                vResultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResultado
    End Function

    ''' <summary>
    ''' Company list filtered by pParam, returned as a DataSet. The key comes from the user record's
    ''' Llave instead of a separate string. Error paths return a DataSet built by GenereDSError from
    ''' the message, so callers read failures from the DataSet itself.
    ''' </summary>
    Public Function Empresa_List(pUsuario As TRegUsuarioDash, pParam As ParamFilter) As DataSet
        Dim vResultado As DataSet = Nothing

        Try
            ' If pUsuario is Nothing, reading Llave throws. The Catch below then turns that into
            ' an error DataSet instead of letting it escape.
            If ValidarConexion(pUsuario.Llave) Then
                Dim vControl As New TDashEmpresa(_Transaccion.Conexion)
                If vControl.List(pParam) Then
                    vResultado = vControl.Data
                Else
                    ' List returned False, so the worker's MSG_Error is wrapped in the error
                    ' DataSet instead of returning a partial Data.
                    vResultado = GenereDSError(vControl.MSG_Error)
                End If
            Else
                vResultado = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            vResultado = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResultado
    End Function

    ''' <summary>
    ''' Loads one company by id. Emp_Id is written into the worker's Col and ListKey fills Col from
    ''' the store. Returns that record, or Nothing when the key is rejected, no row matches, or an
    ''' exception occurs.
    ''' </summary>
    Public Function Empresa_ListKey(pUsuario As TRegUsuarioDash, pEmp_Id As Integer) As TRegEmpresaDash
        Dim vResultado As TRegEmpresaDash = Nothing

        Try
            If ValidarConexion(pUsuario.Llave) Then
                Dim vControl As New TDashEmpresa(_Transaccion.Conexion)
                ' ListKey reads its key from Col, so the id must be set before the call; without
                ' it the lookup uses whatever Col already holds.
                vControl.Col.Emp_Id = pEmp_Id
                If vControl.ListKey() Then
                    vResultado = vControl.Col
                End If
            End If
        Catch ex As Exception
            vResultado = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResultado
    End Function

    ''' <summary>
    ''' Bulk insert of zone rows through TDashZona.Zona_Inserta, with the standard four-outcome
    ''' string result.
    ''' </summary>
    Public Function Zona_Inserta(pConexion As String, pDatos As List(Of TRegZonaDash)) As String
        Dim vResultado As String = ""

        Try
            Dim vControl As New TDashZona(_Transaccion.Conexion)
            If ValidarConexion(pConexion) Then
                If Not vControl.Zona_Inserta(pDatos) Then vResultado = vControl.MSG_Error
            Else
                vResultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResultado
    End Function

    ''' <summary>
    ''' Zone lookup by the pair of company id and zone id, both written into Col before ListKey. The
    ''' same zone id under another company is a different record.
    ''' </summary>
    Public Function Zona_ListKey(pUsuario As TRegUsuarioDash, pEmp_Id As Integer, pZona_Id As Integer) As TRegZonaDash
        Dim vResultado As TRegZonaDash = Nothing

        Try
            If ValidarConexion(pUsuario.Llave) Then
                Dim vControl As New TDashZona(_Transaccion.Conexion)
                vControl.Col.Emp_Id = pEmp_Id
                vControl.Col.Zona_Id = pZona_Id
                If vControl.ListKey() Then
                    vResultado = vControl.Col
                End If
            End If
        Catch ex As Exception
            vResultado = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResultado
    End Function

    ''' <summary>
    ''' Bulk insert of level-1 rows through TDashNivel1.Nivel1_Inserta; "" means the list was
    ''' accepted.
    ''' </summary>
    Public Function Nivel1_Inserta(pConexion As String, pDatos As List(Of TRegNivel1Dash)) As String
        Dim vResultado As String = ""

        Try
            Dim vControl As New TDashNivel1(_Transaccion.Conexion)
            If ValidarConexion(pConexion) Then
                If Not vControl.Nivel1_Inserta(pDatos) Then vResultado = vControl.MSG_Error
            Else
                vResultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResultado
    End Function

    ''' <summary>
    ''' Bulk insert of level-2 rows through TDashNivel2.Nivel2_Inserta, following the same result
    ''' contract as level 1.
    ''' </summary>
    Public Function Nivel2_Inserta(pConexion As String, pDatos As List(Of TRegNivel2Dash)) As String
        Dim vResultado As String = ""

        Try
            Dim vControl As New TDashNivel2(_Transaccion.Conexion)
            If ValidarConexion(pConexion) Then
                If Not vControl.Nivel2_Inserta(pDatos) Then vResultado = vControl.MSG_Error
            Else
                vResultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResultado
    End Function

    ''' <summary>
    ''' Bulk insert of level-3 rows through TDashNivel3.Nivel3_Inserta; failures come back as
    ''' MSG_Error, "Conexion invalid!" or exception text.
    ''' </summary>
    Public Function Nivel3_Inserta(pConexion As String, pDatos As List(Of TRegNivel3Dash)) As String
        Dim vResultado As String = ""

        Try
            Dim vControl As New TDashNivel3(_Transaccion.Conexion)
            If ValidarConexion(pConexion) Then
                If Not vControl.Nivel3_Inserta(pDatos) Then vResultado = vControl.MSG_Error
            Else
                vResultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResultado
    End Function

    ''' <summary>
    ''' Bulk insert of branch-type rows through TDashTipoSucursal.TipoSucursal_Inserta.
    ''' </summary>
    Public Function TipoSucursal_Inserta(pConexion As String, pDatos As List(Of TRegTipoSucursalDash)) As String
        Dim vResultado As String = ""

        Try
            Dim vControl As New TDashTipoSucursal(_Transaccion.Conexion)
            If ValidarConexion(pConexion) Then
                If Not vControl.TipoSucursal_Inserta(pDatos) Then vResultado = vControl.MSG_Error
            Else
                vResultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResultado
    End Function

    ''' <summary>
    ''' Branch-type lookup by company id and type id; pTipoSuc_Id is stored in Col.TipoSucursal_Id.
    ''' Returns Nothing on a rejected key, no match or an exception.
    ''' </summary>
    Public Function TipoSucursal_ListKey(pUsuario As TRegUsuarioDash, pEmp_Id As Integer, pTipoSuc_Id As Integer) As TRegTipoSucursalDash
        Dim vResultado As TRegTipoSucursalDash = Nothing

        Try
            If ValidarConexion(pUsuario.Llave) Then
                Dim vControl As New TDashTipoSucursal(_Transaccion.Conexion)
                vControl.Col.Emp_Id = pEmp_Id
                vControl.Col.TipoSucursal_Id = pTipoSuc_Id
                If vControl.ListKey() Then
                    vResultado = vControl.Col
                End If
            End If
        Catch ex As Exception
            vResultado = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResultado
    End Function

    ''' <summary>
    ''' Bulk insert of branch rows through TDashSucursal.Sucursal_Inserta, returning "" when
    ''' accepted.
    ''' </summary>
    Public Function Sucursal_Inserta(pConexion As String, pDatos As List(Of TRegSucursalDash)) As String
        Dim vResultado As String = ""

        Try
            Dim vControl As New TDashSucursal(_Transaccion.Conexion)
            If ValidarConexion(pConexion) Then
                If Not vControl.Sucursal_Inserta(pDatos) Then vResultado = vControl.MSG_Error
            Else
                vResultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResultado
    End Function

    ''' <summary>
    ''' Branch lookup keyed by company id and branch id, both placed in Col before ListKey fills the
    ''' rest of the record.
    ''' </summary>
    Public Function Sucursal_ListKey(pUsuario As TRegUsuarioDash, pEmp_Id As Integer, pSuc_Id As Integer) As TRegSucursalDash
        Dim vResultado As TRegSucursalDash = Nothing

        Try
            If ValidarConexion(pUsuario.Llave) Then
                Dim vControl As New TDashSucursal(_Transaccion.Conexion)
                vControl.Col.Emp_Id = pEmp_Id
                vControl.Col.Suc_Id = pSuc_Id
                If vControl.ListKey() Then
                    vResultado = vControl.Col
                End If
            End If
        Catch ex As Exception
            vResultado = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResultado
    End Function

    ''' <summary>
    ''' Bulk insert of security-parameter rows. The worker method is ParametrosSeguridad_Inserta,
    ''' with a plural "Parametros" unlike this façade's name.
    ''' </summary>
    Public Function ParametroSeguridad_Inserta(pConexion As String, pDatos As List(Of TRegParamSeguridadDash)) As String
        Dim vResultado As String = ""

        Try
            Dim vControl As New TDashParametroSeguridad(_Transaccion.Conexion)
            If ValidarConexion(pConexion) Then
                If Not vControl.ParametrosSeguridad_Inserta(pDatos) Then vResultado = vControl.MSG_Error
            Else
                vResultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResultado
    End Function

    ''' <summary>
    ''' Reads the security-parameter record without setting any key field on Col; pUsuario supplies
    ''' only the Llave for the check. Returns Nothing on a rejected key, a False from ListKey, or an
    ''' exception.
    ''' </summary>
    Public Function Parametros_Seguridad_ListKey(pUsuario As TRegUsuarioDash) As TRegParamSeguridadDash
        Dim vResultado As TRegParamSeguridadDash = Nothing

        Try
            If (ValidarConexion(pUsuario.Llave)) Then
                Dim vControl As New TDashParametroSeguridad(_Transaccion.Conexion)

                If vControl.ListKey() Then
                    vResultado = vControl.Col
                End If
            End If
        Catch ex As Exception
            vResultado = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResultado
    End Function

    ''' <summary>
    ''' Bulk insert of schedule rows through TDashSegHorario.SegHorario_Inserta.
    ''' </summary>
    Public Function SegHorario_Inserta(pConexion As String, pDatos As List(Of TRegSegHorarioDash)) As String
        Dim vResultado As String = ""

        Try
            Dim vControl As New TDashSegHorario(_Transaccion.Conexion)
            If ValidarConexion(pConexion) Then
                If Not vControl.SegHorario_Inserta(pDatos) Then vResultado = vControl.MSG_Error
            Else
                vResultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResultado
    End Function

    ''' <summary>
    ''' Bulk insert of schedule-detail rows through TDashSegHorarioDetalle, with the standard string
    ''' result.
    ''' </summary>
    Public Function SegHorarioDetalle_Inserta(pConexion As String, pDatos As List(Of TRegSegHorarioDetalleDash)) As String
        Dim vResultado As String = ""

        Try
            Dim vControl As New TDashSegHorarioDetalle(_Transaccion.Conexion)
            If ValidarConexion(pConexion) Then
                If Not vControl.SegHorarioDetalle_Inserta(pDatos) Then vResultado = vControl.MSG_Error
            Else
                vResultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResultado
    End Function

    ''' <summary>
    ''' Bulk insert of module rows through TDashSegModulo.SegModulo_Inserta.
    ''' </summary>
    Public Function SegModulo_Inserta(pConexion As String, pDatos As List(Of TRegSegModuloDash)) As String
        Dim vResultado As String = ""

        Try
            Dim vControl As New TDashSegModulo(_Transaccion.Conexion)
            If ValidarConexion(pConexion) Then
                If Not vControl.SegModulo_Inserta(pDatos) Then vResultado = vControl.MSG_Error
            Else
                vResultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResultado
    End Function

    ''' <summary>
    ''' Bulk insert of menu rows; the worker's method is Menu_Inserta, without the Seg prefix.
    ''' </summary>
    Public Function SegMenu_Inserta(pConexion As String, pDatos As List(Of TRegSegMenuDash)) As String
        Dim vResultado As String = ""

        Try
            Dim vControl As New TDashSegMenu(_Transaccion.Conexion)
            If ValidarConexion(pConexion) Then
                If Not vControl.Menu_Inserta(pDatos) Then vResultado = vControl.MSG_Error
            Else
                vResultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResultado
    End Function

    ''' <summary>
    ''' Bulk insert of role rows through TDashSegRol.Rol_Inserta, returning "" on success.
    ''' </summary>
    Public Function SegRol_Inserta(pConexion As String, pDatos As List(Of TRegSegRolDash)) As String
        Dim vResultado As String = ""

        Try
            Dim vControl As New TDashSegRol(_Transaccion.Conexion)
            If ValidarConexion(pConexion) Then
                If Not vControl.Rol_Inserta(pDatos) Then vResultado = vControl.MSG_Error
            Else
                vResultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResultado
    End Function

    ''' <summary>
    ''' Bulk insert of user rows through TDashSegUsuario.Usuario_Inserta, under the same contract as
    ''' the other inserts.
    ''' </summary>
    Public Function SegUsuario_Inserta(pConexion As String, pDatos As List(Of TRegUsuarioDash)) As String
        Dim vResultado As String = ""

        Try
            Dim vControl As New TDashSegUsuario(_Transaccion.Conexion)
            If ValidarConexion(pConexion) Then
                If Not vControl.Usuario_Inserta(pDatos) Then vResultado = vControl.MSG_Error
            Else
                vResultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResultado
    End Function

    ''' <summary>
    ''' Authenticates without any key check. Login and password go into the worker's Col, and Login
    ''' runs for the given module id. On True the filled Col is returned; on False or an exception
    ''' the result is Nothing, so the caller cannot tell a failed login from an error.
    ''' </summary>
    Public Function Seg_Usuario_Login(pModulo_Id As Integer, pLogin As String, pPassword As String) As TRegUsuarioDash
        Dim vResultado As TRegUsuarioDash = Nothing

        Try
            Dim vControl As New TDashSegUsuario(_Transaccion.Conexion)
            ' Login reads its credentials from Col, so both values must be assigned before calling
            ' it.
            vControl.Col.Login = pLogin
            vControl.Col.Password = pPassword
            If vControl.Login(pModulo_Id) Then
                vResultado = vControl.Col
            End If
        Catch ex As Exception
            vResultado = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResultado
    End Function

    ''' <summary>
    ''' Builds the menu DataSet for a user, role and module, with no key check. A False from
    ''' Genera_Menu_Usuario returns Nothing, while an exception returns an error DataSet from
    ''' GenereDSError, so callers must handle both.
    ''' </summary>
    Public Function Seg_Usuario_Generar_Menu(pUsuarioId As Integer, pRolId As Integer, pModuloId As Integer) As DataSet
        Dim vResultado As DataSet = Nothing

        Try
            Dim vControl As New TDashSegUsuario(_Transaccion.Conexion)
            ' Genera_Menu_Usuario takes module, role, user — the reverse of this method's
            ' parameter order. Keep the mapping when editing either signature.
            If vControl.Genera_Menu_Usuario(pModuloId, pRolId, pUsuarioId) Then
                vResultado = vControl.Data
            End If
        Catch ex As Exception
            vResultado = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResultado
    End Function

    ''' <summary>
    ''' Bulk insert of schedule-per-user rows through
    ''' TDashSegHorarioXUsuario.HorarioXUsuario_Inserta.
    ''' </summary>
    Public Function SegHorarioXUsuario_Inserta(pConexion As String, pDatos As List(Of TRegSegHorarioXUsuarioDash)) As String
        Dim vResultado As String = ""

        Try
            Dim vControl As New TDashSegHorarioXUsuario(_Transaccion.Conexion)
            If ValidarConexion(pConexion) Then
                If Not vControl.HorarioXUsuario_Inserta(pDatos) Then vResultado = vControl.MSG_Error
            Else
                vResultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResultado
    End Function

    ''' <summary>
    ''' Bulk insert of company-per-role rows through TDashEmpresaXRol.EmpresaXRol_Inserta, with the
    ''' standard four outcomes.
    ''' </summary>
    Public Function SegEmpresaXRol_Inserta(pConexion As String, pDatos As List(Of TRegSegEmpresaXRolDash)) As String
        Dim vResultado As String = ""

        Try
            Dim vControl As New TDashEmpresaXRol(_Transaccion.Conexion)
            If ValidarConexion(pConexion) Then
                If Not vControl.EmpresaXRol_Inserta(pDatos) Then vResultado = vControl.MSG_Error
            Else
                vResultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResultado
    End Function

    ''' <summary>
    ''' Bulk insert of company-per-user rows through TDashEmpresaXUsuario.EmpresaXUsuario_Inserta.
    ''' </summary>
    Public Function SegEmpresaXUsuario_Inserta(pConexion As String, pDatos As List(Of TRegSegEmpresaXUsuarioDash)) As String
        Dim vResultado As String = ""

        Try
            Dim vControl As New TDashEmpresaXUsuario(_Transaccion.Conexion)
            If ValidarConexion(pConexion) Then
                If Not vControl.EmpresaXUsuario_Inserta(pDatos) Then vResultado = vControl.MSG_Error
            Else
                vResultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResultado
    End Function

    ''' <summary>
    ''' Bulk insert of branch-per-role rows through TDashSucursalXRol.SucursalXRol_Inserta.
    ''' </summary>
    Public Function SegSucursalXRol_Inserta(pConexion As String, pDatos As List(Of TRegSegSucursalXRolDash)) As String
        Dim vResultado As String = ""

        Try
            Dim vControl As New TDashSucursalXRol(_Transaccion.Conexion)
            If ValidarConexion(pConexion) Then
                If Not vControl.SucursalXRol_Inserta(pDatos) Then vResultado = vControl.MSG_Error
            Else
                vResultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResultado
    End Function

    ''' <summary>
    ''' Bulk insert of branch-per-user rows. It builds a TDashSucursalXUsuario and calls that
    ''' class's SucursalXRol_Inserta with the list.
    ''' </summary>
    Public Function SegSucursalXUsuario_Inserta(pConexion As String, pDatos As List(Of TRegSegSucursalXUsuarioDash)) As String
        Dim vResultado As String = ""

        Try
            Dim vControl As New TDashSucursalXUsuario(_Transaccion.Conexion)
            If ValidarConexion(pConexion) Then
                If Not vControl.SucursalXRol_Inserta(pDatos) Then vResultado = vControl.MSG_Error
            Else
                vResultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResultado
    End Function

    ''' <summary>
    ''' Bulk insert of menu-per-role rows through TDashSegMenuRol.MenuXRol_Inserta, returning ""
    ''' when accepted.
    ''' </summary>
    Public Function SegMenuXRol_Inserta(pConexion As String, pDatos As List(Of TRegSegMenuXRolDash)) As String
        Dim vResultado As String = ""

        Try
            Dim vControl As New TDashSegMenuRol(_Transaccion.Conexion)
            If ValidarConexion(pConexion) Then
                If Not vControl.MenuXRol_Inserta(pDatos) Then vResultado = vControl.MSG_Error
            Else
                vResultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResultado
    End Function

    ''' <summary>
    ''' Bulk insert of menu-per-user rows through TDashMenuXUsuario.MenuXUsuario_Inserta. Like every
    ''' method here, it closes the shared connection in Finally before returning its result.
    ''' </summary>
    Public Function SegMenuXUsuario_Inserta(pConexion As String, pDatos As List(Of TRegSegMenuXUsuarioDash)) As String
        Dim vResultado As String = ""

        Try
            Dim vControl As New TDashMenuXUsuario(_Transaccion.Conexion)
            If ValidarConexion(pConexion) Then
                If Not vControl.MenuXUsuario_Inserta(pDatos) Then vResultado = vControl.MSG_Error
            Else
                vResultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResultado
    End Function

End Class
