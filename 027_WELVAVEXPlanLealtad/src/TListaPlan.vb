' Stores and reads the rows that link a loyalty wallet plan to list items, working through the
' inherited table manager and its transaction connection, and carries string encryption helpers.
' The current record lives in _Cols. Insert, Remove and Remove_X_Monedero read its Tipo_Lista to
' pick both the table ("Monedero_Plan_" & Tipo_Lista) and the link column, so Tipo_Lista must be
' set before calling them. Article lists are read with a join to Articulo and written row by row,
' each with a consecutive taken from the current maximum. Failures are logged with
' MENSAJES.Metodos.Save_Msg and kept in _MsgError, and the method returns False or Nothing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Convert


Namespace WELVAVEX.PlanLealtad
    Public Class TListaPlan
        Inherits TManagerTable

        ''' <summary>
        ''' Current record read by every write and delete method; the constructor fills it with an
        ''' empty TRegListaPlan so it is not Nothing right after construction, and Col replaces it
        ''' whole.
        ''' </summary>
        Private _Cols As TRegListaPlan

        ''' <summary>
        ''' The ASCII bytes of Valor_Llave and Valor_Vector become the key and IV in
        ''' EncriptarString, so their lengths must be sizes the default symmetric algorithm accepts
        ''' or CreateEncryptor throws.
        ''' </summary>
        Const Valor_Llave As String = "12345678"
        Const Valor_Vector As String = "1234567890123456"
        ''' <summary>
        ''' Base64 text decoded to the TripleDES key in both EncriptarPL and DesencriptarPL; the two
        ''' must decode the same constant for a value to round-trip.
        ''' </summary>
        Const Hash As String = "<TRIPLEDES_KEY_BASE64>"

        Public Sub New(pConexion As Acceso_Generico)
            MyBase.New(pConexion)
            _Cols = New TRegListaPlan
        End Sub

        Public Property Col() As TRegListaPlan
            Get
                Return _Cols
            End Get
            Set(ByVal Value As TRegListaPlan)
                _Cols = Value
            End Set
        End Property


        ''' <summary>
        ''' Table and link column come from Tipo_Lista: for a hypothetical "Linea" the row goes to
        ''' Monedero_Plan_Linea with Linea_Id set from Liga_Id. Getdate() is passed as a TField
        ''' rather than a TValue, so the database fills the update date.
        ''' </summary>
        Public Overrides Function Insert() As Boolean
            Try
                Dim pSql As New TInsert(Me._Transaccion.Conexion)
                pSql.Table = "Monedero_Plan_" & _Cols.Tipo_Lista
                pSql.Into("Emp_Id", New TValue(_Cols.Emp_Id))
                pSql.Into("Monedero_Id", New TValue(_Cols.Monedero_Id))
                ' Departamento is the one list type whose link column is Depto_Id and not
                ' Tipo_Lista & "_Id".
                If _Cols.Tipo_Lista = "Departamento" Then
                    pSql.Into("Depto_Id", New TValue(_Cols.Liga_Id))
                Else
                    pSql.Into(_Cols.Tipo_Lista & "_Id", New TValue(_Cols.Liga_Id))
                End If
                pSql.Into("Monedero_Porcentaje", New TValue(_Cols.Monedero_Porcentaje))
                pSql.Into("Monedero_Descuento", New TValue(_Cols.Monedero_Descuento))
                pSql.Into("Monedero_Fec_Actualizacion", New TField("Getdate()"))
                If pSql.Execute Then
                    Return True
                End If
                ' The error is logged and kept in _MsgError, so callers can read the reason after
                ' getting False.
                Call MENSAJES.Metodos.Save_Msg(Me, pSql.MSG_Error, "Insert")
                _MsgError = pSql.MSG_Error
                Return False
            Catch pex As Exception
                Call MENSAJES.Metodos.Save_Msg(Me, pex.Message, pex.Source)
                _MsgError = pex.Message
                Return False
            End Try
        End Function
        Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
            Try
                Return True
            Catch
                Return False
            End Try
        End Function
        Public Overrides Function ListKey() As Boolean
            Return True
        End Function
        Public Overrides Function Modify() As Boolean
            Return True
        End Function
        ''' <summary>
        ''' Deletes the single link row for company, wallet and Liga_Id, choosing table and column
        ''' by the same rule as Insert, so the _Cols values used to insert a row also remove it.
        ''' </summary>
        Public Overrides Function Remove() As Boolean
            Try
                Dim pSql As New TDelete(Me._Transaccion.Conexion)
                pSql.Table = "Monedero_Plan_" & _Cols.Tipo_Lista
                pSql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                pSql.Where(New TField("Monedero_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Monedero_Id))
                If _Cols.Tipo_Lista = "Departamento" Then
                    pSql.Where(New TField("Depto_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Liga_Id))
                Else
                    pSql.Where(New TField(_Cols.Tipo_Lista & "_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Liga_Id))
                End If

                If pSql.Execute Then
                    Return True
                End If
                Call MENSAJES.Metodos.Save_Msg(Me, pSql.MSG_Error, "Remove")
                _MsgError = pSql.MSG_Error
                Return False
            Catch pex As Exception
                Call MENSAJES.Metodos.Save_Msg(Me, pex.Message, pex.Source)
                _MsgError = pex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Filters only on Emp_Id and Monedero_Id, so it deletes every row of the chosen list type
        ''' for that wallet; Liga_Id is ignored.
        ''' </summary>
        Public Function Remove_X_Monedero() As Boolean
            Try
                Dim pSql As New TDelete(Me._Transaccion.Conexion)
                pSql.Table = "Monedero_Plan_" & _Cols.Tipo_Lista
                pSql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                pSql.Where(New TField("Monedero_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Monedero_Id))
                If pSql.Execute Then
                    Return True
                End If
                Call MENSAJES.Metodos.Save_Msg(Me, pSql.MSG_Error, "Remove")
                _MsgError = pSql.MSG_Error
                Return False
            Catch pex As Exception
                Call MENSAJES.Metodos.Save_Msg(Me, pex.Message, pex.Source)
                _MsgError = pex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Returns an empty list when the wallet has no articles and Nothing when the query fails
        ''' or a row cannot be mapped, so callers must check for Nothing before counting.
        ''' Articulo_Id is mapped into Liga_Id and Articulo_Nombre into Liga_Nombre.
        ''' </summary>
        Public Function ArticulosPlan_Lista(pEmp_Id As Integer, pMonedero_Id As Integer) As List(Of TRegListaPlan)
            Dim Lista As New List(Of TRegListaPlan)()
            Try
                Dim pSql As New TQuery(Me._Transaccion.Conexion)
                pSql.Selected(New TField("A", "Consecutivo"))
                pSql.Selected(New TField("A", "Emp_Id"))
                pSql.Selected(New TField("A", "Monedero_Id"))
                pSql.Selected(New TField("A", "Articulo_Id"))
                pSql.Selected(New TField("A", "Monedero_Porcentaje"))
                pSql.Selected(New TField("A", "Monedero_Fec_Actualizacion"))
                pSql.Selected(New TField("B", "Articulo_Nombre"))

                pSql.From(New TFrom("Monedero_Plan_Articulos", "A", True))
                pSql.From(New TFrom("Articulo", "B", True))

                pSql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
                pSql.Where(New TField("A", "Monedero_Id"), OperadoresFiltros.Igual, New TValue(pMonedero_Id))
                ' Comparing two fields here acts as the inner join, so plan rows whose Articulo_Id
                ' has no matching Articulo row are left out.
                pSql.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
                If (pSql.Open) Then
                    If pSql.RowCount > 0 Then
                        For Each row As DataRow In pSql.Data.Rows
                            Dim pReg As New TRegListaPlan

                            pReg.Consecutivo = row("Consecutivo")
                            pReg.Emp_Id = row("Emp_Id")
                            pReg.Monedero_Id = row("Monedero_Id")
                            pReg.Liga_Id = row("Articulo_Id")
                            pReg.Monedero_Porcentaje = row("Monedero_Porcentaje")
                            pReg.Fec_Actualizacion = row("Monedero_Fec_Actualizacion")
                            pReg.Liga_Nombre = row("Articulo_Nombre")
                            Lista.Add(pReg)

                        Next

                    End If
                Else
                    Call MENSAJES.Metodos.Save_Msg(Me, pSql.MSG_Error, "Lista")
                    _MsgError = pSql.MSG_Error
                    Return Nothing
                End If
            Catch pEx As Exception
                Call MENSAJES.Metodos.Save_Msg(Me, pEx.Message, pEx.Source)
                _MsgError = pEx.Message
                Return Nothing
            End Try
            Return Lista
        End Function
        ''' <summary>
        ''' Writes only to Monedero_Plan_Articulos, whatever Tipo_Lista holds, and sets Consecutivo
        ''' on each passed record. It stops at the first failed insert and returns False; rows
        ''' already inserted stay on the transaction connection for the caller to commit or roll
        ''' back. An empty list returns True.
        ''' </summary>
        Public Function ArticuloPlan_Insert_Lista(pLstArticulosPlan As List(Of TRegListaPlan)) As Boolean
            Try
                For Each regPlan_Articulo As TRegListaPlan In pLstArticulosPlan
                    Dim pSql As New TInsert(Me._Transaccion.Conexion)
                    ' The maximum is read again for each record, so each insert sees the row
                    ' written before it: with a maximum of 41, the list gets 42, then 43.
                    regPlan_Articulo.Consecutivo = GetNext_Consecutivo_Articulo()
                    pSql.Table = "Monedero_Plan_Articulos"
                    pSql.Into("Consecutivo", New TValue(regPlan_Articulo.Consecutivo))
                    pSql.Into("Emp_Id", New TValue(regPlan_Articulo.Emp_Id))
                    pSql.Into("Monedero_Id", New TValue(regPlan_Articulo.Monedero_Id))
                    pSql.Into("Articulo_Id", New TValue(regPlan_Articulo.Liga_Id))
                    pSql.Into("Monedero_Porcentaje", New TValue(regPlan_Articulo.Monedero_Porcentaje))
                    pSql.Into("Monedero_Fec_Actualizacion", New TField("Getdate()"))
                    If Not pSql.Execute Then
                        Call MENSAJES.Metodos.Save_Msg(Me, pSql.MSG_Error, "Insert")
                        _MsgError = pSql.MSG_Error
                        Return False
                    End If
                Next
                Return True
            Catch pex As Exception
                Call MENSAJES.Metodos.Save_Msg(Me, pex.Message, pex.Source)
                _MsgError = pex.Message
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Takes MAX(Consecutivo) over the whole article table for every company and adds one; MAX
        ''' gives NULL on an empty table, which yields 1. A failed query throws, and
        ''' ArticuloPlan_Insert_Lista catches it and returns False.
        ''' </summary>
        Private Function GetNext_Consecutivo_Articulo() As Long
            Dim pSql As New TQuery(Me._Transaccion.Conexion)

            pSql.Selected(New TMax(New TField("A", "Consecutivo"), "Maximo"))
            pSql.From(New TFrom("Monedero_Plan_Articulos", "A", True))
            If (pSql.Open) Then
                If IsDBNull(pSql.Data.Rows(0).Item("Maximo")) Then
                    Return 1
                Else
                    Return (pSql.Data.Rows(0).Item("Maximo") + 1)
                End If
            Else
                Throw New Exception(pSql.MSG_Error)
            End If
        End Function
        ''' <summary>
        ''' Same MAX + 1 rule as GetNext_Consecutivo_Articulo, applied to the table chosen by the
        ''' current Tipo_Lista.
        ''' </summary>
        Protected Overrides Function GetNext_Identity() As Long
            Dim pSql As New TQuery(Me._Transaccion.Conexion)

            pSql.Selected(New TMax(New TField("A", "Consecutivo"), "Maximo"))
            pSql.From(New TFrom("Monedero_Plan_" & _Cols.Tipo_Lista, "A", True))
            If (pSql.Open) Then
                If IsDBNull(pSql.Data.Rows(0).Item("Maximo")) Then
                    Return 1
                Else
                    Return (pSql.Data.Rows(0).Item("Maximo") + 1)
                End If
            Else
                Throw New Exception(pSql.MSG_Error)
            End If
        End Function
        Protected Overrides Sub Record_Load()
        End Sub

        ''' <summary>
        ''' Encrypts with the fixed key and IV, then turns each byte into one character by way of
        ''' ByteArrayToString.
        ''' </summary>
        Private Function Encriptar(Datos As String) As String
            Return ByteArrayToString(EncriptarString(Datos))
        End Function
        ''' <summary>
        ''' Each byte becomes the character with the same code, but 39 (apostrophe) becomes 40, so
        ''' the text never holds an apostrophe; bytes 39 and 40 both come out as "(".
        ''' </summary>
        Private Function ByteArrayToString(source As Byte()) As String
            Dim cadena As String = String.Empty
            For Each c As Byte In source
                If ChrW(c) = "'" Then
                    cadena &= ChrW(c + 1).ToString() 'para evitar problemas con apostofre
                Else
                    cadena &= ChrW(c).ToString()
                End If
            Next c
            Return cadena
        End Function
        ''' <summary>
        ''' SymmetricAlgorithm.Create() returns the platform's default algorithm. The ciphertext is
        ''' turned into a string and back to bytes, so the returned array is the ciphertext with any
        ''' 39 changed to 40.
        ''' </summary>
        Private Function EncriptarString(Datos As String) As Byte()
            Dim Llave As Byte(), Vector As Byte()
            Dim cadena As String = String.Empty

            Dim objSymmetricAlgoritho As SymmetricAlgorithm = SymmetricAlgorithm.Create()
            Dim objMemoryStream As New MemoryStream()
            Llave = Encoding.ASCII.GetBytes(Valor_Llave)
            Vector = Encoding.ASCII.GetBytes(Valor_Vector)
            Dim objCryptoStream As New CryptoStream(objMemoryStream, objSymmetricAlgoritho.CreateEncryptor(Llave, Vector), CryptoStreamMode.Write)
            ' Datos.Length equals the array length, because StringToByteArray makes one byte per
            ' character.
            objCryptoStream.Write(StringToByteArray(Datos), 0, Datos.Length)
            ' FlushFinalBlock writes the padded last block; without it the output is cut short.
            objCryptoStream.FlushFinalBlock()
            objCryptoStream.Flush()
            objCryptoStream.Close()
            ' Close on the CryptoStream also closes objMemoryStream, but MemoryStream.ToArray
            ' still works on a closed stream, so reading it here succeeds.
            cadena = MemoryStreamToString(objMemoryStream)
            objMemoryStream.Close()
            Return StringToByteArray(cadena)
        End Function

        ''' <summary>
        ''' Stores each character's AscW code in one byte: an empty string gives an empty array, and
        ''' a character above 255 throws OverflowException. The Int16 index limits input to 32767
        ''' characters.
        ''' </summary>
        Private Function StringToByteArray(s As String) As Byte()
            Dim byteArray As Byte()
            ReDim byteArray(s.Length - 1)
            Dim i As Int16
            For Each c As Char In s.ToCharArray
                byteArray(i) = Microsoft.VisualBasic.AscW(c)
                i = i + 1
            Next c
            Return byteArray
        End Function
        Private Function MemoryStreamToString(source As MemoryStream) As String
            Dim cadena As String = String.Empty
            cadena = ByteArrayToString(source.ToArray)
            Return cadena
        End Function

        ''' <summary>
        ''' The IV is the ASCII bytes of pLlave1, and TripleDES has an 8-byte block, so pLlave1 must
        ''' be 8 ASCII characters or setting IV throws. Input is read as UTF-8, and the result is
        ''' Base64.
        ''' </summary>
        Private Function EncriptarPL(ByVal Input As String, pLlave1 As String) As String
            Dim Llave() As Byte = Encoding.ASCII.GetBytes(pLlave1)
            Dim HashPL As Byte() = Convert.FromBase64String(Hash)
            Dim inputBuffer() As Byte = UTF8Encoding.UTF8.GetBytes(Input)
            Dim tripleDes As New TripleDESCryptoServiceProvider

            tripleDes.Key = HashPL
            tripleDes.IV = Llave

            Return ToBase64String(tripleDes.CreateEncryptor().TransformFinalBlock(inputBuffer, 0, inputBuffer.Length))
        End Function
        ''' <summary>
        ''' Reverses EncriptarPL and needs the same pLlave1. In the default CBC mode a wrong IV
        ''' garbles only the first 8 bytes, while input that is not Base64 throws FormatException.
        ''' </summary>
        Public Function DesencriptarPL(ByVal Input As String, pLlave1 As String) As String
            Dim Llave() As Byte = Encoding.ASCII.GetBytes(pLlave1)
            Dim HashPL As Byte() = Convert.FromBase64String(Hash)
            Dim inputBuffer() As Byte = Convert.FromBase64String(Input)
            Dim tripleDes As New TripleDESCryptoServiceProvider

            tripleDes.Key = HashPL
            tripleDes.IV = Llave

            Return UTF8Encoding.UTF8.GetString(tripleDes.CreateDecryptor().TransformFinalBlock(inputBuffer, 0, inputBuffer.Length))
        End Function
    End Class
End Namespace
