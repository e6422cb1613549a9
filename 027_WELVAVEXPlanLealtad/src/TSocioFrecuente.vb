' Manages loyalty members in Socio_Frecuente and their card links in Socio_Frecuente_X_Tarjeta,
' keeping the current member in _Cols. Every lookup by e-mail, card, social id, activation code or
' id goes through Buscar, which replaces _Cols with the stored row. After a successful lookup,
' methods therefore read database values, not what the caller put in Col. Inserts go through
' Nuevo, and updates go through Actualizar, which targets _Cols.Id and always stamps
' Socio_Fec_Actualizacion. Methods that return a member report failure through Rechazo: a new
' record with only Mensaje set. Most of them clear Password before returning, but ReiniciarClave
' returns the temporary plaintext.
Imports System.Data
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES


Namespace WELVAVEX.PlanLealtad
    ''' <summary>
    ''' The loyalty members of table Socio_Frecuente (key Socio_Id) and their cards in
    ''' Socio_Frecuente_X_Tarjeta. Col holds the member. Socio_Estado is "A" active or "P" waiting
    ''' for the activation code (e-commerce registration). Passwords are kept as their SHA-256 hash.
    ''' </summary>
    Public Class TSocioFrecuente
        Inherits TManagerTable

        ''' <summary>
        ''' Callers set inputs here (Id, Correo, activation code); Buscar, Record_Load and Nuevo
        ''' replace it with a new record.
        ''' </summary>
        Private _Cols As New TRegSocioFrecuente

        Public Property Col() As TRegSocioFrecuente
            Get
                Return _Cols
            End Get
            Set(ByVal Value As TRegSocioFrecuente)
                _Cols = Value
            End Set
        End Property

        Public Sub New(ByVal pConexion As Acceso_Generico)
            MyBase.New(pConexion)
        End Sub

#Region "Registro e ingreso"
        ''' <summary>
        ''' Registers the member with the card pTarjeta, which must exist, be active and belong to
        ''' no other member; it becomes the member's main card.
        ''' </summary>
        Public Function Registro(ByVal pTarjeta As String, ByVal pNombre As String, ByVal pClave As String, ByVal pCorreo As String) As Boolean
            ' The card must pass Consulta_GifsCard; its error message is passed on unchanged.
            Dim Tarjeta As New TMonederoTarjetaPlanLealtad(_Transaccion.Conexion)
            Tarjeta.Col.Id = pTarjeta
            If Not Tarjeta.Consulta_GifsCard() Then
                _MsgError = Tarjeta.MSG_Error
                Return False
            End If
            ' Any link row for this card counts as taken. Socio_De_Tarjeta also returns 0 when its
            ' query fails.
            If Socio_De_Tarjeta(pTarjeta) > 0 Then
                _MsgError = "La tarjeta " & pTarjeta & " ya esta registrada."
                Return False
            End If
            ' Nuevo leaves the new member in _Cols with its new Id, which Asociar_Tarjeta reads.
            ' If the link insert then fails, the member row remains inserted.
            If Not Nuevo(pNombre, pClave, pCorreo, "A", "", "") Then Return False
            ' The True flag sets SXT_Defecto, which is how ConsultaPrincipal finds the main card.
            Return Asociar_Tarjeta(pTarjeta, True)
        End Function

        ''' <summary>
        ''' Registers the member without a card, waiting for activation: Col.Socio_Codigo_Activacion
        ''' gets the code Socio_Frecuente_Consultar_Codigo_Activacion takes.
        ''' </summary>
        Public Function RegistroEcommerce(ByVal pTarjeta As String, ByVal pNombre As String, ByVal pClave As String, ByVal pCorreo As String) As Boolean
            ' State "P" makes Ingreso reject the member until activation. The "N" format gives 32
            ' hex digits without hyphens, stored as the activation code.
            Return Nuevo(pNombre, pClave, pCorreo, "P", Guid.NewGuid.ToString("N"), "")
        End Function

        Public Function RegistroRedesSociales(ByVal pId As String, ByVal pNombre As String) As Boolean
            ' This is the only duplicate check for social accounts, because Nuevo skips its e-mail
            ' checks when a social id is given.
            If Buscar("Socio_RedSocial_Id", pId) Then
                _MsgError = "La cuenta ya esta registrada."
                Return False
            End If
            Return Nuevo(pNombre, "", "", "A", "", pId)
        End Function

        ''' <summary>
        ''' Signs in with the e-mail or a card of the member and the password; on failure the
        ''' record returned carries only Mensaje.
        ''' </summary>
        Public Function Ingreso(ByVal pID_Ingreso As String, ByVal pClave As String) As TRegSocioFrecuente
            ' The e-mail is tried first. If no member has it, the same text is tried as a card id,
            ' e.g. a card number resolves through Socio_De_Tarjeta to a Socio_Id and is then
            ' loaded by id.
            Dim Encontrado As Boolean = Buscar("Socio_Correo", pID_Ingreso)
            If Not Encontrado Then
                Dim Socio_Id As Long = Socio_De_Tarjeta(pID_Ingreso)
                If Socio_Id > 0 Then Encontrado = Buscar("Socio_Id", Socio_Id)
            End If
            ' Checking Encontrado first matters because a failed Buscar leaves the previous _Cols
            ' in place. Unknown user and wrong password give the same message.
            If Not Encontrado OrElse _Cols.Password <> Cifrar(pClave) Then Return Rechazo("Usuario o contraseña incorrectos.")
            ' State is checked only after the password, so a "P" member sees the activation
            ' message only when the password is correct.
            If _Cols.Socio_Estado <> "A" Then Return Rechazo("El socio no ha sido activado.")
            _Cols.Password = ""
            Return _Cols
        End Function

        Public Function IngresoEcommerce(ByVal pID_Ingreso As String, ByVal pClave As String) As TRegSocioFrecuente
            ' Accepts only an e-mail, so a card id is refused here. Ingreso then repeats the
            ' lookup.
            If Not Buscar("Socio_Correo", pID_Ingreso) Then Return Rechazo("Usuario o contraseña incorrectos.")
            Return Ingreso(pID_Ingreso, pClave)
        End Function

        Public Function IngresoRedesSociales(ByVal pId As String) As TRegSocioFrecuente
            ' Signs in on the social id alone, with no password check.
            If Not Buscar("Socio_RedSocial_Id", pId) Then Return Rechazo("La cuenta no esta registrada.")
            _Cols.Password = ""
            Return _Cols
        End Function
#End Region

#Region "Clave"
        Public Function CambiarClave(ByVal pSocio_Id As Long, ByVal pClaveNueva As String) As Boolean
            ' _Cols.Password holds the plaintext here; Cambiar_Contrasena_Socio hashes it before
            ' writing.
            _Cols.Id = pSocio_Id
            _Cols.Password = pClaveNueva
            Return Cambiar_Contrasena_Socio()
        End Function

        Public Function VerificarClave(ByVal pSocio_Id As Long, ByVal pClave As String) As Boolean
            ' AndAlso skips hashing when no member is found; the stored hash is compared as a
            ' string.
            Return Buscar("Socio_Id", pSocio_Id) AndAlso _Cols.Password = Cifrar(pClave)
        End Function

        ''' <summary>
        ''' Gives the member of e-mail pCorreo a new temporary password, returned in Password to be
        ''' sent to the member.
        ''' </summary>
        Public Function ReiniciarClave(ByVal pCorreo As String) As TRegSocioFrecuente
            If Not Buscar("Socio_Correo", pCorreo) Then Return Rechazo("El correo no esta registrado.")
            ' The temporary password is the first 8 hex characters of a new GUID.
            Dim Temporal As String = Guid.NewGuid.ToString("N").Substring(0, 8)
            If Not CambiarClave(_Cols.Id, Temporal) Then Return Rechazo(_MsgError)
            ' The returned record carries the plaintext temporary password, not its hash, so the
            ' caller can send it.
            _Cols.Password = Temporal
            Return _Cols
        End Function

        ''' <summary>
        ''' Stores a six digit code in Socio_Codigo_Activacion of the member of Col.Correo and
        ''' returns the member with it.
        ''' </summary>
        Public Function Reiniciar_Clave_Por_Codigo_Confirmacion() As TRegSocioFrecuente
            If Not Buscar("Socio_Correo", _Cols.Correo) Then Return Rechazo("El correo no esta registrado.")
            ' Picks 0 to 999999 and pads it to six digits, e.g. 4721 becomes "004721".
            Dim Codigo As String = Format(New Random().Next(0, 1000000), "000000")
            ' Uses the same Socio_Codigo_Activacion column as e-commerce activation, replacing any
            ' code stored there.
            If Not Socio_Frecuente_Actualizar_Codigo_Activacion(_Cols.Id, Codigo) Then Return Rechazo(_MsgError)
            _Cols.Socio_Codigo_Activacion = Codigo
            _Cols.Password = ""
            Return _Cols
        End Function

        Public Function Validar_Codigo_Reinicio_Contrasena_Por_Socio() As TRegSocioFrecuente
            ' The caller's code must be saved first because Buscar replaces _Cols. The comparison
            ' is then stored code against given code, for the member in Col.Id.
            Dim Codigo As String = _Cols.Socio_Codigo_Activacion
            If Not Buscar("Socio_Id", _Cols.Id) OrElse _Cols.Socio_Codigo_Activacion <> Codigo Then Return Rechazo("El codigo no es valido.")
            _Cols.Password = ""
            Return _Cols
        End Function

        ''' <summary>
        ''' Sets Col.Password as the password of member Col.Id.
        ''' </summary>
        Public Function Cambiar_Contrasena_Socio() As Boolean
            ' An empty password is refused before hashing, because Cifrar would still produce a
            ' hash for it.
            If String.IsNullOrEmpty(_Cols.Password) Then
                _MsgError = "La contraseña no puede estar vacia."
                Return False
            End If
            ' Writes the hash and the change date to member _Cols.Id; Actualizar also stamps the
            ' update date.
            Return Actualizar(New String() {"Socio_Password", "Socio_Fecha_Ult_Cambio_Clave"}, New Object() {Cifrar(_Cols.Password), Now}, "Cambiar_Contrasena_Socio")
        End Function
#End Region

#Region "Activacion"
        ''' <summary>
        ''' "S" when Col.Correo belongs to a member, "N" otherwise.
        ''' </summary>
        Public Function Socio_Frecuente_Existe_Correo() As String
            ' A failed query also yields "N".
            Return If(Buscar("Socio_Correo", _Cols.Correo), "S", "N")
        End Function

        ''' <summary>
        ''' Activates the member waiting with code pCodigoActivacion; "" when done, else the reason.
        ''' </summary>
        Public Function Socio_Frecuente_Consultar_Codigo_Activacion(ByVal pCodigoActivacion As String) As String
            ' An empty code is refused up front because members registered as active store "" as
            ' their code and would otherwise match.
            If String.IsNullOrEmpty(pCodigoActivacion) OrElse Not Buscar("Socio_Codigo_Activacion", pCodigoActivacion) Then Return "El codigo de activacion no es valido."
            If _Cols.Socio_Estado = "A" Then Return "El socio ya esta activo."
            ' Actualizar targets the _Cols.Id that Buscar just loaded. On failure the caller gets
            ' _MsgError as the reason.
            If Not Actualizar(New String() {"Socio_Estado", "Socio_Fecha_Activacion"}, New Object() {"A", Now}, "Activacion") Then Return _MsgError
            Return ""
        End Function

        Public Function Socio_Frecuente_Consultar_Estado_Socio() As TRegSocioFrecuente
            ' The caller reads Socio_Estado from the returned record to see whether the member is
            ' active.
            If Not Buscar("Socio_Correo", _Cols.Correo) Then Return Rechazo("El correo no esta registrado.")
            _Cols.Password = ""
            Return _Cols
        End Function

        Public Function Socio_Frecuente_Actualizar_Codigo_Activacion(ByVal pId As Integer, ByVal pCodigoActivacion As String) As Boolean
            ' Setting _Cols.Id points Actualizar at member pId. Only the code and update date are
            ' written; the other _Cols fields are left untouched.
            _Cols.Id = pId
            Return Actualizar(New String() {"Socio_Codigo_Activacion"}, New Object() {pCodigoActivacion}, "Actualizar_Codigo_Activacion")
        End Function

        ''' <summary>
        ''' All members. Passwords are only kept as hashes, so none is returned.
        ''' </summary>
        Public Function Socio_Frecuente_Lista_Desencriptada() As List(Of TRegSocioFrecuente)
            Dim MReturn As New List(Of TRegSocioFrecuente)
            ' Consulta has no filter, so every member is read. On query failure the list is empty
            ' and _MsgError holds the reason.
            Dim MQuery As TQuery = Consulta()
            If MQuery.Open Then
                For Each MRow As DataRow In MQuery.Data.Rows
                    Dim Reg As TRegSocioFrecuente = Fila(MRow)
                    Reg.Password = ""
                    MReturn.Add(Reg)
                Next
            Else
                _MsgError = MQuery.MSG_Error
            End If
            Return MReturn
        End Function
#End Region

#Region "Tarjetas"
        ''' <summary>
        ''' Filtering B.MonederoTarj_Id equal to A.MonederoTarj_Id acts as an inner join, so links
        ''' whose card has no Monedero_Tarjetas row are left out. Results are ordered by card id. On
        ''' failure the list is empty and _MsgError is set.
        ''' </summary>
        Public Function ConsultaTarjeta(ByVal pSocio_Id As Long) As List(Of TRegSocioFrecuenteXTarjeta)
            Dim MReturn As New List(Of TRegSocioFrecuenteXTarjeta)
            Dim MQuery As New TQuery(_Transaccion.Conexion)
            MQuery.Selected(New TField("A", "Socio_Id"))
            MQuery.Selected(New TField("A", "MonederoTarj_Id"))
            MQuery.Selected(New TField("A", "SXT_Defecto"))
            MQuery.Selected(New TField("A", "SXT_Usuario_Id"))
            MQuery.Selected(New TField("A", "SXT_Fec_Actualizacion"))
            MQuery.Selected(New TField("B", "MonederoTarj_Saldo"))
            MQuery.From(New TFrom("Socio_Frecuente_X_Tarjeta", "A", True))
            MQuery.From(New TFrom("Monedero_Tarjetas", "B", True))
            MQuery.Where(New TField("A", "Socio_Id"), OperadoresFiltros.Igual, New TValue(pSocio_Id))
            MQuery.Where(New TField("B", "MonederoTarj_Id"), OperadoresFiltros.Igual, New TField("A", "MonederoTarj_Id"))
            MQuery.OrdenBy(New TField("A", "MonederoTarj_Id"), TipoOrden.Ascendente)
            If MQuery.Open Then
                For Each MRow As DataRow In MQuery.Data.Rows
                    Dim Reg As New TRegSocioFrecuenteXTarjeta
                    Reg.Initialize()
                    Reg.Socio_Id = MRow("Socio_Id")
                    Reg.Id = MRow("MonederoTarj_Id")
                    ' A DBNull flag counts as False; AndAlso keeps DBNull from being converted to
                    ' Boolean.
                    Reg.Defecto = Not IsDBNull(MRow("SXT_Defecto")) AndAlso MRow("SXT_Defecto")
                    ' Null columns keep the values Initialize gave them.
                    If Not IsDBNull(MRow("SXT_Usuario_Id")) Then Reg.Usuario = MRow("SXT_Usuario_Id")
                    If Not IsDBNull(MRow("SXT_Fec_Actualizacion")) Then Reg.Fec_Actualizacion = MRow("SXT_Fec_Actualizacion")
                    If Not IsDBNull(MRow("MonederoTarj_Saldo")) Then Reg.Saldo = MRow("MonederoTarj_Saldo")
                    MReturn.Add(Reg)
                Next
            Else
                _MsgError = MQuery.MSG_Error
            End If
            Return MReturn
        End Function

        ''' <summary>
        ''' The main card of the member; an empty record when there is none.
        ''' </summary>
        Public Function ConsultaPrincipal(ByVal pSocio_Id As Long) As TRegSocioFrecuenteXTarjeta
            ' Takes the first flagged card in card id order, so if several are flagged the lowest
            ' id wins.
            For Each Reg As TRegSocioFrecuenteXTarjeta In ConsultaTarjeta(pSocio_Id)
                If Reg.Defecto Then Return Reg
            Next
            Dim Vacio As New TRegSocioFrecuenteXTarjeta
            ' Initialize gives the caller default values to test when there is no main card.
            Vacio.Initialize()
            Return Vacio
        End Function

        ''' <summary>
        ''' The additional cards whose parent card is pTarjeta.
        ''' </summary>
        Public Function TarjetaAdicional(ByVal pTarjeta As String) As List(Of TRegMonederoTarjetaPlanLealtad)
            Dim MReturn As New List(Of TRegMonederoTarjetaPlanLealtad)
            Dim MQuery As New TQuery(_Transaccion.Conexion)
            MQuery.Selected(New TField("A", "MonederoTarj_Id"))
            MQuery.From(New TFrom("Monedero_Tarjetas", "A", True))
            MQuery.Where(New TField("A", "MonederoTarj_Padre"), OperadoresFiltros.Igual, New TValue(pTarjeta))
            If MQuery.Open Then
                Dim Tarjeta As New TMonederoTarjetaPlanLealtad(_Transaccion.Conexion)
                For Each MRow As DataRow In MQuery.Data.Rows
                    Tarjeta.Col.Id = MRow("MonederoTarj_Id")
                    ' Each child card is loaded with ListKey; cards it cannot load are skipped
                    ' without a message.
                    If Tarjeta.ListKey Then MReturn.Add(Tarjeta.Col)
                Next
            Else
                _MsgError = MQuery.MSG_Error
            End If
            Return MReturn
        End Function
#End Region

#Region "ListKey, Modify"
        Public Overrides Function ListKey() As Boolean
            ' When Buscar finds nothing it leaves _MsgError unchanged, so an existing message is
            ' kept and only an empty one becomes "No hay datos".
            If Buscar("Socio_Id", _Cols.Id) Then Return True
            If String.IsNullOrEmpty(_MsgError) Then _MsgError = "No hay datos"
            Return False
        End Function

        ''' <summary>
        ''' Saves name, birth date, telephone and the five filters of member Col.Id.
        ''' </summary>
        Public Overrides Function Modify() As Boolean
            ' The names and values arrays pair up by position. E-mail, password and state are not
            ' touched.
            Return Actualizar(New String() {"Socio_Nombre", "Socio_Fecha_Nacimiento", "Socio_Telefono", "Socio_Filtro1", "Socio_Filtro2", "Socio_Filtro3", "Socio_Filtro4", "Socio_Filtro5"},
                              New Object() {_Cols.Nombre, _Cols.Fecha_Nacimiento, _Cols.Telefono, _Cols.Filtro_1, _Cols.Filtro_2, _Cols.Filtro_3, _Cols.Filtro_4, _Cols.Filtro_5}, "Modify")
        End Function
#End Region

#Region "Funciones privadas"
        ''' <summary>
        ''' Without a social id, an e-mail and a password are required and the e-mail must not
        ''' already exist. _Cols is then replaced by a new record, so earlier Col contents are
        ''' dropped. The Id is MAX+1 from GetNext_Identity, and its exception is caught below.
        ''' </summary>
        Private Function Nuevo(ByVal pNombre As String, ByVal pClave As String, ByVal pCorreo As String, ByVal pEstado As String,
                               ByVal pCodigo As String, ByVal pRedSocial_Id As String) As Boolean
            Try
                If pRedSocial_Id = "" Then
                    If String.IsNullOrEmpty(pCorreo) OrElse String.IsNullOrEmpty(pClave) Then
                        _MsgError = "El correo y la contraseña son requeridos."
                        Return False
                    End If
                    If Buscar("Socio_Correo", pCorreo) Then
                        _MsgError = "El correo " & pCorreo & " ya esta registrado."
                        Return False
                    End If
                End If
                _Cols = New TRegSocioFrecuente
                _Cols.Id = GetNext_Identity()
                _Cols.Nombre = pNombre
                _Cols.Correo = pCorreo
                _Cols.Socio_Estado = pEstado
                _Cols.Socio_Codigo_Activacion = pCodigo
                _Cols.Socio_RedSocial = pRedSocial_Id <> ""
                _Cols.Socio_RedSocial_Id = pRedSocial_Id
                _Cols.Socio_Fecha_Creacion = Now
                Dim MQuery As New TInsert(_Transaccion.Conexion)
                MQuery.Table = "Socio_Frecuente"
                MQuery.Into("Socio_Id", New TValue(_Cols.Id))
                MQuery.Into("Socio_Nombre", New TValue(pNombre))
                MQuery.Into("Socio_Correo", New TValue(pCorreo))
                ' An empty password is stored as "" rather than as a hash. Since Cifrar never
                ' returns "", such an account cannot sign in through Ingreso.
                MQuery.Into("Socio_Password", New TValue(If(pClave = "", "", Cifrar(pClave))))
                MQuery.Into("Socio_Estado", New TValue(pEstado))
                MQuery.Into("Socio_Codigo_Activacion", New TValue(pCodigo))
                MQuery.Into("Socio_RedSocial", New TValue(_Cols.Socio_RedSocial))
                MQuery.Into("Socio_RedSocial_Id", New TValue(pRedSocial_Id))
                MQuery.Into("Socio_Fecha_Creacion", New TValue(_Cols.Socio_Fecha_Creacion))
                ' Only members created as "A" get an activation date here; "P" members get one
                ' when their code is used.
                If pEstado = "A" Then MQuery.Into("Socio_Fecha_Activacion", New TValue(_Cols.Socio_Fecha_Creacion))
                MQuery.Into("Socio_Fec_Actualizacion", New TValue(Now))
                If MQuery.Execute Then Return True
                Metodos.Save_Msg(Me, MQuery.MSG_Error, "Registro")
                _MsgError = MQuery.MSG_Error
                Return False
            Catch Ex As Exception
                Metodos.Save_Msg(Me, Ex.Message, Ex.Source)
                _MsgError = Ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Links the card to _Cols.Id, so it must run after Nuevo or a Buscar has loaded the
        ''' member; SXT_Usuario_Id is written as 0.
        ''' </summary>
        Private Function Asociar_Tarjeta(ByVal pTarjeta As String, ByVal pDefecto As Boolean) As Boolean
            Dim MQuery As New TInsert(_Transaccion.Conexion)
            MQuery.Table = "Socio_Frecuente_X_Tarjeta"
            MQuery.Into("Socio_Id", New TValue(_Cols.Id))
            MQuery.Into("MonederoTarj_Id", New TValue(pTarjeta))
            MQuery.Into("SXT_Defecto", New TValue(pDefecto))
            MQuery.Into("SXT_Usuario_Id", New TValue(0))
            MQuery.Into("SXT_Fec_Actualizacion", New TValue(Now))
            If MQuery.Execute Then Return True
            Metodos.Save_Msg(Me, MQuery.MSG_Error, "Asociar_Tarjeta")
            _MsgError = MQuery.MSG_Error
            Return False
        End Function

        Private Function Socio_De_Tarjeta(ByVal pTarjeta As String) As Long
            Dim MQuery As New TQuery(_Transaccion.Conexion)
            MQuery.Selected(New TField("A", "Socio_Id"))
            MQuery.From(New TFrom("Socio_Frecuente_X_Tarjeta", "A", True))
            MQuery.Where(New TField("A", "MonederoTarj_Id"), OperadoresFiltros.Igual, New TValue(pTarjeta))
            ' Uses the first matching row. It returns 0 when there is no link or the query fails,
            ' and since ids start at 1, 0 means no member.
            If MQuery.Open AndAlso MQuery.RowCount > 0 Then Return MQuery.Data.Rows(0)("Socio_Id")
            Return 0
        End Function

        Private Function Consulta() As TQuery
            Dim MQuery As New TQuery(_Transaccion.Conexion)
            ' Base query for every column of Socio_Frecuente with no filter; Buscar and the list
            ' method start from it.
            MQuery.Selected(New TField("A", "*"))
            MQuery.From(New TFrom("Socio_Frecuente", "A", True))
            Return MQuery
        End Function

        ''' <summary>
        ''' Loads into Col the member whose column pCampo holds pValor.
        ''' </summary>
        Private Function Buscar(ByVal pCampo As String, ByVal pValor As Object) As Boolean
            Try
                Dim MQuery As TQuery = Consulta()
                ' Matches a single column for equality, with the column name supplied by the
                ' caller.
                MQuery.Where(New TField("A", pCampo), OperadoresFiltros.Igual, New TValue(pValor))
                If Not MQuery.Open Then
                    Metodos.Save_Msg(Me, MQuery.MSG_Error, "Buscar")
                    _MsgError = MQuery.MSG_Error
                    Return False
                End If
                ' With no rows, the method returns False without touching _Cols or _MsgError, so
                ' the caller must check the result before reading Col.
                _Eof = MQuery.RowCount = 0
                If _Eof Then Return False
                ' Clearing first makes this result _Data.Tables(0). Record_Load uses only row 0,
                ' so if several members match, the first one returned is loaded.
                Clear()
                _Data.Tables.Add(MQuery.Data)
                Record_Load()
                Return True
            Catch Ex As Exception
                Metodos.Save_Msg(Me, Ex.Message, Ex.Source)
                _MsgError = Ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Sets each named column to the value at the same index, adds the update date, and filters
        ''' only by _Cols.Id.
        ''' </summary>
        Private Function Actualizar(ByVal pCampos As String(), ByVal pValores As Object(), ByVal pOrigen As String) As Boolean
            Try
                Dim MQuery As New TUpdate(_Transaccion.Conexion)
                MQuery.Table = "Socio_Frecuente"
                For I As Integer = 0 To pCampos.Length - 1
                    MQuery.SetValue(pCampos(I), New TValue(pValores(I)))
                Next
                MQuery.SetValue("Socio_Fec_Actualizacion", New TValue(Now))
                MQuery.Where(New TField("Socio_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))
                If MQuery.Execute Then Return True
                Metodos.Save_Msg(Me, MQuery.MSG_Error, pOrigen)
                _MsgError = MQuery.MSG_Error
                Return False
            Catch Ex As Exception
                Metodos.Save_Msg(Me, Ex.Message, Ex.Source)
                _MsgError = Ex.Message
                Return False
            End Try
        End Function

        Private Function Rechazo(ByVal pMensaje As String) As TRegSocioFrecuente
            ' Sets _MsgError and returns a new record with only Mensaje set, leaving _Cols
            ' untouched.
            _MsgError = pMensaje
            Dim Reg As New TRegSocioFrecuente
            Reg.Mensaje = pMensaje
            Return Reg
        End Function

        Private Shared Function Cifrar(ByVal pClave As String) As String
            Using Sha As System.Security.Cryptography.SHA256 = System.Security.Cryptography.SHA256.Create()
                ' Hashes the UTF-8 bytes with SHA-256, treating Nothing as "". BitConverter gives
                ' "AB-CD-..." and removing the hyphens leaves 64 uppercase hex digits. Comparisons
                ' elsewhere are exact string matches, so stored hashes must have this same form.
                Return BitConverter.ToString(Sha.ComputeHash(System.Text.Encoding.UTF8.GetBytes(If(pClave, "")))).Replace("-", "")
            End Using
        End Function

        Private Function Fila(ByVal MRow As DataRow) As TRegSocioFrecuente
            Dim Reg As New TRegSocioFrecuente
            ' Socio_Id is read without a null check. Other null columns keep the defaults of the
            ' new record.
            Reg.Id = MRow("Socio_Id")
            If Not IsDBNull(MRow("Socio_Nombre")) Then Reg.Nombre = MRow("Socio_Nombre")
            If Not IsDBNull(MRow("Socio_Correo")) Then Reg.Correo = MRow("Socio_Correo")
            If Not IsDBNull(MRow("Socio_Password")) Then Reg.Password = MRow("Socio_Password")
            If Not IsDBNull(MRow("Socio_Telefono")) Then Reg.Telefono = MRow("Socio_Telefono")
            If Not IsDBNull(MRow("Socio_Fecha_Nacimiento")) Then Reg.Fecha_Nacimiento = MRow("Socio_Fecha_Nacimiento")
            If Not IsDBNull(MRow("Socio_Filtro1")) Then Reg.Filtro_1 = MRow("Socio_Filtro1")
            If Not IsDBNull(MRow("Socio_Filtro2")) Then Reg.Filtro_2 = MRow("Socio_Filtro2")
            If Not IsDBNull(MRow("Socio_Filtro3")) Then Reg.Filtro_3 = MRow("Socio_Filtro3")
            If Not IsDBNull(MRow("Socio_Filtro4")) Then Reg.Filtro_4 = MRow("Socio_Filtro4")
            If Not IsDBNull(MRow("Socio_Filtro5")) Then Reg.Filtro_5 = MRow("Socio_Filtro5")
            If Not IsDBNull(MRow("Socio_Estado")) Then Reg.Socio_Estado = MRow("Socio_Estado")
            If Not IsDBNull(MRow("Socio_Codigo_Activacion")) Then Reg.Socio_Codigo_Activacion = MRow("Socio_Codigo_Activacion")
            If Not IsDBNull(MRow("Socio_Fecha_Creacion")) Then Reg.Socio_Fecha_Creacion = MRow("Socio_Fecha_Creacion")
            If Not IsDBNull(MRow("Socio_Fecha_Activacion")) Then Reg.Socio_Fecha_Activacion = MRow("Socio_Fecha_Activacion")
            If Not IsDBNull(MRow("Socio_Fecha_Ult_Cambio_Clave")) Then Reg.Socio_Fecha_Ult_Cambio_Clave = MRow("Socio_Fecha_Ult_Cambio_Clave")
            If Not IsDBNull(MRow("Socio_RedSocial")) Then Reg.Socio_RedSocial = MRow("Socio_RedSocial")
            If Not IsDBNull(MRow("Socio_RedSocial_Id")) Then Reg.Socio_RedSocial_Id = MRow("Socio_RedSocial_Id")
            If Not IsDBNull(MRow("Socio_Fec_Actualizacion")) Then Reg.Fec_Actualizacion = MRow("Socio_Fec_Actualizacion")
            Return Reg
        End Function

        Protected Overrides Sub Record_Load()
            ' Replaces _Cols with a new record built from row 0, instead of filling the existing
            ' object.
            _Cols = Fila(_Data.Tables(0).Rows(0))
        End Sub

        Protected Overrides Function GetNext_Identity() As Long
            Dim MQuery As New TQuery(_Transaccion.Conexion)
            ' Numbering covers the whole table: the maximum Socio_Id plus 1, or 1 when the table
            ' is empty. A failed query throws, which Nuevo catches.
            MQuery.Selected(New TMax(New TField("A", "Socio_Id"), "Maximo"))
            MQuery.From(New TFrom("Socio_Frecuente", "A", True))
            If Not MQuery.Open Then Throw New Exception(MQuery.MSG_Error)
            If Not IsDBNull(MQuery.Data.Rows(0)("Maximo")) Then Return MQuery.Data.Rows(0)("Maximo") + 1
            Return 1
        End Function
#End Region
    End Class
End Namespace
