' Stores and retrieves the settings of one company and chain, kept as name/value rows in the
' Parametro_Cadena table, and maps them to and from the properties of a TRegParamCadena record.
' Load joins that table with Empresa and Cadena. A private Load then resets every property to a
' default and overwrites the ones that have a stored row. Save rewrites all rows for the pair
' inside one transaction, while GuardarDashboardEstado replaces only the mail and SMS rows. The
' loyalty-plan password is stored AES-encrypted under a key derived from another stored parameter,
' and failures are logged, copied into MSG_Error and reported as False.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Each instance works on the one connection given to its constructor. Param.Empresa and
''' Param.Cadena must be set, by Load or by the caller, before Save or GuardarDashboardEstado,
''' because every row they write or delete is keyed on that pair.
''' </summary>
Public Class TParametrosCadena

    ''' <summary>
    ''' All queries, inserts and deletes in this class run on this transaction's Conexion, so the
    ''' delete and inserts in Save commit or roll back together.
    ''' </summary>
    Private _Transaccion As TTransaction
    ''' <summary>
    ''' The record that is read and written; Load fills it in place, and after the Param setter
    ''' swaps in another record, later saves write that one.
    ''' </summary>
    Private _Param As TRegParamCadena
    ''' <summary>
    ''' Text of the most recent failure from any method here; it is never cleared on success, so
    ''' read it only after a False or empty result.
    ''' </summary>
    Private _MsgError As String

    ''' <summary>
    ''' Each constant is the Parametro_Nombre of one row, and Save and the Select Case in the
    ''' private Load match rows by these exact strings. Renaming one orphans existing rows, which
    ''' then load as the default. ps_IDCompania is stored from and read back into the IDCadena
    ''' property.
    ''' </summary>
    Private Const ps_SAPCompany As String = "SAPCompany"
    Private Const ps_SAPPassword As String = "SAPPassword"
    Private Const ps_SAPServer As String = "SAPServer"
    Private Const ps_SAPUserName As String = "SAPUserName"
    Private Const ps_ImpuestoExento As String = "SAPImpuestoExento"
    Private Const ps_CentroCostoCero As String = "SAPCCCero"
    Private Const ps_SAPTipoBD As String = "SAPTipoBD"
    Private Const ps_IDCompania As String = "JDEIDCompania"
    Private Const ps_Puerto As String = "JDEPuerto"
    Private Const ps_Esquema As String = "JDEEsquema"

    ''' <summary>
    ''' Point-of-sale color names; Save writes them in a different order than declared, which has no
    ''' effect because each one is its own row.
    ''' </summary>
    Private Const ps_PVColorFondoOscuro As String = "PVColorFondoOscuro"
    Private Const ps_PVColorLetraFondoOscuro As String = "PVColorLetraFondoOscuro"
    Private Const ps_PVColorLetraFondoClaro As String = "PVColorLetraFondoClaro"
    Private Const ps_PVColorBotonRegular As String = "PVColorBotonRegular"
    Private Const ps_PVColorBotonGrupo As String = "PVColorBotonGrupo"
    Private Const ps_PVColorBotonMenu As String = "PVColorBotonMenu"
    Private Const ps_PVColorListaLineaPar As String = "PVColorListaLineaPar"
    Private Const ps_PVColorOtrasFormas As String = "PVColorOtrasFormas"

    ''' <summary>
    ''' A second set of color names, handled exactly like the PV group in both Save and Load.
    ''' </summary>
    Private Const ps_PrevColorFondoOscuro As String = "PrevColorFondoOscuro"
    Private Const ps_PrevColorLetraFondoOscuro As String = "PrevColorLetraFondoOscuro"
    Private Const ps_PrevColorLetraFondoClaro As String = "PrevColorLetraFondoClaro"
    Private Const ps_PrevColorBotonRegular As String = "PrevColorBotonRegular"
    Private Const ps_PrevColorBotonGrupo As String = "PrevColorBotonGrupo"
    Private Const ps_PrevColorBotonMenu As String = "PrevColorBotonMenu"
    Private Const ps_PrevColorListaLineaPar As String = "PrevColorListaLineaPar"
    Private Const ps_PrevColorOtrasFormas As String = "PrevColorOtrasFormas"

    ''' <summary>
    ''' Consulta_Existencia_Relacion and Consulta_Existencia_Ubicacion load as EMP and GEN when no
    ''' row exists for them.
    ''' </summary>
    Private Const ps_Consulta_Existencia_Relacion As String = "Consulta_Existencia_Relacion"
    Private Const ps_Consulta_Existencia_Ubicacion As String = "Consulta_Existencia_Ubicacion"
    Private Const ps_Archivo As String = "Archivo"
    Private Const ps_Direccion_URL_Consulta As String = "Direccion_URL_Consulta"
    Private Const ps_Direccion_URL_Envio As String = "Direccion_URL_Envio"
    Private Const ps_Dominio As String = "Dominio"
    Private Const ps_Nombre_Proxy As String = "Nombre_Proxy"
    Private Const ps_Password As String = "Password"
    Private Const ps_Password_Proxy As String = "Password_Proxy"
    Private Const ps_Tipo As String = "Tipo"
    Private Const ps_Usuario As String = "Usuario"
    Private Const ps_Usuario_Proxy As String = "Usuario_Proxy"
    Private Const ps_Utiliza_Proxy As String = "Utiliza_Proxy"
    Private Const ps_ModificaOrden As String = "PVModificaOrden"
    Private Const ps_MontoBoniGeneraNotaCredito As String = "MontoBoniGeneraNotaCredito"
    Private Const ps_CantidadDiasPrimeraCompra As String = "Cantidad_Dias_Primera_Compra"

    ''' <summary>
    ''' Address ids stored as rows. Devuelve_Direccion_Completa also uses these same strings as the
    ''' names of the lookup tables it queries, so renaming a constant changes both the row name and
    ''' the table read.
    ''' </summary>
    Private Const ps_Provincia As String = "Provincia"
    Private Const ps_Canton As String = "Canton"
    Private Const ps_Distrito As String = "Distrito"
    Private Const ps_Barrio As String = "Barrio"
    Private Const ps_Direccion As String = "Direccion"

    ''' <summary>
    ''' Electronic receipt settings. The approval date is written as text in yyyy-MM-dd HH:mm:ss
    ''' form, and Direccion_Completa is recomputed on each Save rather than taken from Param.
    ''' </summary>
    Private Const ps_Version_Comprobante_FE As String = "Version_Comprobante_FE"
    Private Const ps_Numero_Aprobacion_Comprobante_FE As String = "Numero_Aprobacion_Comprobante_FE"
    Private Const ps_Fecha_Aprobacion_Comprobante_FE As String = "Fecha_Aprobacion_Comprobante_FE"
    Private Const ps_Direccion_Completa As String = "Direccion_Completa"
    Private Const ps_Provincia_Interfaz As String = "Provincia_Interfaz"
    Private Const ps_Canton_Interfaz As String = "Canton_Interfaz"
    Private Const ps_Distrito_Interfaz As String = "Distrito_Interfaz"
    Private Const ps_Barrio_Interfaz As String = "Barrio_Interfaz"

    ''' <summary>
    ''' These nine mail and SMS names are the only rows GuardarDashboardEstado touches.
    ''' </summary>
    Private Const ps_MailDomain As String = "MailDomain"
    Private Const ps_MailPassword As String = "MailPassword"
    Private Const ps_MailPort As String = "MailPort"
    Private Const ps_MailRequiereSSL As String = "MailRequiereSSL"
    Private Const ps_MailServerAddress As String = "MailServerAddress"
    Private Const ps_MailUsername As String = "MailUsername"
    Private Const ps_SMSsid As String = "SMSsid"
    Private Const ps_SMSToken As String = "SMSToken"
    Private Const ps_SMSFrom As String = "SMSFrom"

    ''' <summary>
    ''' The password row holds Base64 ciphertext, and the key row holds the text from which the AES
    ''' key is derived, so the two rows must stay consistent for the password to decrypt.
    ''' </summary>
    Private Const ps_Url_Servicio_PlanLealtad As String = "Servicio_PlanLealtad_Url"
    Private Const ps_Url_Servicio_eCommerce As String = "Servicio_eCommerce_Url"
    Private Const ps_Habilitar_Lealtad_LD As String = "Habilitar_Lealtad_LD"
    Private Const ps_PlanLealtad_Empresa As String = "PlanLealtad_Empresa"
    Private Const ps_PlanLealtad_Usuario As String = "PlanLealtad_Usuario"
    Private Const ps_PlanLealtad_Password As String = "PlanLealtad_Password"
    Private Const ps_PlanLealtad_Llave_Encriptacion As String = "PlanLealtad_Llave_Encriptacion"

    Private Const ps_Fact_Autonoma_Logo As String = "Fact_Autonoma_Logo"
    Private Const ps_Fact_Autonoma_Color As String = "Fact_Autonoma_Color"

    ''' <summary>
    ''' Starts with an empty record, so Param is never Nothing after construction unless a caller
    ''' assigns Nothing.
    ''' </summary>
    Sub New(ByVal pConexion As Acceso_Generico)

        _Transaccion = New TTransaction(pConexion)
        _Param = New TRegParamCadena

    End Sub

    ''' <summary>
    ''' Assigning a new record does not reload it; Save then writes whatever it holds, keyed on its
    ''' Empresa and Cadena.
    ''' </summary>
    Public Property Param() As TRegParamCadena
        Get
            Return _Param
        End Get
        Set(ByVal value As TRegParamCadena)
            Me._Param = value
        End Set
    End Property

    Public ReadOnly Property MSG_Error() As String
        Get
            Return _MsgError
        End Get
    End Property

    ''' <summary>
    ''' Reads every parameter row of the given company and chain into Param, and returns True when
    ''' the query runs even if it finds no rows. Empresa and Cadena are assigned first, so the
    ''' record stays keyed to the requested ids even when the query fails.
    ''' </summary>
    Public Function Load(ByVal pEmp_id As Integer, ByVal pCadena_id As Integer) As Boolean

        Try

            Dim w_Query As New TQuery(_Transaccion.Conexion)

            _Param.Empresa = pEmp_id
            _Param.Cadena = pCadena_id
            w_Query.Selected(New TField("A", "Parametro_Nombre"))
            w_Query.Selected(New TField("A", "Parametro_Valor"))
            w_Query.Selected(New TField("E", "Emp_Nombre"))
            w_Query.Selected(New TField("C", "Cadena_Nombre"))

            ' Inner join of three tables: with no Parametro_Cadena rows for the pair the result is
            ' empty, so the private Load leaves Empresa_Nombre and Cadena_Nombre unset but still
            ' resets the other properties to their defaults.
            w_Query.From(New TFrom("Empresa", "E", True))
            w_Query.From(New TFrom("Cadena", "C", True))
            w_Query.From(New TFrom("Parametro_Cadena", "A", True))

            ' The first three conditions link the tables; the last two limit the result to the
            ' requested ids.
            w_Query.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            w_Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            w_Query.Where(New TField("A", "Cadena_Id"), OperadoresFiltros.Igual, New TField("C", "Cadena_Id"))

            w_Query.Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
            w_Query.Where(New TField("C", "Cadena_Id"), OperadoresFiltros.Igual, New TValue(pCadena_id))

            If w_Query.Open Then

                ' Calls the private overload that takes a DataTable; overload resolution by
                ' argument type picks it, so this is not a recursive call.
                Load(w_Query.Data)
                Load = True
            Else

                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, w_Query.MSG_Error, "Load")
                _MsgError = w_Query.MSG_Error
                Load = False
            End If

        Catch ex As Exception

            ' Errors thrown while loading, such as a stored value that does not convert to its
            ' property's type, end up here and return False, and Param may then be partly filled.
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Replaces all rows of the current pair with one row per property inside one transaction. The
    ''' order is: read the stored password, delete every row, insert each parameter, commit. Any
    ''' failing step throws, and the rollback restores the deleted rows.
    ''' </summary>
    Public Function Save() As Boolean

        Try

            _Transaccion.BeginTransaction()

            Dim w_Insert As New TInsert(_Transaccion.Conexion)
            Dim w_Delete As New TDelete(_Transaccion.Conexion)
            Dim w_Query As New TQuery(_Transaccion.Conexion)
            Dim _Valor_Llave_Encriptacion As String = ""

            ' The stored password ciphertext must be read before the delete below removes it; it
            ' is kept so that a blank password in Param does not erase the saved one.
            w_Query.Clear()
            w_Query.Selected(New TField("Parametro_Valor"))
            w_Query.From(New TFrom("Parametro_Cadena", True))
            w_Query.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            w_Query.Where(New TField("Cadena_Id"), OperadoresFiltros.Igual, New TValue(_Param.Cadena))
            w_Query.Where(New TField("Parametro_Nombre"), OperadoresFiltros.Igual, New TValue(ps_PlanLealtad_Password))
            If w_Query.Open Then
                If w_Query.RowCount > 0 Then
                    _Valor_Llave_Encriptacion = w_Query.Data.Rows(0)("Parametro_Valor")
                End If
            Else
                Throw New Exception(w_Query.MSG_Error)
            End If

            ' Deletes every parameter row for the pair, so a stored name that is not written again
            ' below does not come back after a save.
            w_Delete.Table = "Parametro_Cadena"
            w_Delete.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            w_Delete.Where(New TField("Cadena_Id"), OperadoresFiltros.Igual, New TValue(_Param.Cadena))
            If Not w_Delete.Execute Then
                Throw New Exception(w_Delete.MSG_Error)
            End If

            ' Each call inserts one row and throws, with the parameter name prefixed, on failure.
            ' Values pass through the String parameter of the private Save, so numeric and boolean
            ' properties are stored as their text form.
            Save(w_Insert, ps_SAPCompany, _Param.SAPCompany)
            Save(w_Insert, ps_SAPPassword, _Param.SAPPassword)
            Save(w_Insert, ps_SAPServer, _Param.SAPServer)
            Save(w_Insert, ps_SAPUserName, _Param.SAPUserName)
            Save(w_Insert, ps_ImpuestoExento, _Param.ImpuestoExento)
            Save(w_Insert, ps_CentroCostoCero, _Param.CentroCostoCero)
            Save(w_Insert, ps_SAPTipoBD, _Param.SAPTipoBD)
            Save(w_Insert, ps_IDCompania, _Param.IDCadena)
            Save(w_Insert, ps_Puerto, _Param.Puerto)
            Save(w_Insert, ps_Esquema, _Param.Esquema)

            Save(w_Insert, ps_PVColorBotonGrupo, _Param.PVColorBotonGrupo)
            Save(w_Insert, ps_PVColorBotonMenu, _Param.PVColorBotonMenu)
            Save(w_Insert, ps_PVColorBotonRegular, _Param.PVColorBotonRegular)
            Save(w_Insert, ps_PVColorFondoOscuro, _Param.PVColorFondoOscuro)
            Save(w_Insert, ps_PVColorLetraFondoClaro, _Param.PVColorLetraFondoClaro)
            Save(w_Insert, ps_PVColorListaLineaPar, _Param.PVColorListaLineaPar)
            Save(w_Insert, ps_PVColorLetraFondoOscuro, _Param.PVColorLetraFondoOscuro)
            Save(w_Insert, ps_PVColorOtrasFormas, _Param.PVColorOtrasFormas)

            Save(w_Insert, ps_PrevColorBotonGrupo, _Param.PrevColorBotonGrupo)
            Save(w_Insert, ps_PrevColorBotonMenu, _Param.PrevColorBotonMenu)
            Save(w_Insert, ps_PrevColorBotonRegular, _Param.PrevColorBotonRegular)
            Save(w_Insert, ps_PrevColorFondoOscuro, _Param.PrevColorFondoOscuro)
            Save(w_Insert, ps_PrevColorLetraFondoClaro, _Param.PrevColorLetraFondoClaro)
            Save(w_Insert, ps_PrevColorListaLineaPar, _Param.PrevColorListaLineaPar)
            Save(w_Insert, ps_PrevColorLetraFondoOscuro, _Param.PrevColorLetraFondoOscuro)
            Save(w_Insert, ps_PrevColorOtrasFormas, _Param.PrevColorOtrasFormas)

            Save(w_Insert, ps_Consulta_Existencia_Relacion, _Param.Consulta_Existencia_Relacion)
            Save(w_Insert, ps_Consulta_Existencia_Ubicacion, _Param.Consulta_Existencia_Ubicacion)
            Save(w_Insert, ps_Archivo, _Param.Archivo)
            Save(w_Insert, ps_Direccion_URL_Consulta, _Param.Direccion_URL_Consulta)
            Save(w_Insert, ps_Direccion_URL_Envio, _Param.Direccion_URL_Envio)
            Save(w_Insert, ps_Dominio, _Param.Dominio)
            Save(w_Insert, ps_Nombre_Proxy, _Param.Nombre_Proxy)
            Save(w_Insert, ps_Password, _Param.Password)
            Save(w_Insert, ps_Password_Proxy, _Param.Password_Proxy)
            Save(w_Insert, ps_Tipo, _Param.Tipo)
            Save(w_Insert, ps_Usuario, _Param.Usuario)
            Save(w_Insert, ps_Usuario_Proxy, _Param.Usuario_Proxy)
            Save(w_Insert, ps_Utiliza_Proxy, _Param.Utiliza_Proxy)
            Save(w_Insert, ps_ModificaOrden, _Param.Modifica_Orden)

            Save(w_Insert, ps_CantidadDiasPrimeraCompra, _Param.CantidadDiasPrimeraCompra)

            Save(w_Insert, ps_Provincia, _Param.Provincia)
            Save(w_Insert, ps_Canton, _Param.Canton)
            Save(w_Insert, ps_Distrito, _Param.Distrito)
            Save(w_Insert, ps_Barrio, _Param.Barrio)
            Save(w_Insert, ps_Direccion, _Param.Direccion)

            Save(w_Insert, ps_Numero_Aprobacion_Comprobante_FE, _Param.Numero_Aprobacion_Comprobante_FE)
            Save(w_Insert, ps_Version_Comprobante_FE, _Param.Version_Comprobante_FE)
            ' The date is formatted explicitly so that it is stored in the fixed yyyy-MM-dd
            ' HH:mm:ss text form.
            Save(w_Insert, ps_Fecha_Aprobacion_Comprobante_FE, Format(_Param.Fecha_Aprobacion_Comprobante_FE, "yyyy-MM-dd HH:mm:ss"))
            ' The address text is rebuilt from the id properties rather than read from Param. When
            ' electronic invoicing is off or the lookup fails, an empty string is stored.
            Save(w_Insert, ps_Direccion_Completa, Devuelve_Direccion_Completa())

            Save(w_Insert, ps_MailDomain, _Param.MailDomain)
            Save(w_Insert, ps_MailPassword, _Param.MailPassword)
            Save(w_Insert, ps_MailPort, _Param.MailPort)
            Save(w_Insert, ps_MailRequiereSSL, _Param.MailRequiereSSL)
            Save(w_Insert, ps_MailServerAddress, _Param.MailServerAddress)
            Save(w_Insert, ps_MailUsername, _Param.MailUsername)
            Save(w_Insert, ps_SMSsid, _Param.SMSsid)
            Save(w_Insert, ps_SMSToken, _Param.SMSToken)
            Save(w_Insert, ps_SMSFrom, _Param.SMSFrom)

            'Valores Funciones tipo behavior
            Save(w_Insert, ps_Url_Servicio_PlanLealtad, _Param.Url_Servicio_PlanLealtad)
            Save(w_Insert, ps_Url_Servicio_eCommerce, _Param.Url_Servicio_eCommerce)
            Save(w_Insert, ps_PlanLealtad_Empresa, _Param.PlanLealtad_Empresa)
            Save(w_Insert, ps_PlanLealtad_Usuario, _Param.PlanLealtad_Usuario)
            ' If the caller left the password blank and a stored ciphertext exists, that
            ' ciphertext is kept; otherwise the plain password in Param is encrypted with the key
            ' in Param. A blank password with no stored row therefore saves the encryption of an
            ' empty string, a 24-character Base64 block, not an empty value.
            If Param.PlanLealtad_Password.ToString() = "" And _Valor_Llave_Encriptacion <> "" Then
                Save(w_Insert, ps_PlanLealtad_Password, _Valor_Llave_Encriptacion)
            Else
                Save(w_Insert, ps_PlanLealtad_Password, EncriptarAES(_Param.PlanLealtad_Password, _Param.PlanLealtad_Llave_Encriptacion))
            End If
            ' The key text is stored as entered; the private Load reads it back before the other
            ' rows so that the password row can be decrypted.
            Save(w_Insert, ps_PlanLealtad_Llave_Encriptacion, _Param.PlanLealtad_Llave_Encriptacion)
            Save(w_Insert, ps_Habilitar_Lealtad_LD, _Param.Habilitar_Lealtad_LD)

            'Logo y color de Factura Autonoma Electronica
            Save(w_Insert, ps_Fact_Autonoma_Logo, _Param.Fact_Autonoma_Logo)
            Save(w_Insert, ps_Fact_Autonoma_Color, _Param.Fact_Autonoma_Color)

            ' Reached only after every insert has succeeded, so the delete is never committed on
            ' its own.
            _Transaccion.Commit()

            Save = True

        Catch ex As Exception

            ' Logs the error, then rolls back, which also undoes the bulk delete.
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Replaces only the nine mail and SMS rows of the current pair, each as a delete of that name
    ''' followed by an insert, all inside one transaction. Every other stored parameter is left as
    ''' it is. Param.Empresa and Param.Cadena must be set, because every statement is keyed on them.
    ''' </summary>
    Public Function GuardarDashboardEstado()

        Try

            _Transaccion.BeginTransaction()

            Dim w_Insert As New TInsert(_Transaccion.Conexion)
            Dim w_Delete As New TDelete(_Transaccion.Conexion)

            ' Deleting first means the insert that follows replaces an existing row of that name
            ' instead of adding a second one.
            Eliminar(w_Delete, ps_MailDomain)
            Save(w_Insert, ps_MailDomain, _Param.MailDomain)

            Eliminar(w_Delete, ps_MailPassword)
            Save(w_Insert, ps_MailPassword, _Param.MailPassword)

            Eliminar(w_Delete, ps_MailPort)
            Save(w_Insert, ps_MailPort, _Param.MailPort)

            Eliminar(w_Delete, ps_MailRequiereSSL)
            Save(w_Insert, ps_MailRequiereSSL, _Param.MailRequiereSSL)

            Eliminar(w_Delete, ps_MailServerAddress)
            Save(w_Insert, ps_MailServerAddress, _Param.MailServerAddress)

            Eliminar(w_Delete, ps_MailUsername)
            Save(w_Insert, ps_MailUsername, _Param.MailUsername)

            Eliminar(w_Delete, ps_SMSsid)
            Save(w_Insert, ps_SMSsid, _Param.SMSsid)

            Eliminar(w_Delete, ps_SMSToken)
            Save(w_Insert, ps_SMSToken, _Param.SMSToken)

            Eliminar(w_Delete, ps_SMSFrom)
            Save(w_Insert, ps_SMSFrom, _Param.SMSFrom)

            ' Committed only after all nine pairs have succeeded; any exception skips this and
            ' rolls back below.
            _Transaccion.Commit()

            GuardarDashboardEstado = True

        Catch ex As Exception

            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the single row named pValor for the current pair and throws on failure, so the
    ''' caller's transaction rolls back. Clear resets the conditions left from the previous name,
    ''' because the same TDelete is reused for each one.
    ''' </summary>
    Private Sub Eliminar(ByVal pDelete As TDelete, ByVal pValor As String)

        pDelete.Clear()
        pDelete.Table = "parametro_Cadena"
        pDelete.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
        pDelete.Where(New TField("Cadena_Id"), OperadoresFiltros.Igual, New TValue(_Param.Cadena))
        pDelete.Where(New TField("Parametro_Nombre"), OperadoresFiltros.Igual, New TValue(pValor))
        If Not pDelete.Execute Then
            Throw New Exception(pDelete.MSG_Error)
        End If
    End Sub

    ''' <summary>
    ''' Builds the text "Provincia, Canton, Distrito, Barrio" from the descriptions in four lookup
    ''' tables on the interface connection. It does this only when the company parameter
    ''' Utiliza_Factura_Electronica equals SI; otherwise it returns an empty string.
    ''' </summary>
    Private Function Devuelve_Direccion_Completa() As String
        Dim w_Provincia As String = ""
        Dim w_Canton As String = ""
        Dim w_Distrito As String = ""
        Dim w_Barrio As String = ""
        Dim w_Direccion_Completa As String = ""

        Try

            Dim w_Parametros_Empresa As New TParametrosEmpresa(_Transaccion.Conexion)
            ' Only the exact value SI turns the lookup on.
            Dim w_Utiliza_Factura_Electronica As Boolean = IIf(w_Parametros_Empresa.ParametroValor(_Param.Empresa, "Utiliza_Factura_Electronica") = "SI", True, False)

            If w_Utiliza_Factura_Electronica Then

                ' This is a separate transaction on another connection, so these lookups take no
                ' part in Save's transaction.
                Dim w_Transaction_Interface = New TTransaction(GalvoVel.Interface_JDE.ToString(), "")
                Dim w_Query As New TQuery(w_Transaction_Interface.Conexion)


                ' Works from the most specific level up: the barrio by all four ids, then the
                ' distrito by three, the canton by two and the provincia by one. Each level is
                ' read only when the level before it found a row.
                w_Query.Selected(New TField("A", "Descripcion"))
                w_Query.From(New TFrom(ps_Barrio, "A", True))
                w_Query.Where(New TField("IdProvincia"), OperadoresFiltros.Igual, New TValue(_Param.Provincia))
                w_Query.Where(New TField("IdCanton"), OperadoresFiltros.Igual, New TValue(_Param.Canton))
                w_Query.Where(New TField("IdDistrito"), OperadoresFiltros.Igual, New TValue(_Param.Distrito))
                w_Query.Where(New TField("IdBarrio"), OperadoresFiltros.Igual, New TValue(_Param.Barrio))

                ' Only a failure of this first query throws. A later query that fails or finds
                ' nothing just stops the chain, and the remaining parts stay empty.
                If w_Query.Open Then
                    If w_Query.RowCount > 0 Then
                        w_Barrio = w_Query.Data.Rows(0)("Descripcion")

                        w_Query.Clear()
                        w_Query.Selected(New TField("A", "Descripcion"))
                        w_Query.From(New TFrom(ps_Distrito, "A", True))
                        w_Query.Where(New TField("IdProvincia"), OperadoresFiltros.Igual, New TValue(_Param.Provincia))
                        w_Query.Where(New TField("IdCanton"), OperadoresFiltros.Igual, New TValue(_Param.Canton))
                        w_Query.Where(New TField("IdDistrito"), OperadoresFiltros.Igual, New TValue(_Param.Distrito))
                        If w_Query.Open Then
                            If w_Query.RowCount > 0 Then
                                w_Distrito = w_Query.Data.Rows(0)("Descripcion")

                                w_Query.Clear()
                                w_Query.Selected(New TField("A", "Descripcion"))
                                w_Query.From(New TFrom(ps_Canton, "A", True))
                                w_Query.Where(New TField("IdProvincia"), OperadoresFiltros.Igual, New TValue(_Param.Provincia))
                                w_Query.Where(New TField("IdCanton"), OperadoresFiltros.Igual, New TValue(_Param.Canton))
                                If w_Query.Open Then
                                    If w_Query.RowCount > 0 Then
                                        w_Canton = w_Query.Data.Rows(0)("Descripcion")

                                        w_Query.Clear()
                                        w_Query.Selected(New TField("A", "Descripcion"))
                                        w_Query.From(New TFrom(ps_Provincia, "A", True))
                                        w_Query.Where(New TField("IdProvincia"), OperadoresFiltros.Igual, New TValue(_Param.Provincia))
                                        If w_Query.Open Then
                                            If w_Query.RowCount > 0 Then
                                                w_Provincia = w_Query.Data.Rows(0)("Descripcion")
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If


                    ' Closed once the chain has finished, on the path where the first query
                    ' opened.
                    w_Transaction_Interface.Conexion.Close()

                    ' The four parts are always joined with ", ". If barrio and distrito are found
                    ' but the canton is not, the result is ", , <distrito>, <barrio>"; if the
                    ' barrio is not found, it is ", , , ".
                    w_Direccion_Completa = w_Provincia & ", " & w_Canton & ", " & w_Distrito & ", " & w_Barrio

                    Return w_Direccion_Completa
                Else
                    Throw New Exception(w_Query.MSG_Error)
                End If
            Else
                Return ""
            End If

        Catch ex As Exception

            ' The error is logged and recorded but not rethrown; the caller gets "", and Save then
            ' stores an empty Direccion_Completa.
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Devuelve_Direccion_Completa")
            _MsgError = ex.Message
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Reads one named value for any company and chain, independent of Param. It returns "" when
    ''' the row is missing or the query fails, with a failure also placed in MSG_Error, so a caller
    ''' cannot tell an empty stored value from an absent one.
    ''' </summary>
    Public Function ParametroValor(ByVal pEmp_id As Integer, ByVal pCadena_id As Integer, ByVal pNombre As String) As String

        Dim w_Valor As String = ""
        Dim w_Query As New TQuery(_Transaccion.Conexion)

        w_Query.Selected(New TField("Parametro_Valor"))
        w_Query.From(New TFrom("Parametro_Cadena", True))
        w_Query.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
        w_Query.Where(New TField("Cadena_Id"), OperadoresFiltros.Igual, New TValue(pCadena_id))
        w_Query.Where(New TField("Parametro_Nombre"), OperadoresFiltros.Igual, New TValue(pNombre))

        If w_Query.Open Then
            If w_Query.RowCount > 0 Then

                ' Takes the first row only; Save and GuardarDashboardEstado keep one row per name
                ' for each pair.
                w_Valor = w_Query.Data.Rows(0)("Parametro_Valor")

            End If
        Else

            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, w_Query.MSG_Error, "ParametroValor")
            _MsgError = w_Query.MSG_Error
        End If

        Return w_Valor

    End Function

    ''' <summary>
    ''' Inserts one row for the current pair. On failure it throws with the parameter name prefixed,
    ''' for example "MailPort " followed by the insert's error text, so the log shows which
    ''' parameter failed.
    ''' </summary>
    Private Sub Save(ByVal pInsert As TInsert, ByVal pCampo As String, ByVal pValor As String)

        pInsert.Clear()
        pInsert.Table = "Parametro_Cadena"
        pInsert.Into("Emp_Id", New TValue(_Param.Empresa))
        pInsert.Into("Cadena_Id", New TValue(_Param.Cadena))
        pInsert.Into("Parametro_Nombre", New TValue(pCampo))
        pInsert.Into("Parametro_Valor", New TValue(pValor))
        ' Passed as a TField, the type used elsewhere for column references, so GETDATE() is
        ' written into the statement rather than sent as a value, and the database server sets the
        ' timestamp at insert time.
        pInsert.Into("Parametro_Fec_Actualizacion", New TField("GETDATE()"))

        If Not pInsert.Execute Then

            Throw New Exception(pCampo & " " & pInsert.MSG_Error)
        End If

    End Sub
    ''' <summary>
    ''' Resets every property to its default, reads the encryption key, and then copies each row's
    ''' value into the matching property. Rows whose names match no Case are ignored.
    ''' </summary>
    Private Sub Load(ByVal pData As System.Data.DataTable)
        Dim w_Query As New TQuery(_Transaccion.Conexion)

        ' Defaults: most text properties become "", SAPTipoBD becomes SQL2019, the four address
        ' ids become 1, Version_Comprobante_FE becomes 4.2 and PlanLealtad_Empresa becomes 1. Any
        ' property without a stored row keeps its default after loading.
        _Param.SAPCompany = ""
        _Param.SAPPassword = ""
        _Param.SAPServer = ""
        _Param.SAPUserName = ""
        _Param.ImpuestoExento = ""
        _Param.CentroCostoCero = ""
        _Param.SAPTipoBD = "SQL2019"
        _Param.IDCadena = ""
        _Param.Puerto = ""
        _Param.Esquema = ""

        _Param.PVColorFondoOscuro = ""
        _Param.PVColorLetraFondoOscuro = ""
        _Param.PVColorLetraFondoClaro = ""
        _Param.PVColorBotonRegular = ""
        _Param.PVColorBotonGrupo = ""
        _Param.PVColorBotonMenu = ""
        _Param.PVColorListaLineaPar = ""
        _Param.PVColorOtrasFormas = ""

        _Param.PrevColorFondoOscuro = ""
        _Param.PrevColorLetraFondoOscuro = ""
        _Param.PrevColorLetraFondoClaro = ""
        _Param.PrevColorBotonRegular = ""
        _Param.PrevColorBotonGrupo = ""
        _Param.PrevColorBotonMenu = ""
        _Param.PrevColorListaLineaPar = ""
        _Param.PrevColorOtrasFormas = ""

        _Param.Consulta_Existencia_Relacion = "EMP"
        _Param.Consulta_Existencia_Ubicacion = "GEN"
        _Param.Archivo = ""
        _Param.Direccion_URL_Consulta = ""
        _Param.Direccion_URL_Envio = ""
        _Param.Dominio = ""
        _Param.Nombre_Proxy = ""
        _Param.Password = ""
        _Param.Password_Proxy = ""
        _Param.Tipo = ""
        _Param.Usuario = ""
        _Param.Usuario_Proxy = ""
        _Param.Utiliza_Proxy = ""
        _Param.Modifica_Orden = ""
        _Param.CantidadDiasPrimeraCompra = 0
        _Param.Provincia = 1
        _Param.Canton = 1
        _Param.Distrito = 1
        _Param.Barrio = 1
        _Param.Direccion = ""
        _Param.Version_Comprobante_FE = "4.2"

        _Param.Numero_Aprobacion_Comprobante_FE = ""
        _Param.Fecha_Aprobacion_Comprobante_FE = "2006-01-01"
        _Param.Direccion_Completa = ""

        _Param.Url_Servicio_PlanLealtad = ""
        _Param.Url_Servicio_eCommerce = ""
        _Param.PlanLealtad_Empresa = 1
        _Param.PlanLealtad_Usuario = ""
        _Param.PlanLealtad_Password = ""
        _Param.Habilitar_Lealtad_LD = False

        'Logo y color de Factura Autonoma Electronica
        _Param.Fact_Autonoma_Logo = ""
        _Param.Fact_Autonoma_Color = ""

        ' The key is fetched in its own query before the loop because the password row is
        ' decrypted inside the loop and rows arrive in no fixed order. Without it, a password row
        ' read before the key row would be decrypted with an outdated key.
        w_Query.Selected(New TField("Parametro_Valor"))
        w_Query.From(New TFrom("Parametro_Cadena", True))
        w_Query.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
        w_Query.Where(New TField("Cadena_Id"), OperadoresFiltros.Igual, New TValue(_Param.Cadena))
        w_Query.Where(New TField("Parametro_Nombre"), OperadoresFiltros.Igual, New TValue(ps_PlanLealtad_Llave_Encriptacion))
        If w_Query.Open Then
            If w_Query.RowCount > 0 Then
                _Param.PlanLealtad_Llave_Encriptacion = w_Query.Data.Rows(0)("Parametro_Valor")
            End If
        Else
            ' If the key query fails, the key is set to empty text before the loop runs.
            _Param.PlanLealtad_Llave_Encriptacion = ""
        End If

        ' The company and chain names come only from the joined result, so they are set only when
        ' at least one row came back.
        If pData.Rows.Count > 0 Then

            Dim w_Row As DataRow

            _Param.Empresa_Nombre = pData.Rows(0)("Emp_Nombre")
            _Param.Cadena_Nombre = pData.Rows(0)("Cadena_Nombre")

            'Inicializar valores
            _Param.Consulta_Existencia_Relacion = "EMP"
            _Param.Consulta_Existencia_Ubicacion = "GEN"

            For Each w_Row In pData.Rows

                ' Each value is assigned with implicit conversion to its property's type, so
                ' stored text that does not convert to a numeric or boolean property throws, and
                ' the public Load returns False.
                Select Case w_Row("Parametro_Nombre")

                    Case ps_SAPCompany

                        _Param.SAPCompany = w_Row("Parametro_Valor")

                    Case ps_SAPPassword

                        _Param.SAPPassword = w_Row("Parametro_Valor")

                    Case ps_SAPServer

                        _Param.SAPServer = w_Row("Parametro_Valor")

                    Case ps_SAPUserName

                        _Param.SAPUserName = w_Row("Parametro_Valor")

                    Case ps_ImpuestoExento

                        _Param.ImpuestoExento = w_Row("Parametro_Valor")

                    Case ps_CentroCostoCero

                        _Param.CentroCostoCero = w_Row("Parametro_Valor")

                    Case ps_SAPTipoBD

                        _Param.SAPTipoBD = w_Row("Parametro_Valor")

                    Case ps_IDCompania

                        _Param.IDCadena = w_Row("Parametro_Valor")

                    Case ps_Puerto

                        _Param.Puerto = w_Row("Parametro_Valor")

                    Case ps_Esquema

                        _Param.Esquema = w_Row("Parametro_Valor")

                    Case ps_PVColorFondoOscuro

                        _Param.PVColorFondoOscuro = w_Row("Parametro_Valor")

                    Case ps_PVColorLetraFondoOscuro

                        _Param.PVColorLetraFondoOscuro = w_Row("Parametro_Valor")

                    Case ps_PVColorLetraFondoClaro

                        _Param.PVColorLetraFondoClaro = w_Row("Parametro_Valor")

                    Case ps_PVColorBotonRegular

                        _Param.PVColorBotonRegular = w_Row("Parametro_Valor")

                    Case ps_PVColorBotonGrupo

                        _Param.PVColorBotonGrupo = w_Row("Parametro_Valor")

                    Case ps_PVColorBotonMenu

                        _Param.PVColorBotonMenu = w_Row("Parametro_Valor")

                    Case ps_PVColorListaLineaPar

                        _Param.PVColorListaLineaPar = w_Row("Parametro_Valor")

                    Case ps_PVColorOtrasFormas

                        _Param.PVColorOtrasFormas = w_Row("Parametro_Valor")

                    Case ps_PrevColorFondoOscuro

                        _Param.PrevColorFondoOscuro = w_Row("Parametro_Valor")

                    Case ps_PrevColorLetraFondoOscuro

                        _Param.PrevColorLetraFondoOscuro = w_Row("Parametro_Valor")

                    Case ps_PrevColorLetraFondoClaro

                        _Param.PrevColorLetraFondoClaro = w_Row("Parametro_Valor")

                    Case ps_PrevColorBotonRegular

                        _Param.PrevColorBotonRegular = w_Row("Parametro_Valor")

                    Case ps_PrevColorBotonGrupo

                        _Param.PrevColorBotonGrupo = w_Row("Parametro_Valor")

                    Case ps_PrevColorBotonMenu

                        _Param.PrevColorBotonMenu = w_Row("Parametro_Valor")

                    Case ps_PrevColorListaLineaPar

                        _Param.PrevColorListaLineaPar = w_Row("Parametro_Valor")

                    Case ps_PrevColorOtrasFormas

                        _Param.PrevColorOtrasFormas = w_Row("Parametro_Valor")

                    Case ps_Consulta_Existencia_Relacion

                        _Param.Consulta_Existencia_Relacion = w_Row("Parametro_Valor")

                    Case ps_Consulta_Existencia_Ubicacion

                        _Param.Consulta_Existencia_Ubicacion = w_Row("Parametro_Valor")

                    Case ps_Archivo

                        _Param.Archivo = w_Row("Parametro_Valor")

                    Case ps_Direccion_URL_Consulta

                        _Param.Direccion_URL_Consulta = w_Row("Parametro_Valor")

                    Case ps_Direccion_URL_Envio

                        _Param.Direccion_URL_Envio = w_Row("Parametro_Valor")

                    Case ps_Dominio

                        _Param.Dominio = w_Row("Parametro_Valor")

                    Case ps_Nombre_Proxy

                        _Param.Nombre_Proxy = w_Row("Parametro_Valor")

                    Case ps_Password

                        _Param.Password = w_Row("Parametro_Valor")

                    Case ps_Password_Proxy

                        _Param.Password_Proxy = w_Row("Parametro_Valor")

                    Case ps_Tipo

                        _Param.Tipo = w_Row("Parametro_Valor")

                    Case ps_Usuario

                        _Param.Usuario = w_Row("Parametro_Valor")

                    Case ps_Usuario_Proxy

                        _Param.Usuario_Proxy = w_Row("Parametro_Valor")

                    Case ps_Utiliza_Proxy

                        _Param.Utiliza_Proxy = w_Row("Parametro_Valor")

                    Case ps_ModificaOrden

                        _Param.Modifica_Orden = w_Row("Parametro_Valor")

                    Case ps_CantidadDiasPrimeraCompra

                        _Param.CantidadDiasPrimeraCompra = w_Row("Parametro_Valor")

                    Case ps_Provincia

                        _Param.Provincia = w_Row("Parametro_Valor")

                    Case ps_Canton

                        _Param.Canton = w_Row("Parametro_Valor")

                    Case ps_Distrito

                        _Param.Distrito = w_Row("Parametro_Valor")

                    Case ps_Barrio

                        _Param.Barrio = w_Row("Parametro_Valor")

                    Case ps_Direccion

                        _Param.Direccion = w_Row("Parametro_Valor")

                    Case ps_Version_Comprobante_FE

                        _Param.Version_Comprobante_FE = w_Row("Parametro_Valor")

                    Case ps_Numero_Aprobacion_Comprobante_FE

                        _Param.Numero_Aprobacion_Comprobante_FE = w_Row("Parametro_Valor")

                    Case ps_Fecha_Aprobacion_Comprobante_FE

                        _Param.Fecha_Aprobacion_Comprobante_FE = w_Row("Parametro_Valor")

                    Case ps_Direccion_Completa

                        _Param.Direccion_Completa = w_Row("Parametro_Valor")

                    Case ps_MailDomain

                        _Param.MailDomain = w_Row("Parametro_Valor")

                    Case ps_MailPassword

                        _Param.MailPassword = w_Row("Parametro_Valor")

                    Case ps_MailPort

                        _Param.MailPort = w_Row("Parametro_Valor")

                    Case ps_MailRequiereSSL

                        _Param.MailRequiereSSL = w_Row("Parametro_Valor")

                    Case ps_MailServerAddress

                        _Param.MailServerAddress = w_Row("Parametro_Valor")

                    Case ps_MailUsername

                        _Param.MailUsername = w_Row("Parametro_Valor")

                    Case ps_SMSsid

                        _Param.SMSsid = w_Row("Parametro_Valor")

                    Case ps_SMSToken

                        _Param.SMSToken = w_Row("Parametro_Valor")

                    Case ps_SMSFrom

                        _Param.SMSFrom = w_Row("Parametro_Valor")

                    Case ps_Url_Servicio_PlanLealtad

                        _Param.Url_Servicio_PlanLealtad = w_Row("Parametro_Valor")

                    Case ps_Url_Servicio_eCommerce

                        _Param.Url_Servicio_eCommerce = w_Row("Parametro_Valor")

                    Case ps_PlanLealtad_Empresa

                        _Param.PlanLealtad_Empresa = w_Row("Parametro_Valor")

                    Case ps_PlanLealtad_Usuario

                        _Param.PlanLealtad_Usuario = w_Row("Parametro_Valor")

                    Case ps_PlanLealtad_Password

                        ' Decrypted with the key read before the loop. If decryption fails, the
                        ' helper returns the exception message, and that text ends up in the
                        ' password property.
                        _Param.PlanLealtad_Password = DesEncriptarStringAES(w_Row("Parametro_Valor"), _Param.PlanLealtad_Llave_Encriptacion)

                    Case ps_PlanLealtad_Llave_Encriptacion

                        ' This reassigns the same key value that was already read from the same
                        ' table before the loop.
                        _Param.PlanLealtad_Llave_Encriptacion = w_Row("Parametro_Valor")

                    Case ps_Habilitar_Lealtad_LD

                        _Param.Habilitar_Lealtad_LD = w_Row("Parametro_Valor")

                    Case ps_Fact_Autonoma_Logo

                        _Param.Fact_Autonoma_Logo = w_Row("Parametro_Valor")

                    Case ps_Fact_Autonoma_Color

                        _Param.Fact_Autonoma_Color = w_Row("Parametro_Valor")


                End Select
            Next
        End If

    End Sub

    ''' <summary>
    ''' Encrypts the ASCII bytes of Datos with AES in ECB mode and returns Base64 text. The 32-byte
    ''' key comes from the MD5 digest of the ASCII bytes of pValorLlave.
    ''' </summary>
    Private Function EncriptarAES(ByVal Datos As String, ByVal pValorLlave As String) As String
        Dim EncryptionKey As Byte() = New Byte(31) {}

        Dim AES As New RijndaelManaged
        Dim Hash_SHA1 As New MD5CryptoServiceProvider

        Dim DataByte As Byte()
        Dim TextoEncriptado As String

        Try

            Dim llave As Byte() = Hash_SHA1.ComputeHash(Encoding.ASCII.GetBytes(pValorLlave))

            ' The 16-byte digest fills key bytes 0 to 15, then is copied again into bytes 15 to
            ' 30, which overwrites byte 15 with digest byte 0; byte 31 stays at its initial zero.
            ' Any change to this layout makes existing stored passwords impossible to decrypt.
            Array.Copy(llave, 0, EncryptionKey, 0, 16)
            Array.Copy(llave, 0, EncryptionKey, 15, 16)

            AES.Key = EncryptionKey
            ' ECB with the class's default PKCS7 padding uses no IV, so the same text and key
            ' always give the same ciphertext.
            AES.Mode = CipherMode.ECB

            Dim transform_Encripta As ICryptoTransform = AES.CreateEncryptor
            ' ASCII encoding replaces characters outside that range with a question mark before
            ' encryption, so such characters do not survive a round trip.
            DataByte = Encoding.ASCII.GetBytes(Datos)
            TextoEncriptado = Convert.ToBase64String(transform_Encripta.TransformFinalBlock(DataByte, 0, DataByte.Length))

            Return TextoEncriptado

        Catch ex As Exception
            ' Rethrows to Save, whose catch logs the error and rolls back the whole rewrite.
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Reverses EncriptarAES using the same key layout, mode and encoding; the two must change
    ''' together, or stored passwords stop decrypting.
    ''' </summary>
    Private Function DesEncriptarStringAES(ByVal Datos As String, ByVal pValorLlave As String) As String
        Dim EncryptionKey As Byte() = New Byte(31) {}

        Dim AES As New RijndaelManaged
        Dim Hash_SHA1 As New MD5CryptoServiceProvider

        Try

            Dim llave As Byte() = Hash_SHA1.ComputeHash(Encoding.ASCII.GetBytes(pValorLlave))
            Array.Copy(llave, 0, EncryptionKey, 0, 16)
            Array.Copy(llave, 0, EncryptionKey, 15, 16)

            AES.Key = EncryptionKey
            AES.Mode = CipherMode.ECB

            Dim transform_DesEncripta As ICryptoTransform = AES.CreateDecryptor
            ' Text that is not valid Base64 throws here and is handled by the catch below.
            Dim DataByteEncriptada As Byte() = Convert.FromBase64String(Datos)
            Return Encoding.ASCII.GetString(transform_DesEncripta.TransformFinalBlock(DataByteEncriptada, 0, DataByteEncriptada.Length))

        Catch ex As Exception

            ' Any failure, such as invalid Base64 or a key that does not match, returns the
            ' exception message in place of the plain text instead of throwing.
            Return ex.Message
        End Try
    End Function

End Class
