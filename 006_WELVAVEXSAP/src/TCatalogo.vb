' Loads master data from an SAP interface into local tables: banks, bank accounts, clients and
' their accounting class, the chart of accounts, cost centers, cards, currencies and exchange
' rates, entry types, suppliers, sellers and client documents. Each *_Actualiza method is an
' upsert built with the TUpdate/TInsert/TQuery builders. It either updates by key and inserts when
' no row was affected, or first looks up the local id by interface code. The *_Inactiva methods
' switch whole groups off and are meant to run before the upserts, which set the active flag
' again. New ids come from MAX plus one or from a stored-procedure counter offset by chain, and
' failures return False with the text in _MsgError.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Parametros
Imports WELVAVEX.MENSAJES

''' <summary>
''' Relies on _Transaccion for the connection that every builder uses, on _Data as a DataSet that
''' holds counter results under the name "Cosecutivo", and on _MsgError for the last error text.
''' None of these is declared in this class.
''' </summary>
Public Class TCatalogo
	Inherits TManagerTable
	''' <summary>
	''' Record holders that the upsert methods fill with the id they found or generated, so a caller
	''' can read the key of the row just written through the matching Col property.
	''' </summary>
	Private _ColBanco As New TRegBanco
	Private _ColCliente As New TRegCliente
	Private _ColTarjeta As New TRegTarjeta
	Private _ColMoneda As New TRegMoneda
	Private _ColCatalogo As New TRegSAPCatalogo
	Private _ColCatalogoCentroCosto As New TRegSAPCatalogoCentroCosto
	Private _ColTipoAsiento As New TRegSAPTipoAsiento
	Private _ColProveedor As New TRegProveedor
	Private _ColVendedor As New TRegVendedor

	''' <summary>
	''' The connection goes to the base class. Every statement below is built on
	''' _Transaccion.Conexion, so all of them run on that same connection.
	''' </summary>
	Public Sub New(ByVal pConexion As Acceso_Generico)
		MyBase.New(pConexion)
	End Sub

	''' <summary>
	''' Banco_Id is written only when Banco_Actualiza takes its insert path. After an update it
	''' keeps whatever value it held before.
	''' </summary>
	Public Property ColBanco() As TRegBanco
		Get
			Return _ColBanco
		End Get
		Set(ByVal Value As TRegBanco)
			_ColBanco = Value
		End Set
	End Property

	''' <summary>
	''' Cliente_Actualiza sets Cliente_Id on both paths, found or newly built. The caller can then
	''' use it as the Integer pCodigo_id of SocioNegocio_ClaseContableActualiza.
	''' </summary>
	Public Property ColCliente() As TRegCliente
		Get
			Return _ColCliente
		End Get
		Set(ByVal Value As TRegCliente)
			_ColCliente = Value
		End Set
	End Property

	''' <summary>
	''' Moneda_Id is set when Moneda_Actualiza inserts a currency. For a local currency it is set
	''' again by looking it up from the interface code.
	''' </summary>
	Public Property ColMoneda() As TRegMoneda
		Get
			Return _ColMoneda
		End Get
		Set(ByVal Value As TRegMoneda)
			_ColMoneda = Value
		End Set
	End Property

	''' <summary>
	''' Tarjeta_Actualiza sets Tarjeta_Id on both paths: read from the existing row, or taken from
	''' GetNext_IdentityTarjeta before the insert.
	''' </summary>
	Public Property ColTarjeta() As TRegTarjeta
		Get
			Return _ColTarjeta
		End Get
		Set(ByVal Value As TRegTarjeta)
			_ColTarjeta = Value
		End Set
	End Property

	''' <summary>
	''' Proveedor_Actualiza sets Prov_Id on both paths. For new suppliers it is the chain counter
	''' plus the chain offset.
	''' </summary>
	Public Property ColProveedor() As TRegProveedor
		Get
			Return _ColProveedor
		End Get
		Set(ByVal Value As TRegProveedor)
			_ColProveedor = Value
		End Set
	End Property

	Public Overloads Property ColCatalogo() As TRegSAPCatalogo
		Get
			Return _ColCatalogo
		End Get
		Set(ByVal Value As TRegSAPCatalogo)
			_ColCatalogo = Value
		End Set
	End Property
	

	''' <summary>
	''' Vendedor_Actualiza sets Vendedor_Id on both paths, with the same chain-offset scheme as
	''' suppliers.
	''' </summary>
	Public Property ColVendedor() As TRegVendedor
		Get
			Return _ColVendedor
		End Get
		Set(ByVal Value As TRegVendedor)
			_ColVendedor = Value
		End Set
	End Property


	'
	' --------------------------------------------------------------------
	'  Insert
	' --------------------------------------------------------------------
	'
	Public Overrides Function Insert() As Boolean
		Try
			Return False
		Catch ex As Exception
			Return False
		End Try
	End Function

	'
	' --------------------------------------------------------------------
	'  Modify
	' --------------------------------------------------------------------
	'
	Public Overrides Function Modify() As Boolean
		Try
			Return False
		Catch ex As Exception
			Return False
		End Try
	End Function

	'
	' --------------------------------------------------------------------
	'  Remove
	' --------------------------------------------------------------------
	'
	Public Overrides Function Remove() As Boolean
		Try
			Return False
		Catch ex As Exception
			Return False
		End Try
	End Function

	'
	' --------------------------------------------------------------------
	'  Actualiza informacion del banco
	' --------------------------------------------------------------------
	'
	Public Function Banco_Actualiza(ByVal pEmp_Id As Integer, ByVal pCodigo_Interfaz As String, ByVal pBanco_Nombre As String, _
																	ByVal pActivo As Integer, ByVal pMonedaBase As Integer) As Boolean

		' Upsert keyed on company and interface code, with no prior select. The update runs first,
		' and only when it touches zero rows is a new Banco_Id generated and a row inserted. Both
		' paths write the same name, flag, currency and timestamp, so the stored row looks the
		' same either way.
		Dim lUpd As New TUpdate(_Transaccion.Conexion)

		lUpd.Table = "Banco"
		' Mid keeps at most the first 30 characters, so a 45-character name is stored as its first
		' 30 and shorter names pass unchanged. The insert below truncates the same way.
		lUpd.SetValue("Banco_Nombre", New TValue(Mid(pBanco_Nombre, 1, 30)))
		lUpd.SetValue("Banco_Fec_Actualizacion", New TValue(Now))
		' The integer flag becomes a Boolean by sign: 1 gives True, while 0 or any negative value
		' gives False.
		lUpd.SetValue("Banco_Activo", New TValue(pActivo > 0))
		lUpd.SetValue("Moneda_id", New TValue(pMonedaBase))
		lUpd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
		lUpd.Where(New TField("Codigo_Interfaz"), OperadoresFiltros.Igual, New TValue(pCodigo_Interfaz))

		If lUpd.Execute Then
			' Zero affected rows is the only signal that no bank with this code exists for the
			' company. Any positive count means the existing row was refreshed and the method
			' returns True.
			If lUpd.RowAfected = 0 Then
				Dim lInsert As New TInsert(_Transaccion.Conexion)

				' The new id is computed right before the insert. GetNext_IdentityBanco throws
				' when its query fails, and with no Try here that exception leaves this method
				' instead of producing False.
				_ColBanco.Banco_Id = GetNext_IdentityBanco(pEmp_Id)
				lInsert.Table = "Banco"
				lInsert.Into("Emp_Id", New TValue(pEmp_Id))
				lInsert.Into("Banco_Id", New TValue(_ColBanco.Banco_Id))
				lInsert.Into("Banco_Nombre", New TValue(Mid(pBanco_Nombre, 1, 30)))
				lInsert.Into("Codigo_Interfaz", New TValue(pCodigo_Interfaz))
				lInsert.Into("Banco_Fec_Actualizacion", New TValue(Now))
				lInsert.Into("Banco_Activo", New TValue(pActivo > 0))
				lInsert.Into("Moneda_id", New TValue(pMonedaBase))

				If lInsert.Execute Then
					Return True
				Else
					' Failures are both logged through Save_Msg and copied to _MsgError, so the
					' caller can read the text after getting False.
					Save_Msg(Me, lInsert.MSG_Error, "Banco_Actualiza")
					_MsgError = lInsert.MSG_Error
					
					Return False
				End If
			Else
				Return True
			End If
		Else
			Save_Msg(Me, lUpd.MSG_Error, "Banco_Actualiza")

			_MsgError = lUpd.MSG_Error
		
			Return False
		End If

	End Function

	' ------------------------------------------
	'  Actualiza informacion de la cuenta bancaria
	' ------------------------------------------
	'
	Public Function CuentaBancaria_Actualiza(ByVal pEmp_Id As Integer, ByVal pCadena_Id As Integer, _
																						ByVal pCuentaBancaria_Id As Integer, ByVal pPais As String, _
																						ByVal pCodigoBanco As String, ByVal pNumCuenta As String, _
																						ByVal pCuentaContable As String, ByVal pMoneda_id As String, _
																						ByVal pActivo As Integer) As Boolean

		' Same update-then-insert upsert, but keyed on company, chain and the caller's own account
		' id. No id is generated, so the insert reuses pCuentaBancaria_Id exactly. pMoneda_id
		' arrives as a String and is stored as given.
		Dim lUpd As New TUpdate(_Transaccion.Conexion)

		lUpd.Table = "SAP_Cuenta_Bancaria"
		lUpd.SetValue("Pais", New TValue(pPais))
		lUpd.SetValue("CodigoBanco", New TValue(pCodigoBanco))
		lUpd.SetValue("NumCuenta", New TValue(pNumCuenta))
		lUpd.SetValue("CuentaContable", New TValue(pCuentaContable))
		lUpd.SetValue("Moneda_Id", New TValue(pMoneda_id))
		' pActivo greater than zero marks the account active, so 1 activates it and 0 leaves it
		' inactive. This is how accounts switched off by CuentaBancaria_Inactiva come back on.
		lUpd.SetValue("CuentaBancaria_Activa", New TValue(pActivo > 0))
		lUpd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
		lUpd.Where(New TField("Cadena_id"), OperadoresFiltros.Igual, New TValue(pCadena_Id))
		lUpd.Where(New TField("CuentaBancaria_id"), OperadoresFiltros.Igual, New TValue(pCuentaBancaria_Id))

		If lUpd.Execute Then
			' No row with this key exists, so the full row is inserted with the same values the
			' update would have set.
			If lUpd.RowAfected = 0 Then
				Dim lInsert As New TInsert(_Transaccion.Conexion)

				lInsert.Table = "SAP_Cuenta_Bancaria"
				lInsert.Into("Emp_Id", New TValue(pEmp_Id))
				lInsert.Into("Cadena_id", New TValue(pCadena_Id))
				lInsert.Into("CuentaBancaria_id", New TValue(pCuentaBancaria_Id))
				lInsert.Into("Pais", New TValue(pPais))
				lInsert.Into("CodigoBanco", New TValue(pCodigoBanco))
				lInsert.Into("NumCuenta", New TValue(pNumCuenta))
				lInsert.Into("CuentaContable", New TValue(pCuentaContable))
				lInsert.Into("Moneda_Id", New TValue(pMoneda_id))
				lInsert.Into("CuentaBancaria_Activa", New TValue(pActivo > 0))

				If lInsert.Execute Then
					Return True
				Else
					Save_Msg(Me, lInsert.MSG_Error, "Banco_Actualiza")
					_MsgError = lInsert.MSG_Error

					Return False
				End If
			Else
				Return True
			End If
		Else
			Save_Msg(Me, lUpd.MSG_Error, "Banco_Actualiza")

			_MsgError = lUpd.MSG_Error

			Return False
		End If

	End Function

	' ------------------------------------------
	'  Actualiza informacion del cliente
	' ------------------------------------------
	'
	Public Function Cliente_Actualiza(ByVal pEmp_Id As Integer, ByVal pCadena As Integer, ByVal pCodigo_Interfaz As String, ByVal pCliente_Nombre As String, _
																		ByVal pCliente_Nombre_Comercial As String, ByVal pCliente_Cedula As String, ByVal pCliente_Email As String, _
																		ByVal pCliente_Celular As String, ByVal pCliente_Fax As String, ByVal pCliente_Telefono As String, _
																		ByVal pCliente_Credito_Limite As Double, ByVal pCliente_Credito_Saldo As Double, ByVal pCliente_Plazo As Double, _
																		ByVal pCliente_Descuento As Double, ByVal pActivo As Integer) As Boolean

		' Unlike the bank upsert, this looks up the existing local Cliente_id by company, chain
		' and interface code first. The id drives both the update filter and the value left in
		' ColCliente.
		Dim lQry As New TQuery(_Transaccion.Conexion)

		lQry.Selected(New TField("A", "Cliente_id"))
		lQry.From(New TFrom("Cliente", "A", True))
		lQry.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
		lQry.Where(New TField("Cadena_id"), OperadoresFiltros.Igual, New TValue(pCadena))
		lQry.Where(New TField("Codigo_Interfaz"), OperadoresFiltros.Igual, New TValue(pCodigo_Interfaz))

		If lQry.Open Then
			If lQry.RowCount > 0 Then
				' Only the first returned row is used. If several clients share the code, only
				' that one is updated.
				_ColCliente.Cliente_Id = CInt(lQry.Data.Rows(0).Item("Cliente_id"))

				Dim lUpd As New TUpdate(_Transaccion.Conexion)

				lUpd.Table = "Cliente"
				lUpd.SetValue("Cliente_Nombre", New TValue(pCliente_Nombre))
				lUpd.SetValue("Cliente_Nombre_Comercial", New TValue(pCliente_Nombre_Comercial))
				lUpd.SetValue("Cliente_Cedula", New TValue(pCliente_Cedula))
				' The same cedula value fills both Cliente_Cedula and Cliente_Identificacion, on
				' update and on insert.
				lUpd.SetValue("Cliente_Identificacion", New TValue(pCliente_Cedula))
				lUpd.SetValue("Cliente_Email", New TValue(pCliente_Email))
				lUpd.SetValue("Cliente_Celular", New TValue(pCliente_Celular))
				lUpd.SetValue("Cliente_Fax", New TValue(pCliente_Fax))
				lUpd.SetValue("Cliente_Telefono", New TValue(pCliente_Telefono))
				lUpd.SetValue("Cliente_Credito_Limite", New TValue(pCliente_Credito_Limite))
				lUpd.SetValue("Cliente_Credito_Saldo", New TValue(pCliente_Credito_Saldo))
				lUpd.SetValue("Cliente_Plazo", New TValue(pCliente_Plazo))
				lUpd.SetValue("Cliente_Descuento", New TValue(pCliente_Descuento))
				' Solo_Efectivo is forced to 0 on every sync, overwriting any local value.
				lUpd.SetValue("Cliente_Solo_Efectivo", New TValue(0))
				lUpd.SetValue("Cliente_Fec_Actualizacion", New TValue(Now))
				lUpd.SetValue("Cliente_Activo", New TValue(pActivo > 0))
				lUpd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
				lUpd.Where(New TField("Cadena_id"), OperadoresFiltros.Igual, New TValue(pCadena))
				' The update filters by the found Cliente_id rather than by the interface code, so
				' it touches exactly the row that was read above.
				lUpd.Where(New TField("Cliente_id"), OperadoresFiltros.Igual, New TValue(_ColCliente.Cliente_Id))

				If lUpd.Execute Then
					If lUpd.RowAfected = 0 Then
					End If
				Else
					Save_Msg(Me, lUpd.MSG_Error, "Cliente_Actualiza")
					_MsgError = lUpd.MSG_Error
					
					Return False
				End If
			Else
				Dim lInsert As New TInsert(_Transaccion.Conexion)

				' Contador_Cadena_Sig adds its result to _Data as a table named "Cosecutivo". A
				' DataSet refuses a second table with that name, so a table left by an earlier
				' call must be removed first, or the counter call fails and returns -1.
				If _Data.Tables.Contains("Cosecutivo") Then
					_Data.Tables.Remove("Cosecutivo")
				End If

				' The next per-chain client number comes from the stored-procedure counter under
				' the key "Cliente".
				_ColCliente.Cliente_Id = Contador_Cadena_Sig(pEmp_Id, pCadena, "Cliente")
				' The chain number is placed in the high digits: chain 3 with counter 45 gives 3 *
				' 10000000 + 45 = 30000045. The product is Integer arithmetic, so a chain of 215
				' or more overflows, since 215 * 10000000 exceeds 2147483647. A counter result of
				' -1 gives 29999999 for chain 3.
				_ColCliente.Cliente_Id = _ColCliente.Cliente_Id + (pCadena * 10000000)

				lInsert.Table = "Cliente"
				lInsert.Into("Emp_Id", New TValue(pEmp_Id))
				lInsert.Into("Cadena_id", New TValue(pCadena))
				' Tipo_Id 1 is set only when the client is created. The update path never changes
				' it.
				lInsert.Into("Tipo_Id", New TValue(1))
				lInsert.Into("Cliente_Id", New TValue(_ColCliente.Cliente_Id))
				lInsert.Into("Cliente_Nombre", New TValue(pCliente_Nombre))
				lInsert.Into("Cliente_Nombre_Comercial", New TValue(pCliente_Nombre_Comercial))
				lInsert.Into("Cliente_Cedula", New TValue(pCliente_Cedula))
				lInsert.Into("Cliente_Identificacion", New TValue(pCliente_Cedula))
				lInsert.Into("Cliente_Email", New TValue(pCliente_Email))
				lInsert.Into("Cliente_Celular", New TValue(pCliente_Celular))
				lInsert.Into("Cliente_Fax", New TValue(pCliente_Fax))
				lInsert.Into("Cliente_Telefono", New TValue(pCliente_Telefono))
				lInsert.Into("Cliente_Solo_Efectivo", New TValue(0))
				lInsert.Into("Cliente_Credito_Limite", New TValue(pCliente_Credito_Limite))
				lInsert.Into("Cliente_Credito_Saldo", New TValue(pCliente_Credito_Saldo))
				lInsert.Into("Cliente_Plazo", New TValue(pCliente_Plazo))
				lInsert.Into("Cliente_Descuento", New TValue(pCliente_Descuento))
				lInsert.Into("Cliente_Fec_Actualizacion", New TValue(Now))
				lInsert.Into("Codigo_Interfaz", New TValue(pCodigo_Interfaz))
				lInsert.Into("Cliente_Activo", New TValue(pActivo > 0))

				If lInsert.Execute Then
					Return True
				Else
					Save_Msg(Me, lInsert.MSG_Error, "Cliente_Actualiza")
					_MsgError = lInsert.MSG_Error

					Return False
				End If
			End If
		Else
			Save_Msg(Me, lQry.MSG_Error, "Cliente_Actualiza")
			_MsgError = lQry.MSG_Error
			Return False
		End If

		' Reached only after the update path succeeds. The insert and error paths return earlier.
		Return True
	End Function

	' ------------------------------------------
	' GRABA LA INFORMACION DE LA CLASE CONTABLE DE UN CLIENTE
	' ------------------------------------------
	Public Function SocioNegocio_ClaseContableActualiza(ByVal pEmp_Id As Integer, ByVal pCadena As Integer, _
																											ByVal pTipo As String, ByVal pCodigo_id As Integer, _
																											ByVal pClaseContable As String) As Boolean
		' A blank or all-space class skips all work and still returns True. A Nothing class throws
		' on Trim, because nothing catches it here.
		If Not pClaseContable.Trim = String.Empty Then
			Dim lQry As New TQuery(_Transaccion.Conexion)

			lQry.Selected(New TField("A", "Codigo_Socio"))
			lQry.From(New TFrom("SAP_ClaseContable", "A", True))
			lQry.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
			lQry.Where(New TField("Cadena_id"), OperadoresFiltros.Igual, New TValue(pCadena))
			lQry.Where(New TField("Tipo_SocioNegocio"), OperadoresFiltros.Igual, New TValue(pTipo))
			' The row is identified by company, chain, partner type and partner code. The query
			' only tests for existence, since the update reuses the same four filters.
			lQry.Where(New TField("Codigo_Socio"), OperadoresFiltros.Igual, New TValue(pCodigo_id))

			If lQry.Open Then
				If lQry.RowCount > 0 Then
					Dim lUpd As New TUpdate(_Transaccion.Conexion)

					lUpd.Table = "SAP_ClaseContable"
					' Only the class column changes. The key columns stay as found.
					lUpd.SetValue("ClaseContable", New TValue(pClaseContable))
					lUpd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
					lUpd.Where(New TField("Cadena_id"), OperadoresFiltros.Igual, New TValue(pCadena))
					lUpd.Where(New TField("Tipo_SocioNegocio"), OperadoresFiltros.Igual, New TValue(pTipo))
					lUpd.Where(New TField("Codigo_Socio"), OperadoresFiltros.Igual, New TValue(pCodigo_id))

					If lUpd.Execute Then
						If lUpd.RowAfected = 0 Then
						End If
					Else
						Save_Msg(Me, lUpd.MSG_Error, "Cliente_ClaseContableActualiza")
						_MsgError = lUpd.MSG_Error

						Return False
					End If
				Else
					' No class row exists for this partner yet, so one is created with the four
					' key values and the class.
					Dim lInsert As New TInsert(_Transaccion.Conexion)

					lInsert.Table = "SAP_ClaseContable"

					lInsert.Into("Emp_Id", New TValue(pEmp_Id))
					lInsert.Into("Cadena_id", New TValue(pCadena))
					lInsert.Into("Tipo_SocioNegocio", New TValue(pTipo))
					lInsert.Into("Codigo_Socio", New TValue(pCodigo_id))
					lInsert.Into("ClaseContable", New TValue(pClaseContable))

					If lInsert.Execute Then
						Return True
					Else
						Save_Msg(Me, lInsert.MSG_Error, "Cliente_Actualiza")
						_MsgError = lInsert.MSG_Error

						Return False
					End If
				End If
			Else
				Save_Msg(Me, lQry.MSG_Error, "Cliente_Actualiza")
				_MsgError = lQry.MSG_Error
				Return False
			End If
		End If
		' Reached after a successful update, or when the class was blank.
		Return True
	End Function

	' ------------------------------------------
	'  Actualiza informacion del catalogo de cuentas
	' ------------------------------------------
	'
	Public Function Catalogo_Actualiza(ByVal pEmp_Id As Integer, ByVal pCadena_Id As Integer, ByVal pID As String, ByVal pCuenta As String, _
																		ByVal pNombre As String, ByVal pPadres As String, ByVal pNivel As Integer, _
																		ByVal pActivo As Integer) As Boolean
		' Upsert keyed on company, chain and the text ID. Cuenta is among the updated columns, so
		' an account whose number changes keeps its row as long as its ID is the same.
		Dim lUpd As New TUpdate(_Transaccion.Conexion)

		lUpd.Table = "SAP_Catalogo"
		lUpd.SetValue("Cuenta", New TValue(pCuenta))
		lUpd.SetValue("Nombre", New TValue(pNombre))
		lUpd.SetValue("Padres", New TValue(pPadres))
		lUpd.SetValue("Nivel", New TValue(pNivel))
		' Estado follows pActivo by sign. Any account sent with a positive flag is active again
		' after Catalogo_Inactiva switched it off.
		lUpd.SetValue("Estado", New TValue(pActivo > 0))
		lUpd.SetValue("Fecha_Actualizacion", New TValue(Now))

		lUpd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
		lUpd.Where(New TField("Cadena_Id"), OperadoresFiltros.Igual, New TValue(pCadena_Id))
		lUpd.Where(New TField("ID"), OperadoresFiltros.Igual, New TValue(pID))

		If lUpd.Execute Then
			' Zero affected rows means this ID is new for the chain, and only then is the row
			' inserted.
			If lUpd.RowAfected = 0 Then
				' No existia la cuenta entonces la inserta
				Dim lIns As New TInsert(_Transaccion.Conexion)

				lIns.Table = "SAP_Catalogo"
				lIns.Into("Emp_Id", New TValue(pEmp_Id))
				lIns.Into("Cadena_Id", New TValue(pCadena_Id))
				lIns.Into("ID", New TValue(pID))
				lIns.Into("Cuenta", New TValue(pCuenta))
				lIns.Into("Nombre", New TValue(pNombre))
				lIns.Into("Padres", New TValue(pPadres))
				lIns.Into("Nivel", New TValue(pNivel))
				lIns.Into("Estado", New TValue(pActivo > 0))
				lIns.Into("Fecha_Actualizacion", New TValue(Now))

				If lIns.Execute Then
					Return True
				Else
					Save_Msg(Me, lIns.MSG_Error, "Catalogo_Actualiza")
					_MsgError = lIns.MSG_Error

					Return False
				End If
			Else
				Return True
			End If
		Else
			' The account number is appended straight after the driver message with only the
			' "Cuenta:" label between them. A message "X" for account 1101 is stored as
			' "XCuenta:1101".
			Save_Msg(Me, lUpd.MSG_Error & "Cuenta:" & pCuenta, "Catalogo_Actualiza")

			_MsgError = lUpd.MSG_Error & "Cuenta:" & pCuenta

			Return False
		End If

	End Function

	'
	'  Se inactivan los bancos que no vienen en la interfaz de SAP
	'
	Public Function Banco_Inactiva(ByVal pEmp_Id As Integer) As Boolean

		' Switches off every bank of the company, with no interface-code filter. Calling this
		' first and then Banco_Actualiza for each incoming bank leaves inactive exactly the banks
		' that were not sent or were sent with a non-positive flag.
		Dim lUpd As New TUpdate(_Transaccion.Conexion)

		lUpd.Table = "Banco"
		lUpd.SetValue("Banco_Activo", New TValue(False))
		lUpd.SetValue("Banco_Fec_Actualizacion", New TValue(Now))
		lUpd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))


		' On failure this returns False without logging and without setting _MsgError.
		If lUpd.Execute Then
			Return True
		Else
			Return False
		End If

	End Function

	'
	'  Se inactivan las cuentas bancarias que no vienen en la interfaz de SAP
	'
	Public Function CuentaBancaria_Inactiva(ByVal pEmp_Id As Integer, ByVal pCadena_id As Integer) As Boolean

		' Switches off every bank account of the company and chain. CuentaBancaria_Actualiza then
		' switches back on each account it receives with a positive flag.
		Dim lUpd As New TUpdate(_Transaccion.Conexion)

		lUpd.Table = "SAP_Cuenta_Bancaria"
		lUpd.SetValue("CuentaBancaria_Activa", New TValue(False))
		lUpd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
		lUpd.Where(New TField("Cadena_id"), OperadoresFiltros.Igual, New TValue(pCadena_id))

		If lUpd.Execute Then
			Return True
		Else
			Return False
		End If

	End Function

	'
	'  Se inactivan las clientes que no vienen en la interfaz de SAP
	'
	Public Function Cliente_Inactiva(ByVal pEmp_Id As Integer, ByVal pCadena_id As Integer) As Boolean

		' Switches off only clients that carry an interface code. Rows with an empty
		' Codigo_Interfaz are left as they are.
		Dim lUpd As New TUpdate(_Transaccion.Conexion)

		lUpd.Table = "Cliente"
		' The flag is written as the number 0 here, where most other methods write False.
		lUpd.SetValue("Cliente_Activo", New TValue(0))
		lUpd.SetValue("Cliente_Fec_Actualizacion", New TValue(Now))
		lUpd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
		lUpd.Where(New TField("Cadena_Id"), OperadoresFiltros.Igual, New TValue(pCadena_id))
		' The Diferente filter against "" keeps every client without an interface code out of the
		' update.
		lUpd.Where(New TField("Codigo_Interfaz"), OperadoresFiltros.Diferente, New TValue(""))

		If lUpd.Execute Then
			Return True
		Else
			Return False
		End If

	End Function

	'
	'  Se inactivan las cuentas del catalogo que no vienen en la interfaz de SAP
	'
	Public Function Catalogo_Inactiva(ByVal pEmp_Id As Integer, ByVal pCadena_Id As Integer) As Boolean

		' Switches off every catalog account of the company and chain before the incoming accounts
		' are upserted. Any exception, including one raised while building the statement, becomes
		' False.
		Try
			Dim lUpd As New TUpdate(_Transaccion.Conexion)

			lUpd.Table = "SAP_Catalogo"
			lUpd.SetValue("Estado", New TValue(False))
			lUpd.SetValue("Fecha_Actualizacion", New TValue(Now))
			lUpd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
			lUpd.Where(New TField("Cadena_Id"), OperadoresFiltros.Igual, New TValue(pCadena_Id))

			If lUpd.Execute Then
				Return True
			Else
				Return False
			End If

		Catch ex As Exception
			Return False
		End Try

	End Function

	Public Function Catalogo_EliminaParametrosInactivo(pEmp_Id As Integer, pCadena_Id As Integer) As Boolean

		Try
			' Clears the account and account name in entry definitions that point at a catalog
			' account now inactive. It is only meaningful after Catalogo_Inactiva and the
			' Catalogo_Actualiza calls have settled each account's Estado.
			Dim lUpd As New TUpdate(_Transaccion.Conexion)

			lUpd.Table = "CON_Asiento_Definicion"
			lUpd.SetValue("Asiento_Cuenta_Conta", New TValue(""))
			lUpd.SetValue("Asiento_Cuenta_Conta_Nombre", New TValue(""))
			' The update joins definitions (A), catalog (B) and branches (C). The filters below
			' tie them together, so only definitions of branches in the given chain are touched.
			lUpd.From(New TFrom("CON_Asiento_Definicion", "A", True))
			lUpd.From(New TFrom("SAP_Catalogo", "B", True))
			lUpd.From(New TFrom("Sucursal", "C", True))
			lUpd.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
			lUpd.Where(New TField("B", "Cadena_Id"), OperadoresFiltros.Igual, New TValue(pCadena_Id))
			' A definition is matched to its branch by company and Suc_id. The branch is then
			' matched to the catalog by chain, and the definition to the catalog by company.
			lUpd.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
			lUpd.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TField("C", "Suc_id"))

			lUpd.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
			lUpd.Where(New TField("C", "Cadena_Id"), OperadoresFiltros.Igual, New TField("B", "Cadena_Id"))

			' The link to the catalog is the account number text in Asiento_Cuenta_Conta compared
			' with B.Cuenta, not the catalog ID.
			lUpd.Where(New TField("A", "Asiento_Cuenta_Conta"), OperadoresFiltros.Igual, New TField("B", "Cuenta"))
			' Only accounts whose Estado is 0 qualify, so definitions pointing at active accounts
			' keep their values.
			lUpd.Where(New TField("B", "Estado"), OperadoresFiltros.Igual, New TValue(0))

			' Definitions of type "CC" are left out here. CentroCosto_EliminaParametrosInactivo
			' clears those against the cost-center catalog instead.
			lUpd.Where(New TField("A", "Asiento_Tipo"), OperadoresFiltros.Diferente, New TValue("CC"))
			
			If lUpd.Execute Then
				Return True
			Else
				' The error is logged but not copied to _MsgError.
				Save_Msg(Me, lUpd.MSG_Error, "Catalogo_EliminaParametrosInactivo")
				Return False

			End If

		Catch ex As Exception
			Return False
		End Try

	End Function

	'
	'  Se inactivan las tarjetas que no vienen en la interfaz de SAP
	'
	Public Function Tarjeta_Inactiva(ByVal pEmp_Id As Integer, ByVal pCadena_Id As Integer) As Boolean

		' Filters on the company only. pCadena_Id is accepted but not used, so every card of the
		' company is switched off, and Tarjeta_Actualiza reactivates each card it receives.
		Dim lUpd As New TUpdate(_Transaccion.Conexion)

		lUpd.Table = "Tarjeta"
		lUpd.SetValue("Tarjeta_Activa", New TValue(False))
		lUpd.SetValue("Tarjeta_Fec_Actualizacion", New TValue(Now))
		lUpd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))

		If lUpd.Execute Then
			Return True
		Else
			Return False
		End If

	End Function

	'
	'  Se inactivan las Monedas que no vienen en la interfaz de SAP
	'
	Public Function Moneda_Inactiva(ByVal pEmp_Id As Integer, ByVal pCadena_Id As Integer) As Boolean

		' Like Tarjeta_Inactiva, this filters on the company only and ignores pCadena_Id.
		' Moneda_Actualiza restores the flag from its pActiva argument.
		Dim lUpd As New TUpdate(_Transaccion.Conexion)

		lUpd.Table = "Moneda"
		lUpd.SetValue("Moneda_Activa", New TValue(False))
		lUpd.SetValue("Moneda_Fec_Actualizacion", New TValue(Now))
		lUpd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))

		If lUpd.Execute Then
			Return True
		Else
			Return False
		End If

	End Function

	'
	'  Se inactivan los Tipo Asiento que no vienen en la interfaz de SAP
	'
	Public Function TipoAsiento_Inactiva(ByVal pEmp_Id As Integer, ByVal pCadena_Id As Integer) As Boolean

		' Switches off every entry type of the company and chain. TipoAsiento_Actualiza always
		' writes Estado True, so every type sent afterwards becomes active.
		Dim lUpd As New TUpdate(_Transaccion.Conexion)

		lUpd.Table = "SAP_TipoAsiento"
		lUpd.SetValue("Estado", New TValue(False))
		lUpd.SetValue("Fecha_Actualizacion", New TValue(Now))
		lUpd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
		lUpd.Where(New TField("Cadena_id"), OperadoresFiltros.Igual, New TValue(pCadena_Id))

		If lUpd.Execute Then
			Return True
		Else
			Return False
		End If

	End Function

	'
	'  Se inactivan los proveedores que no vienen en la interfaz de SAP
	'
	Public Function Proveedor_Inactiva(ByVal pEmp_Id As Integer, ByVal pCadena_Id As Integer) As Boolean

		' Covers every supplier of the chain, including those without an interface code. The
		' client counterpart, by contrast, spares those rows.
		Dim lUpd As New TUpdate(_Transaccion.Conexion)

		lUpd.Table = "Proveedor"
		lUpd.SetValue("Proveedor_Activo", New TValue(False))
		lUpd.SetValue("Prov_Fec_Actualizacion", New TValue(Now))
		lUpd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
		lUpd.Where(New TField("Cadena_id"), OperadoresFiltros.Igual, New TValue(pCadena_Id))

		If lUpd.Execute Then
			Return True
		Else
			Return False
		End If

	End Function

	'
	'  Se inactivan los centros de costo que no vienen en la interfaz de SAP
	'
	Public Function CentroCosto_Inactiva(ByVal pEmp_Id As Integer, ByVal pCadena_Id As Integer) As Boolean

		' Switches off every cost center of the company and chain. Estado is written as 0, which
		' is the value CentroCosto_EliminaParametrosInactivo later looks for.
		Dim lUpd As New TUpdate(_Transaccion.Conexion)

		lUpd.Table = "SAP_Catalogo_Centro_Costo"
		lUpd.SetValue("Estado", New TValue(0))
		lUpd.SetValue("Fecha_Actualizacion", New TValue(Now))
		lUpd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
		lUpd.Where(New TField("Cadena_id"), OperadoresFiltros.Igual, New TValue(pCadena_Id))

		If lUpd.Execute Then
			Return True
		Else
			Return False
		End If

	End Function

	Public Function CentroCosto_EliminaParametrosInactivo(pEmp_Id As Integer, pCadena_Id As Integer) As Boolean

		Try
			' This mirrors Catalogo_EliminaParametrosInactivo, using the cost-center catalog as B.
			' It clears account fields only in definitions of type "CC" whose value names a cost
			' center that is now inactive.
			Dim lUpd As New TUpdate(_Transaccion.Conexion)

			lUpd.Table = "CON_Asiento_Definicion"
			lUpd.SetValue("Asiento_Cuenta_Conta", New TValue(""))
			lUpd.SetValue("Asiento_Cuenta_Conta_Nombre", New TValue(""))
			lUpd.From(New TFrom("CON_Asiento_Definicion", "A", True))
			lUpd.From(New TFrom("SAP_Catalogo_Centro_Costo", "B", True))
			lUpd.From(New TFrom("Sucursal", "C", True))
			lUpd.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
			lUpd.Where(New TField("B", "Cadena_Id"), OperadoresFiltros.Igual, New TValue(pCadena_Id))
			lUpd.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
			lUpd.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TField("C", "Suc_id"))

			lUpd.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
			lUpd.Where(New TField("C", "Cadena_Id"), OperadoresFiltros.Igual, New TField("B", "Cadena_Id"))

			' The definition's account field is compared with B.Centro_Costo, so for "CC" rows
			' that field holds a cost-center code.
			lUpd.Where(New TField("A", "Asiento_Cuenta_Conta"), OperadoresFiltros.Igual, New TField("B", "Centro_Costo"))
			lUpd.Where(New TField("B", "Estado"), OperadoresFiltros.Igual, New TValue(0))

			' Restricting to "CC" makes this the exact complement of the catalog variant, which
			' excludes "CC". The two calls together cover every definition type.
			lUpd.Where(New TField("A", "Asiento_Tipo"), OperadoresFiltros.Igual, New TValue("CC"))

			If lUpd.Execute Then
				Return True
			Else
				Save_Msg(Me, lUpd.MSG_Error, "CentroCosto_EliminaParametrosInactivo")
				Return False

			End If

		Catch ex As Exception
			Return False
		End Try

	End Function

	Public Function CentroCosto_Utiliza(pEmp_Id As Integer, pCadena_Id As Integer, pUtiliza_CC As Boolean) As Boolean
		' Stores whether the chain works with cost centers as a Boolean on its Cadena row. If no
		' row matches company and chain, nothing changes and it still returns True.
		Dim lUpd As New TUpdate(_Transaccion.Conexion)

		lUpd.Table = "Cadena"
		lUpd.SetValue("Cadena_UtilizaCentroCosto", New TValue(pUtiliza_CC))
		lUpd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
		lUpd.Where(New TField("Cadena_id"), OperadoresFiltros.Igual, New TValue(pCadena_Id))

		If lUpd.Execute Then
			Return True
		Else
			Return False
		End If
	End Function

	'
	'  Se inactivan los Vendedors que no vienen en la interfaz de SAP
	'
	Public Function Vendedor_Inactiva(ByVal pEmp_Id As Integer, ByVal pCadena_Id As Integer) As Boolean

		' Switches off every seller of the company and chain. Vendedor_Actualiza restores the flag
		' by sign of pActivo.
		Dim lUpd As New TUpdate(_Transaccion.Conexion)

		lUpd.Table = "Vendedor"
		lUpd.SetValue("Vendedor_Activo", New TValue(0))
		lUpd.SetValue("Vendedor_Fec_Actualizacion", New TValue(Now))
		lUpd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
		lUpd.Where(New TField("Cadena_id"), OperadoresFiltros.Igual, New TValue(pCadena_Id))

		If lUpd.Execute Then
			Return True
		Else
			Return False
		End If

	End Function

	' ------------------------------------------
	'  Actualiza informacion de la tarjeta
	' ------------------------------------------
	'
	Public Function Tarjeta_Actualiza(ByVal pEmp_Id As Integer, ByVal pCodigo_Interfaz As String, ByVal pTarjeta_Nombre As String) As Boolean
		' The existing card is found by company and interface code only, so cards are shared
		' across chains.
		Dim lQry As New TQuery(_Transaccion.Conexion)

		lQry.Selected(New TField("A", "Tarjeta_Id"))
		lQry.From(New TFrom("Tarjeta", "A", True))
		lQry.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
		lQry.Where(New TField("Codigo_Interfaz"), OperadoresFiltros.Igual, New TValue(pCodigo_Interfaz))

		If lQry.Open Then
			If lQry.RowCount > 0 Then
				' The found id is kept in ColTarjeta before the update, so the caller can read it
				' even if the update fails.
				_ColTarjeta.Tarjeta_Id = CInt(lQry.Data.Rows(0).Item("Tarjeta_Id"))

				Dim lUpd As New TUpdate(_Transaccion.Conexion)

				lUpd.Table = "Tarjeta"
				lUpd.SetValue("Tarjeta_Nombre", New TValue(pTarjeta_Nombre))
				lUpd.SetValue("Tarjeta_Fec_Actualizacion", New TValue(Now))
				' The update always marks the card active. Receiving a card is enough to undo
				' Tarjeta_Inactiva.
				lUpd.SetValue("Tarjeta_Activa", New TValue(True))
				lUpd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
				' The update filters by interface code, not by the id just read. Every card of the
				' company with this code gets the new name.
				lUpd.Where(New TField("Codigo_Interfaz"), OperadoresFiltros.Igual, New TValue(pCodigo_Interfaz))

				If lUpd.Execute Then
					If lUpd.RowAfected = 0 Then
					End If

				Else
					Save_Msg(Me, lUpd.MSG_Error, "Tarjeta_Actualiza")
					_MsgError = lUpd.MSG_Error
					Return False

				End If
			Else

				Dim lInsert As New TInsert(_Transaccion.Conexion)

				' New cards take a company-wide MAX plus one. A failed MAX query throws out of
				' this method.
				_ColTarjeta.Tarjeta_Id = GetNext_IdentityTarjeta(pEmp_Id)
				
				lInsert.Table = "Tarjeta"
				lInsert.Into("Emp_Id", New TValue(pEmp_Id))
				lInsert.Into("Tarjeta_Id", New TValue(_ColTarjeta.Tarjeta_Id))
				lInsert.Into("Tarjeta_Nombre", New TValue(pTarjeta_Nombre))
				lInsert.Into("Codigo_Interfaz", New TValue(pCodigo_Interfaz))
				lInsert.Into("Tarjeta_Fec_Actualizacion", New TValue(Now))
				lInsert.Into("Tarjeta_Activa", New TValue(True))

				If lInsert.Execute Then
					Return True

				Else
					Save_Msg(Me, lInsert.MSG_Error, "Tarjeta_Actualiza")
					_MsgError = lInsert.MSG_Error
					Return False

				End If
			End If

		Else
			Save_Msg(Me, lQry.MSG_Error, "Tarjeta_Actualiza")
			_MsgError = lQry.MSG_Error
			Return False

		End If

		' Reached only after a successful update.
		Return True
	End Function

	' ------------------------------------------
	'  Actualiza informacion de la moneda
	' ------------------------------------------
	'
	Public Function Moneda_Actualiza(ByVal pEmp_Id As Integer, ByVal pCodigo_Interfaz As String, ByVal pMoneda_Nombre As String, _
																		ByVal pMoneda_local As Boolean, ByVal pActiva As Integer) As Boolean
		' Update-then-insert upsert keyed on company and interface code. After either path
		' succeeds it runs an extra step for the local currency, so no early return is taken on a
		' successful insert.
		Dim lUpd As New TUpdate(_Transaccion.Conexion)

		lUpd.Table = "Moneda"
		lUpd.SetValue("Moneda_Nombre", New TValue(pMoneda_Nombre))
		lUpd.SetValue("Moneda_Local", New TValue(pMoneda_local))
		lUpd.SetValue("Moneda_Activa", New TValue(pActiva > 0))
		lUpd.SetValue("Moneda_Fec_Actualizacion", New TValue(Now))
		lUpd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
		lUpd.Where(New TField("Codigo_Interfaz"), OperadoresFiltros.Igual, New TValue(pCodigo_Interfaz))

		If lUpd.Execute Then
			If lUpd.RowAfected = 0 Then
				Dim lInsert As New TInsert(_Transaccion.Conexion)

				' The new id is company-wide MAX plus one, stored in ColMoneda and in the inserted
				' row.
				_ColMoneda.Moneda_Id = GetNext_IdentityMoneda(pEmp_Id)

				lInsert.Table = "Moneda"
				lInsert.Into("Emp_Id", New TValue(pEmp_Id))
				lInsert.Into("Moneda_Id", New TValue(_ColMoneda.Moneda_Id))
				lInsert.Into("Moneda_Nombre", New TValue(pMoneda_Nombre))
				lInsert.Into("Moneda_Local", New TValue(pMoneda_local))
				' The symbol is the first character of the name, so a name "Dolar" gives "D". An
				' empty name makes Substring throw, which nothing here catches.
				lInsert.Into("Moneda_Simbolo", New TValue(pMoneda_Nombre.Substring(0, 1)))
				lInsert.Into("Codigo_Interfaz", New TValue(pCodigo_Interfaz))
				lInsert.Into("Moneda_Activa", New TValue(pActiva > 0))
				lInsert.Into("Moneda_Fec_Actualizacion", New TValue(Now))

				' Success here falls through to the local-currency step below.
				If lInsert.Execute Then
					' Sin problemas

				Else
					Save_Msg(Me, lInsert.MSG_Error, "Moneda_Actualiza")
					_MsgError = lInsert.MSG_Error
					Return False

				End If
			End If

			' For the local currency, the company parameter "Moneda_Local" is set to this
			' currency's id. This runs after both the update and the insert path.
			If pMoneda_local = True Then 'Es moneda local
				' The id is read back from the interface code. The helper returns 1 when the code
				' is not found or the query fails.
				_ColMoneda.Moneda_Id = Moneda_Id(pEmp_Id, pCodigo_Interfaz)
				' Clear empties the earlier builder so it can be reused for the Parametro table,
				' without the Moneda filters carrying over.
				lUpd.Clear()
				lUpd.Table = "Parametro"
				lUpd.SetValue("Parametro_Valor", New TValue(_ColMoneda.Moneda_Id))
				lUpd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
				lUpd.Where(New TField("Parametro_Nombre"), OperadoresFiltros.Igual, New TValue("Moneda_Local"))

				' Only a failed statement returns False. If no "Moneda_Local" parameter row
				' exists, zero rows change and the method still returns True.
				If Not lUpd.Execute Then
					Save_Msg(Me, lUpd.MSG_Error, "Moneda_Actualiza")
					_MsgError = lUpd.MSG_Error
					Return False
				End If

			End If

			Return True
		Else
			Save_Msg(Me, lUpd.MSG_Error, "Moneda_Actualiza")
			_MsgError = lUpd.MSG_Error
			Return False

		End If

	End Function

	' ------------------------------------------
	'  Actualiza informacion del Tipo de Asiento
	' ------------------------------------------
	'
	Public Function TipoAsiento_Actualiza(ByVal pEmp_Id As Integer, ByVal pCadena_Id As Integer, ByVal pID As String, ByVal pNombre As String) As Boolean

		' Upsert keyed on company, chain and text ID. Estado is always written True, so any type
		' sent here is active after TipoAsiento_Inactiva.
		Dim lUpd As New TUpdate(_Transaccion.Conexion)

		lUpd.Table = "SAP_TipoAsiento"
		lUpd.SetValue("Nombre", New TValue(pNombre))
		lUpd.SetValue("Estado", New TValue(True))
		lUpd.SetValue("Fecha_Actualizacion", New TValue(Now))

		lUpd.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
		lUpd.Where(New TField("Cadena_id"), OperadoresFiltros.Igual, New TValue(pCadena_Id))
		lUpd.Where(New TField("ID"), OperadoresFiltros.Igual, New TValue(pID))


		If lUpd.Execute Then

			' No row had this ID, so it is inserted with the same name, state and timestamp.
			If lUpd.RowAfected = 0 Then
				' No existia la Tipo Asiento entonces la inserta
				Dim lIns As New TInsert(_Transaccion.Conexion)

				lIns.Table = "SAP_TipoAsiento"

				lIns.Into("Emp_Id", New TValue(pEmp_Id))
				lIns.Into("Cadena_Id", New TValue(pCadena_Id))
				lIns.Into("ID", New TValue(pID))
				lIns.Into("Nombre", New TValue(pNombre))
				lIns.Into("Estado", New TValue(True))
				lIns.Into("Fecha_Actualizacion", New TValue(Now))

				If lIns.Execute Then

					Return True
				Else

					Save_Msg(Me, lIns.MSG_Error, "TipoAsiento_Actualiza")
					_MsgError = lIns.MSG_Error

					Return False

				End If
			Else

				Return True
			End If
		Else

			Save_Msg(Me, lUpd.MSG_Error, "TipoAsiento_Actualiza")

			_MsgError = lUpd.MSG_Error
			Return False

		End If

	End Function

	' ------------------------------------------
	'  Actualiza informacion de la proveedor
	' ------------------------------------------
	'
	Public Function Proveedor_Actualiza(ByVal pEmp_Id As Integer, ByVal pCadena As Integer, ByVal pCodigo_Interfaz As String, ByVal pProvNombre As String, _
																			ByVal pProvCedula As String, ByVal pProvDireccion As String, ByVal pProvEmail As String, _
																			ByVal pProvFax As String, ByVal pProvTelefono As String, ByVal pProvRazonSocial As String, _
																			ByVal pActivo As Integer) As Boolean

		' Category and subcategory start at 1 and stay 1 unless SubCategoria finds a row for the
		' company.
		Dim pCategoria As Integer = 1
		Dim pSubCategoria As Integer = 1
		

		' Existing suppliers are found by company, chain and interface code. The returned Prov_id
		' is kept for the caller before any write.
		Dim lQry As New TQuery(_Transaccion.Conexion)

		lQry.Selected(New TField("A", "Prov_id"))
		lQry.From(New TFrom("Proveedor", "A", True))
		lQry.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
		lQry.Where(New TField("Cadena_id"), OperadoresFiltros.Igual, New TValue(pCadena))
		lQry.Where(New TField("Codigo_Interfaz"), OperadoresFiltros.Igual, New TValue(pCodigo_Interfaz))

		If lQry.Open Then
			If lQry.RowCount > 0 Then
				_ColProveedor.Prov_Id = CInt(lQry.Data.Rows(0).Item("Prov_id"))

				Dim lUpd As New TUpdate(_Transaccion.Conexion)

				lUpd.Table = "Proveedor"
				lUpd.SetValue("Prov_Nombre", New TValue(pProvNombre))
				lUpd.SetValue("Prov_Cedula", New TValue(pProvCedula))
				lUpd.SetValue("Prov_Direccion", New TValue(pProvDireccion))
				lUpd.SetValue("Prov_Email", New TValue(pProvEmail))
				lUpd.SetValue("Prov_Fax", New TValue(pProvFax))
				lUpd.SetValue("Prov_Telefono", New TValue(pProvTelefono))
				lUpd.SetValue("Prov_Razon_Social", New TValue(pProvRazonSocial))

				lUpd.SetValue("Prov_Fec_Actualizacion", New TValue(Now))
				lUpd.SetValue("Proveedor_Activo", New TValue(pActivo > 0))
				lUpd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
				lUpd.Where(New TField("Cadena_id"), OperadoresFiltros.Igual, New TValue(pCadena))
				' The update filters by interface code, so every supplier of the chain with this
				' code receives the new data.
				lUpd.Where(New TField("Codigo_Interfaz"), OperadoresFiltros.Igual, New TValue(pCodigo_Interfaz))

				If lUpd.Execute Then
					If lUpd.RowAfected = 0 Then
					End If

				Else
					Save_Msg(Me, lUpd.MSG_Error, "Proveedor_Actualiza")
					_MsgError = lUpd.MSG_Error
					Return False

				End If
			Else

				Dim lInsert As New TInsert(_Transaccion.Conexion)

				' As in Cliente_Actualiza, a "Cosecutivo" table left by a previous counter call
				' must go before Contador_Cadena_Sig adds its own.
				If _Data.Tables.Contains("Cosecutivo") Then
					_Data.Tables.Remove("Cosecutivo")
				End If

				' The counter key is "PROVEEDOR". Chain 2 with counter 7 gives 2 * 10000000 + 7 =
				' 20000007 on the next line.
				_ColProveedor.Prov_Id = Contador_Cadena_Sig(pEmp_Id, pCadena, "PROVEEDOR")
				_ColProveedor.Prov_Id = _ColProveedor.Prov_Id + (pCadena * 10000000)
				' SubCategoria overwrites both ByRef values with the first row found for the
				' company. On no row or any error they keep their default of 1.
				SubCategoria(pEmp_Id, pCategoria, pSubCategoria)

				lInsert.Table = "Proveedor"
				lInsert.Into("Emp_Id", New TValue(pEmp_Id))
				lInsert.Into("Cadena_id", New TValue(pCadena))
				lInsert.Into("Prov_Id", New TValue(_ColProveedor.Prov_Id))
				lInsert.Into("Prov_Nombre", New TValue(pProvNombre))
				lInsert.Into("Categoria_Id", New TValue(pCategoria))
				lInsert.Into("SubCategoria_Id", New TValue(pSubCategoria))
				lInsert.Into("Codigo_Interfaz", New TValue(pCodigo_Interfaz))
				lInsert.Into("Prov_Cedula", New TValue(pProvCedula))
				lInsert.Into("Prov_Direccion", New TValue(pProvDireccion))
				lInsert.Into("Prov_Email", New TValue(pProvEmail))
				lInsert.Into("Prov_Fax", New TValue(pProvFax))
				lInsert.Into("Prov_Telefono", New TValue(pProvTelefono))
				lInsert.Into("Prov_Razon_Social", New TValue(pProvRazonSocial))
				lInsert.Into("Prov_Fec_Actualizacion", New TValue(Now))
				lInsert.Into("Proveedor_Activo", New TValue(pActivo > 0))

				If lInsert.Execute Then
					' The supplier row is already written when this second insert runs. If the
					' agency insert fails, the method returns False but the supplier row stays.
					lInsert.Clear()

					lInsert.Table = "Proveedor_Agencia"
					lInsert.Into("Emp_Id", New TValue(pEmp_Id))
					lInsert.Into("Prov_Id", New TValue(_ColProveedor.Prov_Id))
					' Each new supplier gets one agency with Agencia_Id 1, copying its name,
					' cedula and contact data. The remaining agency fields start empty or at 0.
					lInsert.Into("Agencia_Id", New TValue(1))
					lInsert.Into("Agencia_Nombre", New TValue(pProvNombre))
					lInsert.Into("Agencia_Cedula", New TValue(pProvCedula))
					lInsert.Into("Agencia_Direccion", New TValue(pProvDireccion))
					lInsert.Into("Agencia_Email", New TValue(pProvEmail))
					lInsert.Into("Agencia_Fax", New TValue(pProvFax))
					lInsert.Into("Agencia_Telefono", New TValue(pProvTelefono))
					lInsert.Into("Agencia_Administrador", New TValue(""))
					lInsert.Into("Agencia_GLN", New TValue(""))
					lInsert.Into("Agencia_Fec_Actualizacion", New TValue(Now))
					lInsert.Into("Agencia_distribuye", New TValue(0))
					lInsert.Into("Agencia_descuento_financiero", New TValue(0))
					lInsert.Into("Agencia_dias_reposicion", New TValue(0))

					If lInsert.Execute Then
						Return True
					Else
						Save_Msg(Me, lInsert.MSG_Error, "Proveedor_Actualiza")
						_MsgError = lInsert.MSG_Error
						Return False
					End If

				Else
					Save_Msg(Me, lInsert.MSG_Error, "Proveedor_Actualiza")
					_MsgError = lInsert.MSG_Error
					Return False
				End If
			End If

		Else
			Save_Msg(Me, lQry.MSG_Error, "Proveedor_Actualiza")
			_MsgError = lQry.MSG_Error
			Return False
		End If

		Return True
	End Function

	Public Function Vendedor_Actualiza(ByVal pEmp_Id As Integer, ByVal pCadena_id As Integer, ByVal pCodigo_Interfaz As String, ByVal pVendedorNombre As String, _
																			ByVal pVendedorApellido1 As String, ByVal pVendedorApellido2 As String, ByVal pActivo As Integer) As Boolean


		' Existing sellers are found by company, chain and interface code, the same pattern as
		' clients and suppliers.
		Dim lQry As New TQuery(_Transaccion.Conexion)

		lQry.Selected(New TField("A", "Vendedor_Id"))
		lQry.From(New TFrom("Vendedor", "A", True))
		lQry.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
		lQry.Where(New TField("Cadena_id"), OperadoresFiltros.Igual, New TValue(pCadena_id))
		lQry.Where(New TField("Codigo_Interfaz"), OperadoresFiltros.Igual, New TValue(pCodigo_Interfaz))

		If lQry.Open Then
			If lQry.RowCount > 0 Then
				_ColVendedor.Vendedor_Id = CInt(lQry.Data.Rows(0).Item("Vendedor_Id"))

				Dim lUpd As New TUpdate(_Transaccion.Conexion)

				lUpd.Table = "Vendedor"
				lUpd.SetValue("Vendedor_Nombre", New TValue(pVendedorNombre))
				lUpd.SetValue("Vendedor_Apellido1", New TValue(pVendedorApellido1))
				lUpd.SetValue("Vendedor_Apellido2", New TValue(pVendedorApellido2))
				' The full name joins the three parts with single spaces: "A", "B", "C" gives "A B
				' C". An empty second surname leaves a trailing space, "A B ".
				lUpd.SetValue("Vendedor_Nombre_Completo", New TValue(pVendedorNombre & " " & pVendedorApellido1 & " " & pVendedorApellido2))
				lUpd.SetValue("Vendedor_Fec_Actualizacion", New TValue(Now))
				lUpd.SetValue("Vendedor_Activo", New TValue(pActivo > 0))
				lUpd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
				lUpd.Where(New TField("Cadena_Id"), OperadoresFiltros.Igual, New TValue(pCadena_id))
				lUpd.Where(New TField("Codigo_Interfaz"), OperadoresFiltros.Igual, New TValue(pCodigo_Interfaz))

				If lUpd.Execute Then
					If lUpd.RowAfected = 0 Then
					End If

				Else
					Save_Msg(Me, lUpd.MSG_Error, "Vendedor_Actualiza")
					_MsgError = lUpd.MSG_Error
					Return False

				End If
			Else

				Dim lInsert As New TInsert(_Transaccion.Conexion)

				If _Data.Tables.Contains("Cosecutivo") Then
					_Data.Tables.Remove("Cosecutivo")
				End If

				' The counter key is "VENDEDOR", and the chain offset on the next line works as
				' for clients. Chain 1 with counter 12 gives 10000012.
				_ColVendedor.Vendedor_Id = Contador_Cadena_Sig(pEmp_Id, pCadena_id, "VENDEDOR")
				_ColVendedor.Vendedor_Id = _ColVendedor.Vendedor_Id + (pCadena_id * 10000000)


				lInsert.Table = "Vendedor"
				lInsert.Into("Emp_Id", New TValue(pEmp_Id))
				lInsert.Into("Cadena_id", New TValue(pCadena_id))
				lInsert.Into("Vendedor_Id", New TValue(_ColVendedor.Vendedor_Id))
				lInsert.Into("Vendedor_Nombre", New TValue(pVendedorNombre))
				lInsert.Into("Vendedor_Apellido1", New TValue(pVendedorApellido1))
				lInsert.Into("Vendedor_Apellido2", New TValue(pVendedorApellido2))
				lInsert.Into("Vendedor_Nombre_Completo", New TValue(pVendedorNombre & " " & pVendedorApellido1 & " " & pVendedorApellido2))
				lInsert.Into("Vendedor_Activo", New TValue(pActivo > 0))
				lInsert.Into("Codigo_Interfaz", New TValue(pCodigo_Interfaz))
				lInsert.Into("Vendedor_Fec_Actualizacion", New TValue(Now))

				If lInsert.Execute Then
					Return True
				Else
					Save_Msg(Me, lInsert.MSG_Error, "Vendedor_Actualiza")
					_MsgError = lInsert.MSG_Error
					Return False
				End If
			End If

		Else
			Save_Msg(Me, lQry.MSG_Error, "Proveedor_Actualiza")
			_MsgError = lQry.MSG_Error
			Return False
		End If

		Return True
	End Function

	' ------------------------------------------
	'  Actualiza informacion del Centro de Costo
	' ------------------------------------------
	'
	Public Function CentroCosto_Actualiza(ByVal pEmp_Id As Integer, ByVal pCadena_Id As Integer, ByVal pID As String, ByVal pCentro_Costo As String, _
																		ByVal pNombre As String, ByVal pPadres As String, ByVal pNivel As Integer, _
																		ByVal pActivo As Integer, _
																		ByVal pDimension_ID As Integer, ByVal pDimension_Nombre As String) As Boolean
		' Upsert keyed on company, chain and text ID, like Catalogo_Actualiza, with two extra
		' dimension columns. Centro_Costo itself can change while the ID keeps the row.
		Dim lUpd As New TUpdate(_Transaccion.Conexion)

		lUpd.Table = "SAP_Catalogo_Centro_Costo"
		lUpd.SetValue("Centro_Costo", New TValue(pCentro_Costo))
		lUpd.SetValue("Nombre", New TValue(pNombre))
		lUpd.SetValue("Padres", New TValue(pPadres))
		lUpd.SetValue("Nivel", New TValue(pNivel))
		lUpd.SetValue("Estado", New TValue(pActivo > 0))
		lUpd.SetValue("Fecha_Actualizacion", New TValue(Now))
		' The dimension id and name are written on both paths, so a cost center moved to another
		' dimension is updated in place.
		lUpd.SetValue("Dimension_ID", New TValue(pDimension_ID))
		lUpd.SetValue("Dimension_Nombre", New TValue(pDimension_Nombre))

		lUpd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
		lUpd.Where(New TField("Cadena_Id"), OperadoresFiltros.Igual, New TValue(pCadena_Id))
		lUpd.Where(New TField("ID"), OperadoresFiltros.Igual, New TValue(pID))

		If lUpd.Execute Then
			If lUpd.RowAfected = 0 Then
				' No existia el centro de costo entonces la inserta
				Dim lIns As New TInsert(_Transaccion.Conexion)

				lIns.Table = "SAP_Catalogo_Centro_Costo"
				lIns.Into("Emp_Id", New TValue(pEmp_Id))
				lIns.Into("Cadena_Id", New TValue(pCadena_Id))
				lIns.Into("ID", New TValue(pID))
				lIns.Into("Centro_Costo", New TValue(pCentro_Costo))
				lIns.Into("Nombre", New TValue(pNombre))
				lIns.Into("Padres", New TValue(pPadres))
				lIns.Into("Nivel", New TValue(pNivel))
				lIns.Into("Estado", New TValue(pActivo > 0))
				lIns.Into("Fecha_Actualizacion", New TValue(Now))

				lIns.Into("Dimension_ID", New TValue(pDimension_ID))
				lIns.Into("Dimension_Nombre", New TValue(pDimension_Nombre))

				If lIns.Execute Then
					Return True
				Else
					Save_Msg(Me, lIns.MSG_Error, "CentroCosto_Actualiza")
					_MsgError = lIns.MSG_Error
					Return False
				End If
			Else
				Return True
			End If
		Else
			Save_Msg(Me, lUpd.MSG_Error, "CentroCosto_Actualiza")
			_MsgError = lUpd.MSG_Error
			Return False
		End If

	End Function

	' ------------------------------------------
	'  Actualiza informacion del Cambio de la moneda hoy
	' ------------------------------------------
	'
	Public Function MonedaCambio_Actualiza(ByVal pEmp_Id As Integer, ByVal pCadena_Id As Integer, ByVal pMoneda_Id As String, _
																				 ByVal pFecha As Date, ByVal pMonto As Double) As Boolean
		' One rate per company, currency and day. Sending a day again replaces its amount instead
		' of adding a row.
		Dim lUpd As New TUpdate(_Transaccion.Conexion)
		' pMoneda_Id is the interface code, translated to the local id. An unknown code or a
		' failed lookup gives id 1, so the rate is stored under currency 1.
		Dim lMoneda As Long = Moneda_Id(pEmp_Id, pMoneda_Id)

		lUpd.Table = "Moneda_Cambio"
		lUpd.SetValue("Cambio_Monto", New TValue(pMonto))
		lUpd.SetValue("Cambio_Fec_Actualizacion", New TValue(Now))

		lUpd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
		lUpd.Where(New TField("Moneda_Id"), OperadoresFiltros.Igual, New TValue(lMoneda))
		' The day key is the date formatted as year, month and day digits (yyyyMMdd), so the time
		' of day in pFecha is dropped.
		lUpd.Where(New TField("Fecha_Id"), OperadoresFiltros.Igual, New TValue(Format(pFecha, "yyyyMMdd")))

		If lUpd.Execute Then
			If lUpd.RowAfected = 0 Then
				Dim lIns As New TInsert(_Transaccion.Conexion)

				' No existia el tipo de cambio entonces lo inserta
				lIns.Table = "Moneda_Cambio"
				lIns.Into("Emp_Id", New TValue(pEmp_Id))
				lIns.Into("Moneda_Id", New TValue(lMoneda))
				lIns.Into("Fecha_Id", New TValue(Format(pFecha, "yyyyMMdd")))
				lIns.Into("Cambio_Monto", New TValue(pMonto))
				lIns.Into("Cambio_Fec_Actualizacion", New TValue(Now))

				If lIns.Execute Then
					Return True
				Else
					Save_Msg(Me, lIns.MSG_Error, "MonedaCambio_Actualiza")
					_MsgError = lIns.MSG_Error
					Return False
				End If
			Else
				Return True
			End If
		Else
			Save_Msg(Me, lUpd.MSG_Error, "MonedaCambio_Actualiza")
			_MsgError = lUpd.MSG_Error
			Return False
		End If

	End Function

	''' <summary>
	''' Removes all stored documents of one client in the chain, so the following
	''' Documento_x_Cliente_Agrega calls can load the full current set. A client with no documents
	''' still returns True.
	''' </summary>
	Public Function Documento_x_Cliente_Elimina(ByVal pEmp_Id As Integer, ByVal pCadena_Id As Integer, ByVal pCliente_id As String) As Boolean

		'Se borran los documentos del cliente para cargar todos los documentos
		Dim lUpd As New TDelete(_Transaccion.Conexion)

		lUpd.Table = "SAP_Documento_x_Cliente"
		lUpd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
		lUpd.Where(New TField("Cadena_Id"), OperadoresFiltros.Igual, New TValue(pCadena_Id))

		' The client id is compared as the String passed in, not as a local numeric Cliente_Id.
		lUpd.Where(New TField("Cliente_id"), OperadoresFiltros.Igual, New TValue(pCliente_id))

		If Not lUpd.Execute Then
			Save_Msg(Me, lUpd.MSG_Error, "Documento_x_Cliente_Elimina")
			_MsgError = lUpd.MSG_Error

			Return False
		Else
			Return True
		End If

	End Function

	''' <summary>
	''' Inserts one document row with no existence check. Calling it twice for the same document
	''' without first calling Documento_x_Cliente_Elimina relies on the table's keys to reject or
	''' duplicate it. The Boolean outcome is returned boxed as Object.
	''' </summary>
	Public Function Documento_x_Cliente_Agrega(ByVal pEmp_Id As Integer, ByVal pCadena_Id As Integer, ByVal pTipo_id As Integer, ByVal pDocumento_id As Long, _
																						 ByVal pCliente_id As String, ByVal pDxC_Numero As String, ByVal pDxC_Monto As Double, _
																						 ByVal pDxC_Saldo As Double, ByVal pDxC_Fecha As DateTime, ByVal pDxC_Vencimiento As DateTime, _
																						 ByVal pDxC_Moneda As String, ByVal pDxC_Concepto As String, _
																						 ByVal pDxC_PoseeNC As Boolean, _
																						 ByVal pDxC_Mora As Double, ByVal pDxC_Tramite As Integer, ByVal pDxC_Abono As Double, _
																						 ByVal pDxC_Modificada As Boolean) As Object
		'Se vuelven a cargar los documentos del cliente
		Dim lIns As New TInsert(_Transaccion.Conexion)

		' Every argument maps one-to-one to a column. Amounts, balance, arrears and payment are
		' stored as given, with no computation here.
		lIns.Table = "SAP_Documento_x_Cliente"

		lIns.Into("Emp_Id", New TValue(pEmp_Id))
		lIns.Into("Cadena_Id", New TValue(pCadena_Id))
		lIns.Into("Tipo_id", New TValue(pTipo_id))
		lIns.Into("Documento_id", New TValue(pDocumento_id))
		lIns.Into("Cliente_id", New TValue(pCliente_id))
		lIns.Into("DxC_Numero", New TValue(pDxC_Numero))
		lIns.Into("DxC_Monto", New TValue(pDxC_Monto))
		lIns.Into("DxC_Saldo", New TValue(pDxC_Saldo))
		lIns.Into("DxC_Fecha", New TValue(pDxC_Fecha))
		lIns.Into("DxC_Vencimiento", New TValue(pDxC_Vencimiento))
		lIns.Into("DxC_Moneda", New TValue(pDxC_Moneda))
		lIns.Into("DxC_Concepto", New TValue(pDxC_Concepto))
		lIns.Into("DxC_PoseeNC", New TValue(pDxC_PoseeNC))
		lIns.Into("DxC_Mora", New TValue(pDxC_Mora))
		lIns.Into("DxC_Tramite", New TValue(pDxC_Tramite))
		lIns.Into("DxC_Abono", New TValue(pDxC_Abono))
		lIns.Into("DxC_Modificada", New TValue(pDxC_Modificada))

		If lIns.Execute Then
			Return True
		Else
			Save_Msg(Me, lIns.MSG_Error, "Documento_x_Cliente_Agrega")
			_MsgError = lIns.MSG_Error
			Return False
		End If

	End Function

	'
	'-- --------------------------------------------------------------------
	'   ListKey 
	'-- --------------------------------------------------------------------
	'
	Public Overrides Function ListKey() As Boolean
		Try
			Return False
		Catch ex As Exception
			Return False
		End Try
	End Function

	'
	'-- --------------------------------------------------------------------
	'   List  
	'-- --------------------------------------------------------------------
	'
	Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
		Try
			Return False
		Catch ex As Exception
			Return False
		End Try
	End Function

	'
	' --------------------------------------------------------------------
	'   Load_Record
	' --------------------------------------------------------------------
	'
	Protected Overrides Sub Record_Load()
	End Sub

	'
	'-- --------------------------------------------------------------------
	'   Get_New_Id
	'-- --------------------------------------------------------------------
	'
	Protected Overrides Function GetNext_Identity() As Long
		' A fixed 1. The upserts in this class take their ids from the per-table helpers and the
		' chain counter instead.
		Return 1
	End Function

	''' <summary>
	''' Returns through its ByRef arguments the category and subcategory of the first
	''' SubCategoria_Proveedor row of the company. Any exception is swallowed, so the caller's
	''' values stay unchanged on error.
	''' </summary>
	Private Sub SubCategoria(pEmpresa As Integer, ByRef pCategoria As Integer, ByRef pSubCategoria As Integer)
		Try
			Dim lQry As New TQuery(_Transaccion.Conexion)

			lQry.Selected(New TField("A", "Categoria_Id"))
			lQry.Selected(New TField("A", "SubCategoria_Id"))
			lQry.From(New TFrom("SubCategoria_Proveedor ", "A", True))
			lQry.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpresa))

			If lQry.Open Then
				If lQry.RowCount > 0 Then
					' The row values are Objects converted implicitly to Integer. A NULL value
					' throws here and is absorbed by the empty Catch.
					pCategoria = lQry.Data.Rows(0).Item("Categoria_Id")
					pSubCategoria = lQry.Data.Rows(0).Item("SubCategoria_Id")
				End If
			End If
		Catch ex As Exception
		End Try
	End Sub


	''' <summary>
	''' Maps a currency interface code to its local Moneda_Id for one company. A missing row, a
	''' failed query or any exception all give 1.
	''' </summary>
	Private Function Moneda_Id(ByVal pEmpresa As Integer, ByVal pCod_Interface As String) As Long
		Try
			Dim lQry As New TQuery(_Transaccion.Conexion)

			lQry.Selected(New TField("A", "Moneda_Id"))
			lQry.From(New TFrom("Moneda", "A", True))
			lQry.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpresa))
			lQry.Where(New TField("Codigo_Interfaz"), OperadoresFiltros.Igual, New TValue(pCod_Interface))

			If lQry.Open Then
				If lQry.RowCount > 0 Then
					' The Object from the row is converted to Long on return. With several
					' currencies sharing a code, the first row wins.
					Return lQry.Data.Rows(0).Item("Moneda_Id")
				Else
					Return 1
				End If
			Else
				Return 1
			End If
		Catch ex As Exception
			Return 1
		End Try
	End Function

	' ------------------------------------------
	'  GetNext_Identity
	' ------------------------------------------
	'
	Private Function GetNext_IdentityBanco(ByVal pEmpresa As Integer) As Long

		' The largest Banco_Id of the company plus one, for example 12 gives 13. MAX over no rows
		' returns a single NULL, which maps to 1, and a failed query raises its error.
		Dim lQry As New TQuery(_Transaccion.Conexion)

		lQry.Selected(New TMax(New TField("A", "Banco_Id"), "Maximo"))
		lQry.From(New TFrom("Banco", "A", True))
		lQry.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpresa))

		If lQry.Open Then
			If IsDBNull(lQry.Data.Rows(0).Item("Maximo")) Then
				Return 1
			Else
				Return lQry.Data.Rows(0).Item("Maximo") + 1
			End If
		Else
			Throw New Exception(lQry.MSG_Error)
		End If

	End Function

	' ------------------------------------------
	'  GetNext_Identity
	' ------------------------------------------
	'
	Private Function GetNext_IdentityCliente(ByVal pEmpresa As Integer) As Long

		' Company-wide MAX plus one on Cliente_Id, the same scheme as the bank helper. It ignores
		' the chain, so the maximum covers every chain, including chain-offset ids such as
		' 30000045.
		Dim lQry As New TQuery(_Transaccion.Conexion)

		lQry.Selected(New TMax(New TField("A", "Cliente_Id"), "Maximo"))
		lQry.From(New TFrom("Cliente", "A", True))
		lQry.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpresa))

		If lQry.Open Then
			If IsDBNull(lQry.Data.Rows(0).Item("Maximo")) Then
				Return 1
			Else
				Return lQry.Data.Rows(0).Item("Maximo") + 1
			End If
		Else
			Throw New Exception(lQry.MSG_Error)
		End If

	End Function

	' ------------------------------------------
	'  GetNext_IdentityTarjeta
	' ------------------------------------------
	'
	Private Function GetNext_IdentityTarjeta(ByVal pEmpresa As Integer) As Long

		' Used by Tarjeta_Actualiza. The MAX covers all cards of the company, matching how cards
		' are looked up without a chain.
		Dim lQry As New TQuery(_Transaccion.Conexion)

		lQry.Selected(New TMax(New TField("A", "Tarjeta_Id"), "Maximo"))
		lQry.From(New TFrom("Tarjeta", "A", True))
		lQry.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpresa))

		If lQry.Open Then
			If IsDBNull(lQry.Data.Rows(0).Item("Maximo")) Then
				Return 1
			Else
				Return lQry.Data.Rows(0).Item("Maximo") + 1
			End If
		Else
			Throw New Exception(lQry.MSG_Error)
		End If

	End Function

	' ------------------------------------------
	'  GetNext_Identity
	' ------------------------------------------
	'
	Private Function GetNext_IdentityMoneda(ByVal pEmpresa As Integer) As Long

		' Used by Moneda_Actualiza. Ids are per company, so two companies can both hold currency
		' 1.
		Dim lQry As New TQuery(_Transaccion.Conexion)

		lQry.Selected(New TMax(New TField("A", "Moneda_Id"), "Maximo"))
		lQry.From(New TFrom("Moneda", "A", True))
		lQry.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpresa))

		If lQry.Open Then
			If IsDBNull(lQry.Data.Rows(0).Item("Maximo")) Then
				Return 1
			Else
				Return lQry.Data.Rows(0).Item("Maximo") + 1
			End If
		Else
			Throw New Exception(lQry.MSG_Error)
		End If

	End Function

	Private Function GetNext_IdentityImpuesto(ByVal pEmpresa As Integer) As Long

		' Next Impuesto_Id for the company by MAX plus one. A failed query throws with the driver
		' message.
		Dim lQry As New TQuery(_Transaccion.Conexion)

		lQry.Selected(New TMax(New TField("A", "Impuesto_Id"), "Maximo"))
		lQry.From(New TFrom("Impuesto", "A", True))
		lQry.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpresa))

		If lQry.Open Then
			If IsDBNull(lQry.Data.Rows(0).Item("Maximo")) Then
				Return 1
			Else
				Return lQry.Data.Rows(0).Item("Maximo") + 1
			End If
		Else
			Throw New Exception(lQry.MSG_Error)
		End If

	End Function

	' ------------------------------------------
	'  GetNext_Identity
	' ------------------------------------------
	'
	Private Function GetNext_IdentityCategoria(ByVal pEmpresa As Integer) As Long

		' Next Categoria_Id in Categoria_Proveedor for the company, with a NULL maximum giving 1.
		Dim lQry As New TQuery(_Transaccion.Conexion)

		lQry.Selected(New TMax(New TField("A", "Categoria_Id"), "Maximo"))
		lQry.From(New TFrom("Categoria_Proveedor", "A", True))
		lQry.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpresa))

		If lQry.Open Then
			If IsDBNull(lQry.Data.Rows(0).Item("Maximo")) Then
				Return 1
			Else
				Return lQry.Data.Rows(0).Item("Maximo") + 1
			End If
		Else
			Throw New Exception(lQry.MSG_Error)
		End If

	End Function

	' ------------------------------------------
	'  GetNext_Identity
	' ------------------------------------------
	'
	Private Function GetNext_IdentityProveedor(ByVal pEmpresa As Integer, ByVal pCadena As Integer) As Long

		' Scoped to company and chain. When the chain's supplier ids already carry the 10000000
		' offset, the result continues from there, so 20000007 gives 20000008.
		Dim lQry As New TQuery(_Transaccion.Conexion)

		lQry.Selected(New TMax(New TField("A", "Prov_Id"), "Maximo"))
		lQry.From(New TFrom("Proveedor", "A", True))
		lQry.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpresa))
		lQry.Where(New TField("Cadena_Id"), OperadoresFiltros.Igual, New TValue(pCadena))

		If lQry.Open Then
			If IsDBNull(lQry.Data.Rows(0).Item("Maximo")) Then
				Return 1
			Else
				Return lQry.Data.Rows(0).Item("Maximo") + 1
			End If
		Else
			Throw New Exception(lQry.MSG_Error)
		End If

	End Function

	' ------------------------------------------
	'  GetNext_Identity
	' ------------------------------------------
	'
	Private Function GetNext_IdentityVendedor(ByVal pEmpresa As Integer, ByVal pCadena As Integer) As Long

		' Scoped to company and chain like the supplier helper. A chain with no sellers gets 1,
		' without any chain offset.
		Dim lQry As New TQuery(_Transaccion.Conexion)

		lQry.Selected(New TMax(New TField("A", "Vendedor_Id"), "Maximo"))
		lQry.From(New TFrom("Vendedor", "A", True))
		lQry.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpresa))
		lQry.Where(New TField("Cadena_Id"), OperadoresFiltros.Igual, New TValue(pCadena))

		If lQry.Open Then
			If IsDBNull(lQry.Data.Rows(0).Item("Maximo")) Then
				Return 1
			Else
				Return lQry.Data.Rows(0).Item("Maximo") + 1
			End If
		Else
			Throw New Exception(lQry.MSG_Error)
		End If

	End Function


	''' <summary>
	''' Asks the stored procedure for the next counter value of a company, chain and key. It keeps
	''' the procedure's result in _Data as "Cosecutivo" and returns the Valor of the first row. Any
	''' failure is logged, stored in _MsgError and turned into -1.
	''' </summary>
	Public Function Contador_Cadena_Sig(ByVal pEmpresa As Integer, ByVal pCadena As Integer, ByVal pLlave As String) As Integer

		Try
			Dim lEntro As Boolean = False
			Dim lSP As New TStoreProcedure(_Transaccion.Conexion)

			' ResultData asks the procedure wrapper to keep the returned rows in lSP.Data, which
			' the code below reads.
			lSP.ResultData = True
			lSP.SpName = "CU_Contador_Cadena_Control"

			' The parameters are positional: company, chain, then the key text such as "Cliente",
			' "PROVEEDOR" or "VENDEDOR".
			lSP.Param(New TValue(pEmpresa))
			lSP.Param(New TValue(pCadena))
			lSP.Param(New TValue(pLlave))

			If Not lSP.Execute Then
				Throw New Exception(lSP.MSG_Error)
			End If

			' Adding the table under a fixed name means _Data may hold only one counter result at
			' a time. A second Add with "Cosecutivo" still present throws, lands in the Catch and
			' yields -1. This is why callers remove it first.
			lSP.Data.TableName = "Cosecutivo"
			_Data.Tables.Add(lSP.Data)

			' An empty result makes Rows(0) throw, which also yields -1. Otherwise the Object
			' value converts implicitly to Integer.
			Return lSP.Data.Rows(0).Item("Valor")
		Catch ex As Exception
			' The exception Source is passed where other calls pass the method name, so the log
			' entry is labelled with the failing component.
			WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Return -1
		End Try
	End Function

End Class
