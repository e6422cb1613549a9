' Stores the loyalty program's general settings as name/value rows in the Parametro_Generales
' table and maps them to and from one TRegParamGeneralesPL record. Load reads every row and copies
' each recognised name into the record. Save wipes the table and reinserts one row per record
' field inside a single transaction. Aumento_Documento increments the stored Tiempo_Aire_Documento
' counter in place under its own transaction and returns the new value. All methods share the
' TTransaction built in the constructor, and every failure path leaves its text in _MsgError for
' callers to read through MSG_Error.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES

Namespace WELVAVEX.PlanLealtad
    ''' <summary>
    ''' Usage order: construct with a connection, call Load before reading Param, change Param's
    ''' fields, then call Save. Save without a prior Load writes whatever the freshly created record
    ''' holds.
    ''' </summary>
    Public Class TParametrosGeneralPL
        ''' <summary>
        ''' Every query, insert, delete and update in this class is built on this transaction's
        ''' Conexion. Save and Aumento_Documento bracket their work with its BeginTransaction,
        ''' Commit and RollBack.
        ''' </summary>
        Private _Transaccion As TTransaction
        ''' <summary>
        ''' Record that Load fills and Save reads. The Param setter replaces it wholesale, and Load
        ''' then writes into the new object.
        ''' </summary>
        Private _Param As TRegParamGeneralesPL
        ''' <summary>
        ''' Set on every error path and never cleared on success, so it only describes the latest
        ''' failure when read right after a method reports one.
        ''' </summary>
        Private _MsgError As String

        ''' <summary>
        ''' Used for MailRequiereSSL alone; the other Boolean settings are written with CStr
        ''' instead. For example, MailRequiereSSL True is saved as "SI", while GiftCard_Activo True
        ''' is saved as "True".
        ''' </summary>
        Private Const Valor_Boolean_True As String = "SI"
        Private Const Valor_Boolean_False As String = "NO"

        ''' <summary>
        ''' Each constant's value is the Parametro_Nombre text of one row. Save writes it as the row
        ''' name and Load matches rows against it, so changing a value orphans rows already stored
        ''' under the old text.
        ''' </summary>
        Private Const Pg_Ayuda_Mensaje As String = "Ayuda_Mensaje"
        Private Const Pg_ComoFunciona_Mensaje As String = "ComoFunciona_Mensaje"
        Private Const Pg_Contacteno_Siglas As String = "Contacteno_Siglas"
        Private Const Pg_Contacteno_Soporte_Contacto As String = "Contacteno_Soporte_Contacto"
        Private Const Pg_Contacteno_Sujeto_Mensaje As String = "Contacteno_Sujeto_Mensaje"
        Private Const Pg_Cambio_Clave_Correo_Ref As String = "Cambio_Clave_Correo_Ref"
        Private Const Pg_Soporte_Correo_Ref As String = "Soporte_Correo_Ref"
        Private Const Pg_Ayuda_Imagen As String = "Ayuda_Imagen"
        Private Const Pg_ComoFunciona_Imagen As String = "ComoFunciona_Imagen"
        Private Const Pg_PoliticaPrivacidad_Imagen As String = "PoliticaPrivacidad_Imagen"

        ''' <summary>
        ''' These two numbers go through CStr on save and are read back by implicit conversion. Both
        ''' steps follow the current culture, so saving and loading under different culture settings
        ''' can read decimals differently.
        ''' </summary>
        Private Const Pg_Latitud_Defecto As String = "Latitud_Defecto"
        Private Const Pg_Longitud_Defecto As String = "Longitud_Defecto"
        ''' <summary>
        ''' Mail connection settings. MailRequiereSSL is the only setting here stored as "SI"/"NO"
        ''' rather than CStr text.
        ''' </summary>
        Private Const Pg_MailDomain As String = "MailDomain"
        Private Const Pg_MailPassword As String = "MailPassword"
        Private Const Pg_MailPort As String = "MailPort"
        Private Const Pg_MailRequiereSSL As String = "MailRequiereSSL"
        Private Const Pg_MailServerAddress As String = "MailServerAddress"
        Private Const Pg_MailUsername As String = "MailUsername"
        Private Const Pg_MailTo As String = "MailTo"

        Private Const Pg_ReincioClave_Correo As String = "ReincioClave_Correo"
        Private Const Pg_ReincioClave_Sujeto_Mensaje As String = "ReincioClave_Sujeto_Mensaje"
        Private Const Pg_TerminosYCondiciones_Mensaje As String = "TerminosYCondiciones_Mensaje"

        ''' <summary>
        ''' Five independent titles, each saved and loaded under its own row name.
        ''' </summary>
        Private Const Pg_SocioFrecuente_TituloFiltro1 As String = "SocioFrecuente_TituloFiltro1"
        Private Const Pg_SocioFrecuente_TituloFiltro2 As String = "SocioFrecuente_TituloFiltro2"
        Private Const Pg_SocioFrecuente_TituloFiltro3 As String = "SocioFrecuente_TituloFiltro3"
        Private Const Pg_SocioFrecuente_TituloFiltro4 As String = "SocioFrecuente_TituloFiltro4"
        Private Const Pg_SocioFrecuente_TituloFiltro5 As String = "SocioFrecuente_TituloFiltro5"

        Private Const Pg_ConsultaArticulo_Sucursal As String = "ConsultaArticulo_Sucursal"
        Private Const Pg_ConsultaArticulo_Cliente As String = "ConsultaArticulo_Cliente"
        Private Const Pg_ConsultaArticulo_Bodega As String = "ConsultaArticulo_Bodega"
        Private Const Pg_Formato_Fecha As String = "Formato_Fecha"
        Private Const Pg_Formato_Moneda As String = "Formato_Moneda"
        Private Const Pg_Formato_Cantidad As String = "Formato_Cantidad"
        Private Const Pg_Formato_Hora As String = "Formato_Hora"
        Private Const Pg_Formato_Porcentaje As String = "Formato_Porcentaje"
        Private Const Pg_Fiscal_Nombre_Etiqueta As String = "Fiscal_Nombre_Etiqueta"
        Private Const Pg_Formato_Direccion As String = "Formato_Direccion"
        Private Const Pg_Formato_Telefono As String = "Formato_Telefono"
        Private Const Pg_Formato_Codigo_Postal As String = "Formato_Codigo_Postal"

        Private Const Pg_Historial_Maximo_Registro As String = "Historial_Maximo_Registro"
        Private Const Pg_Historial_Maximo_Dia As String = "Historial_Maximo_Dia"
        Private Const Pg_Casa_Nombre_Etiqueta As String = "Casa_Nombre_Etiqueta"

        ''' <summary>
        ''' Tiempo_Aire_Documento also serves as a running counter that Aumento_Documento increments
        ''' directly in the table.
        ''' </summary>
        Private Const Pg_Tiempo_Aire_Sucursal As String = "Tiempo_Aire_Sucursal"
        Private Const Pg_Tiempo_Aire_Caja As String = "Tiempo_Aire_Caja"
        Private Const Pg_Tiempo_Aire_Documento As String = "Tiempo_Aire_Documento"
        Private Const Pg_Tiempo_Aire_Autorizador As String = "Tiempo_Aire_Autorizador"
        Private Const Pg_Ganar_Punto_Tiempo_Escaneo As String = "Ganar_Punto_Tiempo_Escaneo"
        Private Const Pg_Ganar_Punto_Maximo_Dia As String = "Ganar_Punto_Maximo_Dia"
        Private Const Pg_Ganar_Punto_Intervalo_Hora As String = "Ganar_Punto_Intervalo_Hora"

        ''' <summary>
        ''' Feature switches written with CStr, which gives "True" or "False", and reset to False
        ''' when the table is empty.
        ''' </summary>
        Private Const Pg_GiftCard_Activo As String = "GiftCard_Activo"
        Private Const Pg_Cupon_Activo As String = "Cupon_Activo"
        Private Const Pg_Ofertas_Activo As String = "Ofertas_Activo"
        Private Const Pg_Cupon_Socio_Activo As String = "Cupon_Socio_Activo"
        Private Const Pg_Tiempo_Aire_Activo As String = "Tiempo_Aire_Activo"
        Private Const Pg_Venta_Servicios_Activo As String = "Venta_Servicios_Activo"
        ''' <summary>
        ''' The row is stored under this value's spelling, "Servicio_Domicilio_Activo", not under
        ''' the constant's name.
        ''' </summary>
        Private Const Pg_Servicio_Domiclio_Activo As String = "Servicio_Domicilio_Activo"

        ''' <summary>
        ''' Monedero_Nombre is text; Monedero_Maximo_Tarjeta is numeric and written through CStr.
        ''' </summary>
        Private Const Pg_Monedero_Nombre As String = "Monedero_Nombre"
        Private Const Pg_Monedero_Maximo_Tarjeta As String = "Monedero_Maximo_Tarjeta"

        ''' <summary>
        ''' The first five of these are Boolean settings stored as "True"/"False".
        ''' Transacciones_X_Cliente and Sucursal_Express are numeric and reset to 0 on an empty
        ''' table.
        ''' </summary>
        Private Const Pg_Articulo_Muestra_Codigo As String = "Articulo_Muestra_Codigo"
        Private Const Pg_Articulo_Muestra_Existencia As String = "Articulo_Muestra_Existencia"
        Private Const Pg_Articulo_Muestra_Precio As String = "Articulo_Muestra_Precio"
        Private Const Pg_Acumula_Precio_Articulo_Impuesto As String = "Acumula_Precio_Articulo_Impuesto"
        Private Const Pg_Descuenta_Precio_Articulo_Impuesto As String = "Descuenta_Precio_Articulo_Impuesto"
        Private Const Pg_Transacciones_X_Cliente As String = "Transacciones_X_Cliente"
        Private Const Pg_Sucursal_Express As String = "Sucursal_Express"
        Private Const Pg_Genera_Qr As String = "Genera_Qr"


        ''' <summary>
        ''' Creates a fresh transaction over pConexion and an empty record. Nothing is read from the
        ''' table until Load is called.
        ''' </summary>
        Public Sub New(pConexion As Acceso_Generico)
            _Transaccion = New TTransaction(pConexion)
            _Param = New TRegParamGeneralesPL
        End Sub

        ''' <summary>
        ''' Returns the record itself rather than a copy held elsewhere, so edits to its fields are
        ''' exactly what Save writes.
        ''' </summary>
        Public Property Param() As TRegParamGeneralesPL
            Get
                Return _Param
            End Get
            Set(ByVal Value As TRegParamGeneralesPL)
                _Param = Value
            End Set
        End Property

        Public ReadOnly Property MSG_Error() As String
            Get
                Return _MsgError
            End Get
        End Property

        ''' <summary>
        ''' Reads all Parametro_Generales rows with no filter and passes the table to the private
        ''' Load overload. If the query fails to open, or anything throws, it returns False with
        ''' MSG_Error set. A throw during the copy can leave the record partly updated.
        ''' </summary>
        Public Function Load() As Boolean
            Try
                Dim Lista As TQuery
                Lista = New TQuery(_Transaccion.Conexion)

                ' Only the name and value columns are selected; the private Load reads nothing
                ' else.
                Lista.Selected(New TField("A", "Parametro_Nombre"))
                Lista.Selected(New TField("A", "Parametro_Valor"))

                Lista.From(New TFrom("Parametro_Generales", "A", True))

                ' Open reports success as a Boolean; failure text comes from the query's
                ' MSG_Error, not from an exception.
                If Lista.Open Then
                    ' This call resolves by argument type to the private Load(DataTable). The
                    ' following assignment sets this function's return value; it does not call
                    ' anything.
                    Load(Lista.Data)
                    Load = True
                Else
                    Save_Msg(Me, Lista.MSG_Error, "Load")
                    _MsgError = Lista.MSG_Error
                    Load = False
                End If
            Catch ex As Exception
                ' Conversion errors raised inside the private Load also end up here, for example a
                ' value that does not fit its field's type.
                Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Load = False
            End Try
        End Function

        ''' <summary>
        ''' Replaces the whole settings table: it deletes the rows, then inserts one row per record
        ''' field, all on the shared connection inside one transaction. Any failed statement throws,
        ''' which skips Commit; the Catch then rolls back and returns False with MSG_Error set. The
        ''' delete has no Where, so rows whose names are not listed below are removed and not
        ''' written back.
        ''' </summary>
        Public Function Save() As Boolean
            Try
                ' Begun before the delete so that the delete and all inserts commit or roll back
                ' as one unit.
                _Transaccion.BeginTransaction()

                ' One TInsert is reused for every row; the private Save clears it before each use.
                Dim Insert As New TInsert(_Transaccion.Conexion)
                Dim dele As New TDelete(_Transaccion.Conexion)
                dele.Table = "Parametro_Generales"
                ' A failed delete is turned into an exception so it reaches the same rollback path
                ' as a failed insert.
                If Not dele.Execute Then
                    Throw New Exception(dele.MSG_Error)
                End If


                ' The order of these calls only sets insert order. Each row is identified by its
                ' name, and Load does not depend on row order.
                Save(Insert, Pg_Ayuda_Mensaje, Param.Ayuda_Mensaje)
                Save(Insert, Pg_ComoFunciona_Mensaje, Param.ComoFunciona_Mensaje)
                Save(Insert, Pg_Contacteno_Siglas, Param.Contacteno_Siglas)
                Save(Insert, Pg_Contacteno_Soporte_Contacto, Param.Contacteno_Soporte_Contacto)
                Save(Insert, Pg_Contacteno_Sujeto_Mensaje, Param.Contacteno_Sujeto_Mensaje)
                Save(Insert, Pg_Cambio_Clave_Correo_Ref, Param.Cambio_Clave_Correo_Ref)
                Save(Insert, Pg_Soporte_Correo_Ref, Param.Soporte_Correo_Ref)
                Save(Insert, Pg_Ayuda_Imagen, Param.Ayuda_Imagen)
                Save(Insert, Pg_ComoFunciona_Imagen, Param.ComoFunciona_Imagen)
                Save(Insert, Pg_PoliticaPrivacidad_Imagen, Param.PoliticaPrivacidad_Imagen)

                Save(Insert, Pg_Latitud_Defecto, CStr(Param.Latitud_Defecto))
                Save(Insert, Pg_Longitud_Defecto, CStr(Param.Longitud_Defecto))
                'parametros para envio de correo
                Save(Insert, Pg_MailDomain, _Param.MailDomain)
                Save(Insert, Pg_MailPassword, _Param.MailPassword)
                Save(Insert, Pg_MailPort, CStr(_Param.MailPort))
                ' IIf returns Object, hence the CStr. True is stored as "SI" and False as "NO",
                ' matching the comparison in the private Load.
                Save(Insert, Pg_MailRequiereSSL, CStr(IIf(_Param.MailRequiereSSL, Valor_Boolean_True, Valor_Boolean_False)))
                Save(Insert, Pg_MailServerAddress, _Param.MailServerAddress)
                Save(Insert, Pg_MailUsername, _Param.MailUsername)
                Save(Insert, Pg_MailTo, _Param.MailTo)

                Save(Insert, Pg_ReincioClave_Correo, Param.ReincioClave_Correo)
                Save(Insert, Pg_ReincioClave_Sujeto_Mensaje, Param.ReincioClave_Sujeto_Mensaje)

                Save(Insert, Pg_TerminosYCondiciones_Mensaje, Param.TerminosYCondiciones_Mensaje)

                Save(Insert, Pg_SocioFrecuente_TituloFiltro1, Param.SocioFrecuente_TituloFiltro1)
                Save(Insert, Pg_SocioFrecuente_TituloFiltro2, Param.SocioFrecuente_TituloFiltro2)
                Save(Insert, Pg_SocioFrecuente_TituloFiltro3, Param.SocioFrecuente_TituloFiltro3)
                Save(Insert, Pg_SocioFrecuente_TituloFiltro4, Param.SocioFrecuente_TituloFiltro4)
                Save(Insert, Pg_SocioFrecuente_TituloFiltro5, Param.SocioFrecuente_TituloFiltro5)

                ' Numeric settings written as text through CStr; Load converts them back
                ' implicitly.
                Save(Insert, Pg_ConsultaArticulo_Sucursal, CStr(Param.ConsultaArticulo_Sucursal))
                Save(Insert, Pg_ConsultaArticulo_Cliente, CStr(Param.ConsultaArticulo_Cliente))
                Save(Insert, Pg_ConsultaArticulo_Bodega, CStr(Param.ConsultaArticulo_Bodega))

                Save(Insert, Pg_Formato_Moneda, Param.Formato_Moneda)
                Save(Insert, Pg_Formato_Cantidad, Param.Formato_Cantidad)
                Save(Insert, Pg_Formato_Fecha, Param.Formato_Fecha)
                Save(Insert, Pg_Formato_Hora, Param.Formato_Hora)
                Save(Insert, Pg_Formato_Porcentaje, Param.Formato_Porcentaje)
                Save(Insert, Pg_Fiscal_Nombre_Etiqueta, Param.Fiscal_Nombre_Etiqueta)
                Save(Insert, Pg_Formato_Direccion, Param.Formato_Direccion)
                Save(Insert, Pg_Formato_Telefono, Param.Formato_Telefono)
                Save(Insert, Pg_Formato_Codigo_Postal, Param.Formato_Codigo_Postal)

                Save(Insert, Pg_Historial_Maximo_Registro, CStr(Param.Historial_Maximo_Registro))
                Save(Insert, Pg_Historial_Maximo_Dia, CStr(Param.Historial_Maximo_Dia))
                Save(Insert, Pg_Casa_Nombre_Etiqueta, Param.Casa_Nombre_Etiqueta)

                Save(Insert, Pg_Tiempo_Aire_Sucursal, CStr(Param.Tiempo_Aire_Sucursal))
                Save(Insert, Pg_Tiempo_Aire_Caja, CStr(Param.Tiempo_Aire_Caja))
                Save(Insert, Pg_Tiempo_Aire_Documento, CStr(Param.Tiempo_Aire_Documento))
                Save(Insert, Pg_Tiempo_Aire_Autorizador, CStr(Param.Tiempo_Aire_Autorizador))
                Save(Insert, Pg_Ganar_Punto_Tiempo_Escaneo, CStr(Param.Ganar_Punto_Tiempo_Escaneo))
                Save(Insert, Pg_Ganar_Punto_Maximo_Dia, CStr(Param.Ganar_Punto_Maximo_Dia))
                Save(Insert, Pg_Ganar_Punto_Intervalo_Hora, CStr(Param.Ganar_Punto_Intervalo_Hora))

                ' CStr on a Boolean yields "True" or "False", and Load turns that text back into a
                ' Boolean implicitly. For example, Cupon_Activo False is stored as "False" and
                ' reloads as False.
                Save(Insert, Pg_GiftCard_Activo, CStr(Param.GiftCard_Activo))
                Save(Insert, Pg_Cupon_Activo, CStr(Param.Cupon_Activo))
                Save(Insert, Pg_Ofertas_Activo, CStr(Param.Ofertas_Activo))
                ' The row name is Cupon_Socio_Activo, but the record property is
                ' Cupones_Socio_Activo; the private Load uses the same pairing.
                Save(Insert, Pg_Cupon_Socio_Activo, CStr(Param.Cupones_Socio_Activo))
                Save(Insert, Pg_Tiempo_Aire_Activo, CStr(Param.Tiempo_Aire_Activo))
                Save(Insert, Pg_Venta_Servicios_Activo, CStr(Param.Venta_Servicios_Activo))
                Save(Insert, Pg_Servicio_Domiclio_Activo, CStr(Param.Servicio_Domicilio_Activo))

                Save(Insert, Pg_Monedero_Nombre, Param.Monedero_Nombre)
                Save(Insert, Pg_Monedero_Maximo_Tarjeta, CStr(Param.Monedero_Maximo_Tarjeta))
                Save(Insert, Pg_Articulo_Muestra_Codigo, CStr(Param.Articulo_Muestra_Codigo))
                Save(Insert, Pg_Articulo_Muestra_Existencia, CStr(Param.Articulo_Muestra_Existencia))
                Save(Insert, Pg_Articulo_Muestra_Precio, CStr(Param.Articulo_Muestra_Precio))
                Save(Insert, Pg_Acumula_Precio_Articulo_Impuesto, CStr(Param.Acumula_Precio_Articulo_Impuesto))
                Save(Insert, Pg_Descuenta_Precio_Articulo_Impuesto, CStr(Param.Descuenta_Precio_Articulo_Impuesto))
                Save(Insert, Pg_Transacciones_X_Cliente, CStr(Param.Transacciones_X_Cliente))
                Save(Insert, Pg_Genera_Qr, CStr(Param.Genera_Qr))
                Save(Insert, Pg_Sucursal_Express, CStr(Param.Sucursal_Express))


                ' Reached only after the delete and every insert have succeeded.
                _Transaccion.Commit()

                Save = True
            Catch ex As Exception
                Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                ' The rollback covers the delete as well as any inserts already executed in this
                ' transaction.
                _Transaccion.RollBack()
                Save = False
            End Try
        End Function

        ''' <summary>
        ''' Reads the Tiempo_Aire_Documento value, writes that value plus one, reads it back and
        ''' commits, then returns the re-read value as text. For example, a stored "41" becomes "42"
        ''' and "42" is returned. If the query or the update fails, it rolls back and returns a
        ''' Spanish error message instead of a number, so callers must tell the two kinds of result
        ''' apart.
        ''' </summary>
        Public Function Aumento_Documento(ByVal pConexion As String) As String

            Dim anterior As String
            Dim Lis As TQuery
            Dim ListaConsulta As TQuery
            Dim rw As DataRow
            Dim r As DataRow
            Dim upd As TUpdate
            Dim ultimo As Integer
            Dim actual As Integer
            ' Started outside the Try, so every exit below, including each early Return, must end
            ' with either Commit or RollBack.
            _Transaccion.BeginTransaction()

            Try
                Lis = New TQuery(_Transaccion.Conexion)
                Lis.Selected(New TField("A", "Parametro_Valor"))
                Lis.From(New TFrom("Parametro_Generales", "A", True))
                ' Restricts the query to the counter's row by name.
                Lis.Where(New TField("A", "Parametro_Nombre"), OperadoresFiltros.Igual, New TValue(Pg_Tiempo_Aire_Documento))
                If Lis.Open Then
                    ' If several rows match, the last one read wins. If none match, anterior stays
                    ' Nothing, and Integer.Parse below throws into the Catch, which rolls back.
                    For Each rw In Lis.Data.Rows
                        anterior = rw("Parametro_Valor")
                    Next
                Else
                    Save_Msg(Me, Lis.MSG_Error, "Lista")
                    _MsgError = Lis.MSG_Error
                    _Transaccion.RollBack()
                    Return "Error al consultar la tabla Parametro_Generales"
                End If

                ' The stored text must parse as an Integer; "41" gives 42, and non-numeric text
                ' throws into the Catch.
                ultimo = Integer.Parse(anterior) + 1
                upd = New TUpdate(_Transaccion.Conexion)
                upd.Table = "Parametro_Generales"
                upd.SetValue("Parametro_Valor", New TValue(ultimo.ToString))
                ' The update's Where names the column without the "A" alias that the queries use.
                upd.Where(New TField("Parametro_Nombre"), OperadoresFiltros.Igual, New TValue(Pg_Tiempo_Aire_Documento))
                If upd.Execute Then
                    ' Reads the value again inside the same transaction, so the result is what the
                    ' row holds after the update.
                    ListaConsulta = New TQuery(_Transaccion.Conexion)
                    ListaConsulta.Selected(New TField("A", "Parametro_Valor"))
                    ListaConsulta.From(New TFrom("Parametro_Generales", "A", True))
                    ListaConsulta.Where(New TField("A", "Parametro_Nombre"), OperadoresFiltros.Igual, New TValue(Pg_Tiempo_Aire_Documento))

                    If ListaConsulta.Open Then
                        For Each r In ListaConsulta.Data.Rows
                            ' Implicit conversion from the stored value to Integer.
                            actual = r("Parametro_Valor")
                        Next
                    Else
                        Save_Msg(Me, ListaConsulta.MSG_Error, "Lista")
                        _MsgError = ListaConsulta.MSG_Error
                        _Transaccion.RollBack()
                        Return "Error al consultar la tabla Parametro_Generales"
                    End If
                    ' Committed only when both the update and the re-read have succeeded.
                    _Transaccion.Commit()
                Else
                    Save_Msg(Me, upd.MSG_Error, "Modify")
                    _MsgError = upd.MSG_Error
                    _Transaccion.RollBack()
                    Return "Error al editar Tiempo_Aire_Documento"
                End If

                ' actual is still 0 if the re-read returned no rows.
                Return CStr(actual)
            Catch ex As Exception
                Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                _Transaccion.RollBack()
                Return False
            End Try

        End Function

        ''' <summary>
        ''' Sets Menu_Nombre_Corto to pFiltroMenu on the Seg_Menu rows whose Menu_Nombre equals
        ''' pFiltro, then returns False with MSG_Error set on failure. It neither begins nor commits
        ''' a transaction, so the update runs in whatever state the shared transaction is in.
        ''' </summary>
        Public Function SetFiltroMenu(ByVal pFiltro As String, ByVal pFiltroMenu As String) As Boolean
            Try
                Dim pUpdate As New TUpdate(_Transaccion.Conexion)
                pUpdate.Table = "Seg_Menu"
                pUpdate.SetValue("Menu_Nombre_Corto", New TValue(pFiltroMenu))
                ' The match is on the full menu name passed in pFiltro.
                pUpdate.Where(New TField("Menu_Nombre"), OperadoresFiltros.Igual, New TValue(pFiltro))
                If pUpdate.Execute Then
                    Return True
                Else
                    Save_Msg(Me, pUpdate.MSG_Error, "SetFiltroMenu")
                    _MsgError = pUpdate.MSG_Error
                    Return False
                End If
            Catch ex As Exception
                Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False
            End Try
        End Function

#Region "Funciones de Apoyo"
        ''' <summary>
        ''' Inserts one name/value row into Parametro_Generales. On failure it throws with the
        ''' setting name prefixed to the insert's error, for example "MailPort " followed by the
        ''' message, so Save's Catch reports which row failed.
        ''' </summary>
        Private Sub Save(ByVal pInsert As TInsert, ByVal pCampo As String, ByVal pValor As String)

            ' Clears the columns from the previous call so each insert carries only this
            ' name/value pair.
            pInsert.Clear()
            pInsert.Table = "Parametro_Generales"
            pInsert.Into("Parametro_Nombre", New TValue(pCampo))
            pInsert.Into("Parametro_Valor", New TValue(pValor))
            If Not pInsert.Execute Then
                Throw New Exception(pCampo & " " & pInsert.MSG_Error)
            End If

        End Sub

        ''' <summary>
        ''' Copies each row into the record field that matches its name. Names with no Case are
        ''' ignored, and fields with no row keep whatever value they already had. Only when the
        ''' table has no rows at all are the fields reset to an empty string, 0 or False.
        ''' </summary>
        Private Sub Load(ByVal pData As DataTable)

            If pData.Rows.Count > 0 Then
                For Each r As DataRow In pData.Rows
                    ' The row name is compared as text against the constants, and the first
                    ' matching Case runs.
                    Select Case r("Parametro_Nombre")
                        Case Pg_MailServerAddress
                            _Param.MailServerAddress = r("Parametro_Valor")
                        Case Pg_MailUsername
                            _Param.MailUsername = r("Parametro_Valor")
                        Case Pg_MailTo
                            _Param.MailTo = r("Parametro_Valor")
                        Case Pg_MailPassword
                            _Param.MailPassword = r("Parametro_Valor")
                        Case Pg_MailDomain
                            _Param.MailDomain = r("Parametro_Valor")
                        Case Pg_MailRequiereSSL
                            ' Only the exact text "SI" gives True; "NO", "True" or any other text
                            ' gives False.
                            _Param.MailRequiereSSL = IIf(r("Parametro_Valor") = Valor_Boolean_True, True, False)
                        Case Pg_MailPort
                            ' Numeric and Boolean fields take the row's Object value by implicit
                            ' conversion. The stored text must convert to the field's type, or the
                            ' exception surfaces as a False return from the public Load.
                            _Param.MailPort = r("Parametro_Valor")
                        Case Pg_Latitud_Defecto
                            _Param.Latitud_Defecto = r("Parametro_Valor")
                        Case Pg_Longitud_Defecto
                            _Param.Longitud_Defecto = r("Parametro_Valor")
                        Case Pg_Contacteno_Soporte_Contacto
                            _Param.Contacteno_Soporte_Contacto = r("Parametro_Valor")
                        Case Pg_Contacteno_Siglas
                            _Param.Contacteno_Siglas = r("Parametro_Valor")
                        Case Pg_Contacteno_Sujeto_Mensaje
                            _Param.Contacteno_Sujeto_Mensaje = r("Parametro_Valor")
                        Case Pg_ReincioClave_Correo
                            _Param.ReincioClave_Correo = r("Parametro_Valor")
                        Case Pg_ReincioClave_Sujeto_Mensaje
                            _Param.ReincioClave_Sujeto_Mensaje = r("Parametro_Valor")
                        Case Pg_ComoFunciona_Mensaje
                            _Param.ComoFunciona_Mensaje = r("Parametro_Valor")
                        Case Pg_TerminosYCondiciones_Mensaje
                            _Param.TerminosYCondiciones_Mensaje = r("Parametro_Valor")
                        Case Pg_Ayuda_Mensaje
                            _Param.Ayuda_Mensaje = r("Parametro_Valor")
                        Case Pg_Soporte_Correo_Ref
                            _Param.Soporte_Correo_Ref = r("Parametro_Valor")
                        Case Pg_Cambio_Clave_Correo_Ref
                            _Param.Cambio_Clave_Correo_Ref = r("Parametro_Valor")
                        Case Pg_PoliticaPrivacidad_Imagen
                            _Param.PoliticaPrivacidad_Imagen = r("Parametro_Valor")
                        Case Pg_Ayuda_Imagen
                            _Param.Ayuda_Imagen = r("Parametro_Valor")
                        Case Pg_ComoFunciona_Imagen
                            _Param.ComoFunciona_Imagen = r("Parametro_Valor")
                        Case Pg_Formato_Fecha
                            _Param.Formato_Fecha = r("Parametro_Valor")
                        Case Pg_Formato_Moneda
                            _Param.Formato_Moneda = r("Parametro_Valor")
                        Case Pg_Formato_Cantidad
                            _Param.Formato_Cantidad = r("Parametro_Valor")
                        Case Pg_Formato_Hora
                            _Param.Formato_Hora = r("Parametro_Valor")
                        Case Pg_Formato_Porcentaje
                            _Param.Formato_Porcentaje = r("Parametro_Valor")
                        Case Pg_Formato_Codigo_Postal
                            _Param.Formato_Codigo_Postal = r("Parametro_Valor")
                        Case Pg_Formato_Direccion
                            _Param.Formato_Direccion = r("Parametro_Valor")
                        Case Pg_Formato_Telefono
                            _Param.Formato_Telefono = r("Parametro_Valor")
                        Case Pg_Casa_Nombre_Etiqueta
                            _Param.Casa_Nombre_Etiqueta = r("Parametro_Valor")
                        Case Pg_SocioFrecuente_TituloFiltro1
                            _Param.SocioFrecuente_TituloFiltro1 = r("Parametro_Valor")
                        Case Pg_SocioFrecuente_TituloFiltro2
                            _Param.SocioFrecuente_TituloFiltro2 = r("Parametro_Valor")
                        Case Pg_SocioFrecuente_TituloFiltro3
                            _Param.SocioFrecuente_TituloFiltro3 = r("Parametro_Valor")
                        Case Pg_SocioFrecuente_TituloFiltro4
                            _Param.SocioFrecuente_TituloFiltro4 = r("Parametro_Valor")
                        Case Pg_SocioFrecuente_TituloFiltro5
                            _Param.SocioFrecuente_TituloFiltro5 = r("Parametro_Valor")
                        Case Pg_ConsultaArticulo_Sucursal
                            _Param.ConsultaArticulo_Sucursal = r("Parametro_Valor")
                        Case Pg_ConsultaArticulo_Cliente
                            _Param.ConsultaArticulo_Cliente = r("Parametro_Valor")
                        Case Pg_ConsultaArticulo_Bodega
                            _Param.ConsultaArticulo_Bodega = r("Parametro_Valor")
                        Case Pg_Fiscal_Nombre_Etiqueta
                            _Param.Fiscal_Nombre_Etiqueta = r("Parametro_Valor")
                        Case Pg_Monedero_Nombre
                            _Param.Monedero_Nombre = r("Parametro_Valor")

                        Case Pg_Ganar_Punto_Tiempo_Escaneo
                            _Param.Ganar_Punto_Tiempo_Escaneo = r("Parametro_Valor")
                        Case Pg_Ganar_Punto_Maximo_Dia
                            _Param.Ganar_Punto_Maximo_Dia = r("Parametro_Valor")
                        Case Pg_Ganar_Punto_Intervalo_Hora
                            _Param.Ganar_Punto_Intervalo_Hora = r("Parametro_Valor")

                        Case Pg_Tiempo_Aire_Sucursal
                            _Param.Tiempo_Aire_Sucursal = r("Parametro_Valor")
                        Case Pg_Tiempo_Aire_Caja
                            _Param.Tiempo_Aire_Caja = r("Parametro_Valor")
                        Case Pg_Tiempo_Aire_Documento
                            ' This is the counter Aumento_Documento increments, so it is only as
                            ' current as the last Load.
                            _Param.Tiempo_Aire_Documento = r("Parametro_Valor")
                        Case Pg_Tiempo_Aire_Autorizador
                            _Param.Tiempo_Aire_Autorizador = r("Parametro_Valor")
                        Case Pg_Monedero_Nombre
                            _Param.Monedero_Nombre = r("Parametro_Valor")

                        Case Pg_Monedero_Maximo_Tarjeta
                            _Param.Monedero_Maximo_Tarjeta = r("Parametro_Valor")


                        Case Pg_GiftCard_Activo
                            _Param.GiftCard_Activo = r("Parametro_Valor")
                        Case Pg_Cupon_Activo
                            _Param.Cupon_Activo = r("Parametro_Valor")
                        Case Pg_Ofertas_Activo
                            _Param.Ofertas_Activo = r("Parametro_Valor")
                        Case Pg_Cupon_Socio_Activo
                            ' Row Cupon_Socio_Activo fills the record property
                            ' Cupones_Socio_Activo, mirroring Save.
                            _Param.Cupones_Socio_Activo = r("Parametro_Valor")
                        Case Pg_Tiempo_Aire_Activo
                            _Param.Tiempo_Aire_Activo = r("Parametro_Valor")
                        Case Pg_Venta_Servicios_Activo
                            _Param.Venta_Servicios_Activo = r("Parametro_Valor")
                        Case Pg_Servicio_Domiclio_Activo
                            _Param.Servicio_Domicilio_Activo = r("Parametro_Valor")

                        Case Pg_Historial_Maximo_Registro
                            _Param.Historial_Maximo_Registro = r("Parametro_Valor")
                        Case Pg_Historial_Maximo_Dia
                            _Param.Historial_Maximo_Dia = r("Parametro_Valor")

                        Case Pg_Articulo_Muestra_Codigo
                            _Param.Articulo_Muestra_Codigo = r("Parametro_Valor")
                        Case Pg_Articulo_Muestra_Existencia
                            _Param.Articulo_Muestra_Existencia = r("Parametro_Valor")
                        Case Pg_Articulo_Muestra_Precio
                            _Param.Articulo_Muestra_Precio = r("Parametro_Valor")

                        Case Pg_Acumula_Precio_Articulo_Impuesto
                            _Param.Acumula_Precio_Articulo_Impuesto = r("Parametro_Valor")
                        Case Pg_Descuenta_Precio_Articulo_Impuesto
                            _Param.Descuenta_Precio_Articulo_Impuesto = r("Parametro_Valor")

                        Case Pg_Transacciones_X_Cliente
                            _Param.Transacciones_X_Cliente = r("Parametro_Valor")
                        Case Pg_Genera_Qr
                            _Param.Genera_Qr = r("Parametro_Valor")
                        Case Pg_Sucursal_Express
                            _Param.Sucursal_Express = r("Parametro_Valor")
                    End Select
                Next
            Else
                ' This branch runs only for a completely empty table; a table with some rows
                ' leaves the absent fields untouched.
                With _Param
                    .MailDomain = ""
                    .MailPassword = ""
                    .MailServerAddress = ""
                    .MailUsername = ""
                    .MailTo = ""
                    ' A later Save stores this default as "NO".
                    .MailRequiereSSL = False
                    .MailPort = 0
                    .Latitud_Defecto = 0
                    .Longitud_Defecto = 0
                    .Contacteno_Soporte_Contacto = ""
                    .Contacteno_Siglas = ""
                    .Contacteno_Sujeto_Mensaje = ""
                    .ReincioClave_Correo = ""
                    .ReincioClave_Sujeto_Mensaje = ""
                    .ComoFunciona_Mensaje = ""
                    .TerminosYCondiciones_Mensaje = ""
                    .Ayuda_Mensaje = ""
                    .Soporte_Correo_Ref = ""
                    .Cambio_Clave_Correo_Ref = ""
                    .PoliticaPrivacidad_Imagen = ""
                    .Ayuda_Imagen = ""
                    .ComoFunciona_Imagen = ""
                    .Formato_Fecha = ""
                    .Formato_Moneda = ""
                    .Formato_Cantidad = ""
                    .Formato_Hora = ""
                    .Formato_Porcentaje = ""
                    .Formato_Codigo_Postal = ""
                    .Formato_Direccion = ""
                    .Formato_Telefono = ""
                    .Casa_Nombre_Etiqueta = ""
                    .SocioFrecuente_TituloFiltro1 = ""
                    .SocioFrecuente_TituloFiltro2 = ""
                    .SocioFrecuente_TituloFiltro3 = ""
                    .SocioFrecuente_TituloFiltro4 = ""
                    .SocioFrecuente_TituloFiltro5 = ""
                    .ConsultaArticulo_Sucursal = 0
                    .ConsultaArticulo_Cliente = 0
                    .ConsultaArticulo_Bodega = 0
                    .Fiscal_Nombre_Etiqueta = ""
                    .Monedero_Nombre = ""
                    .Ganar_Punto_Intervalo_Hora = 0
                    .Ganar_Punto_Maximo_Dia = 0
                    .Ganar_Punto_Tiempo_Escaneo = 0
                    .Tiempo_Aire_Autorizador = 0
                    .Tiempo_Aire_Caja = 0
                    .Tiempo_Aire_Documento = 0
                    .Tiempo_Aire_Sucursal = 0
                    .GiftCard_Activo = False
                    .Cupon_Activo = False
                    .Ofertas_Activo = False
                    .Cupones_Socio_Activo = False
                    .Tiempo_Aire_Activo = False
                    .Venta_Servicios_Activo = False
                    .Servicio_Domicilio_Activo = False
                    .Monedero_Nombre = ""
                    .Monedero_Maximo_Tarjeta = 0
                    .Historial_Maximo_Dia = 0
                    .Historial_Maximo_Registro = 0
                    ' These Boolean defaults are written by Save as "False" through CStr.
                    .Articulo_Muestra_Codigo = False
                    .Articulo_Muestra_Existencia = False
                    .Articulo_Muestra_Precio = False
                    .Acumula_Precio_Articulo_Impuesto = False
                    .Descuenta_Precio_Articulo_Impuesto = False
                    .Transacciones_X_Cliente = 0
                    .Genera_Qr = False
                    .Sucursal_Express = 0
                End With
            End If
        End Sub
#End Region
    End Class
End Namespace
