' Keeps the e-commerce settings of one company and branch as name/value rows in the Eco_Parametro
' table and maps them onto the TRegEcoParametro record exposed as Param. The public Load queries
' every row for the pair and hands the DataTable to the private Load, which sets defaults and then
' copies each recognised name into Param. Save works the other way: inside the shared transaction
' it deletes the pair's rows and inserts one row per setting through the private Save helper. The
' Consultar_ methods each query a few names and return a new record holding just those values,
' except Consultar_Param_Suc_Bod, which runs a full Load and returns Param itself. The database
' methods catch their exceptions, store the text in MSG_Error and report failure by False, Nothing
' or, for Eco_Url_App, the error text.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

''' <summary>
''' Param is the working record between calls: Load fills it and Save writes whatever it holds, so a
''' caller edits Param after Load and before Save.
''' </summary>
Public Class TEcoParametro


#Region "Campos Tabla"

    ''' <summary>
    ''' Every query, delete and insert in this class is built on _Transaccion.Conexion; only Save
    ''' calls BeginTransaction, Commit and RollBack on it.
    ''' </summary>
    Dim _Transaccion As TTransaction                'Objeto para controlar la transaccion
    ''' <summary>
    ''' Record filled by Load and persisted by Save; Consultar_Param_Suc_Bod hands out this same
    ''' instance, so a later Load also changes what that caller holds.
    ''' </summary>
    Dim _Param As TRegEcoParametro
    ''' <summary>
    ''' Text of the most recent failure; no success path clears it, so it is meaningful only right
    ''' after a call has reported failure.
    ''' </summary>
    Dim _MsgError As String

    ''' <summary>
    ''' Each pg_ constant is a key stored in Eco_Parametro_Nombre; Save writes under these names and
    ''' the private Load matches them exactly, so renaming one leaves rows already in the table
    ''' unread.
    ''' </summary>
    Private Const pg_Validad_Existencia_LDCOM As String = "Validad_Existencia_LDCOM"
    Private Const pg_BannerBusqueda_Imagen As String = "BannerBusqueda_Imagen"
    Private Const pg_Metodo_Pago_Mensaje As String = "Metodo_Pago_Mensaje"
    Private Const pg_Metodo_Pago_Imagen As String = "Metodo_Pago_Imagen"
    Private Const pg_EntregaYDevoluciones_Mensaje As String = "EntregaYDevoluciones_Mensaje"
    Private Const pg_EntregaYDevoluciones_Imagen As String = "EntregaYDevoluciones_Imagen"
    Private Const pg_PoliticasDePrivacidad_Mensaje As String = "PoliticasDePrivacidad_Mensaje"
    Private Const pg_PoliticasDePrivacidad_Imagen As String = "PoliticasDePrivacidad_Imagen"
    Private Const pg_TerminosYCondiciones_Mensaje As String = "TerminosYCondiciones_Mensaje"
    Private Const pg_TerminosYCondiciones_Imagen As String = "TerminosYCondiciones_Imagen"
    Private Const pg_PoliticasCookies_Mensaje As String = "PoliticasCookies_Mensaje"
    Private Const pg_PoliticasCookies_Imagen As String = "PoliticasCookies_Imagen"
    Private Const pg_PoliticasFAQ_Mensaje As String = "PoliticasFAQ_Mensaje"
    Private Const pg_PoliticasFAQ_Imagen As String = "PoliticasFAQ_Imagen"
    ''' <summary>
    ''' Booleans are stored as text: Save writes SI for True and NO for False, and Load treats only
    ''' an exact SI as True, so any other stored text reads as False.
    ''' </summary>
    Private Const Valor_Boolean_True As String = "SI"
    Private Const Valor_Boolean_False As String = "NO"
    Private Const pg_FormasDe_Pago As String = "FormasDe_Pago"
    Private Const pg_Call_Center As String = "Call_Center"
    Private Const pg_Cliente_Id As String = "Cliente_Id"
    Private Const pg_Zona_Id As String = "Zona_Id"
    Private Const pg_Autorizador_Tarjeta As String = "Autorizador_Tarjeta"
    Private Const pg_URL_Site_Portal_Ecommerce As String = "URL_Site_Portal_Ecommerce"
    Private Const pg_Logo_Sucursal_Imagen As String = "Logo_Sucursal_Imagen"
    Private Const pg_EmailContactenos As String = "EmailContactenos"
    Private Const pg_EmailRegistro As String = "EmailRegistro"
    Private Const pg_EmailReinicioContrasena As String = "EmailReinicioContrasena"
    Private Const pg_EmailConfirmacionOrden As String = "EmailConfirmacionOrden"
    Private Const pg_MostrarCategoria As String = "MostrarCategoria"
    Private Const pg_MostrarDepartamento As String = "MostrarDepartamento"
    Private Const pg_MostrarMarca As String = "MostrarMarca"
    Private Const pg_CantidadDiasCalculoTopVentas As String = "CantidadDiasCalculoTopVentas"
    Private Const pg_CantidadArticulosTopVentas As String = "CantidadArticulosTopVentas"
    Private Const pg_Nombre_Site As String = "Nombre_Site"
    Private Const pg_Meta_Descripcion_Site As String = "MetaDescripcionSite_Mensaje"
    Private Const pg_Meta_Descripcion_Contactenos As String = "MetaDescripcionContacto_Mensaje"
    Private Const pg_Meta_Descripcion_Preguntas_Frecuentes As String = "MetaDescripcionPreguntas_Mensaje"
    Private Const pg_Usa_Factura_Electronica As String = "Factura_Electronica"
    Private Const pg_SubDocumento_TE_Id As String = "SubDocumento_TE_Id"
    Private Const pg_SubDocumento_FE_Id As String = "SubDocumento_FE_Id"
    Private Const pg_Login_Con_Facebook As String = "Login_Con_Facebook"
    Private Const pg_Identificador_Aplicacion_Facebook As String = "Identificador_Aplicacion_Facebook"
    Private Const pg_Direccion_Email_Contactenos As String = "Direccion_Email_Contactenos"
    Private Const pg_Etiqueta_Seccion_Links As String = "Etiqueta_Seccion_Links"
    Private Const pg_Simbolo_Moneda As String = "Simbolo_Moneda"
    Private Const pg_Recaptcha_Google As String = "Recaptcha_Google"
    Private Const pg_Clave_Sitio_Recaptcha_Google As String = "Clave_Sitio_Recaptcha_Google"
    Private Const pg_Script_Widget_Chat As String = "Script_Widget_Chat"

#End Region

#Region "Constructores"
    ''' <summary>
    ''' The connection is wrapped in a TTransaction so that Save can run its delete and inserts as
    ''' one unit; Param starts as a fresh, empty record.
    ''' </summary>
    Public Sub New(ByVal pConexion As Acceso_Generico)
        _Transaccion = New TTransaction(pConexion)
        _Param = New TRegEcoParametro
    End Sub
#End Region

#Region "Propiedades"
    ''' <summary>
    ''' Callers may replace the record wholesale; Save persists the record held here, keyed by its
    ''' Emp_id and Suc_Id.
    ''' </summary>
    Public Property Param As TRegEcoParametro
        Get
            Return _Param
        End Get
        Set(value As TRegEcoParametro)
            _Param = value
        End Set
    End Property
    Public ReadOnly Property MSG_Error() As String
        Get
            Return _MsgError
        End Get
    End Property
#End Region


    ''' <summary>
    ''' Reads every setting row for the company and branch and returns True once Param has been
    ''' refilled. A query that opens but finds no rows still returns True, leaving Param at the
    ''' defaults set by the private Load.
    ''' </summary>
    Public Function Load(ByVal pEmp_id As Integer, ByVal pSuc_id As Integer) As Boolean

        Try

            Dim _select As New TQuery(_Transaccion.Conexion)
            _select.Selected(New TField("A", "Eco_Parametro_Nombre"))
            _select.Selected(New TField("A", "Eco_Parametro_Valor"))
            _select.Selected(New TField("B", "Emp_Nombre"))
            _select.From(New TFrom("Eco_Parametro", "A", True))
            _select.From(New TFrom("Eco_Empresa", "B", True))
            ' The equality on Emp_Id ties each setting row to its Eco_Empresa row, so settings of
            ' a company that has no Eco_Empresa row are not returned.
            _select.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            _select.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
            _select.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_id))


            ' Open signals a failed query, not an empty result; only the failure branch records an
            ' error.
            If _select.Open Then
                _Param.Emp_id = pEmp_id
                _Param.Suc_Id = pSuc_id
                ' Overload resolution picks the private Load(DataTable), which applies the
                ' defaults first and then each row in turn.
                Load(_select.Data)
                Return True
            Else
                Save_Msg(Me, _select.MSG_Error, "Load")
                _MsgError = _select.MSG_Error
                Return False
            End If

        Catch ex As Exception
            ' Exceptions are logged with their Source as context, while an Open failure is logged
            ' under the label Load.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Replaces the stored settings of Param's company and branch: deletes every existing row for
    ''' the pair, then inserts one row per setting, all in one transaction. Returns True after the
    ''' commit; on any failure it rolls back, so the rows that existed before the call remain.
    ''' </summary>
    Public Function Save() As Boolean
        Try

            ' The transaction must begin before the delete so that the delete is undone as well
            ' when a later insert throws.
            _Transaccion.BeginTransaction()
            Dim _Delete As New TDelete(_Transaccion.Conexion)
            _Delete.Table = "Eco_Parametro"
            _Delete.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Emp_id))
            _Delete.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Param.Suc_Id))
            ' A failed delete is raised as an exception carrying the delete's message, so it
            ' reaches the same catch, MSG_Error assignment and rollback as a failed insert.
            If _Delete.Execute() Then
                ' One TInsert is reused for every setting; the helper clears it before building
                ' each row.
                Dim _Insert As New TInsert(_Transaccion.Conexion)

                ' IIf yields SI or NO as an Object that is passed to the helper's String
                ' parameter; for example Validad_Existencia_LDCOM = True is stored as SI.
                Save(_Insert, pg_Validad_Existencia_LDCOM, IIf(_Param.Validad_Existencia_LDCOM = True, Valor_Boolean_True, Valor_Boolean_False))
                ' Each call inserts one row; the helper throws on failure, which skips the
                ' remaining calls and the commit.
                Save(_Insert, pg_BannerBusqueda_Imagen, _Param.BannerBusqueda_Imagen)
                Save(_Insert, pg_Metodo_Pago_Mensaje, _Param.Metodo_Pago_Mensaje)
                Save(_Insert, pg_Metodo_Pago_Imagen, _Param.Metodo_Pago_Imagen)
                Save(_Insert, pg_EntregaYDevoluciones_Mensaje, _Param.EntregaYDevoluciones_Mensaje)
                Save(_Insert, pg_EntregaYDevoluciones_Imagen, _Param.EntregaYDevoluciones_Imagen)
                Save(_Insert, pg_PoliticasDePrivacidad_Mensaje, _Param.PoliticasDePrivacidad_Mensaje)
                Save(_Insert, pg_PoliticasDePrivacidad_Imagen, _Param.PoliticasDePrivacidad_Imagen)
                Save(_Insert, pg_TerminosYCondiciones_Mensaje, _Param.TerminosYCondiciones_Mensaje)
                Save(_Insert, pg_TerminosYCondiciones_Imagen, _Param.TerminosYCondiciones_Imagen)
                Save(_Insert, pg_PoliticasCookies_Mensaje, _Param.PoliticasCookies_Mensaje)
                Save(_Insert, pg_PoliticasCookies_Imagen, _Param.PoliticasCookies_Imagen)
                Save(_Insert, pg_PoliticasFAQ_Mensaje, _Param.PoliticasFAQ_Mensaje)
                Save(_Insert, pg_PoliticasFAQ_Imagen, _Param.PoliticasFAQ_Imagen)
                Save(_Insert, pg_FormasDe_Pago, _Param.FormasDe_Pago)
                Save(_Insert, pg_Call_Center, _Param.Call_Center)
                Save(_Insert, pg_Autorizador_Tarjeta, _Param.Autorizador_Tarjeta)
                Save(_Insert, pg_URL_Site_Portal_Ecommerce, _Param.URL_Site_Portal_Ecommerce)
                Save(_Insert, pg_Logo_Sucursal_Imagen, _Param.Logo_Sucursal_Imagen)
                Save(_Insert, pg_EmailContactenos, _Param.EmailContactenos)
                Save(_Insert, pg_EmailRegistro, _Param.EmailRegistro)
                Save(_Insert, pg_EmailReinicioContrasena, _Param.EmailReinicioContrasena)
                Save(_Insert, pg_EmailConfirmacionOrden, _Param.EmailConfirmacionOrden)
                Save(_Insert, pg_MostrarCategoria, _Param.MostrarCategoria)
                Save(_Insert, pg_MostrarDepartamento, _Param.MostrarDepartamento)
                Save(_Insert, pg_MostrarMarca, _Param.MostrarMarca)
                Save(_Insert, pg_CantidadArticulosTopVentas, _Param.CantidadArticulosTopVentas)
                Save(_Insert, pg_CantidadDiasCalculoTopVentas, _Param.CantidadDiasCalculoTopVentas)
                Save(_Insert, pg_Nombre_Site, _Param.Nombre_Site)
                Save(_Insert, pg_Meta_Descripcion_Site, _Param.Meta_Descripcion_Site)
                Save(_Insert, pg_Meta_Descripcion_Contactenos, _Param.Meta_Descripcion_Contactenos)
                Save(_Insert, pg_Meta_Descripcion_Preguntas_Frecuentes, _Param.Meta_Descripcion_Preguntas_Frecuentes)
                Save(_Insert, pg_Usa_Factura_Electronica, _Param.UsaFacturaElectronica)
                Save(_Insert, pg_SubDocumento_TE_Id, _Param.SubDocumento_TE_Id)
                Save(_Insert, pg_SubDocumento_FE_Id, _Param.SubDocumento_FE_Id)
                Save(_Insert, pg_Login_Con_Facebook, _Param.Login_Con_Facebook)
                Save(_Insert, pg_Identificador_Aplicacion_Facebook, _Param.Identificador_Aplicacion_Facebook)
                Save(_Insert, pg_Direccion_Email_Contactenos, _Param.Direccion_Email_Contactenos)
                Save(_Insert, pg_Etiqueta_Seccion_Links, _Param.Etiqueta_Seccion_Links)
                Save(_Insert, pg_Simbolo_Moneda, _Param.Simbolo_Moneda)
                Save(_Insert, pg_Recaptcha_Google, _Param.Recaptcha_Google)
                Save(_Insert, pg_Clave_Sitio_Recaptcha_Google, _Param.Clave_Sitio_Recaptcha_Google)
                Save(_Insert, pg_Script_Widget_Chat, _Param.Script_Widget_Chat)

                ' Commit is reached only after the delete and every insert above have succeeded.
                _Transaccion.Commit()
                Return True
            Else
                Throw New Exception(_Delete.MSG_Error)
            End If


        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            ' RollBack also undoes the delete, so the pair keeps its previous rows.
            _Transaccion.RollBack()
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Deletes every setting row of one company and branch. Unlike Save it does not call
    ''' BeginTransaction, Commit or RollBack. The return value follows Execute's result, not the
    ''' number of rows removed, so a pair with no rows still gives True when Execute succeeds.
    ''' </summary>
    Public Function RemoveBySucursal(ByVal pEmp_Id As Integer, ByVal pSucursal_Id As Integer) As Boolean

        Try

            Dim _Delete As New TDelete(_Transaccion.Conexion)
            _Delete.Table = "Eco_Parametro"
            _Delete.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(pSucursal_Id))
            _Delete.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))

            If _Delete.Execute Then
                Return True
            Else
                ' Failures here are logged under the label Remove.
                Save_Msg(Me, _Delete.MSG_Error, "Remove")
                _MsgError = _Delete.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns a new record holding only the payment-method image and message, or Nothing when the
    ''' query fails, matches no row, or throws.
    ''' </summary>
    Public Function Consultar_Param_Metodos_Pagos(ByVal pEmp_Id As Integer, pSuc_Id As Integer) As TRegEcoParametro

        Try

            Dim tReg As TRegEcoParametro = Nothing

            Dim _select As New TQuery(_Transaccion.Conexion)
            _select.Selected(New TField("Eco_Parametro_Nombre"))
            _select.Selected(New TField("Eco_Parametro_Valor"))
            _select.From(New TFrom("Eco_Parametro", True))
            _select.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            _select.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
            ' The two WhereOR filters name the only settings this method maps; no ordering is
            ' requested, so the two rows may come back in either order.
            _select.WhereOR(New TField("Eco_Parametro_Nombre"), OperadoresFiltros.Igual, New TValue(pg_Metodo_Pago_Imagen))
            _select.WhereOR(New TField("Eco_Parametro_Nombre"), OperadoresFiltros.Igual, New TValue(pg_Metodo_Pago_Mensaje))

            If _select.Open Then
                If _select.RowCount > 0 Then

                    tReg = New TRegEcoParametro

                    ' Because row order is not fixed, the first row's name decides which row holds
                    ' the image. Example: if Rows(0) is Metodo_Pago_Mensaje, the else branch takes
                    ' the image from Rows(1) and the message from Rows(0). Both rows are expected;
                    ' with a single match, Rows(1) raises and the catch returns Nothing.
                    If (_select.Data.Rows(0).Item("Eco_Parametro_Nombre") = pg_Metodo_Pago_Imagen) Then
                        tReg.Metodo_Pago_Imagen = (_select.Data.Rows(0).Item("Eco_Parametro_Valor"))
                        tReg.Metodo_Pago_Mensaje = (_select.Data.Rows(1).Item("Eco_Parametro_Valor"))
                    Else
                        tReg.Metodo_Pago_Imagen = (_select.Data.Rows(1).Item("Eco_Parametro_Valor"))
                        tReg.Metodo_Pago_Mensaje = (_select.Data.Rows(0).Item("Eco_Parametro_Valor"))
                    End If
                End If
            End If

            ' tReg is still Nothing here when Open failed or no row matched; in those cases
            ' MSG_Error is not set.
            Return tReg

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same shape as Consultar_Param_Metodos_Pagos, applied to the delivery-and-returns image and
    ''' message; it likewise expects both rows to exist.
    ''' </summary>
    Public Function Consultar_Param_Entrega_Devoluciones(ByVal pEmp_Id As Integer, pSuc_Id As Integer) As TRegEcoParametro

        Try

            Dim tReg As TRegEcoParametro = Nothing

            Dim _select As New TQuery(_Transaccion.Conexion)
            _select.Selected(New TField("Eco_Parametro_Nombre"))
            _select.Selected(New TField("Eco_Parametro_Valor"))
            _select.From(New TFrom("Eco_Parametro", True))
            _select.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            _select.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
            _select.WhereOR(New TField("Eco_Parametro_Nombre"), OperadoresFiltros.Igual, New TValue(pg_EntregaYDevoluciones_Imagen))
            _select.WhereOR(New TField("Eco_Parametro_Nombre"), OperadoresFiltros.Igual, New TValue(pg_EntregaYDevoluciones_Mensaje))

            If _select.Open Then
                If _select.RowCount > 0 Then

                    tReg = New TRegEcoParametro

                    ' The first row's name picks the branch, and the other value is read from
                    ' Rows(1).
                    If (_select.Data.Rows(0).Item("Eco_Parametro_Nombre") = pg_EntregaYDevoluciones_Imagen) Then
                        tReg.EntregaYDevoluciones_Imagen = (_select.Data.Rows(0).Item("Eco_Parametro_Valor"))
                        tReg.EntregaYDevoluciones_Mensaje = (_select.Data.Rows(1).Item("Eco_Parametro_Valor"))
                    Else
                        tReg.EntregaYDevoluciones_Imagen = (_select.Data.Rows(1).Item("Eco_Parametro_Valor"))
                        tReg.EntregaYDevoluciones_Mensaje = (_select.Data.Rows(0).Item("Eco_Parametro_Valor"))
                    End If
                End If
            End If

            Return tReg

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same two-row lookup, applied to the privacy-policy image and message; a single matching row
    ''' makes Rows(1) raise, giving Nothing.
    ''' </summary>
    Public Function Consultar_Param_Politicas_Privacidad(ByVal pEmp_Id As Integer, pSuc_Id As Integer) As TRegEcoParametro

        Try

            Dim tReg As TRegEcoParametro = Nothing

            Dim _select As New TQuery(_Transaccion.Conexion)
            _select.Selected(New TField("Eco_Parametro_Nombre"))
            _select.Selected(New TField("Eco_Parametro_Valor"))
            _select.From(New TFrom("Eco_Parametro", True))
            _select.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            _select.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
            _select.WhereOR(New TField("Eco_Parametro_Nombre"), OperadoresFiltros.Igual, New TValue(pg_PoliticasDePrivacidad_Imagen))
            _select.WhereOR(New TField("Eco_Parametro_Nombre"), OperadoresFiltros.Igual, New TValue(pg_PoliticasDePrivacidad_Mensaje))

            If _select.Open Then
                If _select.RowCount > 0 Then

                    tReg = New TRegEcoParametro

                    ' The first row's name picks the branch, and the other value is read from
                    ' Rows(1).
                    If (_select.Data.Rows(0).Item("Eco_Parametro_Nombre") = pg_PoliticasDePrivacidad_Imagen) Then
                        tReg.PoliticasDePrivacidad_Imagen = (_select.Data.Rows(0).Item("Eco_Parametro_Valor"))
                        tReg.PoliticasDePrivacidad_Mensaje = (_select.Data.Rows(1).Item("Eco_Parametro_Valor"))
                    Else
                        tReg.PoliticasDePrivacidad_Imagen = (_select.Data.Rows(1).Item("Eco_Parametro_Valor"))
                        tReg.PoliticasDePrivacidad_Mensaje = (_select.Data.Rows(0).Item("Eco_Parametro_Valor"))
                    End If
                End If
            End If

            Return tReg

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same two-row lookup, applied to the terms-and-conditions image and message; both rows must
    ''' be present for a non-Nothing result.
    ''' </summary>
    Public Function Consultar_Param_Terminos_Condiciones(ByVal pEmp_Id As Integer, pSuc_Id As Integer) As TRegEcoParametro

        Try

            Dim tReg As TRegEcoParametro = Nothing

            Dim _select As New TQuery(_Transaccion.Conexion)
            _select.Selected(New TField("Eco_Parametro_Nombre"))
            _select.Selected(New TField("Eco_Parametro_Valor"))
            _select.From(New TFrom("Eco_Parametro", True))
            _select.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            _select.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
            _select.WhereOR(New TField("Eco_Parametro_Nombre"), OperadoresFiltros.Igual, New TValue(pg_TerminosYCondiciones_Imagen))
            _select.WhereOR(New TField("Eco_Parametro_Nombre"), OperadoresFiltros.Igual, New TValue(pg_TerminosYCondiciones_Mensaje))

            If _select.Open Then
                If _select.RowCount > 0 Then

                    tReg = New TRegEcoParametro

                    ' The first row's name picks the branch, and the other value is read from
                    ' Rows(1).
                    If (_select.Data.Rows(0).Item("Eco_Parametro_Nombre") = pg_TerminosYCondiciones_Imagen) Then
                        tReg.TerminosYCondiciones_Imagen = (_select.Data.Rows(0).Item("Eco_Parametro_Valor"))
                        tReg.TerminosYCondiciones_Mensaje = (_select.Data.Rows(1).Item("Eco_Parametro_Valor"))
                    Else
                        tReg.TerminosYCondiciones_Imagen = (_select.Data.Rows(1).Item("Eco_Parametro_Valor"))
                        tReg.TerminosYCondiciones_Mensaje = (_select.Data.Rows(0).Item("Eco_Parametro_Valor"))
                    End If
                End If
            End If

            Return tReg

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same two-row lookup, applied to the cookie-policy image and message; both rows must be
    ''' present for a non-Nothing result.
    ''' </summary>
    Public Function Consultar_Param_Politicas_Cookies(ByVal pEmp_Id As Integer, pSuc_Id As Integer) As TRegEcoParametro

        Try

            Dim tReg As TRegEcoParametro = Nothing

            Dim _select As New TQuery(_Transaccion.Conexion)
            _select.Selected(New TField("Eco_Parametro_Nombre"))
            _select.Selected(New TField("Eco_Parametro_Valor"))
            _select.From(New TFrom("Eco_Parametro", True))
            _select.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            _select.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
            _select.WhereOR(New TField("Eco_Parametro_Nombre"), OperadoresFiltros.Igual, New TValue(pg_PoliticasCookies_Imagen))
            _select.WhereOR(New TField("Eco_Parametro_Nombre"), OperadoresFiltros.Igual, New TValue(pg_PoliticasCookies_Mensaje))

            If _select.Open Then
                If _select.RowCount > 0 Then

                    tReg = New TRegEcoParametro

                    ' The first row's name picks the branch, and the other value is read from
                    ' Rows(1).
                    If (_select.Data.Rows(0).Item("Eco_Parametro_Nombre") = pg_PoliticasCookies_Imagen) Then
                        tReg.PoliticasCookies_Imagen = (_select.Data.Rows(0).Item("Eco_Parametro_Valor"))
                        tReg.PoliticasCookies_Mensaje = (_select.Data.Rows(1).Item("Eco_Parametro_Valor"))
                    Else
                        tReg.PoliticasCookies_Imagen = (_select.Data.Rows(1).Item("Eco_Parametro_Valor"))
                        tReg.PoliticasCookies_Mensaje = (_select.Data.Rows(0).Item("Eco_Parametro_Valor"))
                    End If
                End If
            End If

            Return tReg

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads the FAQ image, FAQ message and FAQ meta description. Unlike the two-name lookups it
    ''' matches each row by name, so any subset of the three may be stored and row order does not
    ''' matter; absent settings keep the new record's initial values.
    ''' </summary>
    Public Function Consultar_Param_Politicas_FAQ(ByVal pEmp_Id As Integer, pSuc_Id As Integer) As TRegEcoParametro

        Try

            Dim tReg As TRegEcoParametro = Nothing

            Dim _select As New TQuery(_Transaccion.Conexion)
            _select.Selected(New TField("Eco_Parametro_Nombre"))
            _select.Selected(New TField("Eco_Parametro_Valor"))
            _select.From(New TFrom("Eco_Parametro", True))
            _select.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            _select.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
            _select.WhereOR(New TField("Eco_Parametro_Nombre"), OperadoresFiltros.Igual, New TValue(pg_PoliticasFAQ_Imagen))
            _select.WhereOR(New TField("Eco_Parametro_Nombre"), OperadoresFiltros.Igual, New TValue(pg_PoliticasFAQ_Mensaje))
            _select.WhereOR(New TField("Eco_Parametro_Nombre"), OperadoresFiltros.Igual, New TValue(pg_Meta_Descripcion_Preguntas_Frecuentes))

            If _select.Open Then
                If _select.RowCount > 0 Then

                    tReg = New TRegEcoParametro
                    ' If a name is stored more than once, each later row overwrites the earlier
                    ' value, so the last matching row wins.
                    For Each _row In _select.Data.Rows

                        If (_row.Item("Eco_Parametro_Nombre") = pg_PoliticasFAQ_Imagen) Then
                            tReg.PoliticasFAQ_Imagen = (_row.Item("Eco_Parametro_Valor"))

                        ElseIf (_row.Item("Eco_Parametro_Nombre") = pg_PoliticasFAQ_Mensaje) Then
                            tReg.PoliticasFAQ_Mensaje = (_row.Item("Eco_Parametro_Valor"))

                        ElseIf (_row.Item("Eco_Parametro_Nombre") = pg_Meta_Descripcion_Preguntas_Frecuentes) Then
                            tReg.Meta_Descripcion_Preguntas_Frecuentes = (_row.Item("Eco_Parametro_Valor"))
                        End If

                    Next

                End If
            End If

            Return tReg

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the stored portal URL for the company and branch. On a failed query or an exception
    ''' it returns the error text in place of a URL, so callers must check MSG_Error to tell the two
    ''' apart. With no matching row, Rows(0) raises and the exception message is returned.
    ''' </summary>
    Public Function Eco_Url_App(ByVal pEmp_id As Integer, ByVal pSuc_id As Integer) As String
        Try

            Dim _select As New TQuery(_Transaccion.Conexion)
            Dim VarURL As String = ""
            ' Filtering by name as well as company and branch limits the result to rows of this
            ' one setting.
            _select.Selected(New TField("A", "Eco_Parametro_Valor"))
            _select.From(New TFrom("Eco_Parametro", "A", True))
            _select.Where(New TField("A", "Eco_Parametro_Nombre"), OperadoresFiltros.Igual, New TValue(pg_URL_Site_Portal_Ecommerce))
            _select.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
            _select.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_id))
            If _select.Open Then
                ' Only the first row is read; any further rows with the same name are ignored.
                VarURL = (_select.Data.Rows(0).Item("Eco_Parametro_Valor"))
                Return VarURL
            Else
                Save_Msg(Me, _select.MSG_Error, "Eco_Url_App")
                _MsgError = _select.MSG_Error
                Return _select.MSG_Error
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Every setting of the company and branch, as Load reads them. Nothing on failure.
    ''' </summary>
    Public Function Consultar_Param_Suc_Bod(ByVal pEmp_Id As Integer, pSuc_Id As Integer) As TRegEcoParametro
        ' Returns the Param field itself, not a new record, so the caller and this instance share
        ' one object.
        If Load(pEmp_Id, pSuc_Id) Then Return _Param
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads the Call_Center and Cliente_Id settings. Nothing when no row matches or on failure.
    ''' </summary>
    Public Function Consultar_Param_Cliente_CallCenter(ByVal pEmp_Id As Integer, pSuc_Id As Integer) As TRegEcoParametro
        Try
            Dim tReg As TRegEcoParametro = Nothing
            Dim _select As New TQuery(_Transaccion.Conexion)
            _select.Selected(New TField("Eco_Parametro_Nombre"))
            _select.Selected(New TField("Eco_Parametro_Valor"))
            _select.From(New TFrom("Eco_Parametro", True))
            _select.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            _select.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
            _select.WhereOR(New TField("Eco_Parametro_Nombre"), OperadoresFiltros.Igual, New TValue(pg_Call_Center))
            _select.WhereOR(New TField("Eco_Parametro_Nombre"), OperadoresFiltros.Igual, New TValue(pg_Cliente_Id))
            ' AndAlso keeps RowCount from being read when Open fails; tReg then stays Nothing and,
            ' as in the other lookups, MSG_Error is not set.
            If _select.Open AndAlso _select.RowCount > 0 Then
                tReg = New TRegEcoParametro
                For Each _row As DataRow In _select.Data.Rows
                    ' Two separate Ifs rather than ElseIf; a row matches at most one name, so the
                    ' effect is the same and the result does not depend on row order.
                    If _row.Item("Eco_Parametro_Nombre") = pg_Call_Center Then tReg.Call_Center = _row.Item("Eco_Parametro_Valor")
                    If _row.Item("Eco_Parametro_Nombre") = pg_Cliente_Id Then tReg.Cliente_Id = _row.Item("Eco_Parametro_Valor")
                Next
            End If
            Return tReg
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads the single FormasDe_Pago setting into a new record; Nothing when the query fails,
    ''' finds no row, or throws.
    ''' </summary>
    Public Function Consultar_Param_Formas_Pago(ByVal pEmp_Id As Integer, pSuc_Id As Integer) As TRegEcoParametro

        Try

            Dim tReg As TRegEcoParametro = Nothing

            Dim _select As New TQuery(_Transaccion.Conexion)
            _select.Selected(New TField("Eco_Parametro_Nombre"))
            _select.Selected(New TField("Eco_Parametro_Valor"))
            _select.From(New TFrom("Eco_Parametro", True))
            _select.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            _select.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
            _select.WhereOR(New TField("Eco_Parametro_Nombre"), OperadoresFiltros.Igual, New TValue(pg_FormasDe_Pago))


            If _select.Open Then
                If _select.RowCount > 0 Then

                    Dim _reg As New TRegEcoParametro
                    ' Only Rows(0) is used; if the setting is stored more than once, the other
                    ' rows are ignored.
                    _reg.FormasDe_Pago = (_select.Data.Rows(0).Item("Eco_Parametro_Valor"))
                    tReg = _reg

                End If
            End If

            Return tReg

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Inserts one setting row for Param's Emp_id and Suc_Id. On failure it throws with the setting
    ''' name in front of the insert's message, for example Nombre_Site followed by the error, so
    ''' Save's catch reports which setting failed and rolls back.
    ''' </summary>
    Private Sub Save(ByVal pInsert As TInsert, ByVal pCampo As String, ByVal pValor As String)

        ' Clear resets the shared TInsert so that columns from the previous setting are not
        ' carried into this row.
        pInsert.Clear()
        pInsert.Table = "Eco_Parametro"
        pInsert.Into("Emp_Id", New TValue(_Param.Emp_id))
        pInsert.Into("Suc_Id", New TValue(_Param.Suc_Id))
        pInsert.Into("Eco_Parametro_Nombre", New TValue(pCampo))
        pInsert.Into("Eco_Parametro_Valor", New TValue(pValor))
        ' GETDATE() is passed as a TField rather than a TValue, unlike the other columns; GETDATE
        ' is the SQL Server function for the server's current date and time.
        pInsert.Into("Eco_Parametro_Fec_Actualizacion", New TField("GETDATE()"))

        If Not pInsert.Execute Then
            Throw New Exception(pCampo + " " + pInsert.MSG_Error)
        End If

    End Sub
    ''' <summary>
    ''' Sets Param's fields to defaults and then overwrites each field whose name appears in pData.
    ''' Settings with no row keep these defaults; for example Simbolo_Moneda stays $ and both
    ''' SubDocumento ids stay 1 when the table supplies none.
    ''' </summary>
    Private Sub Load(ByVal pData As DataTable)
        _Param.Emp_id = 1
        _Param.Suc_Id = 0
        _Param.Validad_Existencia_LDCOM = False
        _Param.Metodo_Pago_Mensaje = ""
        _Param.Metodo_Pago_Imagen = ""
        _Param.EntregaYDevoluciones_Mensaje = ""
        _Param.EntregaYDevoluciones_Imagen = ""
        _Param.PoliticasDePrivacidad_Mensaje = ""
        _Param.PoliticasDePrivacidad_Imagen = ""
        _Param.TerminosYCondiciones_Mensaje = ""
        _Param.TerminosYCondiciones_Imagen = ""
        _Param.FormasDe_Pago = ""
        _Param.Call_Center = ""
        _Param.Autorizador_Tarjeta = ""
        _Param.URL_Site_Portal_Ecommerce = ""
        _Param.CantidadDiasCalculoTopVentas = ""
        _Param.CantidadArticulosTopVentas = ""
        _Param.Nombre_Site = ""
        _Param.Meta_Descripcion_Site = ""
        _Param.Meta_Descripcion_Contactenos = ""
        _Param.Meta_Descripcion_Preguntas_Frecuentes = ""
        _Param.SubDocumento_TE_Id = "1"
        _Param.SubDocumento_FE_Id = "1"
        _Param.Identificador_Aplicacion_Facebook = ""
        _Param.Clave_Sitio_Recaptcha_Google = ""
        _Param.Direccion_Email_Contactenos = ""
        _Param.Etiqueta_Seccion_Links = ""
        _Param.Simbolo_Moneda = "$"
        _Param.Script_Widget_Chat = ""

        ' The Count check only guards the loop; an empty table leaves the defaults above in place.
        If pData.Rows.Count > 0 Then
            For Each _row As DataRow In pData.Rows
                ' Names are matched exactly against the pg_ constants; a name with no Case is
                ' skipped, as there is no Case Else, and when a name repeats, the last row read
                ' wins.
                Select Case _row.Item("Eco_Parametro_Nombre")
                    ' Only the exact text SI gives True; NO, blank or any other text gives False.
                    Case pg_Validad_Existencia_LDCOM : _Param.Validad_Existencia_LDCOM = IIf(_row.Item("Eco_Parametro_Valor") = Valor_Boolean_True, True, False)

                    Case pg_BannerBusqueda_Imagen : _Param.BannerBusqueda_Imagen = _row.Item("Eco_Parametro_Valor")
                    Case pg_Metodo_Pago_Mensaje : _Param.Metodo_Pago_Mensaje = _row.Item("Eco_Parametro_Valor")
                    Case pg_Metodo_Pago_Imagen : _Param.Metodo_Pago_Imagen = _row.Item("Eco_Parametro_Valor")
                    Case pg_EntregaYDevoluciones_Mensaje : _Param.EntregaYDevoluciones_Mensaje = _row.Item("Eco_Parametro_Valor")
                    Case pg_EntregaYDevoluciones_Imagen : _Param.EntregaYDevoluciones_Imagen = _row.Item("Eco_Parametro_Valor")

                    Case pg_PoliticasDePrivacidad_Mensaje : _Param.PoliticasDePrivacidad_Mensaje = _row.Item("Eco_Parametro_Valor")
                    Case pg_PoliticasDePrivacidad_Imagen : _Param.PoliticasDePrivacidad_Imagen = _row.Item("Eco_Parametro_Valor")
                    Case pg_TerminosYCondiciones_Mensaje : _Param.TerminosYCondiciones_Mensaje = _row.Item("Eco_Parametro_Valor")
                    Case pg_TerminosYCondiciones_Imagen : _Param.TerminosYCondiciones_Imagen = _row.Item("Eco_Parametro_Valor")
                    Case pg_PoliticasCookies_Mensaje : _Param.PoliticasCookies_Mensaje = _row.Item("Eco_Parametro_Valor")
                    Case pg_PoliticasCookies_Imagen : _Param.PoliticasCookies_Imagen = _row.Item("Eco_Parametro_Valor")
                    Case pg_PoliticasFAQ_Mensaje : _Param.PoliticasFAQ_Mensaje = _row.Item("Eco_Parametro_Valor")
                    Case pg_PoliticasFAQ_Imagen : _Param.PoliticasFAQ_Imagen = _row.Item("Eco_Parametro_Valor")
                    Case pg_FormasDe_Pago : _Param.FormasDe_Pago = _row.Item("Eco_Parametro_Valor")
                    Case pg_Call_Center : _Param.Call_Center = _row.Item("Eco_Parametro_Valor")
                    Case pg_Cliente_Id : _Param.Cliente_Id = _row.Item("Eco_Parametro_Valor")
                    Case pg_Zona_Id : _Param.Zona_Id = _row.Item("Eco_Parametro_Valor")
                    Case pg_Autorizador_Tarjeta : _Param.Autorizador_Tarjeta = _row.Item("Eco_Parametro_Valor")
                    Case pg_URL_Site_Portal_Ecommerce : _Param.URL_Site_Portal_Ecommerce = _row.Item("Eco_Parametro_Valor")
                    Case pg_Logo_Sucursal_Imagen : _Param.Logo_Sucursal_Imagen = _row.Item("Eco_Parametro_Valor")
                    Case pg_EmailContactenos : _Param.EmailContactenos = _row.Item("Eco_Parametro_Valor")
                    Case pg_EmailRegistro : _Param.EmailRegistro = _row.Item("Eco_Parametro_Valor")
                    Case pg_EmailReinicioContrasena : _Param.EmailReinicioContrasena = _row.Item("Eco_Parametro_Valor")
                    Case pg_EmailConfirmacionOrden : _Param.EmailConfirmacionOrden = _row.Item("Eco_Parametro_Valor")
                    Case pg_MostrarCategoria : _Param.MostrarCategoria = _row.Item("Eco_Parametro_Valor")
                    Case pg_MostrarDepartamento : _Param.MostrarDepartamento = _row.Item("Eco_Parametro_Valor")
                    Case pg_MostrarMarca : _Param.MostrarMarca = _row.Item("Eco_Parametro_Valor")
                    Case pg_CantidadArticulosTopVentas : _Param.CantidadArticulosTopVentas = _row.Item("Eco_Parametro_Valor")
                    Case pg_CantidadDiasCalculoTopVentas : _Param.CantidadDiasCalculoTopVentas = _row.Item("Eco_Parametro_Valor")
                    Case pg_Nombre_Site : _Param.Nombre_Site = _row.Item("Eco_Parametro_Valor")
                    Case pg_Meta_Descripcion_Site : _Param.Meta_Descripcion_Site = _row.Item("Eco_Parametro_Valor")
                    Case pg_Meta_Descripcion_Contactenos : _Param.Meta_Descripcion_Contactenos = _row.Item("Eco_Parametro_Valor")
                    Case pg_Meta_Descripcion_Preguntas_Frecuentes : _Param.Meta_Descripcion_Preguntas_Frecuentes = _row.Item("Eco_Parametro_Valor")
                    Case pg_Usa_Factura_Electronica : _Param.UsaFacturaElectronica = _row.Item("Eco_Parametro_Valor")
                    Case pg_SubDocumento_TE_Id : _Param.SubDocumento_TE_Id = _row.Item("Eco_Parametro_Valor")
                    Case pg_SubDocumento_FE_Id : _Param.SubDocumento_FE_Id = _row.Item("Eco_Parametro_Valor")
                    Case pg_Login_Con_Facebook : _Param.Login_Con_Facebook = _row.Item("Eco_Parametro_Valor")
                    Case pg_Identificador_Aplicacion_Facebook : _Param.Identificador_Aplicacion_Facebook = _row.Item("Eco_Parametro_Valor")
                    Case pg_Direccion_Email_Contactenos : _Param.Direccion_Email_Contactenos = _row.Item("Eco_Parametro_Valor")
                    Case pg_Etiqueta_Seccion_Links : _Param.Etiqueta_Seccion_Links = _row.Item("Eco_Parametro_Valor")
                    Case pg_Simbolo_Moneda : _Param.Simbolo_Moneda = _row.Item("Eco_Parametro_Valor")
                    Case pg_Recaptcha_Google : _Param.Recaptcha_Google = _row.Item("Eco_Parametro_Valor")
                    Case pg_Clave_Sitio_Recaptcha_Google : _Param.Clave_Sitio_Recaptcha_Google = _row.Item("Eco_Parametro_Valor")
                    Case pg_Script_Widget_Chat : _Param.Script_Widget_Chat = _row.Item("Eco_Parametro_Valor")

                End Select
            Next

        End If

    End Sub

End Class
