' Builds email bodies from HTML fragments stored for each email type, and holds helpers for
' encrypting text and checking password strength. Each HTML_Correo_* method queries
' ufn_EsquemaEmail for the requested type over the shared transaction connection. It joins the
' fragments in section then position order, putting caller values only into fragments flagged for
' replacement. Encryption has two independent paths: Encriptar chains EncriptarString,
' StringToByteArray and ByteArrayToString over the fixed key constants, while EncriptarPL and
' DesencriptarPL are a TripleDES Base64 round trip keyed by Hash with a caller-supplied IV.
' VerificaComplejidad stands alone and reports the first password rule broken.
Imports System.IO
Imports System.Security.Cryptography
Imports WELVAVEX.AccesoDatos

Namespace WELVAVEX.PlanLealtad

	Public Class TGeneral
        Inherits WELVAVEX.AccesoTablas.TManagerTable


		'----------------------------------------------------------------------------------------------------
        'Constantes para Encriptar
        '----------------------------------------------------------------------------------------------------
        Const Valor_Llave As String = "12345678"
        ''' <summary>
        ''' Valor_Llave and Valor_Vector become the key and IV through ASCII encoding in
        ''' EncriptarString, so their lengths must suit the algorithm SymmetricAlgorithm.Create
        ''' returns.
        ''' </summary>
        Const Valor_Vector As String = "1234567890123456"
		''' <summary>
		''' Base64 text decoded into the TripleDES key for EncriptarPL and DesencriptarPL; once
		''' decoded it must be a key size TripleDES accepts, or setting Key throws.
		''' </summary>
		Const Hash As String = "REPLACE_WITH_BASE64_TRIPLEDES_KEY"


		Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
			MyBase.New(pConexion)
		End Sub

		Public Overrides Function Insert() As Boolean
			Try
			Catch ex As Exception
			End Try

			Return True
		End Function

		Public Overrides Function Modify() As Boolean
			Try
			Catch ex As Exception
				Return False
			End Try

			Return True
		End Function

		Public Overrides Function Remove() As Boolean
			Try
			Catch ex As Exception
				Return False
			End Try

			Return True
		End Function

		Public Overrides Function ListKey() As Boolean
			Try
			Catch ex As Exception
			End Try

			Return True
		End Function

		Public Overrides Function List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
			Try
			Catch ex As Exception
				Return False
			End Try

			Return True
		End Function

#Region "Plantillas HTML"
		'-------------------------------------------------------------------------------------------------------------
		Public Function HTML_Correo_Reiniciar(ByVal pTipoEmail As Integer, ByVal pSocio_id As Long, ByVal pMensaje As String) As String
			' Fragments come from ufn_EsquemaEmail with pTipoEmail concatenated into the call
			' text; sorting by section and then position fixes the order in which they join into
			' the body.
			Dim Tabla As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
			Dim MyRow As DataRow
			Dim pHTMLData As String = ""

			Dim PParametros As New Welvavex.Parametros.TParametrosGeneral(_Transaccion.Conexion)
			PParametros.Load()

			Tabla.Selected(New TField("A", "Email_Seccion", "Seccion"))
			Tabla.Selected(New TField("A", "Email_Html", "Html"))
			Tabla.Selected(New TField("A", "Email_Etiquetas", "Etiquetas"))
			Tabla.Selected(New TField("A", "Email_Cambiar_Posicion", "Cambiar_Posicion"))

			Tabla.From(New TFrom("ufn_EsquemaEmail(" & pTipoEmail & ")", "A", False))

			Tabla.OrdenBy("A", "Email_Seccion", TipoOrden.Ascendente)
			Tabla.OrdenBy("A", "Email_Posicion", TipoOrden.Ascendente)

			' If the query fails to open or returns no rows, the method returns an empty string
			' rather than throwing.
			If Tabla.Open() Then
				If Tabla.RowCount > 0 Then
					For Each MyRow In Tabla.Data.Rows
						' Only flagged rows are edited, and each only for the token named in its
						' Etiquetas; a flagged row whose tag matches no Case adds nothing to the
						' body. Tags are compared lowercased, so one stored as [MENSAJE] still
						' matches.
						If CBool(MyRow("Cambiar_Posicion")) Then
							Select Case MyRow("Etiquetas").ToString.ToLower

								Case "[Mensaje]".ToString.ToLower
									' Strings.Replace with CompareMethod.Text matches [Mensaje]
									' ignoring case, replaces every occurrence from position 1,
									' and inserts pMensaje as given, without HTML encoding.
									pHTMLData &= Microsoft.VisualBasic.Strings.Replace(MyRow("Html").ToString, "[Mensaje]", pMensaje, 1, -1, Microsoft.VisualBasic.CompareMethod.Text)

							End Select
						Else
							' Unflagged rows are appended verbatim, so any token text they hold
							' stays in the output.
							pHTMLData += MyRow("Html")
						End If
					Next
				End If
			End If

			Return pHTMLData
		End Function

        '-------------------------------------------------------------------------------------------------------------
        Public Function HTML_Correo_Registro(ByVal pTipoEmail As Integer, ByVal pMensaje As String, ByVal pAsunto As String) As String
            Dim Tabla As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            Dim MyRow As DataRow
            Dim pHTMLData As String = ""

            Dim PParametros As New Welvavex.Parametros.TParametrosGeneral(_Transaccion.Conexion)
            PParametros.Load()

            Tabla.Selected(New TField("A", "Email_Seccion", "Seccion"))
            Tabla.Selected(New TField("A", "Email_Html", "Html"))
            Tabla.Selected(New TField("A", "Email_Etiquetas", "Etiquetas"))
            Tabla.Selected(New TField("A", "Email_Cambiar_Posicion", "Cambiar_Posicion"))

            Tabla.From(New TFrom("ufn_EsquemaEmail(" & pTipoEmail & ")", "A", False))

            Tabla.OrdenBy("A", "Email_Seccion", TipoOrden.Ascendente)
            Tabla.OrdenBy("A", "Email_Posicion", TipoOrden.Ascendente)

            If Tabla.Open() Then
                If Tabla.RowCount > 0 Then
                    For Each MyRow In Tabla.Data.Rows
                        If CBool(MyRow("Cambiar_Posicion")) Then
                            ' Example: a row tagged [Asunto] with Html
                            ' '<h1>[Asunto]</h1><p>[Mensaje]</p>' becomes
                            ' '<h1>Hola</h1><p>[Mensaje]</p>' for pAsunto 'Hola', because only the
                            ' tagged token is replaced in that row.
                            Select Case MyRow("Etiquetas").ToString.ToLower

                                Case "[Mensaje]".ToString.ToLower
                                    pHTMLData &= Microsoft.VisualBasic.Strings.Replace(MyRow("Html").ToString, "[Mensaje]", pMensaje, 1, -1, Microsoft.VisualBasic.CompareMethod.Text)

                                Case "[Asunto]".ToString.ToLower
                                    pHTMLData &= Microsoft.VisualBasic.Strings.Replace(MyRow("Html").ToString, "[Asunto]", pAsunto, 1, -1, Microsoft.VisualBasic.CompareMethod.Text)

                            End Select
                        Else
                            pHTMLData += MyRow("Html")
                        End If
                    Next
                End If
            End If

            Return pHTMLData
        End Function


        Public Function HTML_Correo_Contactenos(ByVal pTipoEmail As Integer, ByVal pNombre As String, ByVal pAsunto As String, ByVal pCorreo As String, ByVal pMensaje As String) As String
            Dim Tabla As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            Dim MyRow As DataRow
            Dim pHTMLData As String = ""

            Dim PParametros As New Welvavex.Parametros.TParametrosGeneral(_Transaccion.Conexion)
            PParametros.Load()

            Tabla.Selected(New TField("A", "Email_Seccion", "Seccion"))
            Tabla.Selected(New TField("A", "Email_Html", "Html"))
            Tabla.Selected(New TField("A", "Email_Etiquetas", "Etiquetas"))
            Tabla.Selected(New TField("A", "Email_Cambiar_Posicion", "Cambiar_Posicion"))

            Tabla.From(New TFrom("ufn_EsquemaEmail(" & pTipoEmail & ")", "A", False))

            Tabla.OrdenBy("A", "Email_Seccion", TipoOrden.Ascendente)
            Tabla.OrdenBy("A", "Email_Posicion", TipoOrden.Ascendente)

            If Tabla.Open() Then
                If Tabla.RowCount > 0 Then
                    For Each MyRow In Tabla.Data.Rows
                        If CBool(MyRow("Cambiar_Posicion")) Then
                            ' Four tags are recognized here; each caller value lands only in
                            ' fragments tagged for it.
                            Select Case MyRow("Etiquetas").ToString.ToLower

                                Case "[Nombre]".ToString.ToLower
                                    ' Unlike the other templates, these substitutions HTML-encode
                                    ' the caller's text, so 'A&B' is inserted as 'A&amp;B'. They
                                    ' use String.Replace, which matches the token only in exactly
                                    ' this case.
                                    pHTMLData &= MyRow("Html").ToString.Replace("[Nombre]", System.Net.WebUtility.HtmlEncode(pNombre))

                                Case "[Asunto]".ToString.ToLower
                                    pHTMLData &= MyRow("Html").ToString.Replace("[Asunto]", System.Net.WebUtility.HtmlEncode(pAsunto))

                                Case "[Mensaje]".ToString.ToLower
                                    pHTMLData &= MyRow("Html").ToString.Replace("[Mensaje]", System.Net.WebUtility.HtmlEncode(pMensaje))

                                Case "[Correo]".ToString.ToLower
                                    pHTMLData &= MyRow("Html").ToString.Replace("[Correo]", System.Net.WebUtility.HtmlEncode(pCorreo))


                            End Select
                        Else
                            pHTMLData += MyRow("Html")
                        End If
                    Next
                End If
            End If

            Return pHTMLData
        End Function
#End Region
        Public Function HTML_Correo_Orden_Creada(ByVal pTipoEmail As Integer, ByVal pSocio_id As Long, ByVal pSocio_Nombre As String, ByVal pOrden_Id As Integer, ByVal pMensaje As String, ByVal pAsunto As String) As String
            Dim Tabla As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            Dim MyRow As DataRow
            Dim pHTMLData As String = ""

            Dim PParametros As New Welvavex.Parametros.TParametrosGeneral(_Transaccion.Conexion)
            PParametros.Load()

            Tabla.Selected(New TField("A", "Email_Seccion", "Seccion"))
            Tabla.Selected(New TField("A", "Email_Html", "Html"))
            Tabla.Selected(New TField("A", "Email_Etiquetas", "Etiquetas"))
            Tabla.Selected(New TField("A", "Email_Cambiar_Posicion", "Cambiar_Posicion"))

            Tabla.From(New TFrom("ufn_EsquemaEmail(" & pTipoEmail & ")", "A", False))

            Tabla.OrdenBy("A", "Email_Seccion", TipoOrden.Ascendente)
            Tabla.OrdenBy("A", "Email_Posicion", TipoOrden.Ascendente)

            If Tabla.Open() Then
                If Tabla.RowCount > 0 Then
                    For Each MyRow In Tabla.Data.Rows
                        If CBool(MyRow("Cambiar_Posicion")) Then
                            Select Case MyRow("Etiquetas").ToString.ToLower

                                ' Mensaje and Asunto are matched ignoring case and inserted raw.
                                ' The client name is HTML-encoded, and the order number goes
                                ' through CStr, so 1045 becomes '1045'; those two tokens are
                                ' matched case-sensitively.
                                Case "[Mensaje]".ToString.ToLower
                                    pHTMLData &= Microsoft.VisualBasic.Strings.Replace(MyRow("Html").ToString, "[Mensaje]", pMensaje, 1, -1, Microsoft.VisualBasic.CompareMethod.Text)

                                Case "[Asunto]".ToString.ToLower
                                    pHTMLData &= Microsoft.VisualBasic.Strings.Replace(MyRow("Html").ToString, "[Asunto]", pAsunto, 1, -1, Microsoft.VisualBasic.CompareMethod.Text)

                                Case "[Cliente_Nombre]".ToString.ToLower
                                    pHTMLData &= MyRow("Html").ToString.Replace("[Cliente_Nombre]", System.Net.WebUtility.HtmlEncode(pSocio_Nombre))

                                Case "[Orden_Numero]".ToString.ToLower
                                    pHTMLData &= MyRow("Html").ToString.Replace("[Orden_Numero]", CStr(pOrden_Id))


                            End Select
                        Else
                            pHTMLData += MyRow("Html")
                        End If
                    Next
                End If
            End If

            Return pHTMLData
        End Function


        Protected Overrides Sub Record_Load()

		End Sub

		Protected Overrides Function GetNext_Identity() As Long
			Return 1
		End Function

#Region "Funciones de Encriptacion"
		'----------------------------------------------------------------------------------------------------
		Private Function Encriptar(ByVal Datos As String) As String
			' The bytes from EncriptarString are turned back into text one character per byte, so
			' the result is not Base64 and has one character per cipher byte.
			Return ByteArrayToString(EncriptarString(Datos))
		End Function
		'----------------------------------------------------------------------------------------------------
		Private Function ByteArrayToString(ByVal source() As Byte) As String
			Dim sOutput As String = String.Empty
			Dim by As Byte

			For Each by In source
				' A byte equal to 39, the apostrophe, is emitted as character 40 instead, so the
				' output never contains an apostrophe; every other byte maps to the character with
				' the same code, 0 to 255.
				If ChrW(by) = "'" Then
					sOutput &= ChrW(by + 1)
				Else
					sOutput &= ChrW(by)
				End If
			Next

			Return sOutput
		End Function
        '----------------------------------------------------------------------------------------------------
        Private Function EncriptarString(ByVal Datos As String) As Byte()
            ' The returned array is the ciphertext passed through ByteArrayToString and
            ' StringToByteArray, so it equals the raw cipher bytes except that every byte 39 has
            ' become 40.
            Dim arrByte() As Byte
            Dim arrKey() As Byte
            Dim arrIV() As Byte
            Dim DatosEncriptados As String = String.Empty
            ' SymmetricAlgorithm.Create() returns the platform's default symmetric algorithm; the
            ' key and IV byte counts taken from the constants must match what it accepts, or
            ' CreateEncryptor throws.
            Dim oAes As SymmetricAlgorithm = SymmetricAlgorithm.Create()

            'Datos de salida
            Dim m As MemoryStream = New MemoryStream

            'Obtener arreglos de bytes
            arrKey = System.Text.Encoding.ASCII.GetBytes(Valor_Llave)
            ' The plaintext written next has exactly Datos.Length bytes, because StringToByteArray
            ' produces one byte per character.
            arrIV = System.Text.Encoding.ASCII.GetBytes(Valor_Vector)

            'Crear el objeto de cifrado
            Dim Encriptador = New CryptoStream(m, oAes.CreateEncryptor(arrKey, arrIV), CryptoStreamMode.Write)

            'Escribir los datos en los objetos stream
            Encriptador.Write(StringToByteArray(Datos), 0, Datos.Length)

            'Mandar llamar al método close
            Encriptador.FlushFinalBlock()
            ' FlushFinalBlock writes the padded last block. Close then also closes m, which stays
            ' readable because MemoryStream.ToArray works on a closed stream.
            Encriptador.Flush()
            Encriptador.Close()

            'Obtener el byte[] encriptado apartir del MemoryStream
            DatosEncriptados = MemoryStreamToString(m)

            'Cerar el objeto de salida
            m.Close()

            'Regresar el valor Encriptado
            Return StringToByteArray(DatosEncriptados)
        End Function
		'----------------------------------------------------------------------------------------------------
		Private Function StringToByteArray(ByVal s As String) As Byte()
			' The buffer holds one byte per character, and an empty string gives an empty array. A
			' character above code 255 makes CByte throw OverflowException, and the Int16 index
			' overflows past 32767 characters.
			Dim buffer(s.Length - 1) As Byte
			Dim index As Int16

			For Each c As Char In s.ToCharArray()
				buffer(index) = CByte(AscW(c))
				index += 1S
			Next

			Return buffer
		End Function

		'----------------------------------------------------------------------------------
		'Convierte un MemoryStream a String
		'----------------------------------------------------------------------------------
		Private Function MemoryStreamToString(ByVal source As MemoryStream) As String
			Dim output As String = String.Empty

			' Reads the whole stream regardless of its position and applies the same apostrophe
			' substitution as ByteArrayToString.
			output = ByteArrayToString(source.ToArray)

			Return output
		End Function

#Region "Funciones para encriptar y desencriptar mensajes"
		Private Function EncriptarPL(ByVal Input As String, ByVal pLlave1 As String) As String
			Dim ivBytes As Byte()
			Dim passwordBytes As Byte()
			Dim bytesToBeEncrypted As Byte()

			' The IV is the ASCII bytes of pLlave1, which TripleDES requires to be 8 bytes; any
			' other length makes the IV assignment throw.
			ivBytes = Text.Encoding.ASCII.GetBytes(pLlave1)
			passwordBytes = Convert.FromBase64String(Hash)

			bytesToBeEncrypted = Text.Encoding.UTF8.GetBytes(Input)

			Dim tdsp As New Security.Cryptography.TripleDESCryptoServiceProvider
			tdsp.Key = passwordBytes
			tdsp.IV = ivBytes


			' With the provider's default CBC mode and PKCS7 padding, the UTF-8 length is rounded
			' up to the next multiple of 8 and then Base64 encoded; for example, 5 input bytes
			' give 8 cipher bytes and 12 Base64 characters.
			Return Convert.ToBase64String(tdsp.CreateEncryptor().TransformFinalBlock(bytesToBeEncrypted, 0, bytesToBeEncrypted.Length))

		End Function

		Public Function DesencriptarPL(ByVal Input As String, ByVal pLlave1 As String) As String

			Dim ivBytes As Byte()
			Dim passwordBytes As Byte()
			Dim PTBytes As Byte()


			ivBytes = Text.Encoding.ASCII.GetBytes(pLlave1)
			passwordBytes = Convert.FromBase64String(Hash)

			PTBytes = Convert.FromBase64String(Input)

			Dim tdsp As New Security.Cryptography.TripleDESCryptoServiceProvider
			tdsp.Key = passwordBytes
			tdsp.IV = ivBytes


			' Reverses EncriptarPL, so Input must be Base64 made with the same Hash key and
			' pLlave1. A different IV corrupts only the first 8-byte block, while a wrong key
			' usually fails the padding check with a CryptographicException.
			Return Text.Encoding.UTF8.GetString(tdsp.CreateDecryptor().TransformFinalBlock(PTBytes, 0, PTBytes.Length))


		End Function
		Private Function VerificaComplejidad(ByVal pParam As Welvavex.Parametros.TParametrosSeguridad, ByVal pNuevoPassword As String) As String
			' Failures are thrown and caught at the end, so the caller gets an empty string when
			' the password passes and otherwise the message of the first rule broken; a null
			' password also ends here, returning the NullReferenceException message.
			Try

				If pNuevoPassword.Length < pParam.Col.Longitud Then
					Throw New Exception("La longitud de la contraseña debe ser mayor o igual a " & pParam.Col.Longitud & " caracteres.")
				End If

				Dim hayMayusculas As Boolean = False
				Dim hayNumeros As Boolean = False
				Dim hayMinusculas As Boolean = False
				Dim pAscii As Integer
				' Ranges 65-90, 48-57 and 97-122 are ASCII A-Z, 0-9 and a-z; other characters,
				' such as accented letters or symbols, count toward length but satisfy no class.
				For c As Integer = 0 To pNuevoPassword.Length - 1
					pAscii = Asc(pNuevoPassword.Substring(c, 1))
					If (pAscii >= 65 And pAscii <= 90) Then
						hayMayusculas = True
					End If
					If pAscii >= 48 And pAscii <= 57 Then
						hayNumeros = True
					End If
					If pAscii >= 97 And pAscii <= 122 Then
						hayMinusculas = True
					End If
				Next
				' Checks run in the order uppercase, digits, lowercase; 'abc12345' with Longitud 8
				' passes the length test and returns the uppercase message.
				If Not hayMayusculas Then
					Throw New Exception("La Contraseña debe contener Mayusculas")
				End If
				If Not hayNumeros Then
					Throw New Exception("La Contraseña  debe contener Números")
				End If
				If Not hayMinusculas Then
					Throw New Exception("La Contraseña  debe contener Minusculas")
				End If

				Return ""
			Catch ex As Exception
				Return ex.Message
			End Try
		End Function
#End Region

#End Region

	End Class

End Namespace
