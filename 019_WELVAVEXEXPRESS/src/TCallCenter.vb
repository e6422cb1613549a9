' Manages the call center records of the Exp_CallCenter table, keyed by company and call center
' id, by building queries with the data access builders on the inherited transaction connection.
' The Col record is both input and output: Insert, Modify, Remove and ListKey read its keys and
' values, and ListKey fills it back through Record_Load. Lista and Obtener_CallCenter_Por_Empresa
' return lookups by company instead of loading one record. The class also sends a client location
' email from a stored template, records client location requests in Exp_Ubicacion_Util, and looks
' up the seller linked to a user. Most methods report failure by returning False, 0 or Nothing and
' leaving the text in _MsgError.
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.BITACORASQL
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Inventario
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Comunicacion

Imports Welvavex.Parametros
Public Class TCallCenter
    Inherits TManagerTable
    ''' <summary>
    ''' Current record. Write and delete methods take their keys and values from it, and Record_Load
    ''' overwrites it with the row that was read.
    ''' </summary>
    Private _Cols As New TRegCallCenter
    Public Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    Public Property Col As TRegCallCenter
        Get
            Return _Cols
        End Get
        Set(value As TRegCallCenter)
            _Cols = value
        End Set
    End Property
    ''' <summary>
    ''' Emp_id must be set before calling, because the new CC_id is numbered within that company.
    ''' Afterwards _Cols.CC_id holds the assigned key, even if the insert itself fails.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim Sql As New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)
            ' If GetNext_Identity throws because its query failed, the Catch below turns that into
            ' a False result with the message in _MsgError.
            _Cols.CC_id = GetNext_Identity()
            Sql.Table = "Exp_CallCenter"
            Sql.Into("Emp_id", New TValue(_Cols.Emp_id))
            Sql.Into("CC_id", New TValue(_Cols.CC_id))
            Sql.Into("CC_Nombre", New TValue(_Cols.Nombre))
            Sql.Into("Cadena_Id", New TValue(_Cols.Cadena_id))
            Sql.Into("CC_Mail", New TValue(_Cols.CC_Mail))
            Sql.Into("CC_Telefonos", New TValue(_Cols.CC_Telefonos))
            If Sql.Execute() Then
                Return True
            Else
                _MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The update is filtered by Emp_id and CC_id, so those two keys cannot be changed here.
    ''' CC_Fec_Actualizacion is written from _Cols as given, and Insert does not write it.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim Sql As New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)
            Sql.Table = "Exp_CallCenter"
            Sql.SetValue("CC_Nombre", New TValue(_Cols.Nombre))
            Sql.SetValue("Cadena_Id", New TValue(_Cols.Cadena_id))
            Sql.SetValue("CC_Mail", New TValue(_Cols.CC_Mail))
            Sql.SetValue("CC_Telefonos", New TValue(_Cols.CC_Telefonos))
            Sql.SetValue("CC_Fec_Actualizacion", New TValue(_Cols.CC_Fec_Actualizacion))

            Sql.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            Sql.Where(New TField("CC_id"), OperadoresFiltros.Igual, New TValue(_Cols.CC_id))
            If Sql.Execute() Then
                Return True
            Else
                _MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' A call center with any row in Exp_Zona for the same company and id is refused. Otherwise its
    ''' Exp_Parametros rows are deleted first and the Exp_CallCenter row after them.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim Sql As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            Sql.Selected(New TValue(1))
            Sql.From(New TFrom("Exp_Zona", "A", True))
            Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            Sql.Where(New TField("A", "CC_id"), OperadoresFiltros.Igual, New TValue(_Cols.CC_id))
            If Sql.Open Then
                If Sql.RowCount > 0 Then
                    ' Thrown so that the shared Catch stores this text in _MsgError and returns
                    ' False.
                    Throw New Exception("Este call center no se puede eliminar ya que tiene registros asociados.")
                Else
                    Dim SqlDelete As New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)
                    SqlDelete.Table = "Exp_Parametros"
                    SqlDelete.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                    SqlDelete.Where(New TField("CC_id"), OperadoresFiltros.Igual, New TValue(_Cols.CC_id))
                    ' If this first delete fails, the method returns before the call center row is
                    ' touched.
                    If Not SqlDelete.Execute() Then
                        _MsgError = SqlDelete.MSG_Error
                        Return False
                    Else
                        ' Clear runs before the builder is reused, so the second delete does not
                        ' keep the Exp_Parametros table and filters.
                        SqlDelete.Clear()
                        SqlDelete.Table = "Exp_CallCenter"
                        SqlDelete.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                        SqlDelete.Where(New TField("CC_id"), OperadoresFiltros.Igual, New TValue(_Cols.CC_id))
                        If SqlDelete.Execute() Then
                            Return True
                        Else
                            _MsgError = SqlDelete.MSG_Error
                            Return False
                        End If
                    End If
                End If
            End If
            Sql = Nothing
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Loads one call center by the Emp_id and CC_id already in _Cols. On success the row becomes
    ''' the first table of _Data and is copied into _Cols. With no match, _Eof is set, _Cols is
    ''' reset and False is returned with "No hay datos".
    ''' </summary>
    Public Overrides Function ListKey() As Boolean

        Try
            Dim Sql As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            Sql.Selected(New TField("A", "Emp_id"))
            Sql.Selected(New TField("A", "CC_id"))
            Sql.Selected(New TField("A", "CC_Nombre"))
            Sql.Selected(New TField("A", "Cadena_Id"))
            Sql.Selected(New TField("A", "CC_Mail"))
            Sql.Selected(New TField("A", "CC_Telefonos"))

            Sql.From(New TFrom("Exp_CallCenter", "A", True))
            Sql.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            Sql.Where(New TField("A", "CC_id"), OperadoresFiltros.Igual, New TValue(_Cols.CC_id))

            If Sql.Open() Then
                If Sql.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    ' Record_Load reads _Data.Tables(0), so the result has to be added after Clear
                    ' and before Record_Load runs.
                    _Data.Tables.Add(Sql.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                _MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    Public Overrides Function List(pParam As ParamFilter) As Boolean

    End Function
    ''' <summary>
    ''' pTipoFiltro chooses the extra filter within pEmpresa. 0 matches CC_id = pId exactly, 1
    ''' matches CC_Nombre against pNombre with the Parecido operator, and any other value adds no
    ''' filter, so every call center of the company is listed. Rows come back as ID and Nombre,
    ''' sorted by name.
    ''' </summary>
    Public Function Lista(pEmpresa As Integer, pTipoFiltro As Integer, pId As Integer, pNombre As String) As Boolean
        Try
            Dim Sql As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            Sql.Selected(New TField("A", "CC_id", "ID"))
            Sql.Selected(New TField("A", "CC_Nombre", "Nombre"))

            Sql.From(New TFrom("Exp_CallCenter", "A", True))
            Sql.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(pEmpresa))
            If pTipoFiltro = 0 Then
                Sql.Where(New TField("A", "CC_id"), OperadoresFiltros.Igual, New TValue(pId))
            ElseIf pTipoFiltro = 1 Then
                Sql.Where(New TField("A", "CC_Nombre"), OperadoresFiltros.Parecido, New TConjunto(pNombre))
            End If
            Sql.OrdenBy(New TField("A", "CC_Nombre"), TipoOrden.Ascendente)
            If Sql.Open() Then
                ' An empty result still returns True. Callers tell "no rows" from "query failed"
                ' through _Eof, not through the return value.
                _Eof = (Sql.RowCount <= 0)
                Clear()
                _Data.Tables.Add(Sql.Data)
                _MsgError = ""
                ' _Cols is reset rather than loaded, because this method fills _Data with a list
                ' and not with one record.
                _Cols.Initialize()
                Return True
            Else
                _MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns an empty list when the company has no call centers and Nothing when the query or row
    ''' mapping fails, so callers must check for Nothing before using the result.
    ''' </summary>
    Public Function Obtener_CallCenter_Por_Empresa(pEmpresaId As Integer) As List(Of TRegCallCenter)
        Dim lista_call_center As New List(Of TRegCallCenter)

        Try
            Dim sql As New TQuery(_Transaccion.Conexion)
            sql.Selected(New TField("A", "CC_id"))
            sql.Selected(New TField("A", "Cadena_Id"))
            sql.Selected(New TField("A", "CC_Nombre"))
            sql.From(New TFrom("Exp_CallCenter", "A", True))
            sql.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(pEmpresaId))
            If sql.Open() Then
                If sql.RowCount > 0 Then
                    For Each reg As DataRow In sql.Data.Rows
                        ' Unlike Record_Load, these assignments have no DBNull checks. A null
                        ' CC_Nombre or Cadena_Id raises an exception, which the Catch logs before
                        ' returning Nothing.
                        lista_call_center.Add(New TRegCallCenter() With {
                            .CC_id = reg("CC_id"),
                            .Nombre = reg("CC_Nombre"),
                            .Cadena_id = reg("Cadena_Id")
                        })
                    Next
                End If
            Else
                Save_Msg(Me, sql.MSG_Error, "List")
                _MsgError = sql.MSG_Error
                Return Nothing
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try

        Return lista_call_center
    End Function
    ''' <summary>
    ''' The sender address comes from MailUsername in the general parameters loaded on each call.
    ''' pAlias_From is only the display alias, and the subject is fixed. On a failed send, the email
    ''' component's message is copied to _MsgError.
    ''' </summary>
    Private Function EnviarEmail(pAlias_From As String, pEmailCliente As String, pBody As String) As Boolean

        Dim parametros As New TParametrosGeneral(_Transaccion.Conexion)
        parametros.Load()
        Dim Email As New WELVAVEX.Comunicacion.TEmail(parametros.Param)
        With Email.Col
            .From = parametros.Param.MailUsername
            .AliasFrom = pAlias_From
            ._To = pEmailCliente
            .Format = EmailFormat.HTML
            .Body = pBody
            .Subject = "Localización de Cliente"
        End With
        If Not Email.Send Then
            _MsgError = Email.MsgError
            Return False
        Else
            Return True
        End If

    End Function
    ''' <summary>
    ''' Builds the HTML body from the EsquemaEmail rows of type LOCALIZACION_CLIENTE and passes it
    ''' to EnviarEmail. Any failure, including a missing template, ends in False with the text in
    ''' _MsgError.
    ''' </summary>
    Public Function Enviar_Email_Localizacion_Cliente(pEmail_Cliente As String, pAlias_From As String, pEmp_Nombre As String, pCliente As String, pNombre_Direccion As String, pUrl_Localizacion As String) As Boolean

        Try
            Dim _TextoFinal As String = ""
            Dim _HTML As String = ""
            Dim _Etiqueta As String = ""

            'Consulta las filas del email
            Dim sqlEmail As New TQuery(_Transaccion.Conexion)
            sqlEmail.Selected(New TField("A", "Email_Seccion", "Seccion"))
            sqlEmail.Selected(New TField("A", "Email_Posicion", "Posicion"))
            sqlEmail.Selected(New TField("A", "Email_Html", "Html"))
            sqlEmail.Selected(New TField("A", "Email_Etiquetas", "Etiquetas"))
            sqlEmail.From(New TFrom("EsquemaEmail", "A", True))
            sqlEmail.Where(New TField("A", "Email_Tipo"), OperadoresFiltros.Igual, New TValue(TTipo_Email.LOCALIZACION_CLIENTE))
            ' Ordering by section and then by position fixes the order in which the fragments are
            ' joined into the body.
            sqlEmail.OrdenBy("A", "Email_Seccion", TipoOrden.Ascendente)
            sqlEmail.OrdenBy("A", "Email_Posicion", TipoOrden.Ascendente)
            If Not sqlEmail.Open() Then
                Throw New Exception(sqlEmail.MSG_Error)
            Else
                ' An undefined template is treated as an error rather than sending an empty
                ' message.
                If sqlEmail.RowCount = 0 Then
                    Throw New Exception("El esquema de correo no fue encontrado, verifique que el mismo haya sido definido.")
                Else
                    For Each fila As DataRow In sqlEmail.Data.Rows
                        _HTML = fila("Html")
                        Dim _Seccion As Integer = fila("Seccion")
                        Dim _Posicion As Integer = fila("Posicion")

                        ' Placeholders are replaced only in rows of the Encabezado section. Rows
                        ' of other sections are copied unchanged, even if they list tags.
                        If _Seccion = WELVAVEX.Comunicacion.TSeccion_Email.Encabezado Then
                            ' Etiquetas holds the placeholders used by this row, separated by "|".
                            ' For example, "[EMPRESA]|[NOMBRE_CLIENTE]" with Html "Hola
                            ' [NOMBRE_CLIENTE] de [EMPRESA]", pCliente "Ana" and pEmp_Nombre
                            ' "Norte" gives "Hola Ana de Norte".
                            For Each _E As String In fila("Etiquetas").ToString.Split("|")
                                _Etiqueta = _E
                                ' The tag is matched in upper case, but Replace below uses the tag
                                ' exactly as stored. The HTML must therefore contain it with the
                                ' same casing as in Etiquetas.
                                Select Case _Etiqueta.ToUpper
                                    Case "[EMPRESA]"
                                        _HTML = _HTML.Replace(_Etiqueta, pEmp_Nombre)
                                    Case "[NOMBRE_CLIENTE]"
                                        _HTML = _HTML.Replace(_Etiqueta, pCliente)
                                    Case "[ALIAS_DIRECCION]"
                                        _HTML = _HTML.Replace(_Etiqueta, pNombre_Direccion)
                                    Case "[URL_LOCALIZACION_CLIENTE]"
                                        _HTML = _HTML.Replace(_Etiqueta, pUrl_Localizacion)
                                    Case Else
                                        ' Tags other than the four known ones are skipped and
                                        ' remain in the HTML as written.
                                        Continue For
                                End Select
                            Next
                        End If
                        ' Each fragment, changed or not, is appended followed by a carriage
                        ' return.
                        _TextoFinal += _HTML + vbCr
                    Next
                End If
            End If

            If EnviarEmail(pAlias_From, pEmail_Cliente, _TextoFinal) Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Marks as applied every row for the same company, call center, location and detail whose
    ''' Loc_Aplicada is still False. Rows already applied are not touched.
    ''' </summary>
    Private Function Cambiar_Estado_Exp_Ubicacion_Util(pReg As TRegExp_Ubicacion_Util) As Boolean
        Try
            Dim sql As New TUpdate(_Transaccion.Conexion)
            sql.Table = "Exp_Ubicacion_Util"
            sql.SetValue("Loc_Aplicada", New TValue(True))
            sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pReg.Emp_Id))
            sql.Where(New TField("CC_Id"), OperadoresFiltros.Igual, New TValue(pReg.CC_Id))
            sql.Where(New TField("Ubicacion_Id"), OperadoresFiltros.Igual, New TValue(pReg.Ubicacion_Id))
            sql.Where(New TField("Detalle_Id"), OperadoresFiltros.Igual, New TValue(pReg.Detalle_Id))
            sql.Where(New TField("Loc_Aplicada"), OperadoresFiltros.Igual, New TValue(False))

            If Not sql.Execute Then
                Throw New Exception(sql.MSG_Error)
            Else
                Return True
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Records a new location request. Its initial latitude and longitude are copied from the
    ''' matching Exp_Ubicacion_Detalle row, not taken from pReg.
    ''' </summary>
    Private Function Insertar_Exp_Ubicacion_Util(pReg As TRegExp_Ubicacion_Util) As Boolean
        Try
            Dim sqlUDetalle As New TQuery(_Transaccion.Conexion)
            Dim sqlUtil As New TInsert(_Transaccion.Conexion)

            Dim _Lat_Inicial As Double = 0.0
            Dim _Lon_Inicial As Double = 0.0

            With sqlUDetalle
                .Selected(New TField("Latitud"))
                .Selected(New TField("Longitud"))
                .From(New TFrom("Exp_Ubicacion_Detalle", True))
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pReg.Emp_Id))
                .Where(New TField("Ubicacion_Id"), OperadoresFiltros.Igual, New TValue(pReg.Ubicacion_Id))
                .Where(New TField("Detalle_Id"), OperadoresFiltros.Igual, New TValue(pReg.Detalle_Id))

                If Not .Open Then
                    Throw New Exception(.MSG_Error)
                End If
                ' A location that is missing from the catalog stops the insert. Without this
                ' check, the Rows(0) reads below would fail.
                If .RowCount = 0 Then
                    Throw New Exception("La ubicación indicada no fue encontrada en el catálogo.")
                End If
            End With

            _Lat_Inicial = sqlUDetalle.Data.Rows(0)("Latitud")
            _Lon_Inicial = sqlUDetalle.Data.Rows(0)("Longitud")

            'INSERTA UBICACION UTIL
            sqlUtil.Table = "Exp_Ubicacion_Util"
            sqlUtil.Into("Loc_Solicitud_Id", New TValue(pReg.Loc_Solicitud_Id))
            sqlUtil.Into("Emp_Id", New TValue(pReg.Emp_Id))
            sqlUtil.Into("CC_Id", New TValue(pReg.CC_Id))
            sqlUtil.Into("Ubicacion_Id", New TValue(pReg.Ubicacion_Id))
            sqlUtil.Into("Detalle_Id", New TValue(pReg.Detalle_Id))
            sqlUtil.Into("Usuario_Id_Solicita", New TValue(pReg.Usuario_Id_Solicita))
            ' The request time is the local clock of the machine running this code at the moment
            ' of the insert.
            sqlUtil.Into("Loc_Fecha_Solicitud", New TValue(Now))
            sqlUtil.Into("Loc_Latitud_Inicial", New TValue(_Lat_Inicial))
            sqlUtil.Into("Loc_Longitud_Inicial", New TValue(_Lon_Inicial))
            sqlUtil.Into("Loc_Tipo_Contacto", New TValue(pReg.Loc_Tipo_Contacto))
            sqlUtil.Into("Loc_Contacto", New TValue(pReg.Loc_Contacto))

            If sqlUtil.Execute Then
                Return True
            Else
                _MsgError = sqlUtil.MSG_Error
                Return False
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The update runs before the insert, so only requests that existed before this call are marked
    ''' as applied, and the new row is not affected. Each helper leaves its message in _MsgError.
    ''' Here the message is also logged with Save_Msg, and False is returned.
    ''' </summary>
    Public Function Registra_Exp_Ubicacion_Util(pReg As TRegExp_Ubicacion_Util) As Boolean
        Try
            If Not Cambiar_Estado_Exp_Ubicacion_Util(pReg) Then
                Throw New Exception(_MsgError)
            End If
            If Not Insertar_Exp_Ubicacion_Util(pReg) Then
                Throw New Exception(_MsgError)
            End If
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Registra_Exp_Ubicacion_Util")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns the Vendedor_Id linked to the user within the company. It returns 0 both when there
    ''' is no link and when the query fails. Only the failure case sets _MsgError and logs through
    ''' Save_Msg.
    ''' </summary>
    Public Function Consultar_Vendedor_x_Usuario(pEmp_Id As Integer, pUsuario_Id As Integer) As Integer

        Try
            Dim sqlVendUser As New TQuery(_Transaccion.Conexion)

            sqlVendUser.Selected(New TField("Vendedor_Id"))
            sqlVendUser.From(New TFrom("Vendedor_x_Usuario", True))
            sqlVendUser.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            sqlVendUser.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(pUsuario_Id))

            If Not sqlVendUser.Open Then
                Throw New Exception(sqlVendUser.MSG_Error)
            End If
            If sqlVendUser.RowCount = 0 Then
                Return 0
            End If

            ' When several rows match, only the first returned row is used.
            Return sqlVendUser.Data.Rows(0)("Vendedor_Id")
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Consultar_Vendedor_x_Usuario")
            _MsgError = ex.Message
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Copies the first row of the first table of _Data into _Cols. Null name, mail and phone
    ''' values become empty strings, and a null Cadena_Id becomes 0. Emp_id and CC_id are read
    ''' without a null check.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0)
            Dim reg As DataRow = .Rows(0)
            _Cols.Emp_id = reg("Emp_id")
            _Cols.CC_id = reg("CC_id")
            _Cols.Nombre = IIf(Not IsDBNull(reg("CC_Nombre")), reg("CC_Nombre"), "")
            _Cols.Cadena_id = IIf(Not IsDBNull(reg("Cadena_Id")), reg("Cadena_Id"), 0)
            _Cols.CC_Mail = IIf(Not IsDBNull(reg("CC_Mail")), reg("CC_Mail"), "")
            _Cols.CC_Telefonos = IIf(Not IsDBNull(reg("CC_Telefonos")), reg("CC_Telefonos"), "")

        End With
    End Sub
    ''' <summary>
    ''' Numbers call centers per company as the current maximum CC_id for _Cols.Emp_id plus one. For
    ''' example, a company whose largest CC_id is 7 gets 8, while another company's ids have no
    ''' effect. A failed query throws instead of returning a value.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim Sql As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
        Sql.Selected(New TMax(New TField("A", "cc_id"), "Maximo"))
        Sql.From(New TFrom("Exp_CallCenter", "A", True))
        Sql.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
        If Sql.Open Then
            ' With no call centers for the company, MAX returns NULL and numbering starts at 1.
            If IsDBNull(Sql.Data.Rows(0)("Maximo")) Then
                Return 1
            Else
                Return Sql.Data.Rows(0)("Maximo") + 1
            End If
        Else
            Throw New Exception(Sql.MSG_Error)
        End If
    End Function
End Class
