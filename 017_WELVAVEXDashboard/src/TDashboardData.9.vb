' Reads dashboard rows for loyalty, surplus and daily sales for one company and keeps only the
' rows whose branch is linked to the given role and user, as reported by
' TSegUsuario.Obtener_Localizacion in its "Asociadas" table. The list methods hand their result
' back through a ByRef list and report success as a Boolean. The date methods return the latest
' generation date among those branches, with 1900-01-01 as the fallback. Public methods catch
' every exception, log it with Save_Msg and keep the message in _MsgError instead of rethrowing.
' The class also supplies the TManagerTable load and identity hooks, folder and path helpers, an
' XML file deserializer, and a string encryptor that turns cipher bytes into one character per
' byte.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports System.Xml
Imports System.Xml.Serialization
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports WELVAVEX.Seguridad
Imports WELVAVEX.MENSAJES.Metodos

Partial Public Class TDashboardData
   Inherits TManagerTable


   ''' <summary>
   ''' The ASCII bytes of this string are passed as the key to CreateEncryptor in EncriptarString.
   ''' </summary>
   Private Const Valor_Llave As String = "12345678"
   ''' <summary>
   ''' The ASCII bytes of this string are passed as the initialization vector to CreateEncryptor in
   ''' EncriptarString.
   ''' </summary>
   Private Const Valor_Vector As String = "1234567890123456"


   ''' <summary>
   ''' Fills listaRetorno with DSB_Lealtad rows for the company and period whose Suc_Id is one of
   ''' the user's branches. Returns False, leaving listaRetorno as the caller passed it, when the
   ''' query does not open or anything throws.
   ''' </summary>
   Public Function Lista_Lealtad(ByRef listaRetorno As List(Of TRegLealtadDashboard), pPeriodo As String, pEmp_Id As Integer, pRol_Id As Integer, pUsuario_Id As Integer) As Boolean
      Try
         Dim Transaccion As New TTransaction(GalvoVel.Seguridad.ToString, "")
         Dim User As New TSegUsuario(Transaccion.Conexion)
         Dim lista As List(Of TRegLealtadDashboard)
         Dim listaRes As List(Of TRegLealtadDashboard)
         Dim Emp As Integer = pEmp_Id
         Dim listasuc As New List(Of Integer)

         ' If the location lookup fails, listasuc stays empty, so the later filter drops every row
         ' and the caller gets an empty list with True. A null suc_id is stored as 0.
         If User.Obtener_Localizacion(pRol_Id, pUsuario_Id) Then
            listasuc = (From a In User.Data.Tables("Asociadas").Rows
                        Select CInt(IIf(IsDBNull(a("suc_id")), 0, a("suc_id")))).ToList
         End If

         '' Consultamos el total de columnas que contiene el periodo seleccionado
         Dim Exec1 As New TQuery(_Transaccion.Conexion)
         ' The query runs on the class's _Transaccion connection, while the branch lookup above
         ' uses the connection of the local Transaccion.
         With Exec1
            .Selected(New TField("A", "Emp_Id"))
            .Selected(New TField("A", "Suc_Id"))
            .Selected(New TField("A", "Lealtad_Periodo"))
            .Selected(New TField("A", "Lealtad_Fecha"))
            .Selected(New TField("A", "Suc_Nombre"))
            .Selected(New TField("A", "Suc_Direccion"))
            .Selected(New TField("A", "Tipo_Sucursal_Id"))
            .Selected(New TField("A", "Tipo_Sucursal_Nombre"))
            .Selected(New TField("A", "Zona_Id"))
            .Selected(New TField("A", "Zona_Nombre"))
            .Selected(New TField("A", "Nivel1_Nombre"))
            .Selected(New TField("A", "Nivel2_Nombre"))
            .Selected(New TField("A", "Nivel3_Nombre"))
            .Selected(New TField("A", "Lealtad_Monto"))
            .Selected(New TField("A", "Lealtad_Cantidad"))
            .Selected(New TField("A", "Lealtad_Venta"))
            .Selected(New TField("A", "Lealtad_Venta_Cantidad"))
            .Selected(New TField("A", "Lealtad_Fecha_Generacion"))
            .From(New TFrom("DSB_Lealtad", "A", True))
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.En, New TValue(Emp))
            .Where(New TField("A", "Lealtad_Periodo"), OperadoresFiltros.En, New TValue(pPeriodo))
            If .Open Then
               ' Each row is mapped column by column into a record. "Emp_id" still finds the
               ' Emp_Id column because DataRow falls back to a case-insensitive name match.
               lista = (From A In .Data.Rows
                       Select New TRegLealtadDashboard With {
                                                   .Emp_Id = A("Emp_id"),
                                                   .Suc_Id = A("Suc_Id"),
                                                   .Periodo = A("Lealtad_Periodo"),
                                                   .Fecha = A("Lealtad_Fecha"),
                                                   .Suc_Nombre = A("Suc_Nombre"),
                                                   .Suc_Direccion = A("Suc_Direccion"),
                                                   .Tipo_Sucursal_Id = A("Tipo_Sucursal_Id"),
                                                   .Tipo_Sucursal_Nombre = A("Tipo_Sucursal_Nombre"),
                                                   .Zona_Id = A("Zona_Id"),
                                                   .Zona_Nombre = A("Zona_Nombre"),
                                                   .Nivel1_Nombre = A("Nivel1_Nombre"),
                                                   .Nivel2_Nombre = A("Nivel2_Nombre"),
                                                   .Nivel3_Nombre = A("Nivel3_Nombre"),
                                                   .Monto = A("Lealtad_Monto"),
                                                   .Cantidad = A("Lealtad_Cantidad"),
                                                   .Venta = A("Lealtad_Venta"),
                                                   .Venta_Cantidad = A("Lealtad_Venta_Cantidad"),
                                                   .FechaGeneracion = A("Lealtad_Fecha_Generacion")}).ToList()

               '' Filtramos las sucursales
               listaRes = (From L In lista Where (listasuc.IndexOf(L.Suc_Id) >= 0) Select L).ToList
               ' IndexOf scans listasuc once per row, so the cost grows with rows times branches;
               ' duplicate branch ids change nothing.
               lista = listaRes

               ' listaRetorno is only assigned on this path, after filtering.
               listaRetorno = lista

               ' True means the query opened, not that any row survived the branch filter.
               Return True
            End If
         End With

         ' Reached only when Open returns False; no message is stored in _MsgError in that case.
         Return False
      Catch ex As Exception
         ' Errors are logged and kept in _MsgError so callers can read them after the False
         ' result.
         Save_Msg(Me, ex.Message, ex.Source)
         _MsgError = ex.Message
         Return False
      End Try
   End Function

   ''' <summary>
   ''' Returns the latest Lealtad_Fecha_Generacion among the user's branches for the company across
   ''' every period, since no period filter is applied. Returns the default date when nothing
   ''' matches, the query fails or an exception occurs.
   ''' </summary>
   Public Function Consulta_Fecha_Lealtad(pEmp_Id As Integer, pRol_Id As Integer, pUsuario_Id As Integer) As Date
      ' The string literal is converted to a Date and serves as the result whenever no matching
      ' date is found.
      Dim Fec_Corte As Date = "1900-01-01"
      Try
         Dim Transaccion As New TTransaction(GalvoVel.Seguridad.ToString, "")
         Dim User As New TSegUsuario(Transaccion.Conexion)
         Dim lista As List(Of TRegLealtadDashboard)
         Dim Emp As Integer = pEmp_Id
         Dim listasuc As New List(Of Integer)

         If User.Obtener_Localizacion(pRol_Id, pUsuario_Id) Then
            listasuc = (From a In User.Data.Tables("Asociadas").Rows
                        Select CInt(IIf(IsDBNull(a("suc_id")), 0, a("suc_id")))).ToList
         End If

         Dim Exec1 As New TQuery(_Transaccion.Conexion)
         With Exec1
            .Selected(New TField("A", "Lealtad_Fecha_Generacion"))
            .Selected(New TField("A", "Emp_Id"))
            .Selected(New TField("A", "Suc_Id"))
            .From(New TFrom("DSB_Lealtad", "A", True))
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.En, New TValue(Emp))
            ' When Open returns False, the default is returned without any error being recorded.
            If .Open Then
               lista = (From A In .Data.Rows
                       Select New TRegLealtadDashboard With {
                                          .Emp_Id = A("Emp_id"),
                                          .Suc_Id = A("Suc_Id"),
                                          .FechaGeneracion = A("Lealtad_Fecha_Generacion")}).ToList()

               ' When rows exist but none belongs to the user's branches, the 1900-01-01
               ' default is kept.
               If lista.Count >= 1 Then
                  '' Filtramos las sucursales
                  '' Consultamos la Fecha Máxima
                  Fec_Corte = (From L In lista Where (listasuc.IndexOf(L.Suc_Id) >= 0) Select L.FechaGeneracion).DefaultIfEmpty(Fec_Corte).Max

               End If

            End If
         End With

         ' With listasuc {5} and rows from branches 3 and 5, only branch 5's generation dates are
         ' compared. The default takes part in Max only when the filtered sequence is empty, so a
         ' real date always wins over it.
         Return Fec_Corte

      Catch ex As Exception
         Save_Msg(Me, ex.Message, ex.Source)
         _MsgError = ex.Message
         Return Fec_Corte
      End Try
   End Function

   ''' <summary>
   ''' Surplus rows of DSB_Excedente for one company and period, kept only for the branches linked to
   ''' the given role and user; same flow and outcomes as Lista_Lealtad.
   ''' </summary>
   Public Function Lista_Excedentes(ByRef listaRetorno As List(Of TRegExcedenteDashboard), pPeriodo As String, pEmp_Id As Integer, pRol_Id As Integer, pUsuario_Id As Integer) As Boolean
      Try
         ' Yields an empty list when the location lookup fails, so every row is filtered out.
         Dim listasuc As List(Of Integer) = Sucursales_Usuario(pRol_Id, pUsuario_Id)

         Dim Exec1 As New TQuery(_Transaccion.Conexion)
         With Exec1
            ' Fields are selected in array order; unlike the loyalty query there are no sale
            ' columns here.
            For Each vCampo As String In {"Emp_Id", "Suc_Id", "Excedente_Periodo", "Excedente_Fecha", "Suc_Nombre", "Suc_Direccion", "Tipo_Sucursal_Id", "Tipo_Sucursal_Nombre", "Zona_Id", "Zona_Nombre", "Nivel1_Nombre", "Nivel2_Nombre", "Nivel3_Nombre", "Excedente_Monto", "Excedente_Cantidad", "Excedente_Fecha_Generacion"}
               .Selected(New TField("A", vCampo))
            Next
            .From(New TFrom("DSB_Excedente", "A", True))
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.En, New TValue(pEmp_Id))
            .Where(New TField("A", "Excedente_Periodo"), OperadoresFiltros.En, New TValue(pPeriodo))
            If .Open Then
               ' Rows are filtered before mapping, so rows from other branches are never
               ' converted.
               listaRetorno = (From A In .Data.Rows Where (listasuc.IndexOf(A("Suc_Id")) >= 0)
                               Select New TRegExcedenteDashboard With {
                                                   .Emp_Id = A("Emp_id"),
                                                   .Suc_Id = A("Suc_Id"),
                                                   .Periodo = A("Excedente_Periodo"),
                                                   .Fecha = A("Excedente_Fecha"),
                                                   .Suc_Nombre = A("Suc_Nombre"),
                                                   .Suc_Direccion = A("Suc_Direccion"),
                                                   .Tipo_Sucursal_Id = A("Tipo_Sucursal_Id"),
                                                   .Tipo_Sucursal_Nombre = A("Tipo_Sucursal_Nombre"),
                                                   .Zona_Id = A("Zona_Id"),
                                                   .Zona_Nombre = A("Zona_Nombre"),
                                                   .Nivel1_Nombre = A("Nivel1_Nombre"),
                                                   .Nivel2_Nombre = A("Nivel2_Nombre"),
                                                   .Nivel3_Nombre = A("Nivel3_Nombre"),
                                                   .Monto = A("Excedente_Monto"),
                                                   .Cantidad = A("Excedente_Cantidad"),
                                                   .FechaGeneracion = A("Excedente_Fecha_Generacion")}).ToList()
               ' Returns True even when no row belongs to the user's branches.
               Return True
            End If
         End With

         Return False
      Catch ex As Exception
         Save_Msg(Me, ex.Message, ex.Source)
         _MsgError = ex.Message
         Return False
      End Try
   End Function

   ''' <summary>
   ''' Latest Excedente_Fecha_Generacion among the user's branches, 1900-01-01 when none; as
   ''' Consulta_Fecha_Lealtad.
   ''' </summary>
   Public Function Consulta_Fecha_Excedente(pEmp_Id As Integer, pRol_Id As Integer, pUsuario_Id As Integer) As Date
      ' Same fallback role as in Consulta_Fecha_Lealtad.
      Dim Fec_Corte As Date = "1900-01-01"
      Try
         Dim listasuc As List(Of Integer) = Sucursales_Usuario(pRol_Id, pUsuario_Id)

         Dim Exec1 As New TQuery(_Transaccion.Conexion)
         With Exec1
            .Selected(New TField("A", "Excedente_Fecha_Generacion"))
            .Selected(New TField("A", "Emp_Id"))
            .Selected(New TField("A", "Suc_Id"))
            .From(New TFrom("DSB_Excedente", "A", True))
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.En, New TValue(pEmp_Id))
            ' AndAlso skips reading Rows when Open fails, so the default is returned.
            If .Open AndAlso .Data.Rows.Count >= 1 Then
               ' CDate converts each stored value before the comparison.
               Fec_Corte = (From A In .Data.Rows Where (listasuc.IndexOf(A("Suc_Id")) >= 0) Select CDate(A("Excedente_Fecha_Generacion"))).DefaultIfEmpty(Fec_Corte).Max
            End If
         End With

         Return Fec_Corte

      Catch ex As Exception
         Save_Msg(Me, ex.Message, ex.Source)
         _MsgError = ex.Message
         Return Fec_Corte
      End Try
   End Function

   ''' <summary>
   ''' Daily sales of one company and period for the branches linked to the role and user, through
   ''' getListVentaDiaria.
   ''' </summary>
   Public Function Lista_VentaDiarias(ByRef listaRetorno As List(Of TRegVentaDiariaDashboard), pPeriodo As String, pEmp_Id As Integer, pRol_Id As Integer, pUsuario_Id As Integer) As Boolean
      Try
         ' The branch lookup runs first; an exception from it or from getListVentaDiaria lands in
         ' the Catch and yields False.
         listaRetorno = getListVentaDiaria(pEmp_Id, pPeriodo, Sucursales_Usuario(pRol_Id, pUsuario_Id))
         Return True
      Catch ex As Exception
         Save_Msg(Me, ex.Message, ex.Source)
         _MsgError = ex.Message
         Return False
      End Try
   End Function

   ''' <summary>
   ''' Branches linked to the role and user (a null suc_id counts as 0); empty when the lookup fails.
   ''' </summary>
   Private Function Sucursales_Usuario(pRol_Id As Integer, pUsuario_Id As Integer) As List(Of Integer)
      ' A new TTransaction is built on every call, and only its connection is handed to
      ' TSegUsuario.
      Dim User As New TSegUsuario((New TTransaction(GalvoVel.Seguridad.ToString, "")).Conexion)
      If User.Obtener_Localizacion(pRol_Id, pUsuario_Id) Then
         Return (From a In User.Data.Tables("Asociadas").Rows
                 Select CInt(IIf(IsDBNull(a("suc_id")), 0, a("suc_id")))).ToList
      End If
      Return New List(Of Integer)
   End Function

   ''' <summary>
   ''' Resets _Cols and then copies Dashboard_Id from the first row of the first table in _Data.
   ''' Rows(0) throws when that table has no rows.
   ''' </summary>
   Protected Overrides Sub Record_Load()
      _Cols.Initialize()
      With _Data.Tables(0).Rows(0)
         _Cols.Dashboard_Id = .Item("Dashboard_Id")
      End With
   End Sub

   ''' <summary>
   ''' Returns 1 for every call, whatever rows already exist.
   ''' </summary>
   Protected Overrides Function GetNext_Identity() As Long
      Return 1
   End Function

   ''' <summary>
   ''' Returns an empty string when the folder already exists or is created; otherwise it returns
   ''' the exception message instead of throwing.
   ''' </summary>
   Private Function CrearCarpeta(ByVal rutaCarpeta As String) As String

      Dim result As String = ""

      Try
         Dim pathString As String = rutaCarpeta
         Dim pathBase As String = ""
         Dim nombreCarpeta As String = ""

         If Not System.IO.Directory.Exists(pathString) Then
            System.IO.Directory.CreateDirectory(pathString)
         End If
      Catch ex As Exception
         result = ex.Message
      End Try

      Return result
   End Function

   ''' <summary>
   ''' Removes a single trailing backslash, so "X:\Datos\" becomes "X:\Datos" and "X:\Datos\\"
   ''' becomes "X:\Datos\". A null or empty path becomes C:\DashboardXML.
   ''' </summary>
   Private Function VerificarRuta(url As String) As String

      If Not String.IsNullOrEmpty(url) Then
         'busco el ultimo caracter de la ruta
         Dim ultimoCaracter As Char = url.Chars(url.Length - 1)

         'verifico es el ultimo caracter
         If ultimoCaracter = "\" Then
            url = url.Substring(0, url.Length - 1)
         End If
      Else
         url = "C:\DashboardXML"
      End If

      Return url
   End Function

   ''' <summary>
   ''' The xml argument is a file path, opened for reading. Setting XmlResolver to Nothing stops the
   ''' reader from fetching external resources. CanDeserialize checks whether the root element
   ''' matches T; if not, Nothing (the default of T) is returned.
   ''' </summary>
   Public Shared Function Deserialize(Of T)(ByVal xml As String) As T

      Dim ser As New XmlSerializer(GetType(T))
      Dim fs As New FileStream(xml, FileMode.Open)
      Dim reader As New XmlTextReader(fs)
      reader.XmlResolver = Nothing

      Try
      If ser.CanDeserialize(reader) Then

         ' The value is cast to T, held as Object, and converted back to T on return.
         Dim obj As Object = DirectCast(ser.Deserialize(reader), T)
         reader.Close()

         Return obj

      Else

         reader.Close()
         Return Nothing

      End If
      Finally
         ' Runs on every exit, including when Deserialize throws.
         reader.Close()
      End Try

   End Function

   ''' <summary>
   ''' Encrypts the text and maps each resulting byte to one character.
   ''' </summary>
   Private Function Encriptar(ByVal Datos As String) As String
      Return ByteArrayToString(EncriptarString(Datos))
   End Function

   ''' <summary>
   ''' Each byte becomes the character with the same code (0 to 255), except 39, the apostrophe,
   ''' which becomes 40. Bytes 39 and 40 therefore both map to "(".
   ''' </summary>
   Private Function ByteArrayToString(ByVal source As Byte()) As String

      Dim Valor As String = String.Empty
      For Each B As Byte In source

         If ChrW(B) = "'" Then
            Valor = Valor & ChrW(B + 1)
         Else
            Valor = Valor & ChrW(B)
         End If
      Next
      Return Valor

   End Function

   ''' <summary>
   ''' Each input character becomes one byte and Datos.Length bytes go through the default algorithm
   ''' from SymmetricAlgorithm.Create. The cipher bytes then pass through MemoryStreamToString and
   ''' StringToByteArray, so any byte 39 is already 40 in the result, and Encriptar's second
   ''' ByteArrayToString finds no apostrophes left.
   ''' </summary>
   Private Function EncriptarString(ByVal Datos As String) As Byte()

      Dim Valor As String = String.Empty
      Dim Algoritmo As SymmetricAlgorithm = SymmetricAlgorithm.Create
      Dim DatosMemoria As New MemoryStream
      Dim Llave As Byte() = Encoding.ASCII.GetBytes(Valor_Llave)
      Dim Vector As Byte() = Encoding.ASCII.GetBytes(Valor_Vector)
      Dim DatosEncriptados As New CryptoStream(DatosMemoria, Algoritmo.CreateEncryptor(Llave, Vector), CryptoStreamMode.Write)
      DatosEncriptados.Write(StringToByteArray(Datos), 0, Datos.Length)
      ' FlushFinalBlock writes the padded last block; without it the final block would be missing
      ' from DatosMemoria.
      DatosEncriptados.FlushFinalBlock()
      DatosEncriptados.Flush()
      ' Closing the CryptoStream also closes DatosMemoria, but MemoryStream.ToArray still returns
      ' its contents after close.
      DatosEncriptados.Close()
      Valor = MemoryStreamToString(DatosMemoria)
      DatosMemoria.Close()
      Return StringToByteArray(Valor)
   End Function

   ''' <summary>
   ''' Stores each character code in one byte, so "AB" gives {65, 66} and an empty string gives an
   ''' empty array. A code above 255 throws OverflowException, and the Short index limits input to
   ''' 32767 characters.
   ''' </summary>
   Private Function StringToByteArray(ByVal s As String) As Byte()

      Dim ResultadoByte() As Byte = New Byte(s.Length() - 1) {}
      Dim i As Short
      For Each SCaracter As Char In s.ToCharArray
         ResultadoByte(i) = AscW(SCaracter)
         i += 1S
      Next
      Return ResultadoByte

   End Function

   ''' <summary>
   ''' Takes a copy of the stream's bytes with ToArray and applies the same apostrophe substitution
   ''' as ByteArrayToString.
   ''' </summary>
   Private Function MemoryStreamToString(ByVal source As MemoryStream) As String

      Dim Resultado As String = String.Empty
      Resultado = ByteArrayToString(source.ToArray)
      Return Resultado

   End Function

End Class
