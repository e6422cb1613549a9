' Parses a scanned DataMatrix text against company formats stored as header and detail rows, and
' looks up lot expiry data through the query builder of the inherited table manager.
' Validar_DataMatrix copies its arguments into private fields and then runs Validar in one of two
' ways: once for the chosen format with the internal formats as fallback, or for every format in
' turn until one succeeds. Validar cuts the text element by element with the private helpers and
' leaves the outcome in Col, which Buscar_Lote_Fecha_Vencimiento later reads.
' Consulta_Lote_Articulo works the same way on ColLote: the caller sets article and lot first, and
' the query writes stock, expiry and error fields back into it.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
''' <summary>
''' Each validation overwrites the shared private fields and Col, so the results of one call must be
''' read before the next call on the same instance.
''' </summary>
Public Class TDataMatrix
    Inherits TManagerTable

    ''' <summary>
    ''' Result of the last Validar run. It is replaced by a new instance at the start of each run,
    ''' so a reference taken from Col earlier keeps the old values.
    ''' </summary>
    Private _Cols As New TRegDataMatrix
    ''' <summary>
    ''' Input and output of Consulta_Lote_Articulo: Articulo_Id and Lote must be set beforehand, and
    ''' the query fills expiry, stock and error fields into the same object.
    ''' </summary>
    Private _ColLote As New TRegLoteArticulo
    ''' <summary>
    ''' _Texto to _Emp_Id carry the arguments of Validar_DataMatrix into Validar, which takes no
    ''' parameters; ValidarTodos and ValidarInternos rewrite _Formato for each format they try.
    ''' </summary>
    Private _Texto As String
    Private _Formato As Integer
    Private _TodosFormatos As Boolean
    Private _Emp_Id As Integer
    Public Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Setting Col before Buscar_Lote_Fecha_Vencimiento lets a caller supply article and lot
    ''' without running Validar; the next Validar replaces it.
    ''' </summary>
    Public Property Col As TRegDataMatrix
        Get
            Return Me._Cols
        End Get
        Set(value As TRegDataMatrix)
            Me._Cols = value
        End Set
    End Property

    Public Property ColLote As TRegLoteArticulo
        Get
            Return Me._ColLote
        End Get
        Set(value As TRegLoteArticulo)
            Me._ColLote = value
        End Set
    End Property

    ''' <summary>
    ''' Returns True when some format parses the text, with the fields or error message left in Col.
    ''' If pFormato is zero or less and not all formats are tried, Validar reads the detail rows of
    ''' every company format as one list, because no format filter is applied.
    ''' </summary>
    Public Function Validar_DataMatrix(pEmp_Id As Integer, pTexto As String, pFormato As Integer, pTodosFormatos As Boolean) As Boolean

        Try
            Dim result As Boolean = False
            _Texto = pTexto
            _Formato = pFormato
            _TodosFormatos = pTodosFormatos
            _Emp_Id = pEmp_Id

            If _TodosFormatos Then
                Return ValidarTodos()
            Else
                result = Validar()

                If result Then
                    Return result
                Else
                    ' Fallback after the chosen format fails; Col then holds the outcome of the
                    ' last internal format tried, not of pFormato.
                    Return ValidarInternos()
                End If
            End If
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Reads the expiry date of one lot of one article. Returns 1900-01-01 when the lot has no row
    ''' or the query cannot open, and Date.MinValue when an exception occurs.
    ''' </summary>
    Public Function Existe_DataMatrix(pId_Emp As Integer, pArticulo As String, pLote As String) As Date
        ' The string is converted implicitly to a Date and serves as the not-found value.
        Dim fechavence As Date = "1900-01-01"
        Try

            Dim query As New TQuery(Me._Transaccion.Conexion)

            query.Selected(New TField("A", "Lote_Fecha_Vencimiento", "Lote_Fecha_Vencimiento"))
            query.From(New TFrom("Articulo_Lote", "A", True))

            query.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pId_Emp))
            query.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArticulo))
            query.Where(New TField("Lote_Numero"), OperadoresFiltros.Igual, New TValue(pLote))

            If query.Open() Then

                If query.RowCount > 0 Then
                    Me._Eof = False
                    Me.Clear()

                    ' Only the first row is read; CDate throws on a DBNull value, which lands in
                    ' the Catch and yields Date.MinValue.
                    fechavence = CDate(query.Data.Rows(0).Item("Lote_Fecha_Vencimiento"))

                End If
                Return fechavence
            End If
            Return fechavence

        Catch ex As Exception
            Return Date.MinValue
        End Try


    End Function


    ''' <summary>
    ''' Returns the format headers of a company ordered by Id, or Nothing, not an empty list, when
    ''' there are no rows, the query fails or an exception occurs; ValidarTodos and ValidarInternos
    ''' test for Nothing. pInterno True keeps only internal formats, while False applies no filter
    ''' at all.
    ''' </summary>
    Public Function Listar_Formatos(pId_Emp As Integer, Optional pInterno As Boolean = False) As List(Of TRegFormatoDataMatrix)
        Dim dt As New List(Of TRegFormatoDataMatrix)
        Dim dacols As DataRow = Nothing
        Try
            Dim query As New TQuery(Me._Transaccion.Conexion)
            query.Selected(New TField("A", "Id_Formato", "Id"))
            query.Selected(New TField("A", "Descripcion_Formato", "Descripcion"))
            query.Selected(New TField("A", "Formato_Interno", "Interno"))

            query.From(New TFrom("Formato_DataMatrix_Encabezado", "A", True))

            query.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pId_Emp))

            If pInterno Then
                query.Where(New TField("Formato_Interno"), OperadoresFiltros.Igual, New TValue(1))
            End If

            query.OrdenBy("A", "Id_Formato", TipoOrden.Ascendente)


            If query.Open() Then

                If query.RowCount > 0 Then
                    Me._Eof = False
                    Me.Clear()

                    query.Data.TableName = "Formatos"

                    Me._Data.Tables.Add(query.Data)

                    For Each dacols In Me._Data.Tables(0).Rows
                        Dim col = New TRegFormatoDataMatrix
                        col.Id_Formato = dacols("Id")
                        col.Nombre = dacols("Descripcion")
                        col.Interno = dacols("Interno")
                        dt.Add(col)
                    Next

                    Return dt
                End If
                Return Nothing
            End If
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns the headers as a DataTable named Encabezado. Unlike Listar_Formatos, pInterno False
    ''' filters Formato_Interno = 0, so only non-internal formats come back. Nothing is returned on
    ''' no rows (with _Eof True and a message), on a failed open (logged through Save_Msg) and on
    ''' exceptions.
    ''' </summary>
    Public Function ListarFormato_DataMatrix(pEmpId As Integer, pInterno As Boolean) As DataTable

        Try
            Dim _qry As New TQuery(Me._Transaccion.Conexion)
            _qry.Selected(New TField("A", "Id_Formato")) '0
            _qry.Selected(New TField("A", "Descripcion_Formato")) '1
            _qry.Selected(New TField("A", "Formato_Interno")) '2

            _qry.From(New TFrom("Formato_DataMatrix_Encabezado", "A", True))

            _qry.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpId))
            ' IIf maps the Boolean to the stored 1 or 0 flag.
            _qry.Where(New TField("Formato_Interno"), OperadoresFiltros.Igual, New TValue(IIf(pInterno, 1, 0)))

            If _qry.Open Then
                If _qry.RowCount > 0 Then
                    Me._Eof = False
                    _qry.Data.TableName = "Encabezado"
                    Return (_qry.Data)
                Else
                    Me._Eof = True
                    Me._MsgError = "No hay datos"
                End If
            Else
                MENSAJES.Metodos.Save_Msg(Me, _qry.MSG_Error, "ListarFormato_DataMatrix")
            End If
            Return Nothing
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "ListarFormato_DataMatrix")
            Me._MsgError = ex.Message
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Fills ColLote with expiry date, stock, expiry flag and expiry days for ColLote.Articulo_Id
    ''' and ColLote.Lote in the given company, branch and warehouse. Success or failure is reported
    ''' both by the return value and by ColLote.Hubo_Error and Mensaje_Error.
    ''' </summary>
    Public Function Consulta_Lote_Articulo(pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer) As Boolean

        Try
            Dim _qry As New TQuery(Me._Transaccion.Conexion)
            _qry.Selected(New TField("B", "Lote_Fecha_Vencimiento"))
            _qry.Selected(New TField("A", "AxL_Existencia"))
            _qry.Selected(New TField("C", "Articulo_Vence"))
            _qry.Selected(New TField("C", "Articulo_Dias_Vence"))

            _qry.From(New TFrom("Articulo_x_Bodega_x_Lote", "A", True))
            _qry.From(New TFrom("Articulo_Lote", "B", True))
            _qry.From(New TFrom("Articulo", "C", True))

            _qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            _qry.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
            _qry.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(pBodega_Id))
            _qry.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(_ColLote.Articulo_Id))
            _qry.Where(New TField("A", "Lote_Numero"), OperadoresFiltros.Igual, New TValue(_ColLote.Lote))

            ' B and C are joined to A on company, article and lot (article only for C), so a lot
            ' missing from Articulo_Lote or Articulo yields no row.
            _qry.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            _qry.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
            _qry.Where(New TField("B", "Lote_Numero"), OperadoresFiltros.Igual, New TField("A", "Lote_Numero"))

            _qry.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            _qry.Where(New TField("C", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

            If _qry.Open Then
                ' No row becomes an exception so the Catch is the single place that logs the
                ' message and sets the error fields.
                If _qry.RowCount = 0 Then
                    Throw New Exception("Lote no encontrado")
                Else
                    _ColLote.Fecha_Vencimiento = _qry.Data.Rows(0).Item("Lote_Fecha_Vencimiento")
                    _ColLote.Dias_Vence = _qry.Data.Rows(0).Item("Articulo_Dias_Vence")
                    _ColLote.Existencia = _qry.Data.Rows(0).Item("AxL_Existencia")
                    _ColLote.Vence = _qry.Data.Rows(0).Item("Articulo_Vence")
                    _ColLote.Hubo_Error = False
                    _ColLote.Mensaje_Error = ""
                End If
            Else
                Throw New Exception(_qry.MSG_Error)
            End If
            _qry = Nothing
            Return True

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Consulta_Lote_Articulo")
            _ColLote.Hubo_Error = True
            _ColLote.Mensaje_Error = ex.Message
            Me._MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns the element rows of one format, or of all company formats when pId_Formato is zero
    ''' or less, ordered by format and then by Orden; Validar cuts the text in exactly this order.
    ''' Nothing is returned when there are no rows or the query fails, and exceptions also set
    ''' _MsgError.
    ''' </summary>
    Public Function Consultar_Formato_DataMatrix(pId_Formato As Integer, pId_Emp As Integer) As List(Of TRegFormatoDatamatrixDetalle)
        Dim dt As New List(Of TRegFormatoDatamatrixDetalle)
        Dim dacols As DataRow = Nothing
        Try
            Dim query As New TQuery(Me._Transaccion.Conexion)

            query.Selected(New TField("A", "Id_Formato")) '0
            query.Selected(New TField("A", "Identificador")) '1
            query.Selected(New TField("A", "Contenido")) '2
            query.Selected(New TField("A", "Cantidad_Caracteres")) '3
            query.Selected(New TField("A", "Orden")) '4
            query.Selected(New TField("A", "Rellenar_Ceros_Izquierda")) '5
            query.Selected(New TField("A", "Cantidad_Caracteres_Exacta")) '6
            ' Identificador_Siguiente holds the identifiers that may follow this element joined by
            ' '-', and ObtenerIndicadoresSiguientes splits it.
            query.Selected(New TField("A", "Identificador_Siguiente")) '7
            query.Selected(New TField("B", "Descripcion_Formato")) '8

            query.From(New TFrom("Formato_DataMatrix_Detalle", "A", True))
            query.From(New TFrom("Formato_DataMatrix_Encabezado", "B", True))

            query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pId_Emp))
            If pId_Formato > 0 Then
                query.Where(New TField("A", "Id_Formato"), OperadoresFiltros.Igual, New TValue(pId_Formato))
            End If
            query.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            query.Where(New TField("B", "Id_Formato"), OperadoresFiltros.Igual, New TField("A", "Id_Formato"))

            query.OrdenBy("A", "Id_Formato", TipoOrden.Ascendente)
            query.OrdenBy("A", "Orden", TipoOrden.Ascendente)

            If query.Open() Then

                If query.RowCount > 0 Then
                    Me._Eof = False
                    Me.Clear()

                    query.Data.TableName = "Formato_DataMatrix"

                    Me._Data.Tables.Add(query.Data)

                    For Each dacols In Me._Data.Tables(0).Rows
                        Dim col = New TRegFormatoDatamatrixDetalle
                        col.Id_Formato = dacols("Id_Formato")
                        col.Identificador = dacols("Identificador")
                        col.Contenido = dacols("Contenido")
                        col.Cantidad_Caracteres = dacols("Cantidad_Caracteres")
                        col.Orden = dacols("Orden")
                        col.Rellenar_Ceros_Izquierda = dacols("Rellenar_Ceros_Izquierda")
                        col.Cantidad_Caracteres_Exacta = dacols("Cantidad_Caracteres_Exacta")
                        col.Identificador_Siguiente = dacols("Identificador_Siguiente")
                        col.Nombre_Formato = dacols("Descripcion_Formato")
                        dt.Add(col)
                    Next

                    Return dt
                End If
                Return Nothing
            End If
            Return Nothing
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(ex)
            Me._MsgError = ex.Message
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Looks up the expiry of the lot in _Cols.Lote for the article in _Cols.Articulo_Id, so it
    ''' needs Col filled first. The article is translated with Determina_Equivalente, the
    ''' traceability and transit tables are searched through one union, and the first row's Fecha is
    ''' returned.
    ''' </summary>
    Public Function Buscar_Lote_Fecha_Vencimiento(pEmp_Id As Integer) As Date
        Try
            Dim union As New TUnion(Me._Transaccion.Conexion)
            Dim query_t As New TQuery(Me._Transaccion.Conexion)
            Dim query_tr As New TQuery(Me._Transaccion.Conexion)
            Dim articulo As New TArticulo(Me._Transaccion.Conexion)
            Dim strCod As String = articulo.Determina_Equivalente(pEmp_Id, _Cols.Articulo_Id)

            ' Both queries alias their date as Fecha so the union yields one column name to read.
            query_t.Selected(New TField("A", "Lote_Fecha_Vence", "Fecha"))
            query_t.From(New TFrom("Datamatrix_Trazabilidad", "A", True))
            query_t.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(strCod))
            query_t.Where(New TField("A", "Lote_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Lote))


            query_tr.Selected(New TField("A", "Datamatrix_Fecha_Vence", "Fecha"))
            query_tr.From(New TFrom("Datamatrix_Transito", "A", True))
            query_tr.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(strCod))
            query_tr.Where(New TField("A", "Datamatrix_Lote"), OperadoresFiltros.Igual, New TValue(_Cols.Lote))

            union.AddSql(query_t)
            union.AddSql(query_tr)
            If Not union.Open Then
                Throw New Exception(union.MSG_Error)
            Else
                If union.RowCount = 0 Then
                    ' No row in either table leaves the message Es nuevo in _MsgError and returns
                    ' 1900-01-01.
                    Throw New Exception("Es nuevo")
                Else
                    Return union.Data.Rows(0).Item("Fecha")
                End If

            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Return New Date(1900, 1, 1)
        End Try
    End Function

    ''' <summary>
    ''' Splits the configured next identifiers on '-' and puts the separator in front of each, e.g.
    ''' "17-10" with "$" gives {"$17", "$10"}. The split always uses '-', whatever separator is
    ''' passed.
    ''' </summary>
    Private Function ObtenerIndicadoresSiguientes(indicadores As String, caracterSeparador As String) As String()
        Dim result As String() = Split(indicadores.ToString, "-")
        For i As Integer = 0 To result.Length - 1
            result(i) = caracterSeparador & result(i)
        Next
        Return result
    End Function
    ''' <summary>
    ''' Returns Cantidad_Caracteres of the element whose identifier matches pIdentificador either as
    ''' stored or with the separator in front, so "$17" matches a stored "17". The first match wins,
    ''' and 0 means no element matched.
    ''' </summary>
    Private Function ObtenerLargoSiguiente(pList As List(Of TRegFormatoDatamatrixDetalle), pIdentificador As String, pCaracterSeparador As String) As Integer
        Dim result As Integer = 0
        For Each p As TRegFormatoDatamatrixDetalle In pList
            If p.Identificador = pIdentificador Then
                result = Convert.ToInt32(p.Cantidad_Caracteres)
                Return result
            ElseIf pCaracterSeparador & p.Identificador = pIdentificador Then
                result = Convert.ToInt32(p.Cantidad_Caracteres)
                Return result
            End If
        Next

        Return result
    End Function
    ''' <summary>
    ''' Repairs a cut that stopped at a copy of the next identifier inside the data. temp_texto is
    ''' split on sig1, and a piece counts as the real start when the identifier after that, sig2,
    ''' follows its first pLargoSiguiente characters. The text before that sig1 is appended to
    ''' temp_resultado, and temp_texto restarts at it. Both ByRef strings change only on a match,
    ''' and the last match wins because the loop does not stop.
    ''' </summary>
    Private Function RecorrerCodigo(ByRef temp_resultado As String, ByRef temp_texto As String, pSiguientes As String(), pLargoSiguiente As Integer, pCaracterSeparador As String, pCantExactaCaracteres As Boolean) As Boolean
        ' Each identifier is used with its separator if the text contains it that way, otherwise
        ' without it, so texts lacking '$' still match.
        Dim sig2 As String = IIf(temp_texto.Contains(pSiguientes(1).Trim), pSiguientes(1).Trim, pSiguientes(1).Replace(pCaracterSeparador, ""))
        Dim sig1 As String = IIf(temp_texto.Contains(pSiguientes(0).Trim), pSiguientes(0).Trim, pSiguientes(0).Replace(pCaracterSeparador, ""))
        Dim partes = Split(temp_texto.Trim, sig1)
        Dim n As Integer
        Dim antes As String
        Dim result As Boolean = False
        For i As Integer = 0 To partes.Length - 1
            If partes(i).Trim.Length >= pLargoSiguiente Then
                If sig2.Trim = Mid(partes(i).Trim, pLargoSiguiente + 1, sig2.Trim.Length) Then
                    ' Example with sig1 "$17", sig2 "$21", length 6 and temp_texto
                    ' "$17CD$17123456$21SER": the pieces are "", "CD" and "123456$21SER", and only
                    ' the last is long enough and has "$21" at character 7. InStr gives 9, so
                    ' antes is the first 9 - 3 - 1 = 5 characters, "$17CD", and temp_texto becomes
                    ' "$17123456$21SER".
                    n = InStr(temp_texto.Trim, partes(i).Trim, CompareMethod.Text)
                    antes = Mid(temp_texto.Trim, 1, n - sig1.Trim.Length - 1)
                    temp_resultado = temp_resultado.Trim & antes
                    temp_texto = (sig1.Trim & partes(i).Trim)
                    result = True
                End If
            End If
        Next

        Return result
    End Function
    ''' <summary>
    ''' Same lookup as ObtenerLargoSiguiente for Cantidad_Caracteres_Exacta. The Boolean is returned
    ''' as Integer, so True becomes -1 and False 0, which is why the caller compares with &lt;&gt;
    ''' 0.
    ''' </summary>
    Private Function ObtenerSiEsCantExacta(pList As List(Of TRegFormatoDatamatrixDetalle), pIdentificador As String, pCaracterSeparador As String) As Integer
        Dim result As Boolean = False
        For Each p As TRegFormatoDatamatrixDetalle In pList
            If p.Identificador = pIdentificador Then
                result = (p.Cantidad_Caracteres_Exacta)
                Return result
            ElseIf pCaracterSeparador & p.Identificador = pIdentificador Then
                result = (p.Cantidad_Caracteres_Exacta)
                Return result
            End If
        Next

        Return result
    End Function
    ''' <summary>
    ''' Removes leading zeros of the string and of each dot-separated part but keeps one zero before
    ''' a dot or at the end: "000123" gives "123", "000" gives "0", "00.5" gives "0.5".
    ''' </summary>
    Private Function EliminaCeros(ByVal Cadena As String) As String
        Dim ExpresionFinal As String = String.Empty
        ExpresionFinal = System.Text.RegularExpressions.Regex.Replace(Cadena, "(?<=^|\.)0+(?!\.|$)", String.Empty)
        Return ExpresionFinal
    End Function

    ''' <summary>
    ''' Maps the scanned GTIN to an article code. An Articulo_Equivalente row wins and returns its
    ''' Articulo_Id, or the GTIN itself if that column is empty; otherwise the GTIN is accepted when
    ''' it exists as an article key. Returns "" when neither lookup finds it or anything throws, and
    ''' Validar treats "" as not found.
    ''' </summary>
    Private Function Determinar_Codigo_Articulo() As String
        Try
            Dim GTIN As String = _Cols.GTIN
            Dim qry As New TQuery(Me._Transaccion.Conexion)
            qry.Selected(New TField("Articulo_Id"))
            qry.From(New TFrom("Articulo_Equivalente", True))
            qry.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Emp_Id))
            qry.Where(New TField("Equivalente_Id"), OperadoresFiltros.Igual, New TValue(_Cols.GTIN))

            If Not qry.Open Then
                ' An open failure is thrown and caught below, so it also yields "".
                Throw New Exception("")
            Else
                If qry.RowCount > 0 Then
                    If qry.Data.Rows(0).Item("Articulo_Id") <> "" Then
                        GTIN = qry.Data.Rows(0).Item("Articulo_Id")
                    End If

                    Return GTIN
                End If
            End If

            Dim art As New TArticulo(Me._Transaccion.Conexion)
            art.Col.Emp_Id = _Emp_Id
            art.Col.Articulo_Id = _Cols.GTIN
            If art.ListKey Then
                Return art.Col.Articulo_Id
            End If

            Return ""
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Cuts the cleaned text element by element in Orden order and stores each value in _Cols by
    ''' its identifier. It reads _Texto, _Formato and _Emp_Id as set by Validar_DataMatrix. _Cols is
    ''' cleared first, so no value from an earlier scan or attempt remains.
    ''' </summary>
    Private Function Validar() As Boolean
        Dim formato_det As List(Of TRegFormatoDatamatrixDetalle) = Nothing
        Dim formato As TRegFormatoDatamatrixDetalle
        Dim total_caracteres As Integer = 0
        Dim texto_temporal As String = String.Empty
        Dim resultado_temporal As String = String.Empty
        Dim anio As String = String.Empty
        Dim pos_segundo_separador = 0
        Dim longitud_separador = 0
        Dim identificador As String
        ' Separator between variable-length elements; the cleaning step keeps it along with
        ' letters and digits.
        Dim caracter As String = "$"
        Dim fecha_expiracion As Date = Now.Date
        Try
            _Cols = New TRegDataMatrix
            formato_det = Consultar_Formato_DataMatrix(_Formato, _Emp_Id)

            If IsNothing(formato_det) Then
                ' Without elements there is nothing to match; _Cols stays a new, empty record with
                ' no error message.
                Return False
            End If

            'eliminamos todos los caracteres raros que nos mandan desde la pistola
            'solo dejamos numeros, letras y el simbolo $
            texto_temporal = System.Text.RegularExpressions.Regex.Replace(_Texto, "[^a-zA-Z0-9" & caracter & "]", "")

            ' Each pass expects texto_temporal to start with the element's identifier, optionally
            ' preceded by one '$', and normally leaves the text from the following element
            ' onwards. A missing identifier throws and rejects the whole format.
            For Each formato In formato_det
                _Cols.Formato = formato.Nombre_Formato
                ' total_caracteres is the count of characters to skip before the value: the
                ' identifier length, plus one when a leading '$' is found.
                total_caracteres = formato.Identificador.Length

                'si el identificador no le antecede un $ entonces es un error
                If Mid(texto_temporal, 1, total_caracteres) <> formato.Identificador Then
                    'este caso se da cuando tiene un $ de mas al inicio
                    If Mid(texto_temporal, 1, total_caracteres + 1) = caracter & formato.Identificador Then
                        'avanzamos 1 caracter si esta de mas el $
                        total_caracteres = total_caracteres + 1
                    Else
                        'error = el identificador no empieza con $
                        Throw New Exception("[ErrorControlado]El formato es incorrecto")
                    End If
                End If

                If formato.Cantidad_Caracteres_Exacta Then
                    ' The check compares the whole remaining text, identifier included, against
                    ' the value length alone.
                    If Len(texto_temporal) < Convert.ToInt32(formato.Cantidad_Caracteres) Then
                        Throw New Exception("[ErrorControlado]El formato es incorrecto")
                    End If
                    ' Example: identifier "01" of length 14 on "01" plus 14 digits plus "$17...":
                    ' the value is characters 3 to 16 and the remaining text starts at character
                    ' 17.
                    resultado_temporal = Mid(texto_temporal, 1 + total_caracteres, Convert.ToInt32(formato.Cantidad_Caracteres))
                    'si es un dato cantidad exacta no se debe buscar el caracter separador
                    texto_temporal = Mid(texto_temporal, resultado_temporal.Length + total_caracteres + 1, Len(texto_temporal))

                Else
                    ' No next identifier: the value runs to the first '$', or to the end when
                    ' there is none, and texto_temporal is not shortened in this branch.
                    If formato.Identificador_Siguiente = String.Empty Then
                        If texto_temporal.Contains(caracter) Then
                            Dim finaltxtspliteds = Split(texto_temporal, caracter)
                            If finaltxtspliteds.Length > 0 Then
                                If Not String.IsNullOrEmpty(finaltxtspliteds(0).Trim) Then
                                    resultado_temporal = Mid(finaltxtspliteds(0), total_caracteres + 1, Len(finaltxtspliteds(0)))
                                Else
                                    ' A leading '$' leaves piece 0 empty; total_caracteres already
                                    ' counts that '$', so starting at total_caracteres skips
                                    ' exactly the identifier in piece 1, e.g. "$10ABC" gives
                                    ' "ABC".
                                    resultado_temporal = Mid(finaltxtspliteds(1), total_caracteres, Len(finaltxtspliteds(1)))
                                End If
                            End If
                        Else
                            resultado_temporal = Mid(texto_temporal, total_caracteres + 1, Len(texto_temporal))
                        End If
                    Else '- EXISTE UN IDENTIFICADOR SIGUIENTE: ENTONCES REALIZAMOS LO SIGUIENTE PARA OBTENER LOS DATOS
                        ' QUE ESTAN ENTRE ESE IDENTIFICADOR Y EL SIGUIENTE.
                        Dim obtener_siguientes As String() = ObtenerIndicadoresSiguientes(formato.Identificador_Siguiente.Trim, caracter)

                        ' InStr is 1-based and returns 0 when the next identifier is absent.
                        pos_segundo_separador = InStr(texto_temporal, obtener_siguientes.First.Trim)
                        longitud_separador = obtener_siguientes.First.Trim.Length

                        Dim resultado_inicio As String
                        Dim resultado_final As String
                        ' When the next identifier starts exactly at character longitud_separador,
                        ' the current identifier is dropped first and the search is repeated on
                        ' the shortened text.
                        If pos_segundo_separador = longitud_separador Then
                            'el siguiente separador empieza en la primera posicion del string
                            texto_temporal = Mid(texto_temporal, 1 + total_caracteres, texto_temporal.Length)
                            pos_segundo_separador = InStr(texto_temporal, obtener_siguientes.First.Trim)
                            resultado_inicio = Mid(texto_temporal, 1, IIf(pos_segundo_separador + total_caracteres - longitud_separador < 0, 0, pos_segundo_separador + total_caracteres - longitud_separador))
                            resultado_final = Mid(texto_temporal, resultado_inicio.Length + 1, Len(texto_temporal))
                        Else
                            ' Example: identifier "10", next "$17", text "10ABC123$17...": InStr
                            ' gives 9, so the value is 9 - 3 = 6 characters from character 3,
                            ' "ABC123", and resultado_final starts at character 6 + 2 + 1 = 9 with
                            ' "$17". If "$17" is absent, the length clamps to 0 and the value is
                            ' empty.
                            resultado_inicio = Mid(texto_temporal, 1 + total_caracteres, IIf(pos_segundo_separador - longitud_separador < 0, 0, pos_segundo_separador - longitud_separador))
                            resultado_final = Mid(texto_temporal, resultado_inicio.Length + total_caracteres + 1, Len(texto_temporal))
                        End If

                        'obteniendo los siguientes separadores, obtenemos la posicion del segundo separador
                        'si existe un tercer separador entonces quiere decir que hay que hacer la validacion extra


                        If obtener_siguientes.Length > 1 Then
                            'validar que el siguiente separador tenga la misma longitud a la longitud del separador que se encuentra en esa posicion.

                            Dim primer_sig As String = IIf(resultado_final.Contains(obtener_siguientes(1).Trim), obtener_siguientes(1).Trim, obtener_siguientes(1).Replace(caracter, ""))
                            ' With two or more next identifiers, the cut is confirmed only if the
                            ' second one appears right after the first identifier and its fixed
                            ' length; otherwise RecorrerCodigo searches for a later copy that
                            ' passes this check.
                            Dim s1 As String = IIf(resultado_final.Contains(obtener_siguientes(0).Trim), obtener_siguientes(0).Trim, obtener_siguientes(0).Replace(caracter, ""))

                            ' Example with "17-21" and the 17 element 6 characters long:
                            ' resultado_final "$17123456$21..." has "$21" at character 3 + 6 + 1 =
                            ' 10, so the cut stands.
                            If primer_sig = Mid(resultado_final, obtener_siguientes(0).Trim.Length + ObtenerLargoSiguiente(formato_det, s1.Trim, caracter) + 1, primer_sig.Trim.Length) Then
                                resultado_temporal = resultado_inicio

                                'asignando el texto que queda, para la siguiente ejecucion
                                texto_temporal = resultado_final

                            Else
                                ' If no later copy passes the length check either, the format is
                                ' rejected.
                                If Not RecorrerCodigo(resultado_inicio, resultado_final, obtener_siguientes, ObtenerLargoSiguiente(formato_det, obtener_siguientes(0).Trim, caracter), caracter, (ObtenerSiEsCantExacta(formato_det, obtener_siguientes(0).Trim, caracter) <> 0)) Then
                                    Throw New Exception("[ErrorControlado]El formato es incorrecto")
                                Else
                                    resultado_temporal = resultado_inicio

                                    'asignando el texto que queda, para la siguiente ejecucion
                                    texto_temporal = resultado_final
                                End If

                            End If

                        Else
                            resultado_temporal = resultado_inicio

                            'asignando el texto que queda, para la siguiente ejecucion
                            texto_temporal = resultado_final
                        End If
                    End If

                End If

                ' Padding zeros are removed before the value is stored, see EliminaCeros.
                If formato.Rellenar_Ceros_Izquierda Then
                    'eliminando los ceros del inicio de la cadena
                    resultado_temporal = EliminaCeros(resultado_temporal)
                End If


                ' An empty value stores nothing, so the field keeps its default from the new
                ' _Cols.
                If resultado_temporal <> String.Empty Then
                    ' Only the digits of the identifier choose the field, so "$01" and "01" both
                    ' reach the GTIN case; identifiers outside the listed cases are cut from the
                    ' text but not stored.
                    identificador = System.Text.RegularExpressions.Regex.Replace(formato.Identificador, "[^0-9]", "")
                    Select Case identificador
                        Case "01"
                            If resultado_temporal.Contains("'") Then
                                _Cols.GTIN = Replace(resultado_temporal, "'", "-")
                            Else
                                _Cols.GTIN = resultado_temporal
                            End If

                            ' A found article code finishes this element; Continue For only skips
                            ' what is left of the loop body.
                            _Cols.Articulo_Id = Determinar_Codigo_Articulo()
                            If _Cols.Articulo_Id <> "" Then
                                Continue For
                            Else
                                ' Retries with one more leading zero while the GTIN has at most 14
                                ' characters, so a 13-digit GTIN is tried as 14 and then as 15
                                ' characters before the loop ends.
                                While _Cols.Articulo_Id = "" And _Cols.GTIN.Length <= 14
                                    _Cols.GTIN = "0" & _Cols.GTIN
                                    _Cols.Articulo_Id = Determinar_Codigo_Articulo()
                                End While
                                If _Cols.Articulo_Id <> "" Then
                                    Continue For
                                End If
                            End If

                            ' No match: Articulo_Id falls back to the GTIN, which now carries the
                            ' zeros added by the loop.
                            _Cols.Articulo_Id = _Cols.GTIN

                        Case "17", "12"
                            ' A six-digit YYMMDD value becomes 20YYMMDD and then 20YY-MM-DD,
                            ' converted implicitly to a Date; an invalid date throws and is
                            ' reported as the generic error. Both 17 and 12 write
                            ' Fecha_Expiracion, so the later one in Orden wins.
                            anio = "20" & resultado_temporal
                            anio = Mid(anio, 1, 4) & "-" & Mid(anio, 5, 2) & "-" & Mid(anio, 7, 2)
                            fecha_expiracion = anio
                            _Cols.Fecha_Expiracion = fecha_expiracion

                        Case "21", "00"
                            ' Serial and lot are uppercased because the cleaning step keeps
                            ' lower-case letters.
                            _Cols.Numero_Serie = resultado_temporal.ToUpper

                        Case "10"
                            _Cols.Lote = resultado_temporal.ToUpper

                        Case "91"
                            _Cols.Info_Interna = resultado_temporal

                    End Select
                End If

            Next

            ' After the loop the article record supplies the lot flag, and Es_Suelto is True when
            ' the article has a parent code.
            Dim art As New TArticulo(Me._Transaccion.Conexion)
            art.Col.Emp_Id = _Emp_Id
            art.Col.Articulo_Id = _Cols.Articulo_Id
            If art.ListKey Then
                _Cols.Articulo_Lote = art.Col.Articulo_Aplica_Lote  '- Lote 10
                _Cols.Es_Suelto = art.Col.Codigo_Padre <> ""   ' - Suelto 21
            End If
            ' These reads run whether or not ListKey found the article.
            _Cols.Vence = art.Col.Articulo_Vence
            _Cols.Dias_Para_Vencimiento = art.Col.Articulo_Dias_Vence
            _Cols.Dias_Devolver_CEDI = 0
            _Cols.Dias_Devolver_Proveedor = 0
            ' Ends up as the days from today to the parsed expiry date, e.g. 30 for an expiry 30
            ' days ahead and negative once expired, replacing the article value set above.
            _Cols.Dias_Para_Vencimiento = DateDiff("d", Date.Now.Date, _Cols.Fecha_Expiracion)
            _Cols.EsValido = True
            _Cols.OcurrieronErrores = False
            _Cols.MsjError = ""

            Return True
        Catch ex As Exception
            _Cols.EsValido = False
            _Cols.OcurrieronErrores = True
            ' Only messages tagged [ErrorControlado] reach the user, without the tag; other
            ' exceptions get a generic text. No Return follows, so the function yields False.
            If ex.Message.Contains("[ErrorControlado]") Then
                _Cols.MsjError = ex.Message.Replace("[ErrorControlado]", "")
            Else
                _Cols.MsjError = "Ocurrió un error inesperado al validar formato"
            End If
        End Try
    End Function

    ''' <summary>
    ''' Tries each company format in ascending Id until one parses; _Formato and Col keep the last
    ''' attempt, which is the successful one when True is returned. Ids of zero or less are skipped
    ''' because Consultar_Formato_DataMatrix would then drop its format filter.
    ''' </summary>
    Private Function ValidarTodos() As Boolean
        Dim listformatos As List(Of TRegFormatoDataMatrix) = Nothing
        Dim datFormato As TRegFormatoDataMatrix
        Dim lvalido = False
        listformatos = Listar_Formatos(_Emp_Id)

        If IsNothing(listformatos) Then
            Return False
        End If

        For Each datFormato In listformatos
            If datFormato.Id_Formato > 0 Then
                _Formato = datFormato.Id_Formato
                lvalido = Validar()
                If lvalido = True Then
                    Exit For
                End If
            End If
        Next

        Return lvalido
    End Function

    ''' <summary>
    ''' Same loop as ValidarTodos limited to headers with Formato_Interno = 1, used as fallback when
    ''' the requested format fails; with no internal formats it returns False.
    ''' </summary>
    Private Function ValidarInternos() As Boolean
        Dim listformatos As List(Of TRegFormatoDataMatrix) = Nothing
        Dim datFormato As TRegFormatoDataMatrix
        Dim lvalido = False
        listformatos = Listar_Formatos(_Emp_Id, True)

        If IsNothing(listformatos) Then
            Return False
        End If

        For Each datFormato In listformatos
            If datFormato.Id_Formato > 0 Then
                _Formato = datFormato.Id_Formato
                lvalido = Validar()
                If lvalido = True Then
                    Exit For
                End If
            End If
        Next

        Return lvalido
    End Function

End Class
